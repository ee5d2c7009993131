Imports System.IO

' Jobs 8 to 10: resolution coefficients, the .ini settings and Encrypt/Decrypt.
Public Class SettingsTests
    Inherits GameTest

    ''' <summary>
    ''' This is the path given to customIniFile, written with backslashes, and it names the same
    ''' file that IniText reads.
    ''' </summary>
    Private Const IniPath As String = ".\Scripts\App.ini"

    ''' <summary>
    ''' The file is read afresh on each call, so each assertion sees what was last written.
    ''' </summary>
    Private Function IniText() As String
        Return File.ReadAllText(Path.Combine("Scripts", "App.ini"))
    End Function

    <Fact>
    Public Sub NewWritesTheIniAndTakesTheGameResolution()
        Game.Resolution = New Drawing.Size(1280, 720)
        ' Building SomeNativeCalls with no App.ini writes one that records the game resolution and
        ' turns the custom one off.
        Dim calls As New SomeNativeCalls()
        Assert.Contains("bUseCustomResolution=0", IniText())
        Assert.Contains("custom_height=720", IniText())
        Assert.Contains("custom_width=1280", IniText())
        ' The coefficients compare against 1680x1050: 1280 / 1680 is about 0.7619, and 720 / 1050
        ' is about 0.6857.
        Assert.Equal(1280 / 1680, calls.getWidthCoef, 6)
        Assert.Equal(720 / 1050, calls.getHeightCoef, 6)
    End Sub

    <Fact>
    Public Sub CustomResolutionFromTheIniGivesTheCoefficients()
        ' A custom 840x525 in the file is half of 1680x1050 each way, so both coefficients are
        ' 0.5.
        File.WriteAllText(Path.Combine("Scripts", "App.ini"), "[general]" & vbLf & "bUseCustomResolution=1" & vbLf & "custom_height=525" & vbLf & "custom_width=840" & vbLf)
        Dim calls As New SomeNativeCalls()
        Assert.Equal(0.5, calls.getWidthCoef, 6)
        Assert.Equal(0.5, calls.getHeightCoef, 6)
        Assert.Equal(840, calls.custom_width)
    End Sub

    <Fact>
    Public Sub SettingsWriteTheDefaultOnlyWhenTheKeyIsMissing()
        Dim ini As New SomeNativeCalls.customIniFile(IniPath)
        Assert.Equal("first", ini.settingsGetString("name", "general", "first"))
        ' The first call wrote its default, so a later default is ignored.
        Assert.Equal("first", ini.settingsGetString("name", "general", "second"))
        ini.WriteINI("speed", "general", "2.5")
        Assert.Equal(2.5, ini.settingsGetDouble("speed", "general", 9))
        Assert.Equal(7, ini.settingsGetInt32("count", "general", 7))
        ' A missing key gets its default written to the file.
        Assert.Contains("count=7", IniText())
        ' With False, the call gives an empty string instead of the default and writes nothing, so
        ' no [other] section appears.
        Assert.Equal("", ini.settingsGetString("name", "other", "x", False))
        Assert.DoesNotContain("[other]", IniText())
    End Sub

    <Fact>
    Public Sub SettingsThatDoNotParseGiveTheDefault()
        Dim ini As New SomeNativeCalls.customIniFile(IniPath)
        ini.WriteINI("speed", "general", "fast")
        ini.WriteINI("count", "general", "many")
        ' A stored value that does not parse gives the default.
        Assert.Equal(1.5, ini.settingsGetDouble("speed", "general", 1.5))
        Assert.Equal(3, ini.settingsGetInt32("count", "general", 3))
        ' The value that failed to parse is left in the file unchanged.
        Assert.Equal("fast", ini.ReadINI("speed", "general", ""))
    End Sub

    <Fact>
    Public Sub ReadAndWriteKeepSectionsApartAndCutLongValues()
        Dim ini As New SomeNativeCalls.customIniFile(IniPath)
        ini.WriteINI("key", "one", "1")
        ini.WriteINI("key", "two", "2")
        ' Writing a key again replaces its value only within its own section.
        ini.WriteINI("key", "one", "uno")
        Assert.Equal("uno", ini.ReadINI("key", "one", "none"))
        Assert.Equal("2", ini.ReadINI("key", "two", "none"))
        Assert.Equal("none", ini.ReadINI("missing", "two", "none"))
        ini.WriteINI("long", "two", New String("a"c, 600))
        ' A 600-character value is read back cut to 499 characters.
        Assert.Equal(499, ini.ReadINI("long", "two", "").Length)
    End Sub

    <Fact>
    Public Sub EncryptThenDecryptGivesTheTextBackAcrossInstances()
        Dim first As New SomeNativeCalls()
        Dim cipher As String = first.Encrypt("secret text")
        Assert.NotEqual("secret text", cipher)
        Assert.Equal("secret text", first.Decrypt(cipher))
        ' Encrypt stores its enPasW and enSalW values in App.ini.
        Assert.Contains("enPasW=", IniText())
        Assert.Contains("enSalW=", IniText())
        ' A second instance reads those values back, so it decrypts text made by the first.
        Assert.Equal("secret text", New SomeNativeCalls().Decrypt(cipher))
    End Sub

    <Fact>
    Public Sub DecryptOfTextThatIsNoCipherGivesZero()
        ' Text that is not a cipher decrypts to "0" rather than throwing.
        Assert.Equal("0", New SomeNativeCalls().Decrypt("not a cipher"))
    End Sub
End Class
