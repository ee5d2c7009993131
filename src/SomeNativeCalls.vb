' Helpers for a game script: native-call wrappers, screen scaling, ini settings, sound and
' particle effects, ped scaring, wanted-level control and string encryption, plus nested types for
' rockets, a minigun, sound playback and on-screen messages. The constructor locates the script's
' ini file with getMainIniFile, opens it as a customIniFile and sets the shared width and height
' coefficients. The private text drawer later multiplies its 1680x1050 layout coordinates by those
' coefficients. The nested rocket, minigun and sound types keep their own state, and the caller
' drives them each frame through tick, shoot or loopTick. Many routines block by looping over
' Game.WaitInCurrentScript, so they must run on the script's own thread.
Imports GTA
Imports GTA.Native
Imports System.Math
Imports System.Reflection
Imports System.Text
Imports System.Threading
Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Security.Cryptography

''' <summary>
''' The coefficients, ini path, script name, alias list and text drawer are Shared, so they are
''' common to every instance. Constructing another instance recomputes the coefficients for all
''' users.
''' </summary>
Public Class SomeNativeCalls
    ' Compatibility code between diferent resolutions.
    Private Shared width_Coef As Double
    ''' <summary>
    ''' The active height divided by 1050. For example, 1080 gives about 1.0286. Vertical
    ''' coordinates laid out for 1050 are multiplied by this value. The width coefficient above it
    ''' works the same way against 1680, so 1920 gives about 1.1429.
    ''' </summary>
    Private Shared height_Coef As Double
    ' Lists of peds already scared, available to external scripts.
    Public scaredPedsList As New List(Of Ped)
    ''' <summary>
    ''' Set to the construction time, so a scarePeds call made within the first second after
    ''' construction returns without doing anything.
    ''' </summary>
    Public timeWaitScarePedsAgain As Date = Now
    ''' <summary>
    ''' Kept apart from scaredPedsList so that scarePedsAux tracks its own peds, with its own
    ''' one-second throttle in the next field.
    ''' </summary>
    Public scaredPedsAuxList As New List(Of Ped)
    Public timeWaitScarePedsAuxAgain As Date = Now

    'Some variables to store if the user wants to use different resolution than the game one.
    Public mainSettings As customIniFile = Nothing
    ''' <summary>
    ''' Only the exact stored string "1" turns this on. Any other value keeps the game's own
    ''' resolution.
    ''' </summary>
    Public bUseCustomRes As Boolean = False
    ''' <summary>
    ''' Filled from a string returned by the ini reader through implicit conversion, so a
    ''' non-numeric stored value throws inside the constructor.
    ''' </summary>
    Public custom_height As Short
    Public custom_width As Short

    ''' <summary>
    ''' Stays empty until Encrypt or Decrypt first loads it from the ini. enSalW is loaded at the
    ''' same moment, so both are filled together.
    ''' </summary>
    Public enPasW As String = ""
    Public enSalW As String = ""

    ''' <summary>
    ''' ANSI MCI entry point. NIBSoundPlayer sends it plain text commands that name a sound by its
    ''' alias when NAudio is not used.
    ''' </summary>
    Declare Function mciSendString Lib "winmm.dll" Alias "mciSendStringA" (ByVal lpstrCommand As String, ByVal lpstrReturnString As String, ByVal uReturnLength As Integer, ByVal hwndCallback As Integer) As Integer
    ''' <summary>
    ''' Holds the MCI aliases currently opened by any NIBSoundPlayer. It is used to refuse a
    ''' duplicate alias.
    ''' </summary>
    Private Shared NIBSoundAliasList As New List(Of String)

    Public Sub New()
        ' Coefficients start from the game resolution and are replaced below when a custom
        ' resolution is enabled.
        width_Coef = Game.Resolution.Width / 1680
        height_Coef = Game.Resolution.Height / 1050
        ' Must run before the customIniFile is built, because it sets sMainIniFile, the path
        ' passed to it.
        getMainIniFile()
        mainSettings = New customIniFile(sMainIniFile)

        bUseCustomRes = mainSettings.settingsGetString("bUseCustomResolution", "general", "0") = "1"
        ' The game resolution is passed as the default, so a missing key is written back with the
        ' current size.
        custom_height = mainSettings.settingsGetString("custom_height", "general", Game.Resolution.Height)
        custom_width = mainSettings.settingsGetString("custom_width", "general", Game.Resolution.Width)
        ' When the custom resolution is disabled, the stored values are discarded, so custom_width
        ' and custom_height always report the size actually used.
        If Not bUseCustomRes Then
            custom_width = Game.Resolution.Width
            custom_height = Game.Resolution.Height
        End If

        If bUseCustomRes Then
            ' Example: a custom size of 1280x720 gives width_Coef 1280/1680 ≈ 0.762 and
            ' height_Coef 720/1050 ≈ 0.686.
            width_Coef = custom_width / 1680
            height_Coef = custom_height / 1050
        End If
    End Sub
    'waiting with a continuous script. So it does not stops the game.
    Public Shared Sub waitEx(ByVal time As Short)
        ' Yields to the game in 5 ms steps until the requested milliseconds have passed, so other
        ' scripts and the game keep running during the wait. The parameter is a Short, so the
        ' longest wait is 32767 ms.
        Dim start_time As Date = Now
        While Now.Subtract(start_time).TotalMilliseconds < time
            Game.WaitInCurrentScript(5)
        End While
    End Sub
    ' Used to create a blip
    Public Function attachBlipToCoord(ByVal pos As Vector3) As Blip
        ' The native writes the new blip handle into this Pointer. The return statement converts
        ' it to a Blip implicitly.
        Dim bAux As New Pointer(GetType(Blip))
        Native.Function.Call("ADD_BLIP_FOR_COORD", pos.X, pos.Y, pos.Z, bAux)
        Return bAux
    End Function
    Public Shared Function StringToVector3(ByVal s As String, ByVal vDefault As Vector3) As Vector3
        ' Lowercasing makes "X:" and "x:" equal. The appended space ensures the last token, such
        ' as "z:3", has a terminating space for the IndexOf search.
        s = s.ToLower & " "
        ' Example: "X:1.5 Y:2 Z:3" becomes "x:1.5 y:2 z:3 ". Here iS is 0 and iE is 5, so
        ' Substring(2, 4) gives "1.5 ", which is numeric and trims to 1.5.
        Dim [iS] As Short = s.IndexOf("x:")
        Dim iE As Short = s.IndexOf(" ", [iS] + 1)
        Dim returned As Vector3 = vDefault
        ' When "x:" is absent, iS is -1 and the first test fails. A non-numeric value fails
        ' IsNumeric. In both cases that axis keeps the value from vDefault. The trimmed string is
        ' assigned to the Single component by implicit conversion.
        If [iS] > -1 AndAlso [iS] < iE AndAlso IsNumeric(s.Substring([iS] + 2, iE - [iS] - 1)) Then
            returned.X = s.Substring([iS] + 2, iE - [iS] - 1).Trim
        End If
        [iS] = s.IndexOf("y:")
        iE = s.IndexOf(" ", [iS] + 1)
        If [iS] > -1 AndAlso [iS] < iE AndAlso IsNumeric(s.Substring([iS] + 2, iE - [iS] - 1)) Then
            returned.Y = s.Substring([iS] + 2, iE - [iS] - 1).Trim
        End If
        [iS] = s.IndexOf("z:")
        iE = s.IndexOf(" ", [iS] + 1)
        If [iS] > -1 AndAlso [iS] < iE AndAlso IsNumeric(s.Substring([iS] + 2, iE - [iS] - 1)) Then
            returned.Z = s.Substring([iS] + 2, iE - [iS] - 1).Trim
        End If
        Return returned
    End Function
    Public Shared Sub debugMsg(ByVal sMsg As String)
        ' Shows the text on screen for 5000 ms and also echoes it to the console, so the message
        ' can still be read after it fades.
        Native.Function.Call("PRINT_STRING_WITH_LITERAL_STRING_NOW", "STRING", sMsg, 5000, 1)
        Game.Console.Print(sMsg)
    End Sub
    Public Shared Sub fadeScreenToBlack(Optional ByVal time As Short = 500)
        ' The fade itself takes 10 ms. The following waitEx blocks for the given time so the
        ' caller resumes with the screen already black.
        Game.FadeScreenOut(10, True)
        waitEx(time)
    End Sub
    Public Shared Sub fadeScreenBackToNormal(Optional ByVal time As Short = 500)
        ' Mirror of fadeScreenToBlack. It blocks for the given time after starting a 10 ms
        ' fade-in.
        Game.FadeScreenIn(10, True)
        waitEx(time)
    End Sub
    Public Shared Function convertVec3DegreeToRadian(ByVal vec As Vector3) As Vector3
        ' Each axis is converted independently. The vector is a structure passed ByVal, so the
        ' caller's copy is unchanged and the converted copy is returned.
        vec.X = Helper.DegreeToRadian(vec.X)
        vec.Y = Helper.DegreeToRadian(vec.Y)
        vec.Z = Helper.DegreeToRadian(vec.Z)
        Return vec
    End Function
    Public Shared Function convertVec3RadianToDegree(ByVal vec As Vector3) As Vector3
        vec.X = Helper.RadianToDegree(vec.X)
        vec.Y = Helper.RadianToDegree(vec.Y)
        vec.Z = Helper.RadianToDegree(vec.Z)
        Return vec
    End Function
    Public Shared Sub object_setRecordCollisions(ByVal o As [Object], ByVal bRecord As Boolean)
        ' Turns on or off the collision record that object_hasCollided reads. TRocket toggles it
        ' off and on to restart that record.
        Native.Function.Call("SET_OBJECT_RECORDS_COLLISIONS", o, bRecord)
    End Sub
    Public Shared Function object_hasCollided(ByVal o As [Object]) As Boolean
        ' Reports whether the object has collided with anything while recording is enabled.
        ' TRocket.tick polls it every frame.
        Return Native.Function.Call(Of Boolean)("has_object_collided_with_anything", o)
    End Function

    ''' <summary>
    ''' Cache for getRadarPos. It holds Vector3.Zero until the first successful lookup, and Z is
    ''' never set, so only X and Y carry data.
    ''' </summary>
    Private radarPosition As Vector3 = Vector3.Zero
    Public Function getRadarPos() As Vector3
        ' The natives are queried only while the cache is zero. After the first non-zero result,
        ' the position never changes, even if the radar moves.
        If radarPosition = Vector3.Zero Then
            Dim p_x As New GTA.Native.Pointer(GetType(Single)), p_y As New GTA.Native.Pointer(GetType(Single)), p_w As New GTA.Native.Pointer(GetType(Single)), p_h As New GTA.Native.Pointer(GetType(Single)), p_id As New GTA.Native.Pointer(GetType(Integer))
            Native.Function.Call("GET_RADAR_VIEWPORT_ID", p_id)
            ' The Pointer values are passed through strings because the natives fill them as boxed
            ' objects. The radar viewport id goes through Short.Parse before being passed as
            ' Integer.
            Dim idS As String = p_id.Value.ToString
            Native.Function.Call("GET_VIEWPORT_POS_AND_SIZE", CInt(Short.Parse(idS)), p_x, p_y, p_w, p_h)
            Dim x As Single = Single.Parse(p_x.Value.ToString), y As Single = Single.Parse(p_y.Value.ToString), w As Single = Single.Parse(p_w.Value.ToString), h As Single = Single.Parse(p_h.Value.ToString)
            ' The viewport values are screen fractions, and adding half the width and height moves
            ' from the corner to the radar's centre. Example: x 0.05 and w 0.2 give 0.15, which at
            ' 1920 wide becomes 288 pixels.
            x = x + (w * 0.5)
            y = y + (h * 0.5)

            radarPosition.X = x * GTA.Game.Resolution.Width
            radarPosition.Y = y * GTA.Game.Resolution.Height
        End If
        Return radarPosition
    End Function
    ' Loads a model in to memory. 
    ' returns false if the game doesn't load it into memory for any reason.
    Public Function requestModel(ByVal iModel As Integer, Optional ByVal timeOut As Short = 500) As Object
        ' Returns Boolean values boxed as Object: True as soon as the model is loaded, False once
        ' timeOut milliseconds pass first.
        Dim start_time As Date = Now
        While Native.Function.Call(Of Boolean)("HAS_MODEL_LOADED", iModel) = False
            ' The request is repeated every 10 ms loop until the model reports loaded.
            Native.Function.Call("REQUEST_MODEL", iModel)
            Game.WaitInCurrentScript(10)
            If Now.Subtract(start_time).TotalMilliseconds > timeOut Then
                Return False
            End If
        End While
        Return True
    End Function
    Public Function getPedSeat(ByVal p As Ped) As VehicleSeat
        ' Seats are tested in the order Driver, LeftRear, RightFront, RightRear. A ped inside a
        ' vehicle but on none of these seats is reported as Driver. A ped on foot gets
        ' VehicleSeat.None.
        If p.CurrentVehicle IsNot Nothing Then
            If p.CurrentVehicle.GetPedOnSeat(VehicleSeat.Driver) Is p Then Return VehicleSeat.Driver
            If p.CurrentVehicle.GetPedOnSeat(VehicleSeat.LeftRear) Is p Then Return VehicleSeat.LeftRear
            If p.CurrentVehicle.GetPedOnSeat(VehicleSeat.RightFront) Is p Then Return VehicleSeat.RightFront
            If p.CurrentVehicle.GetPedOnSeat(VehicleSeat.RightRear) Is p Then Return VehicleSeat.RightRear
            Return VehicleSeat.Driver
        Else
            Return VehicleSeat.None
        End If
    End Function
    ' Returns a color index for the cars from its name.
    Public Function strToCarColor(ByVal sString As String, ByVal cDefault As ColorIndex) As ColorIndex
        ' The comparison is exact and case-sensitive against the enum member names. "Black"
        ' returns ColorIndex.Black, but "black" or an unknown name falls through to cDefault.
        If sString = ColorIndex.AgateGreen.ToString Then Return ColorIndex.AgateGreen
        If sString = ColorIndex.AlabasterSolid.ToString Then Return ColorIndex.AlabasterSolid
        If sString = ColorIndex.AntelopeBeige.ToString Then Return ColorIndex.AntelopeBeige
        If sString = ColorIndex.AnthraciteGrayPoly.ToString Then Return ColorIndex.AnthraciteGrayPoly
        If sString = ColorIndex.ArcticPearl.ToString Then Return ColorIndex.ArcticPearl
        If sString = ColorIndex.ArcticWhite.ToString Then Return ColorIndex.ArcticWhite
        If sString = ColorIndex.AscotGray.ToString Then Return ColorIndex.AscotGray
        If sString = ColorIndex.BisqueFrostPoly.ToString Then Return ColorIndex.BisqueFrostPoly
        If sString = ColorIndex.BistonBrownPoly.ToString Then Return ColorIndex.BistonBrownPoly
        If sString = ColorIndex.Black.ToString Then Return ColorIndex.Black
        If sString = ColorIndex.BlackPoly.ToString Then Return ColorIndex.BlackPoly
        If sString = ColorIndex.BlazeRed.ToString Then Return ColorIndex.BlazeRed
        If sString = ColorIndex.Blue.ToString Then Return ColorIndex.Blue
        If sString = ColorIndex.BrightBluePoly.ToString Then Return ColorIndex.BrightBluePoly
        If sString = ColorIndex.BrightBluePoly2.ToString Then Return ColorIndex.BrightBluePoly2
        If sString = ColorIndex.BrightBluePoly3.ToString Then Return ColorIndex.BrightBluePoly3
        If sString = ColorIndex.BrightRed.ToString Then Return ColorIndex.BrightRed
        If sString = ColorIndex.BrightRed2.ToString Then Return ColorIndex.BrightRed2
        If sString = ColorIndex.BrilliantRedPoly.ToString Then Return ColorIndex.BrilliantRedPoly
        If sString = ColorIndex.BrilliantRedPoly2.ToString Then Return ColorIndex.BrilliantRedPoly2
        If sString = ColorIndex.CabernetRedPoly.ToString Then Return ColorIndex.CabernetRedPoly
        If sString = ColorIndex.CherryRed.ToString Then Return ColorIndex.CherryRed
        If sString = ColorIndex.ClassicRed.ToString Then Return ColorIndex.ClassicRed
        If sString = ColorIndex.ClearCrystalBlueFrostPoly.ToString Then Return ColorIndex.ClearCrystalBlueFrostPoly
        If sString = ColorIndex.ConcordBluePoly.ToString Then Return ColorIndex.ConcordBluePoly
        If sString = ColorIndex.CopperBeige.ToString Then Return ColorIndex.CopperBeige
        If sString = ColorIndex.CrystalBluePoly.ToString Then Return ColorIndex.CrystalBluePoly
        If sString = ColorIndex.CurrantBluePoly.ToString Then Return ColorIndex.CurrantBluePoly
        If sString = ColorIndex.CurrantRedPoly.ToString Then Return ColorIndex.CurrantRedPoly
        If sString = ColorIndex.CurrantRedSolid.ToString Then Return ColorIndex.CurrantRedSolid
        If sString = ColorIndex.DarkBeechwoodPoly.ToString Then Return ColorIndex.DarkBeechwoodPoly
        If sString = ColorIndex.DarkGreenPoly.ToString Then Return ColorIndex.DarkGreenPoly
        If sString = ColorIndex.DarkSablePoly.ToString Then Return ColorIndex.DarkSablePoly
        If sString = ColorIndex.DarkSapphireBluePoly.ToString Then Return ColorIndex.DarkSapphireBluePoly
        If sString = ColorIndex.DarkTitaniumPoly.ToString Then Return ColorIndex.DarkTitaniumPoly
        If sString = ColorIndex.DeepJewelGreen.ToString Then Return ColorIndex.DeepJewelGreen
        If sString = ColorIndex.DesertRed.ToString Then Return ColorIndex.DesertRed
        If sString = ColorIndex.DesertRed2.ToString Then Return ColorIndex.DesertRed2
        If sString = ColorIndex.DesertTaupePoly.ToString Then Return ColorIndex.DesertTaupePoly
        If sString = ColorIndex.DiamondBluePoly.ToString Then Return ColorIndex.DiamondBluePoly
        If sString = ColorIndex.ElectricCurrantRedPoly.ToString Then Return ColorIndex.ElectricCurrantRedPoly
        If sString = ColorIndex.Flax.ToString Then Return ColorIndex.Flax
        If sString = ColorIndex.FormulaRed.ToString Then Return ColorIndex.FormulaRed
        If sString = ColorIndex.FrostWhite.ToString Then Return ColorIndex.FrostWhite
        If sString = ColorIndex.GarnetRedPoly.ToString Then Return ColorIndex.GarnetRedPoly
        If sString = ColorIndex.GracefulRedMica.ToString Then Return ColorIndex.GracefulRedMica
        If sString = ColorIndex.GrayPoly.ToString Then Return ColorIndex.GrayPoly
        If sString = ColorIndex.Green.ToString Then Return ColorIndex.Green
        If sString = ColorIndex.Green2.ToString Then Return ColorIndex.Green2
        If sString = ColorIndex.GunMetalPoly.ToString Then Return ColorIndex.GunMetalPoly
        If sString = ColorIndex.HarborBluePoly.ToString Then Return ColorIndex.HarborBluePoly
        If sString = ColorIndex.HoneyBeigePoly.ToString Then Return ColorIndex.HoneyBeigePoly
        If sString = ColorIndex.Hoods.ToString Then Return ColorIndex.Hoods
        If sString = ColorIndex.JasperGreenPoly.ToString Then Return ColorIndex.JasperGreenPoly
        If sString = ColorIndex.LammyOrange.ToString Then Return ColorIndex.LammyOrange
        If sString = ColorIndex.LammyYellow.ToString Then Return ColorIndex.LammyYellow
        If sString = ColorIndex.LightBeechwoodPoly.ToString Then Return ColorIndex.LightBeechwoodPoly
        If sString = ColorIndex.LightBlueGrey.ToString Then Return ColorIndex.LightBlueGrey
        If sString = ColorIndex.LightChampagnePoly.ToString Then Return ColorIndex.LightChampagnePoly
        If sString = ColorIndex.LightCrystalBluePoly.ToString Then Return ColorIndex.LightCrystalBluePoly
        If sString = ColorIndex.LightDriftwoodPoly.ToString Then Return ColorIndex.LightDriftwoodPoly
        If sString = ColorIndex.LightIvory.ToString Then Return ColorIndex.LightIvory
        If sString = ColorIndex.LightSapphireBluePoly.ToString Then Return ColorIndex.LightSapphireBluePoly
        If sString = ColorIndex.LightSapphireBluePoly2.ToString Then Return ColorIndex.LightSapphireBluePoly2
        If sString = ColorIndex.LightTitaniumPoly.ToString Then Return ColorIndex.LightTitaniumPoly
        If sString = ColorIndex.MalachitePoly.ToString Then Return ColorIndex.MalachitePoly
        If sString = ColorIndex.MarinerBlue.ToString Then Return ColorIndex.MarinerBlue
        If sString = ColorIndex.MediumBeechwoodPoly.ToString Then Return ColorIndex.MediumBeechwoodPoly
        If sString = ColorIndex.MediumCabernetSolid.ToString Then Return ColorIndex.MediumCabernetSolid
        If sString = ColorIndex.MediumFlax.ToString Then Return ColorIndex.MediumFlax
        If sString = ColorIndex.MediumGarnetRedPoly.ToString Then Return ColorIndex.MediumGarnetRedPoly
        If sString = ColorIndex.MediumGrayPoly.ToString Then Return ColorIndex.MediumGrayPoly
        If sString = ColorIndex.MediumGrayPoly2.ToString Then Return ColorIndex.MediumGrayPoly2
        If sString = ColorIndex.MediumMauiBluePoly.ToString Then Return ColorIndex.MediumMauiBluePoly
        If sString = ColorIndex.MediumRedSolid.ToString Then Return ColorIndex.MediumRedSolid
        If sString = ColorIndex.MediumSandalwoodPoly.ToString Then Return ColorIndex.MediumSandalwoodPoly
        If sString = ColorIndex.MediumSapphireBlueFiremist.ToString Then Return ColorIndex.MediumSapphireBlueFiremist
        If sString = ColorIndex.MediumSapphireBluePoly.ToString Then Return ColorIndex.MediumSapphireBluePoly
        If sString = ColorIndex.MellowBurgundy.ToString Then Return ColorIndex.MellowBurgundy
        If sString = ColorIndex.MidnightBlue.ToString Then Return ColorIndex.MidnightBlue
        If sString = ColorIndex.NassauBluePoly.ToString Then Return ColorIndex.NassauBluePoly
        If sString = ColorIndex.NauticalBluePoly.ToString Then Return ColorIndex.NauticalBluePoly
        If sString = ColorIndex.OxfordWhiteSolid.ToString Then Return ColorIndex.OxfordWhiteSolid
        If sString = ColorIndex.PastelAlabaster.ToString Then Return ColorIndex.PastelAlabaster
        If sString = ColorIndex.PastelAlabasterSolid.ToString Then Return ColorIndex.PastelAlabasterSolid
        If sString = ColorIndex.PetrolBlueGreenPoly.ToString Then Return ColorIndex.PetrolBlueGreenPoly
        If sString = ColorIndex.PewterGrayPoly.ToString Then Return ColorIndex.PewterGrayPoly
        If sString = ColorIndex.PoliceCarBlue.ToString Then Return ColorIndex.PoliceCarBlue
        If sString = ColorIndex.PoliceWhite.ToString Then Return ColorIndex.PoliceWhite
        If sString = ColorIndex.PorcelainSilverPoly.ToString Then Return ColorIndex.PorcelainSilverPoly
        If sString = ColorIndex.PuebloBeige.ToString Then Return ColorIndex.PuebloBeige
        If sString = ColorIndex.RaceYellowSolid.ToString Then Return ColorIndex.RaceYellowSolid
        If sString = ColorIndex.RioRed.ToString Then Return ColorIndex.RioRed
        If sString = ColorIndex.SandalwoodFrostPoly.ToString Then Return ColorIndex.SandalwoodFrostPoly
        If sString = ColorIndex.SaxonyBluePoly.ToString Then Return ColorIndex.SaxonyBluePoly
        If sString = ColorIndex.SeafoamPoly.ToString Then Return ColorIndex.SeafoamPoly
        If sString = ColorIndex.SeafoamPoly2.ToString Then Return ColorIndex.SeafoamPoly2
        If sString = ColorIndex.SecuricorDarkGreen.ToString Then Return ColorIndex.SecuricorDarkGreen
        If sString = ColorIndex.SecuricorDarkGreen2.ToString Then Return ColorIndex.SecuricorDarkGreen2
        If sString = ColorIndex.SecuricorLightGray.ToString Then Return ColorIndex.SecuricorLightGray
        If sString = ColorIndex.ShadowSilverPoly.ToString Then Return ColorIndex.ShadowSilverPoly
        If sString = ColorIndex.SilverPoly.ToString Then Return ColorIndex.SilverPoly
        If sString = ColorIndex.SilverStonePoly.ToString Then Return ColorIndex.SilverStonePoly
        If sString = ColorIndex.SilverStonePoly2.ToString Then Return ColorIndex.SilverStonePoly2
        If sString = ColorIndex.SlateGray.ToString Then Return ColorIndex.SlateGray
        If sString = ColorIndex.SmokeSilverPoly.ToString Then Return ColorIndex.SmokeSilverPoly
        If sString = ColorIndex.SpinnakerBlueSolid.ToString Then Return ColorIndex.SpinnakerBlueSolid
        If sString = ColorIndex.SteelBluePoly.ToString Then Return ColorIndex.SteelBluePoly
        If sString = ColorIndex.SteelGrayPoly.ToString Then Return ColorIndex.SteelGrayPoly
        If sString = ColorIndex.SteelGrayPoly2.ToString Then Return ColorIndex.SteelGrayPoly2
        If sString = ColorIndex.StrikingBlue.ToString Then Return ColorIndex.StrikingBlue
        If sString = ColorIndex.SurfBlue.ToString Then Return ColorIndex.SurfBlue
        If sString = ColorIndex.TaxiYellow.ToString Then Return ColorIndex.TaxiYellow
        If sString = ColorIndex.TaxiYellow2.ToString Then Return ColorIndex.TaxiYellow2
        If sString = ColorIndex.TempleCurtainPurple.ToString Then Return ColorIndex.TempleCurtainPurple
        If sString = ColorIndex.TitaniumFrostPoly.ToString Then Return ColorIndex.TitaniumFrostPoly
        If sString = ColorIndex.TorchRed.ToString Then Return ColorIndex.TorchRed
        If sString = ColorIndex.TorinoRedPearl.ToString Then Return ColorIndex.TorinoRedPearl
        If sString = ColorIndex.TurismoRed.ToString Then Return ColorIndex.TurismoRed
        If sString = ColorIndex.TwilightBluePoly.ToString Then Return ColorIndex.TwilightBluePoly
        If sString = ColorIndex.TwilightBluePoly2.ToString Then Return ColorIndex.TwilightBluePoly2
        If sString = ColorIndex.UltraBluePoly.ToString Then Return ColorIndex.UltraBluePoly
        If sString = ColorIndex.VermilionSolid.ToString Then Return ColorIndex.VermilionSolid
        If sString = ColorIndex.VeryRed.ToString Then Return ColorIndex.VeryRed
        If sString = ColorIndex.VeryWhite.ToString Then Return ColorIndex.VeryWhite

        Return cDefault
    End Function
    Public Shared Function stringToInt32(ByVal s As String, ByVal iDefault As Integer) As Integer
        ' Falls back to iDefault whenever TryParse fails. Example: "12" returns 12, while "12abc"
        ' or an empty string returns iDefault.
        Dim returned As Integer = 0
        If Int32.TryParse(s, returned) Then Return returned
        Return iDefault
    End Function
    Public Shared Function stringToDouble(ByVal s As String, ByVal dDefault As Double) As Double
        ' Same pattern as stringToInt32, using the current culture's Double parsing rules.
        Dim returned As Double = 0
        If Double.TryParse(s, returned) Then Return returned
        Return dDefault
    End Function
    ' Returns the game camera.
    Private gameCam As Camera = Nothing
    ''' <summary>
    ''' The game camera is fetched through the native once and cached in gameCam. If that yields
    ''' Nothing, Game.CurrentCamera is returned, and the native is asked again on the next call.
    ''' </summary>
    Public Function game_camera() As Camera
        If gameCam Is Nothing Then
            Dim c As New Pointer(GetType(Camera))
            Native.Function.Call("GET_GAME_CAM", c)
            ' Implicit conversion from the filled Pointer to a Camera.
            gameCam = c
        End If
        If gameCam IsNot Nothing Then Return gameCam
        Return Game.CurrentCamera
    End Function

    ' Returns an ID for your sound
    Public Shared Function getSoundID()
        ' Allocates a sound id for the play functions below. The same id is later passed to
        ' stopSound. TRocket treats values of 0 or less as no id.
        Return Native.Function.Call(Of Integer)("get_sound_id")
    End Function
    ' Plays a 2D sound:
    Public Shared Sub playSound(ByVal SoundName As String, Optional ID As Integer = -1)
        ' With the default ID of -1, no id is attached, so the sound cannot be stopped through
        ' stopSound later.
        Native.Function.Call("PLAY_SOUND", ID, SoundName)
    End Sub
    ' Plays a 3D sound in a given pos:
    Public Shared Sub playSoundFromPos(ByVal SoundName As String, ByVal pos As Vector3, Optional ID As Integer = -1)
        Native.Function.Call("PLAY_SOUND_FROM_POSITION", ID, SoundName, pos.X, pos.Y, pos.Z)
    End Sub
    ' Plays a 3D sound from an object:
    Public Shared Sub playSoundFromObject(ByVal SoundName As String, ByVal obj As [Object], Optional ID As Integer = -1)
        Native.Function.Call("PLAY_SOUND_FROM_OBJECT", ID, SoundName, obj)
    End Sub
    ' Plays a 3D sound from a Ped:
    Public Shared Sub playSoundFromPed(ByVal SoundName As String, ByVal ped As Ped, Optional ID As Integer = -1)
        Native.Function.Call("PLAY_SOUND_FROM_PED", ID, SoundName, ped)
    End Sub
    ' Plays a 3D sound from a vehicle:
    Public Shared Sub playSoundFromVehicle(ByVal SoundName As String, ByVal veh As Vehicle, Optional ID As Integer = -1)
        Native.Function.Call("PLAY_SOUND_FROM_VEHICLE", ID, SoundName, veh)
    End Sub
    Public Shared Sub stopSound(ByVal ID As Integer)
        ' Stops a sound started with an id from getSoundID.
        Native.Function.Call("STOP_SOUND", ID)
    End Sub
    Public Shared Sub stopPTFX(ByVal ID As Integer)
        ' Takes an id returned by one of the startPTFX functions.
        Native.Function.Call("stop_ptfx", ID)
    End Sub
    Public Shared Function startPTFX(ByVal ptfx As String, ByVal pos As Vector3, ByVal rot As Vector3, Optional ByVal size As Double = 1.0F)
        ' The start functions return an effect id for updatePTFX and stopPTFX. The trigger
        ' functions further down play a one-shot effect and return nothing. The declaration has no
        ' return type, so the Integer reaches callers boxed as Object.
        Return Native.Function.Call(Of Integer)("START_PTFX", ptfx, pos.X, pos.Y, pos.Z, rot.X, rot.Y, rot.Z, size)
    End Function
    Public Shared Function startPTFXOnPed(ByVal ptfx As String, ByVal ped As Ped, ByVal offset As Vector3, ByVal rot As Vector3, Optional ByVal size As Double = 1.0F)
        Return Native.Function.Call(Of Integer)("START_PTFX_ON_PED", ptfx, ped, offset.X, offset.Y, offset.Z, rot.X, rot.Y, rot.Z, size)
    End Function
    Public Shared Function startPTFXOnPedBone(ByVal ptfx As String, ByVal ped As Ped, ByVal bone As Bone, ByVal offset As Vector3, ByVal rot As Vector3, Optional ByVal size As Double = 1.0F)
        ' For bone effects, the bone argument sits after the rotation and before size in the
        ' native's argument order.
        Return Native.Function.Call(Of Integer)("START_PTFX_ON_PED_BONE", ptfx, ped, offset.X, offset.Y, offset.Z, rot.X, rot.Y, rot.Z, bone, size)
    End Function
    Public Shared Function startPTFXOnObject(ByVal ptfx As String, ByVal obj As [Object], ByVal offset As Vector3, ByVal rot As Vector3, Optional ByVal size As Double = 1.0F)
        Return Native.Function.Call(Of Integer)("START_PTFX_ON_OBJ", ptfx, obj, offset.X, offset.Y, offset.Z, rot.X, rot.Y, rot.Z, size)
    End Function
    Public Shared Function startPTFXOnVehicle(ByVal ptfx As String, ByVal veh As Vehicle, ByVal offset As Vector3, ByVal rot As Vector3, Optional ByVal size As Double = 1.0F)
        Return Native.Function.Call(Of Integer)("START_PTFX_ON_VEH", ptfx, veh, offset.X, offset.Y, offset.Z, rot.X, rot.Y, rot.Z, size)
    End Function
    Public Shared Sub triggerPTFX(ByVal ptfx As String, ByVal pos As Vector3, ByVal rot As Vector3, Optional ByVal size As Double = 1.0F)
        ' One-shot effect at a world position. No id is returned, so it cannot be stopped or
        ' moved.
        Native.Function.Call("TRIGGER_PTFX", ptfx, pos.X, pos.Y, pos.Z, rot.X, rot.Y, rot.Z, size)
    End Sub
    Public Shared Sub triggerPTFXOnPed(ByVal ptfx As String, ByVal ped As Ped, ByVal offset As Vector3, ByVal rot As Vector3, Optional ByVal size As Double = 1.0F)
        Native.Function.Call("TRIGGER_PTFX_ON_PED", ptfx, ped, offset.X, offset.Y, offset.Z, rot.X, rot.Y, rot.Z, size)
    End Sub
    Public Shared Sub triggerPTFXOnPedBone(ByVal ptfx As String, ByVal ped As Ped, ByVal bone As Bone, ByVal offset As Vector3, ByVal rot As Vector3, Optional ByVal size As Double = 1.0F)
        Native.Function.Call("TRIGGER_PTFX_ON_PED_BONE", ptfx, ped, offset.X, offset.Y, offset.Z, rot.X, rot.Y, rot.Z, bone, size)
    End Sub
    Public Shared Sub triggerPTFXOnObject(ByVal ptfx As String, ByVal obj As [Object], ByVal offset As Vector3, ByVal rot As Vector3, Optional ByVal size As Double = 1.0F)
        Native.Function.Call("TRIGGER_PTFX_ON_OBJ", ptfx, obj, offset.X, offset.Y, offset.Z, rot.X, rot.Y, rot.Z, size)
    End Sub
    Public Shared Sub triggerPTFXOnVehicle(ByVal ptfx As String, ByVal veh As Vehicle, ByVal offset As Vector3, ByVal rot As Vector3, Optional ByVal size As Double = 1.0F)
        Native.Function.Call("TRIGGER_PTFX_ON_VEH", ptfx, veh, offset.X, offset.Y, offset.Z, rot.X, rot.Y, rot.Z, size)
    End Sub
    Public Shared Sub updatePTFX(ByVal ID As Integer, ByVal newPos As Vector3, ByVal newRot As Vector3)
        ' Moves a running effect from startPTFX by id. For the attached variants, the new values
        ' are offsets relative to the entity.
        Native.Function.Call("UPDATE_PTFX_OFFSETS", ID, newPos.X, newPos.Y, newPos.Z, newRot.X, newRot.Y, newRot.Z)
    End Sub
    Public Sub setAnimPercent(ByVal p As Ped, ByVal animSetName As String, ByVal animName As String, ByVal percent As Double)
        ' Jumps the named animation to a point given by percent, passed through to the native
        ' unchanged.
        Native.Function.Call("SET_CHAR_ANIM_CURRENT_TIME", p, animSetName, animName, percent)
    End Sub
    Public Sub setAnimSpeed(ByVal p As Ped, ByVal animSetName As String, ByVal animName As String, ByVal speed As Double)
        Native.Function.Call("SET_CHAR_ANIM_SPEED", p, animSetName, animName, speed)
    End Sub
    Public Sub setAllAnimsSpeed(ByVal p As Ped, ByVal speed As Double)
        ' Changes playback speed for every animation on the ped rather than one named animation.
        Native.Function.Call("SET_CHAR_ALL_ANIMS_SPEED", p, speed)
    End Sub
    Public Function securePlayAnim(ByVal p As Ped, ByVal animset As AnimationSet, ByVal animName As String, ByVal speed As Double, Optional ByVal animFlag As AnimationFlags = AnimationFlags.None) As Boolean
        ' The start is requested once. The loop below then waits up to 100 ms in 10 ms steps for
        ' the animation to report playing.
        p.Animation.Play(animset, animName, speed, animFlag)
        Dim timeout As Double = 100
        Dim t As Double = 10
        While timeout > 0 AndAlso Not p.Animation.isPlaying(animset, animName)
            timeout -= t
            Game.WaitInCurrentScript(t)
        End While
        ' True only when the animation began before the 100 ms budget ran out. If it is detected
        ' on the last step, timeout has already reached 0, so the result is False.
        Return (timeout > 0)
    End Function
    Public Function loadAnimSet(ByVal sAnimSet As String, Optional ByVal iTimeout As Short = 1000) As Boolean
        ' The wait is counted in 10 ms steps rather than wall time, so slow frames stretch the
        ' real timeout. The result is True when the set loaded before iPassedTime reached
        ' iTimeout.
        Dim iPassedTime As Short = 0
        Native.Function.Call("request_anims", sAnimSet)
        While iPassedTime < iTimeout AndAlso Native.Function.Call(Of Boolean)("HAVE_ANIMS_LOADED", sAnimSet) = False
            iPassedTime += 10
            Game.WaitInCurrentScript(10)
        End While
        Return iPassedTime < iTimeout
    End Function
    ' I think this function only works on the player position.
    Public Sub drawCorona(ByVal pos As Vector3, ByVal diameter As Double, ByVal red As Short, ByVal green As Short, ByVal blue As Short)
        ' The two zeros are fixed arguments passed before the colour components.
        Native.Function.Call("draw_corona", pos.X, pos.Y, pos.Z, diameter, 0, 0, red, green, blue)
    End Sub
    ' Draws a checkpoint (like a weird semisphere of light).
    Public Shared Sub drawCheckpoint(ByVal pos As Vector3, ByVal diameter As Double, ByVal red As Short, ByVal green As Short, ByVal blue As Short, ByVal alpha As Short)
        ' Alpha is passed separately, so the same colour can be faded.
        Native.Function.Call("DRAW_CHECKPOINT_WITH_ALPHA", pos.X, pos.Y, pos.Z, diameter, red, green, blue, alpha)
    End Sub
    ' Changes the collision state of a car.
    Public Sub setCarCollision(ByVal car As Vehicle, ByVal bCollision As Boolean)
        ' Passes the flag straight to the native, so the same call turns the car's collision off
        ' or back on.
        Native.Function.Call("set_car_collision", car, bCollision)
    End Sub
    ' Changes the collision state of a ped.
    Public Sub setPedCollision(ByVal ped As Ped, ByVal bCollision As Boolean)
        Native.Function.Call("SET_CHAR_COLLISION", ped, bCollision)
    End Sub
    ' Draws a target compass around a Ped or a Vehicle.
    Private targetObjectAux As [Object] = Nothing
    ''' <summary>
    ''' The first call creates a dart object at a random point within 25 units of the origin. Later
    ''' calls freeze it, hide it and remove its collision. It is never drawn itself, and
    ''' drawTargetHUD uses only its orientation to compute offsets.
    ''' </summary>
    Public Function createObjects() As Boolean
        If targetObjectAux Is Nothing Then
            targetObjectAux = World.CreateObject("cj_dart_1", Vector3.Zero.Around(25))
        Else
            targetObjectAux.FreezePosition = True
            targetObjectAux.Visible = False
            targetObjectAux.Collision = False
        End If
        Return targetObjectAux IsNot Nothing
    End Function
    ''' <summary>
    ''' Spin angle for the HUD. It grows by 10 degrees per drawTargetHUD call and wraps to 0 after
    ''' passing 360.
    ''' </summary>
    Private targetHUDRotation As Double = 0
    Public Sub drawTargetHUD(ByVal pTarget As Ped, ByVal vTarget As Vehicle, ByVal red As Short, ByVal green As Short, ByVal blue As Short)
        Try
            If targetObjectAux IsNot Nothing Then
                Dim coefScale As Double = 1

                ' The helper object takes the camera's rotation with its Y component replaced by
                ' the spin angle. As a result, its relative offsets face the camera and rotate a
                ' little each frame.
                Dim newRot As Vector3 = Game.CurrentCamera.Rotation
                newRot.Y = targetHUDRotation
                targetObjectAux.Rotation = newRot
                targetHUDRotation += 10
                If targetHUDRotation > 360 Then
                    targetHUDRotation = 0
                End If
                Dim cDistance As Double, offPosAux, cPos As Vector3
                Dim posToUse As Vector3, scaleX, scaleY As Double
                If pTarget IsNot Nothing Then
                    cPos = pTarget.Position
                    ' The on-screen marker size grows with distance from the player: one hundredth
                    ' of the distance in metres. A target 50 m away gives 0.5 for checkpoints and
                    ' 50 for coronas.
                    cDistance = cPos.DistanceTo(Game.LocalPlayer.Character.Position) * 0.01
                    posToUse = pTarget.GetBonePosition(Bone.Head)
                    scaleX = 0.25
                    scaleY = 0.25
                    ' GetOffsetPosition returns a world point, and subtracting the object's own
                    ' position leaves only the rotated offset. The helper's location therefore
                    ' does not matter, only its orientation.
                    offPosAux = posToUse + targetObjectAux.Position - targetObjectAux.GetOffsetPosition(Vector3.RelativeRight * scaleX)
                ElseIf vTarget IsNot Nothing Then
                    ' Vehicles get markers spread twice as far, plus an extra centre corona and
                    ' checkpoint at 80% of the outer marker size.
                    coefScale = 2
                    cPos = vTarget.Position
                    cDistance = cPos.DistanceTo(Game.LocalPlayer.Character.Position) * 0.01
                    posToUse = vTarget.Position()
                    scaleX = 1
                    scaleY = 1
                    offPosAux = posToUse + targetObjectAux.Position - targetObjectAux.GetOffsetPosition(Vector3.RelativeRight * scaleX * coefScale)
                    Native.Function.Call("draw_corona", posToUse.X, posToUse.Y, posToUse.Z, cDistance * 100 * 0.8, 0, 0, red, green, blue)
                    Native.Function.Call("DRAW_CHECKPOINT", posToUse.X, posToUse.Y, posToUse.Z, cDistance * 0.8, red, green, blue)
                Else : Return
                End If
                ' The four corner markers are drawn right, left, bottom and top in turn, each
                ' mirrored through the target by subtracting the rotated offset. The whole set
                ' spins with targetHUDRotation.
                Native.Function.Call("draw_corona", offPosAux.X, offPosAux.Y, offPosAux.Z, cDistance * 100, 0, 0, red, green, blue)
                Native.Function.Call("DRAW_CHECKPOINT", offPosAux.X, offPosAux.Y, offPosAux.Z, cDistance, red, green, blue)
                offPosAux = posToUse + targetObjectAux.Position - targetObjectAux.GetOffsetPosition(Vector3.RelativeLeft * scaleX * coefScale)
                Native.Function.Call("draw_corona", offPosAux.X, offPosAux.Y, offPosAux.Z, cDistance * 100, 0, 0, red, green, blue)
                Native.Function.Call("DRAW_CHECKPOINT", offPosAux.X, offPosAux.Y, offPosAux.Z, cDistance, red, green, blue)
                offPosAux = posToUse + targetObjectAux.Position - targetObjectAux.GetOffsetPosition(Vector3.RelativeBottom * scaleY * coefScale)
                Native.Function.Call("draw_corona", offPosAux.X, offPosAux.Y, offPosAux.Z, cDistance * 100, 0, 0, red, green, blue)
                Native.Function.Call("DRAW_CHECKPOINT", offPosAux.X, offPosAux.Y, offPosAux.Z, cDistance, red, green, blue)
                offPosAux = posToUse + targetObjectAux.Position - targetObjectAux.GetOffsetPosition(Vector3.RelativeTop * scaleY * coefScale)
                Native.Function.Call("draw_corona", offPosAux.X, offPosAux.Y, offPosAux.Z, cDistance * 100, 0, 0, red, green, blue)
                Native.Function.Call("DRAW_CHECKPOINT", offPosAux.X, offPosAux.Y, offPosAux.Z, cDistance, red, green, blue)
            Else
                ' If the helper object is missing, this frame draws nothing and the object is
                ' created for the next call. Any exception raised while drawing is swallowed.
                createObjects()
            End If
        Catch : End Try
    End Sub

    Public Function getWantedLevel() As Integer
        ' The level is found by testing from the highest value down. For example, with 3 stars the
        ' tests for more than 5, 4 and 3 fail, the test for more than 2 passes, and 3 is returned.
        If Native.Function.Call(Of Boolean)("IS_WANTED_LEVEL_GREATER", Game.LocalPlayer, 5) Then Return 6
        If Native.Function.Call(Of Boolean)("IS_WANTED_LEVEL_GREATER", Game.LocalPlayer, 4) Then Return 5
        If Native.Function.Call(Of Boolean)("IS_WANTED_LEVEL_GREATER", Game.LocalPlayer, 3) Then Return 4
        If Native.Function.Call(Of Boolean)("IS_WANTED_LEVEL_GREATER", Game.LocalPlayer, 2) Then Return 3
        If Native.Function.Call(Of Boolean)("IS_WANTED_LEVEL_GREATER", Game.LocalPlayer, 1) Then Return 2
        If Native.Function.Call(Of Boolean)("IS_WANTED_LEVEL_GREATER", Game.LocalPlayer, 0) Then Return 1
        Return 0
    End Function
    ' Parses a 3D coord to screen coords:
    Public Function CoordToScreen(ByVal posOn3D As Vector3) As Vector2
        Try
            ' A projection failure returns (0,0) instead of throwing, so callers cannot tell it
            ' apart from a point at the top-left corner.
            Dim viewportID As Integer = 0

            Dim sx As Pointer = New Pointer(GetType(Single))
            Dim sy As Pointer = New Pointer(GetType(Single))
            Dim viewportIDPointer As GTA.Native.Pointer = New GTA.Native.Pointer(GetType(Integer))

            ' Get the game viewport ID:
            Native.Function.Call("GET_GAME_VIEWPORT_ID", viewportIDPointer)
            ' The filled Pointer is converted to Integer. The screen coordinates below are
            ' converted to Single the same way.
            viewportID = CType(viewportIDPointer, Integer)

            Native.Function.Call("GET_VIEWPORT_POSITION_OF_COORD", posOn3D.X, posOn3D.Y, posOn3D.Z, viewportID, sx, sy)

            Return New Vector2(CType(sx, Single), CType(sy, Single))

        Catch
        End Try
        Return New Vector2(0, 0)
    End Function
    Public Function isCoordVisible(ByVal WorldCoord As Vector3, Optional ByVal AreaSize As Double = 1.0F) As Boolean
        Try
            ' If the camera's sphere test fails, a second geometric test is tried before returning
            ' False.
            Dim isVisible As Boolean = Native.Function.Call(Of Boolean)("CAM_IS_SPHERE_VISIBLE", Game.CurrentCamera, WorldCoord.X, WorldCoord.Y, WorldCoord.Z, AreaSize)
            If isVisible = False Then
                ' Fallback test: a point at the same distance along the camera's view direction.
                ' The coordinate counts as visible when it lies closer to that point than the
                ' distance itself. For two equal sides d, this holds when the angle from the view
                ' direction is under 60 degrees.
                Dim distance As Double = Game.CurrentCamera.Position.DistanceTo(WorldCoord)
                Dim testPos As Vector3 = Game.CurrentCamera.Position + Game.CurrentCamera.Direction * distance
                Return (testPos.DistanceTo(WorldCoord) < distance)
            End If
            Return isVisible
        Catch
        End Try
        Return False
    End Function
    ' Changes the wanted level, raising the maximum wanted level if needed.
    Public Sub changeWantedLevel(ByVal stars As Short, Optional ByVal bNoDrop As Boolean = True)
        ' The maximum is raised first so the requested stars are not capped. Any failure reading
        ' the maximum is ignored, and the change below still goes ahead.
        Try
            Dim max As New Pointer(GetType(Integer))
            Native.Function.Call("GET_MAX_WANTED_LEVEL", max)
            If max.Value < stars Then Native.Function.Call("SET_MAX_WANTED_LEVEL", stars)
        Catch
        End Try

        ' With the default bNoDrop, the NO_DROP variant of the native is used. Either way, the
        ' change is applied immediately by the final call.
        If bNoDrop Then
            Native.Function.Call("ALTER_WANTED_LEVEL_NO_DROP", Game.LocalPlayer, stars)
        Else
            Native.Function.Call("ALTER_WANTED_LEVEL", Game.LocalPlayer, stars)
        End If
        Native.Function.Call("APPLY_WANTED_LEVEL_CHANGE_NOW", Game.LocalPlayer)
    End Sub
    ' This is an universal function to make the peds around a given pos flee. Or to increase the wanted level if a cop ped is near. 
    'I made it to avoid duplicated code.
    Public Sub scarePeds(ByVal pos As Vector3, ByVal round As Double, ByVal increaseWanted As Short)
        ' Throttled to one pass per second per instance. Calls in between return at once.
        If Now.Subtract(timeWaitScarePedsAgain).TotalMilliseconds < 1000 Then Return
        timeWaitScarePedsAgain = Now
        Try
            ' Only one entry, the oldest, is removed per call. A list above 50 therefore shrinks
            ' by at most one per second.
            If scaredPedsList.Count > 50 Then scaredPedsList.RemoveAt(0)
            For Each p As Ped In World.GetPeds(pos, round)
                ' The loop skips the player, dead peds, peds required for a mission and null
                ' entries.
                If p IsNot Nothing AndAlso p.Health > 0 AndAlso p IsNot Game.LocalPlayer.Character AndAlso Not p.isRequiredForMission Then
                    If p.PedType = PedType.Cop Then
                        ' The wanted-level change is issued once for every cop found in range, not
                        ' once per call.
                        If increaseWanted > 0 Then
                            Native.Function.Call("ALTER_WANTED_LEVEL_NO_DROP", Game.LocalPlayer, increaseWanted)
                            Native.Function.Call("APPLY_WANTED_LEVEL_CHANGE_NOW", Game.LocalPlayer)
                        End If
                    ElseIf p.CurrentVehicle IsNot Nothing AndAlso p.CurrentVehicle.GetPedOnSeat(VehicleSeat.Driver) Is p Then
                        ' A ped already in the list is not tasked again. Drivers are set to cruise
                        ' at speed 80, and peds on foot flee the player. Passengers match neither
                        ' branch and are left alone.
                        If Not scaredPedsList.Contains(p) Then
                            scaredPedsList.Add(p)
                            p.Task.CruiseWithVehicle(p.CurrentVehicle, 80, False)
                        End If
                    ElseIf p.CurrentVehicle Is Nothing Then
                        If Not scaredPedsList.Contains(p) Then
                            scaredPedsList.Add(p)
                            p.Task.FleeFromChar(Game.LocalPlayer)
                        End If
                    End If
                End If
            Next
        Catch
        End Try
    End Sub
    ' This is an auxiliary version of scarePeds.
    Public Sub scarePedsAux(ByVal pos As Vector3, ByVal round As Double, ByVal increaseWanted As Short, ByVal attacker As Ped)
        ' Same flow as scarePeds, with its own list and throttle. It also excludes the attacker,
        ' and peds on foot flee the attacker instead of the player.
        If Now.Subtract(timeWaitScarePedsAuxAgain).TotalMilliseconds < 1000 Then Return
        timeWaitScarePedsAuxAgain = Now
        Try
            If scaredPedsAuxList.Count > 50 Then scaredPedsAuxList.RemoveAt(0)
            For Each p As Ped In World.GetPeds(pos, round)
                If p IsNot Nothing AndAlso p.Health > 0 AndAlso p IsNot Game.LocalPlayer.Character AndAlso p IsNot attacker AndAlso Not p.isRequiredForMission Then
                    Try
                        ' Peds under a player's control are skipped. An exception from this check
                        ' is ignored, and the ped is then treated normally.
                        If p.GetControllingPlayer IsNot Nothing Then Continue For
                    Catch : End Try
                    If p.PedType = PedType.Cop Then
                        If increaseWanted > 0 Then
                            Native.Function.Call("ALTER_WANTED_LEVEL_NO_DROP", Game.LocalPlayer, increaseWanted)
                            Native.Function.Call("APPLY_WANTED_LEVEL_CHANGE_NOW", Game.LocalPlayer)
                        End If
                    ElseIf p.CurrentVehicle IsNot Nothing AndAlso p.CurrentVehicle.GetPedOnSeat(VehicleSeat.Driver) Is p Then
                        If Not scaredPedsAuxList.Contains(p) Then
                            scaredPedsAuxList.Add(p)
                            p.Task.CruiseWithVehicle(p.CurrentVehicle, 80, False)
                        End If
                    ElseIf p.CurrentVehicle Is Nothing Then
                        If Not scaredPedsAuxList.Contains(p) Then
                            scaredPedsAuxList.Add(p)
                            p.Task.FleeFromChar(attacker)
                        End If
                    End If
                End If
            Next
        Catch
        End Try
    End Sub
    ' Some variables to handle easily config files:
    Private Shared scriptName As String = ""
    ''' <summary>
    ''' Returns an empty string until getMainIniFile has run. The constructor runs it.
    ''' </summary>
    Public Function getScriptName() As String
        Return scriptName
    End Function
    ''' <summary>
    ''' Path of the ini file, relative to the game directory. It is set by getMainIniFile and is
    ''' also read by customIniFile and the constructor.
    ''' </summary>
    Private Shared sMainIniFile As String = ""
    Public Shared Sub getMainIniFile()
        ' The executing assembly's name with its last four characters replaced by ".ini". For
        ' example, "abcd.net" becomes ".\Scripts\abcd.ini". A name shorter than four characters
        ' makes Substring throw.
        scriptName = IO.Path.GetFileName(Assembly.GetExecutingAssembly().GetName().Name)
        Dim sAux As String = scriptName
        sAux = sAux.Substring(0, sAux.Length - 4) & ".ini"
        sMainIniFile = ".\Scripts\" & sAux
    End Sub
    Public Function getWidthCoef() As Double
        ' Shared values, so every instance reports the coefficients set by the most recent
        ' construction.
        Return width_Coef
    End Function
    Public Function getHeightCoef() As Double
        Return height_Coef
    End Function
    ''' <summary>
    ''' One shared drawer used by every TDisplayMsg. Its font settings are set again before each
    ''' draw.
    ''' </summary>
    Private Shared drawTextWithEffect As New TDrawTextWithEffect
    ' Reads a custom .ini file. For when the game one is not enought.
    Public Class customIniFile
        ''' <summary>
        ''' Path passed to the constructor. All reads and writes go through the Kernel32 profile
        ''' functions against this file.
        ''' </summary>
        Private iniFile As String
        Private Declare Auto Function GetPrivateProfileString Lib "Kernel32" (ByVal lpAppName As String,
        ByVal lpKeyName As String,
        ByVal lpDefault As String,
        ByVal lpReturnedString As StringBuilder,
        ByVal nSize As Integer,
        ByVal lpFileName As String) As Integer

        Private Declare Auto Function WritePrivateProfileString Lib "Kernel32" (ByVal lpAppName As String,
        ByVal lpKeyName As String,
        ByVal lpString As String,
        ByVal lpFileName As String) As Integer

        ''' <summary>
        ''' When bWriteDefault is set and the key is missing, the default is written to the file
        ''' first. A sentinel default that is unlikely to be stored is used to detect the missing
        ''' key. The value is then read back, so the result is always what the file holds.
        ''' </summary>
        Public Function settingsGetString(ByVal sOption As String, ByVal sCategory As String, ByVal sDefault As String, Optional ByVal bWriteDefault As Boolean = True) As String
            If sMainIniFile = "" Then getMainIniFile()
            If bWriteDefault AndAlso ReadINI(sOption, sCategory, "-666.666.666") = "-666.666.666" Then WriteINI(sOption, sCategory, sDefault)
            Return ReadINI(sOption, sCategory, "")
        End Function
        Public Function settingsGetDouble(ByVal sOption As String, ByVal sCategory As String, ByVal dDefault As Double, Optional ByVal bWriteDefault As Boolean = True) As Double
            If sMainIniFile = "" Then getMainIniFile()
            ' After the same write-default step, a stored value that does not parse falls back to
            ' dDefault without being rewritten.
            If bWriteDefault AndAlso ReadINI(sOption, sCategory, "-666.666.666") = "-666.666.666" Then WriteINI(sOption, sCategory, dDefault)
            Dim returned As Double = 0
            If Double.TryParse(ReadINI(sOption, sCategory, ""), returned) = False Then returned = dDefault
            Return returned
        End Function
        Public Function settingsGetInt32(ByVal sOption As String, ByVal sCategory As String, ByVal iDefault As Int32, Optional ByVal bWriteDefault As Boolean = True) As Int32
            If sMainIniFile = "" Then getMainIniFile()
            ' The value is parsed into a Double variable and converted to Int32 on return. A value
            ' that is not an integer returns iDefault.
            If bWriteDefault AndAlso ReadINI(sOption, sCategory, "-666.666.666") = "-666.666.666" Then WriteINI(sOption, sCategory, iDefault)
            Dim returned As Double = 0
            If Integer.TryParse(ReadINI(sOption, sCategory, ""), returned) = False Then returned = iDefault
            Return returned
        End Function
        Public Sub New(ByVal sFile As String)
            iniFile = sFile
            ' The file is created empty when absent. The constructor throws only if it still does
            ' not exist afterwards.
            If Not checkIniExists() Then Throw New Exception("Can't create the .ini file: " & sFile)
        End Sub
        Public Function ReadINI(ByVal key_name As String, ByVal section_name As String, ByVal default_value As String) As String
            ' The buffer holds 500 characters, and the profile API fills at most that many, so
            ' longer values come back cut off.
            Dim temp As New StringBuilder(500)
            GetPrivateProfileString(section_name, key_name, default_value, temp, 500, iniFile)
            Return temp.ToString()
        End Function
        ' Writes a custom .ini file. For when the game one is not enought.
        Public Sub WriteINI(ByVal key_name As String, ByVal section_name As String, ByVal value As String)
            ' The profile API creates the section and key when they are missing. It overwrites any
            ' existing value.
            WritePrivateProfileString(section_name, key_name, value, iniFile)
        End Sub
        Private Function checkIniExists() As Boolean
            ' CreateText opens a stream, and Dispose closes it at once, so an empty file exists
            ' before any profile call.
            If Not IO.File.Exists(iniFile) Then IO.File.CreateText(iniFile).Dispose()
            Return IO.File.Exists(iniFile)
        End Function
    End Class
    Public Sub NoLongerNeededSafely(ByRef obj As Object)
        Try
            ' Late-bound call. An object without a NoLongerNeeded member, or Nothing, throws, and
            ' the exception is swallowed. The caller's variable is then cleared through ByRef in
            ' either case.
            obj.NoLongerNeeded()
        Catch ex As Exception
        End Try
        obj = Nothing
    End Sub
    ' Encrypts a string using a password and a salt:
    Public Function Encrypt(ByVal plainText As String) As String
        ' Key material is loaded once per instance. A missing ini value is created from the
        ' current date and time and written back, so later sessions reuse the stored value and can
        ' decrypt earlier output.
        If enPasW = "" Then
            enPasW = mainSettings.settingsGetString("enPasW", "general", (CStr(Now.Month) & CStr(Now.Year) & CStr(Now.Day) & CStr(Now.Hour) & CStr(Now.Minute) & CStr(Now.Millisecond)) * 2)
            enSalW = mainSettings.settingsGetString("enSalW", "general", (CStr(Now.Day) & CStr(Now.Month) & CStr(Now.Hour) & CStr(Now.Year) & CStr(Now.Minute) & CStr(Now.Millisecond)) * 3)
        End If
        Try
            Dim hashAlgorithm As String = "SHA1"
            Dim passwordIterations As Integer = 2
            Dim initVector As String = "@1B2c3D4e5F6g7H8" ' Must be 16 bytes
            Dim keySize As Integer = 256 ' Can be 192 or 128


            Dim pPhrase As String = "PASSPHRASE_PLACEHOLDER" & enPasW
            Dim pSvalue As String = "SALT_PLACEHOLDER" & enSalW

            Dim initVectorBytes As Byte()
            initVectorBytes = Encoding.ASCII.GetBytes(initVector)

            Dim saltValueBytes As Byte()
            saltValueBytes = Encoding.ASCII.GetBytes(pSvalue)

            Dim plainTextBytes As Byte()
            plainTextBytes = Encoding.UTF8.GetBytes(plainText)

            Dim password As PasswordDeriveBytes
            ' The key is derived from the pass phrase and the salt bytes using SHA1 with 2
            ' iterations. keySize \ 8 requests 32 bytes, which selects a 256-bit Rijndael key.
            password = New PasswordDeriveBytes(pPhrase, saltValueBytes, hashAlgorithm, passwordIterations)

            Dim keyBytes As Byte()
            keyBytes = password.GetBytes(keySize \ 8)

            Dim symmetricKey As RijndaelManaged
            symmetricKey = New RijndaelManaged()

            ' CBC mode with the fixed initialization vector above, so equal plaintexts under the
            ' same key give equal ciphertexts.
            symmetricKey.Mode = CipherMode.CBC

            Dim encryptor As ICryptoTransform
            encryptor = symmetricKey.CreateEncryptor(keyBytes, initVectorBytes)

            Dim memoryStream As MemoryStream
            memoryStream = New MemoryStream()

            Dim cryptoStream As CryptoStream
            cryptoStream = New CryptoStream(memoryStream, encryptor, CryptoStreamMode.Write)

            cryptoStream.Write(plainTextBytes, 0, plainTextBytes.Length)
            ' FlushFinalBlock writes the padded last block. Without it, the memory stream would
            ' lack the final block and could not be decrypted.
            cryptoStream.FlushFinalBlock()

            Dim cipherTextBytes As Byte()
            cipherTextBytes = memoryStream.ToArray()

            memoryStream.Close()
            cryptoStream.Close()

            Dim cipherText As String
            ' Base64 output keeps the ciphertext storable as ini text. Any failure prints to the
            ' console and returns an empty string.
            cipherText = Convert.ToBase64String(cipherTextBytes)

            Return cipherText
        Catch
            Game.Console.Print("Error encrypting data")
        End Try
        Return ""
    End Function
    ' Decrypts a string using a password and a salt:
    Public Function Decrypt(ByVal cipherText As String) As String
        ' Loads the same stored key material as Encrypt, so both must use the same ini file for a
        ' round trip to work.
        If enPasW = "" Then
            enPasW = mainSettings.settingsGetString("enPasW", "general", (CStr(Now.Month) & CStr(Now.Year) & CStr(Now.Day) & CStr(Now.Hour) & CStr(Now.Minute) & CStr(Now.Millisecond)) * 2)
            enSalW = mainSettings.settingsGetString("enSalW", "general", (CStr(Now.Day) & CStr(Now.Month) & CStr(Now.Hour) & CStr(Now.Year) & CStr(Now.Minute) & CStr(Now.Millisecond)) * 3)
        End If
        Try
            Dim hashAlgorithm As String = "SHA1"
            Dim passwordIterations As Integer = 2
            Dim initVector As String = "@1B2c3D4e5F6g7H8" ' Must be 16 bytes

            Dim keySize As Integer = 256 ' Can be 192 or 128


            Dim pPhrase As String = "PASSPHRASE_PLACEHOLDER" & enPasW
            Dim pSvalue As String = "SALT_PLACEHOLDER" & enSalW

            Dim initVectorBytes As Byte()
            initVectorBytes = Encoding.ASCII.GetBytes(initVector)

            Dim saltValueBytes As Byte()
            saltValueBytes = Encoding.ASCII.GetBytes(pSvalue)

            Dim cipherTextBytes As Byte()
            cipherTextBytes = Convert.FromBase64String(cipherText)

            Dim password As PasswordDeriveBytes
            password = New PasswordDeriveBytes(pPhrase, saltValueBytes, hashAlgorithm, passwordIterations)

            Dim keyBytes As Byte()
            keyBytes = password.GetBytes(keySize \ 8)

            Dim symmetricKey As RijndaelManaged
            symmetricKey = New RijndaelManaged()

            symmetricKey.Mode = CipherMode.CBC

            Dim decryptor As ICryptoTransform
            decryptor = symmetricKey.CreateDecryptor(keyBytes, initVectorBytes)

            Dim memoryStream As MemoryStream
            memoryStream = New MemoryStream(cipherTextBytes)

            Dim cryptoStream As CryptoStream
            cryptoStream = New CryptoStream(memoryStream, decryptor, CryptoStreamMode.Read)

            Dim plainTextBytes As Byte()
            ' Padded plaintext is never longer than its ciphertext, so a buffer of the ciphertext
            ' length is large enough. Only decryptedByteCount bytes are decoded afterwards.
            ReDim plainTextBytes(cipherTextBytes.Length - 1)

            Dim decryptedByteCount As Integer
            ' A single Read call is expected to return all the plaintext. The count it returns
            ' bounds the UTF-8 decoding below.
            decryptedByteCount = cryptoStream.Read(plainTextBytes, 0, plainTextBytes.Length)

            memoryStream.Close()
            cryptoStream.Close()

            Dim plainText As String
            plainText = Encoding.UTF8.GetString(plainTextBytes, 0, decryptedByteCount)

            Return plainText
        Catch
            Game.Console.Print("Error decrypting data")
        End Try
        ' On any failure, including invalid Base64 or a wrong key, the literal "0" is returned
        ' instead of an empty string.
        Return "0"
    End Function
    ''' <summary>
    ''' A configurable gun mounted on a vehicle or object. Each shoot call fires one bullet and
    ''' plays optional trace, muzzle and shell effects. Offsets are relative to the mount.
    ''' </summary>
    Public Class TMinigun
        Public veh As Vehicle = Nothing
        Public obj As [Object] = Nothing
        Public FXOffset As Vector3
        Public shootOffset As Vector3
        Public muzSize As Double = 1
        Public traceSize As Double = 1
        Public damage As Integer = 100
        Public muzFXName As String = "muz_minigun"
        Public traceFXName As String = "wpn_bullet_trace"
        Public range As Double = 200
        Public bulletsFXName As String = "weap_ejected_rifle"
        Public bulletsSize As Double = 2
        Public bulletsFXOffset As Vector3
        ''' <summary>
        ''' Minimum milliseconds between shots. At 0 there is no rate limit.
        ''' </summary>
        Public timeWaitShootAgain As Double = 0
        Private timeWait As Date = Now
        ''' <summary>
        ''' Scatter radius applied to the target point before aiming. 0 gives perfect aim.
        ''' </summary>
        Public recoilAmount As Double = 0
        Public Function shoot(ByVal targetPos As Vector3) As Boolean
            Try
                ' The rate limit applies only when timeWaitShootAgain is positive. timeWait is
                ' reset only when a shot passes that check.
                If timeWaitShootAgain > 0 Then
                    If Now.Subtract(timeWait).TotalMilliseconds < timeWaitShootAgain Then
                        Return False
                    End If
                    timeWait = Now
                End If
                Dim posShoot As Vector3, posFX As Vector3, posMuz As Vector3
                ' veh takes priority over obj. With neither set, nothing fires and False is
                ' returned.
                If veh IsNot Nothing Then
                    posShoot = veh.GetOffsetPosition(shootOffset)
                    posFX = veh.GetOffsetPosition(FXOffset)
                    posMuz = veh.GetOffsetPosition(bulletsFXOffset)
                ElseIf obj IsNot Nothing Then
                    posShoot = obj.GetOffsetPosition(shootOffset)
                    posFX = obj.GetOffsetPosition(FXOffset)
                    posMuz = obj.GetOffsetPosition(bulletsFXOffset)
                Else : Return False
                End If
                ' The direction is recomputed from a point scattered by recoilAmount. The bullet
                ' end point is posShoot plus that direction times range. For example, posShoot
                ' (0,0,0), direction (0,1,0) and range 200 give an end point of (0,200,0).
                Dim shootDI As Vector3 = Vector3.Normalize(targetPos - posShoot)
                Dim prov As Vector3 = posShoot + shootDI * range
                shootDI = Vector3.Normalize(targetPos.Around(recoilAmount) - posShoot)
                Dim rotShoot As Vector3 = Helper.DirectionToRotation(shootDI, 0)
                prov = posShoot + shootDI * range
                If traceFXName <> "" Then
                    ' The trace effect is pitched 90 degrees from the muzzle rotation, and roll is
                    ' fixed at 0. An empty effect name skips that effect.
                    Native.Function.Call("TRIGGER_PTFX", traceFXName, posFX.X, posFX.Y, posFX.Z, -90 + rotShoot.X, 0, rotShoot.Z, traceSize)
                End If
                If muzFXName <> "" Then
                    Native.Function.Call("TRIGGER_PTFX", muzFXName, posFX.X, posFX.Y, posFX.Z, rotShoot.X, 0, rotShoot.Z, muzSize)
                End If
                ' Shell effects are only attached when mounted on an object, because
                ' TRIGGER_PTFX_ON_OBJ needs one.
                If bulletsFXName <> "" AndAlso obj IsNot Nothing Then
                    Native.Function.Call("TRIGGER_PTFX_ON_OBJ", bulletsFXName, obj, posMuz.X, posMuz.Y, posMuz.Z, 0, 90, 0, bulletsSize)
                End If
                ' The bullet travels from posShoot to the end point with the configured damage.
                ' Any exception prints a message and returns False.
                GTA.Native.Function.Call("FIRE_SINGLE_BULLET", posShoot.X, posShoot.Y, posShoot.Z, prov.X, prov.Y, prov.Z, damage)
                Return True
            Catch ex As Exception
                Game.Console.Print("Error shooting minigun: " & ex.Message)
            End Try
            Return False
        End Function
    End Class
    ''' <summary>
    ''' Plays a sound file through NAudio or through MCI aliases, chosen from the ini. If
    ''' construction fails, bWorking stays False and every public method does nothing.
    ''' </summary>
    Public Class NIBSoundPlayer
        Public sAlias As String
        Private bWorking As Boolean = False
        Private loopSound As Boolean = False
        Private loopingSound As Boolean = False
        ''' <summary>
        ''' Length of the sound, cached at construction and used by loopTick.
        ''' </summary>
        Public lenght As Integer
        Private nPlayer As NAudioPlayer
        Private bUseNaudio As Boolean = True
        Public Sub New(ByVal sFile As String, ByVal pAlias As String)
            ' Only a missing file escapes the constructor as an exception. Later failures are
            ' swallowed.
            If IO.File.Exists(sFile) = False Then
                Throw New Exception("File not found: " & sFile)
            End If
            Try
                Dim scriptName As String = IO.Path.GetFileName(Assembly.GetExecutingAssembly().GetName().Name)
                scriptName = scriptName.Substring(0, scriptName.Length - 4) & ".ini"
                Dim mainSettings As New customIniFile(".\Scripts\" & scriptName)

                ' On first use, the backend is chosen from the OS version: both major ≥ 6 and
                ' minor ≥ 1 are required. So 6.1 writes "1", while 6.0 and 10.0 write "0".
                If mainSettings.ReadINI("bUseNaudio", "general", "") = "" Then
                    Dim osVersion As Version = Environment.OSVersion.Version
                    If osVersion.Major >= 6 AndAlso osVersion.Minor >= 1 Then mainSettings.WriteINI("bUseNaudio", "general", "1") Else mainSettings.WriteINI("bUseNaudio", "general", "0")
                End If
                bUseNaudio = mainSettings.ReadINI("bUseNaudio", "general", "1") = "1"


                ' The volume defaults to 1.5. An unparseable stored value is reset to 1.5 in the
                ' file.
                If mainSettings.ReadINI("NAudioVolume", "general", "") = "" Then mainSettings.WriteINI("NAudioVolume", "general", "1.5")
                Dim nAudioVolume As Double = 1.5
                If Double.TryParse(mainSettings.ReadINI("NAudioVolume", "general", "1.5"), nAudioVolume) = False Then
                    nAudioVolume = 1.5
                    mainSettings.WriteINI("NAudioVolume", "general", "1.5")
                End If

                If bUseNaudio = False Then
                    ' MCI aliases share one namespace across all players, so a duplicate alias is
                    ' refused. The NAudio path does not check aliases.
                    If NIBSoundAliasList.Contains(pAlias) Then
                        Throw New Exception("Alias already exists: " & pAlias)
                    End If
                    sAlias = pAlias
                    ' Opens the file under the alias. Later commands such as play, seek and status
                    ' refer to that alias.
                    mciSendString("Open """ & sFile & """ alias " & pAlias, 0, 0, 0)
                    bWorking = True
                Else
                    Try
                        nPlayer = New NAudioPlayer(sFile)
                        nPlayer.setVolume(nAudioVolume)
                        bWorking = True
                    Catch
                        Game.Console.Print("Error loading NAudio player")
                    End Try
                End If
                ' The alias is recorded for both backends. On the NAudio path, sAlias is never
                ' assigned before this point.
                NIBSoundAliasList.Add(sAlias)
                lenght = getLength()
            Catch : End Try
        End Sub
        Public Sub play(Optional ByVal bFromBeginning As Boolean = True)
            If bWorking = False Then Return
            ' With MCI, bFromBeginning seeks to the start first. play always clears both loop
            ' flags, so a looping sound becomes a one-shot.
            If bUseNaudio Then
                nPlayer.play(bFromBeginning)
            Else
                If bFromBeginning Then mciSendString("seek " & sAlias & " to start", 0, 0, 0)
                mciSendString("play " & sAlias, 0, 0, 0)
            End If
            loopSound = False
            loopingSound = False
        End Sub
        Public Sub playLooping(Optional ByVal bFromBeginning As Boolean = True)
            If bWorking = False Then Return
            If bUseNaudio Then
                nPlayer.play(bFromBeginning)
            Else
                If bFromBeginning Then mciSendString("seek " & sAlias & " to start", 0, 0, 0)
                mciSendString("play " & sAlias, 0, 0, 0)
            End If
            ' Sets both flags. loopTick then restarts the sound near its end.
            loopSound = True
            loopingSound = True
        End Sub
        Public Function getLength() As Integer
            If bWorking = False Then Return 0
            If bUseNaudio Then
                Return nPlayer.length
            Else
                Try
                    Dim str As String = Space(128)
                    ' MCI reports the length as text in the return buffer. A parse failure gives
                    ' 0.
                    mciSendString("status " & sAlias & " length", str, 255, 0)
                    Return Integer.Parse(str.Trim)
                Catch : End Try
                Return 0
            End If
        End Function
        Private sReturn As String
        Public Function getPosition() As Integer
            If bWorking = False Then Return 0
            If bUseNaudio Then
                Return nPlayer.getPosition
            Else
                Try
                    sReturn = Space(128)
                    ' The time format is set to milliseconds before each position query so the
                    ' result matches the length.
                    mciSendString("set " & sAlias & " time format milliseconds", 0, 0, 0)
                    mciSendString("status " & sAlias & " position", sReturn, 128, 0)
                    Return Integer.Parse(sReturn.Trim)
                Catch : End Try
                Return 0
            End If
        End Function
        Public Sub loopTick()
            If bWorking = False Then Return
            ' Restarts once the position is within 15 ms of the cached length. Example: length
            ' 4000 and position 3990 give -10, which is above -15, so playLooping runs.
            If loopingSound AndAlso getPosition() - lenght > -15 Then playLooping()
        End Sub
        Public Sub stopSound()
            If bWorking = False Then Return
            ' Stopping clears both flags, so a later resumeSound does not loop.
            loopSound = False
            loopingSound = False
            If bUseNaudio Then
                nPlayer.stopPlay()
            Else
                mciSendString("stop " & sAlias, 0, 0, 0)
            End If
        End Sub
        Public Sub pauseSound()
            If bWorking = False Then Return
            If bUseNaudio Then
                nPlayer.pausePlay()
            Else
                mciSendString("pause " & sAlias, 0, 0, 0)
            End If
            ' Only loopingSound is cleared. loopSound remembers the intent so that resumeSound can
            ' restore looping.
            loopingSound = False
        End Sub
        Public Sub resumeSound()
            If bWorking = False Then Return
            If bUseNaudio Then
                nPlayer.play(False)
            Else
                mciSendString("resume " & sAlias, 0, 0, 0)
            End If
            ' Looping resumes only if the sound was looping before the pause.
            loopingSound = loopSound
        End Sub
        Public Sub seek(ByVal iPosition As Integer)
            If bWorking = False Then Return
            If bUseNaudio Then
                nPlayer.seek(iPosition)
            Else
                ' With MCI, the position is sent as a string, and its unit depends on the alias's
                ' current time format.
                mciSendString("seek " & sAlias & " to " & CStr(iPosition), 0, 0, 0)
            End If
        End Sub
        Public Sub delete()
            If bWorking = False Then Return
            ' Only the MCI path closes the alias and frees its name for reuse. The NAudio path
            ' just clears the loop flags.
            If bUseNaudio = False Then
                mciSendString("close " & sAlias, 0, 0, 0)
                NIBSoundAliasList.Remove(sAlias)
            End If
            loopingSound = False
            loopSound = False
        End Sub
    End Class
    ''' <summary>
    ''' Loops a sound by alternating two NIBSoundPlayer instances. Near the end of the current one,
    ''' the other starts from the beginning while the first plays out, hiding the gap at the loop
    ''' point.
    ''' </summary>
    Public Class TSmoothSoundChange
        Private playerOne, playerTwo As SomeNativeCalls.NIBSoundPlayer
        Public actualPlayer, oldPlayer As SomeNativeCalls.NIBSoundPlayer
        ''' <summary>
        ''' Used by switchPlayer to pick which player becomes current. The constructor sets it to
        ''' False before its first switch.
        ''' </summary>
        Private bUsingPlayerOne As Boolean = True
        Public looping As Boolean = False
        Public Sub loopTick(Optional ByVal timeChange As Short = 15)
            ' When the current player is within timeChange ms of its length, the players are
            ' swapped and the new current one starts from the beginning. The old one is not
            ' stopped. Only happens while looping, which playLooping sets.
            If looping AndAlso actualPlayer.getPosition > actualPlayer.lenght - timeChange Then
                switchPlayer()
                actualPlayer.play(True)
            End If
        End Sub
        Public Sub playLooping(Optional ByVal seekPos As Short = 0)
            actualPlayer.seek(seekPos)
            ' Starts at seekPos and sets looping, so the caller must call loopTick every frame to
            ' keep the loop going.
            actualPlayer.play(False)
            looping = True
        End Sub
        Public Sub stopAll()
            ' Both players are rewound and stopped, and looping is cleared, so loopTick no longer
            ' switches.
            actualPlayer.seek(0)
            actualPlayer.stopSound()

            oldPlayer.seek(0)
            oldPlayer.stopSound()
            looping = False
        End Sub
        Public Sub switchPlayer()
            If bUsingPlayerOne Then
                actualPlayer = playerTwo
                oldPlayer = playerOne
            Else
                actualPlayer = playerOne
                oldPlayer = playerTwo
            End If
            bUsingPlayerOne = Not bUsingPlayerOne
        End Sub
        Public Sub New(ByVal sFile1 As String, ByVal sFile2 As String, ByVal sAlias1 As String, ByVal sAlias2 As String)
            ' An empty second file reuses the first file, so both players play the same sound.
            ' Distinct aliases are still needed on the MCI path.
            If sFile2 = "" Then sFile2 = sFile1
            playerOne = New SomeNativeCalls.NIBSoundPlayer(sFile1, sAlias1)
            playerTwo = New SomeNativeCalls.NIBSoundPlayer(sFile2, sAlias2)
            bUsingPlayerOne = False
            ' Starting from False, this first switch makes playerOne current and playerTwo old,
            ' and sets the flag back to True.
            switchPlayer()
        End Sub
    End Class

    ' Stores the info about a rocket to be shoot:
    Public Class TRocket
        ''' <summary>
        ''' A rocket object that stays attached to carToAttach until shoot detaches it. tick then
        ''' steers it each frame and explodes it on collision or after a timeout. After that, it
        ''' reattaches for the next shot.
        ''' </summary>
        Public sRocketModel As String = "cj_rpg_rocket"
        ' Info about what are we attaching and how:
        Public explosionForce As Double = 100
        ''' <summary>
        ''' The launching vehicle, used for attachment, launch sounds and steering, and as the spot
        ''' where the fake explosion does not blow up nearby vehicles.
        ''' </summary>
        Public carToAttach As Vehicle = Nothing
        Public attachOffset As Vector3
        Public attachRot As Vector3
        ' Visual effects:
        Public visibleWhenIdle As Boolean = False
        ''' <summary>
        ''' A flying rocket is shown with this flag, and an idle attached one is shown with
        ''' visibleWhenIdle.
        ''' </summary>
        Public visibleWhenFlying As Boolean = True
        Public ptfxLaunch As String = ""
        Public ptfxForFlight As String = "weap_rocket_player"
        ' Sound Effects:
        Public shootSound As String = "general_explosions_lows_grenade_explosion_r"
        ''' <summary>
        ''' Both launch sounds play from carToAttach. Either one is skipped when empty.
        ''' </summary>
        Public shootSound2 As String = "slo_mo_rocket_launch_grenade_2"
        Public flightSound As String = "GENERAL_WEAPONS_ROCKET_LOOP"
        Public flightSoundID As Integer = -1
        Public ptfxIDFlight As Integer = -1
        ' Explosion stuff:
        Public soundExplosion As String = ""
        ''' <summary>
        ''' Both are passed to World.AddExplosion.
        ''' </summary>
        Public camShakeExplosion As Double = 1
        Public explosionVisible As Boolean = True
        Public PTFXExplosion As String = ""
        ' Flying Stuff:
        Public flightSpeed As Double = 80
        ''' <summary>
        ''' Size of the optional explosion effect from PTFXExplosion. Also the rocket's speed scale
        ''' while flying.
        ''' </summary>
        Public PTFXExplosionSize As Double = 1
        Public released As Boolean = False
        Public shootDir As Vector3
        Public targetVeh As Vehicle = Nothing
        Public targetPed As Ped = Nothing
        Public timeWaitAfterShootValue As Integer = 100
        Private timeWaitAfterShoot As Date = Now
        Private timeOut As Date = Now
        Private timeOutValue As Short = 3000
        Public coefTarget As Double = 0
        ' Re Attach:
        Private timeWaitReattach As Date = Now
        ''' <summary>
        ''' True while attached and able to fire. shoot sets it False, and attach sets it back.
        ''' </summary>
        Private ready As Boolean = True
        ' to store the Rocket:
        Public Rocket As [Object] = Nothing
        ' For the explosion:
        Public explosionPos As Vector3
        ''' <summary>
        ''' When positive, vehicles within this radius and peds within 1.5 times this radius get
        ''' extra force and damage on top of the normal explosion.
        ''' </summary>
        Public fakeExplosionRadius As Double = 0
        ' Ped not to damage:
        Public protectedPedsList As New List(Of Ped)

        Public Sub stopFX()
            ' Ids of 0 or less mean there is nothing running, so those calls are skipped.
            If ptfxIDFlight > 0 Then
                stopPTFX(ptfxIDFlight)
            End If
            If flightSoundID > 0 Then
                stopSound(flightSoundID)
            End If
        End Sub

        Public Sub attach()
            ' Resets the rocket for the next shot: flight effects stop, and it reattaches with the
            ' idle visibility. Rocket and carToAttach must be set first.
            ready = True
            released = False
            stopFX()
            Rocket.AttachToVehicle(carToAttach, attachOffset, attachRot)
            Rocket.Visible = visibleWhenIdle
        End Sub

        Public Function shoot(ByVal dir As Vector3) As Boolean
            Try
                ' Refuses to fire without a Rocket or while already flying. The thrown exception
                ' is caught below, so the result is simply False.
                If Rocket Is Nothing OrElse ready = False Then Throw New Exception("error")
                shootDir = dir
                ' Recording is toggled off and on before detaching so that the record tick polls
                ' restarts at launch.
                object_setRecordCollisions(Rocket, False)
                object_setRecordCollisions(Rocket, True)
                Rocket.Detach()
                Rocket.Visible = visibleWhenFlying
                If ptfxForFlight <> "" Then ptfxIDFlight = startPTFXOnObject(ptfxForFlight, Rocket, Vector3.Zero, Vector3.Zero)

                ' Both timers start at launch. One lets tick ignore collisions in the first
                ' timeWaitAfterShootValue ms, and the other forces an explosion after timeOutValue
                ' ms.
                timeWaitAfterShoot = Now
                timeOut = Now
                ' Steering starts fully along the launcher's own direction, and tick blends toward
                ' shootDir from there.
                coefTarget = 0
                Rocket.ApplyForce(shootDir * flightSpeed)

                If flightSound <> "" Then
                    ' One sound id is allocated on the first shot and reused afterwards, so stopFX
                    ' can always stop the flight loop.
                    If flightSoundID <= 0 Then
                        flightSoundID = getSoundID()
                    End If
                    If flightSoundID > 0 Then playSoundFromObject(flightSound, Rocket, flightSoundID)
                End If

                If shootSound <> "" Then playSoundFromVehicle(shootSound, carToAttach)
                If shootSound2 <> "" Then playSoundFromVehicle(shootSound2, carToAttach)

                released = True
                ready = False
                Return True
            Catch : End Try
            Return False
        End Function

        ''' <summary>
        ''' Call every frame. It returns True only on the frame the rocket explodes. The declaration
        ''' has no return type, so the Boolean is returned boxed.
        ''' </summary>
        Public Function tick()
            Try
                If released Then ' the rocket is flying
                    If timeOutValue > 0 Then
                        ' After 3000 ms in flight, control jumps to the explode label even without
                        ' a collision.
                        If Now.Subtract(timeOut).TotalMilliseconds > timeOutValue Then
                            GoTo explode
                        End If
                    End If
                    If object_hasCollided(Rocket) Then
' Shared explosion path for both a collision and the timeout jump.
explode:
                        ' A collision within timeWaitAfterShootValue ms of launch is ignored.
                        ' Recording is restarted, and the frame returns False so the rocket keeps
                        ' flying. A timeout with no recorded collision skips this check.
                        If (object_hasCollided(Rocket) AndAlso timeWaitAfterShootValue > 0) Then
                            If Now.Subtract(timeWaitAfterShoot).TotalMilliseconds <= timeWaitAfterShootValue Then
                                object_setRecordCollisions(Rocket, False)
                                object_setRecordCollisions(Rocket, True)
                                Return False
                            End If
                        End If
                        ' it has collided:
                        explosionPos = Rocket.Position()
                        ' The flight effect and sound stop before the explosion plays.
                        stopFX()

                        ' With explosionForce of 0 or less, no game explosion is created. The game
                        ' plays its own explosion sound only when no custom soundExplosion is set,
                        ' and explosionVisible is inverted into the no-visuals flag.
                        If explosionForce > 0 Then World.AddExplosion(explosionPos, ExplosionType.Rocket, explosionForce, soundExplosion = "", Not (explosionVisible), camShakeExplosion)
                        If PTFXExplosion <> "" Then triggerPTFX(PTFXExplosion, explosionPos, Vector3.Zero, PTFXExplosionSize)
                        If soundExplosion <> "" Then playSoundFromPos(soundExplosion, explosionPos)

                        If fakeExplosionRadius > 0 Then
                            For Each v As Vehicle In World.GetVehicles(explosionPos, fakeExplosionRadius)
                                Try
                                    If v IsNot Nothing Then
                                        ' Force and damage grow as vehicles get closer. With
                                        ' radius 10, a vehicle 4 m away gets 6, so it is pushed
                                        ' with strength 6 and damage_car receives 300 and 600.
                                        Dim distance As Double = (fakeExplosionRadius - v.Position.DistanceTo(explosionPos))
                                        Dim dir As Vector3 = Vector3.Normalize(v.Position + Vector3.WorldUp - explosionPos)
                                        v.ApplyForce(dir * distance, dir * 0.5)
                                        Native.Function.Call("damage_car", v, explosionPos.X, explosionPos.Y, explosionPos.Z, 50 * distance, distance * 100)
                                        If v.Health < 200 Then
                                            ' A vehicle left below 200 health explodes, but only
                                            ' when it is more than 10 m from the launching
                                            ' vehicle.
                                            If (v.Position.DistanceTo(carToAttach.Position) > 10) Then v.Explode()
                                        End If
                                    End If
                                Catch : End Try
                            Next
                            For Each p As Ped In World.GetPeds(explosionPos, fakeExplosionRadius * 1.5)
                                Try
                                    If p IsNot Nothing AndAlso Not protectedPedsList.Contains(p) Then
                                        ' Peds use 1.5 times the radius. With radius 10, a ped 5 m
                                        ' away gets 10: on foot, it ragdolls for 5 s, is pushed
                                        ' and takes 100 damage. Seated in a vehicle, it takes only
                                        ' 10 damage.
                                        Dim distance As Double = (fakeExplosionRadius * 1.5 - p.Position.DistanceTo(explosionPos))
                                        Dim health As Integer = distance
                                        If Not p.isSittingInVehicle Then
                                            Dim dir As Vector3 = Vector3.Normalize(p.Position + Vector3.WorldUp - explosionPos)
                                            p.PreventRagdoll = False
                                            p.ForceRagdoll(5000, True)
                                            p.ApplyForce(dir * distance, dir * 0.5)
                                            Native.Function.Call("DAMAGE_CHAR", p, health * 10)
                                        Else
                                            Native.Function.Call("DAMAGE_CHAR", p, health)
                                        End If
                                    End If
                                Catch : End Try
                            Next
                        End If
                        ' Clearing released while ready stays False means the following ticks take
                        ' the reattach branch.
                        released = False
                        Return True
                    Else
                        ' not collided yet
                        Dim newPos As Vector3, posA As Vector3, direction As Vector3
                        ' Ground-avoidance step. When the rocket is under 0.5 above the ground,
                        ' the Z component of shootDir's rotation form is raised by the shortfall.
                        ' For example, 0.2 above the ground adds 0.3.
                        posA = Rocket.Position.ToGround
                        If Rocket.Position.Z - posA.Z < 0.5 Then
                            direction = Helper.DirectionToRotation(shootDir, 0)
                            direction.Z += (0.5 - (Rocket.Position.Z - posA.Z))
                            shootDir = Helper.RotationToDirection(direction)
                        End If

                        ' The heading blends from the launcher's direction (its attach rotation
                        ' plus the vehicle's rotation) toward shootDir. For example, with
                        ' coefTarget 0.3, 70% comes from the launcher and 30% from shootDir.
                        ' coefTarget rises by 0.1 per tick, so after 10 ticks only shootDir
                        ' counts.
                        newPos = Helper.RotationToDirection(attachRot + carToAttach.Rotation) * (1.0F - coefTarget)
                        newPos += shootDir * coefTarget
                        If coefTarget < 1.0F Then
                            coefTarget += 0.1
                            If coefTarget > 1 Then coefTarget = 1
                        End If
                        ' A target vehicle takes priority over a target ped. The unit vector
                        ' toward the target is added with the same growing weight, so homing
                        ' strengthens as the launch direction fades.
                        If targetVeh IsNot Nothing Then
                            newPos += Vector3.Normalize(targetVeh.Position - Rocket.Position) * coefTarget
                        ElseIf targetPed IsNot Nothing Then
                            newPos += Vector3.Normalize(targetPed.Position - Rocket.Position) * coefTarget
                        End If

                        Rocket.Rotation = Helper.DirectionToRotation(newPos, 0)
                        ' The blended vector is not normalized, so the speed set here is
                        ' flightSpeed times its length and changes as the weights shift.
                        Native.Function.Call("SET_OBJECT_INITIAL_VELOCITY", Rocket, newPos.X * flightSpeed, newPos.Y * flightSpeed, newPos.Z * flightSpeed)
                    End If
                Else
                    If ready = False Then
                        ' Reattaches through attach once more than 100 ms have passed since
                        ' timeWaitReattach.
                        If Now.Subtract(timeWaitReattach).TotalMilliseconds > 100 Then
                            attach()
                        End If
                    End If
                End If
            Catch : End Try

            Return False
        End Function
    End Class
    ' Shows a message on screen for a given time.
    Public Class TDisplayMsg
        ''' <summary>
        ''' Shows one message for a set time. Display sets it, and Tick draws it every frame through
        ''' the shared text drawer.
        ''' </summary>
        Private sMsg As String = ""
        Private time As Double = 3000
        Private timeCount As Double = 0
        Private bDisplay As Boolean = False
        Private x As Short
        Public bCenter As Boolean = True
        ''' <summary>
        ''' Vertical position in 1050-high layout units. It is multiplied by height_Coef when drawn.
        ''' </summary>
        Public YPos As Double = 950
        Public Sub Display(ByVal sMessage As String, Optional ByVal display_time As Double = 3000)
            bDisplay = False
            time = display_time
            timeCount = 0
            ' Four spaces are appended to the text, and an all-blank message disables display.
            sMsg = sMessage & "    "
            bDisplay = sMsg.Trim.Length > 0
            ' Left-aligned x centres the trimmed text on 840, half the 1680 layout width, assuming
            ' about 10 units per character. Five characters give 840 - 25 = 815.
            x = 840 - sMsg.Trim.Length / 2 * 10
        End Sub
        Public Sub Tick(ByVal e As GraphicsEventArgs)
            If bDisplay AndAlso sMsg.Length > 0 AndAlso timeCount < time Then
                ' Elapsed time is counted as 20 ms per drawn frame rather than measured. The
                ' default 3000 ms lasts 150 Tick calls whatever the frame rate is.
                timeCount += 20
                If bCenter Then
                    drawTextWithEffect.drawCentered(e.Graphics, sMsg, YPos)
                Else
                    drawTextWithEffect.draw(e.Graphics, sMsg, x, YPos)
                End If
            End If
        End Sub
    End Class
    ' Draws a text with a background and a shadow.
    Private Class TDrawTextWithEffect
        ''' <summary>
        ''' Semi-transparent black backdrop drawn behind the text.
        ''' </summary>
        Public backGroundColor As System.Drawing.Color = System.Drawing.Color.FromArgb(100, 0, 0, 0)
        Public textShadowColor As System.Drawing.Color = System.Drawing.Color.Black
        Public textColor As System.Drawing.Color = System.Drawing.Color.FromArgb(255, 200, 200, 200)
        ''' <summary>
        ''' The screen width is read once when the shared instance is created, and drawCentered uses
        ''' it.
        ''' </summary>
        Private w As Double = Game.Resolution.Width
        Private font As New GTA.Font(20, FontScaling.FontSize)
        Public Sub drawCentered(ByVal g As GTA.Graphics, ByVal text As String, ByVal y As Double)
            ' The backdrop is centred horizontally, 3000 pixels wide and 29 layout units tall,
            ' placed 11 units below y. Both vertical values are scaled by height_Coef.
            g.DrawRectangle(w * 0.5, (y + 11) * height_Coef, 3000, 29 * height_Coef, backGroundColor)
            font.Effect = FontEffect.Shadow
            font.EffectColor = textShadowColor
            g.DrawText(text, New System.Drawing.RectangleF(0, y * height_Coef, w, 30), TextAlignment.Center, textColor, font)
        End Sub
        Public Sub draw(ByVal g As GTA.Graphics, ByVal text As String, ByVal x As Double, ByVal y As Double)
            ' The backdrop spans the full 1680-unit layout width, centred on 840, with both values
            ' scaled by width_Coef. The text x is scaled the same way.
            g.DrawRectangle(840 * width_Coef, (y + 11) * height_Coef, 1680 * width_Coef, 29 * height_Coef, backGroundColor)
            font.Effect = FontEffect.Shadow
            font.EffectColor = textShadowColor
            g.DrawText(text, x * width_Coef, y * height_Coef, textColor, font)
        End Sub
    End Class
End Class
