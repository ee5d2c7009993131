Imports System.IO
Imports System.Drawing

' Jobs 1 to 7: the menu as a script uses it, with the test playing the host.
Public Class MenuzTests
    Inherits GameTest

    ''' <summary>
    ''' These are the phone scripts, in the order Hide is expected to start them again.
    ''' </summary>
    Private ReadOnly phoneScripts As String() = {"SPcellphoneMain", "SPcellphone", "SPcellphoneNetwork"}

    ''' <summary>
    ''' Builds a menu whose items describe themselves as their name plus " text", and calls
    ''' startUp(1, 1), which Show requires. The menu is still hidden when returned.
    ''' </summary>
    Private Function NewMenu(ByVal ParamArray names As String()) As Menuz
        Dim menu As New Menuz("Title")
        For Each n As String In names
            menu.addItem(n, n & " text", "", "")
        Next
        menu.startUp(1, 1)
        Return menu
    End Function

    ''' <summary>
    ''' Runs one Tick into a fresh Graphics and returns what it recorded, so each call checks a
    ''' single frame.
    ''' </summary>
    Private Function Frame(ByVal menu As Menuz) As List(Of DrawCall)
        Dim g As New GTA.Graphics
        menu.Tick(g)
        Return g.Drawn
    End Function

    <Fact>
    Public Sub NewMenuStopsReloadsAndRestartsThePhone()
        Dim checks As Integer = 0
        ' The game reports a script as loaded only from the fourth check on, and then only for a
        ' script in ScriptsLoaded, so the constructor has to keep polling.
        Native.Function.Handlers("HAS_SCRIPT_LOADED") = Function(a)
                                                             checks += 1
                                                             Return checks > 3 AndAlso Native.Function.ScriptsLoaded.Contains(a(0))
                                                         End Function
        Dim menu As New Menuz("Title")
        Dim log As List(Of String) = Logged()
        For Each script As String In phoneScripts
            ' Every phone script is terminated before it is requested again.
            Assert.True(log.IndexOf("TERMINATE_ALL_SCRIPTS_WITH_THIS_NAME " & script) < log.IndexOf("REQUEST_SCRIPT " & script))
        Next
        Assert.True(checks > 3)
        ' The constructor ends by starting SPcellphone alone, and that is the only
        ' START_NEW_SCRIPT call.
        Assert.Equal("START_NEW_SCRIPT SPcellphone", log.Last())
        Assert.Equal(16888, Calls("START_NEW_SCRIPT").Single()(1))
    End Sub

    <Fact>
    Public Sub ShowRefusesBeforeStartUp()
        Dim menu As New Menuz("Title")
        ' Without startUp the menu prints a reminder naming its title instead of showing.
        Assert.Contains("Title  -  You forgot to startup the menu :)", Printed(AddressOf menu.Show))
        Assert.False(menu.bMenuON)
        ' The phone is not touched either.
        Assert.Empty(Calls("DESTROY_MOBILE_PHONE"))
    End Sub

    <Fact>
    Public Sub ShowStopsThePhoneAndHideRestartsItOnce()
        Dim menu As Menuz = NewMenu("a", "b", "c")
        menu.index = 2
        ' With bResetIndexOnShow set, showing puts the index back to the first item.
        menu.bResetIndexOnShow = True
        menu.Show()
        Assert.True(menu.bMenuON)
        Assert.Equal(0, menu.index)
        Assert.Single(Calls("DESTROY_MOBILE_PHONE"))
        ' After Show no SPcellphone instance is left running.
        Assert.Equal(0, Native.Function.Call(Of Integer)("GET_NUMBER_OF_INSTANCES_OF_STREAMED_SCRIPT", "SPcellphone"))
        ' The log is cleared so that only Hide's calls are counted.
        Native.Function.Log.Clear()
        menu.Hide()
        Assert.False(menu.bMenuON)
        ' Hide restarts all three phone scripts, in this order.
        Assert.Equal(phoneScripts, Calls("START_NEW_SCRIPT").Select(Function(a) CStr(a(0))).ToArray())
        menu.Hide()
        ' A second Hide on a hidden menu starts nothing more.
        Assert.Equal(3, Calls("START_NEW_SCRIPT").Count)
    End Sub

    <Fact>
    Public Sub ItemsAreFoundUpdatedAndRemoved()
        Dim menu As Menuz = NewMenu("a", "b", "c", "d")
        Assert.Equal(4, menu.count)
        ' An unknown name gives Nothing.
        Assert.Null(menu.findItem("z"))
        menu.updateDescription("b", "B")
        menu.updateAdditionalDescription("b", "+1")
        menu.updateAdditionalDescription2("b", "+2")
        Dim b As Menuz.TMenuItem = menu.findItem("b")
        Assert.Equal({"B", "+1", "+2"}, {b.description, b.descriptionAdd, b.descriptionAdd2})
        menu.index = 2
        ' An empty name means the item at the current index, here c.
        menu.updateDescription("", "C")
        menu.updateAdditionalDescription("", "c1")
        menu.updateAdditionalDescription2("", "c2")
        Dim c As Menuz.TMenuItem = menu.findItem("c")
        Assert.Equal({"C", "c1", "c2"}, {c.description, c.descriptionAdd, c.descriptionAdd2})
        ' After b is gone, the remove with no argument takes the current item, and the remaining a
        ' and c show that d was removed.
        menu.remove("b")
        menu.remove()
        Assert.Equal({"a", "c"}, menu.items.Select(Function(i) i.name).ToArray())
        Assert.Equal("c", menu.actualItem().name)
        menu.Show()
        ' The row text is the description followed directly by descriptionAdd, so C and c1 give
        ' Cc1.
        Assert.Contains(Frame(menu), Function(d) d.Text = "Cc1")
    End Sub

    <Fact>
    Public Sub ActualItemThrowsOnAnEmptyMenuAndFallsBackToTheFirst()
        Dim menu As Menuz = NewMenu()
        ' With no items, actualItem throws.
        Assert.ThrowsAny(Of Exception)(Function() menu.actualItem())
        menu.addItem("a", "", "", "")
        menu.addItem("b", "", "", "")
        ' An index below zero falls back to the first item.
        menu.index = -1
        Assert.Equal("a", menu.actualItem().name)
        menu.index = 1
        Assert.Equal("b", menu.actualItem().name)
    End Sub

    <Fact>
    Public Sub AnItemWithAnImageFileDrawsItAsThePreview()
        ' Three bytes are enough, since the test only checks that they are read as the texture's
        ' data.
        File.WriteAllBytes("preview.png", {1, 2, 3})
        Dim menu As Menuz = NewMenu("a")
        Dim withImage As Menuz.TMenuItem = menu.addItem("b", "b", "", "", "preview.png")
        ' An item added without an image path draws no texture.
        Assert.False(menu.items(0).bDrawTexture)
        Assert.Equal(New Byte() {1, 2, 3}, withImage.texturePreview.Data)
        ' startUp is run again with the factors 2 and 0.5, and the sprite's placement is checked
        ' at these factors.
        menu.startUp(2, 0.5)
        menu.Show()
        menu.index = 1
        Dim sprite As DrawCall = Frame(menu).Single(Function(d) d.Kind = "Sprite")
        Assert.Same(withImage.texturePreview, sprite.Texture)
        ' The selected item's preview is drawn at 1000, 62.5, 100 pixels square.
        Assert.Equal({1000.0F, 62.5F, 100, 100}, {sprite.X, sprite.Y, sprite.Width, sprite.Height})
    End Sub

    <Fact>
    Public Sub TickDrawsNothingWhileHiddenThenTheTitleAndRowsScaled()
        Dim menu As Menuz = NewMenu("a", "b", "c")
        ' While the menu is hidden, Tick draws nothing.
        Assert.Empty(Frame(menu))
        menu.startUp(2, 0.5)
        menu.Show()
        ' Only the white texts are kept, which leaves out the black shadow copies.
        Dim texts As List(Of DrawCall) = Frame(menu).Where(Function(d) d.Kind = "Text" AndAlso d.Color = Color.White).ToList()
        Assert.Equal({"Title", "a text", "b text", "c text"}, texts.Select(Function(d) d.Text).ToArray())
        ' At these factors the title is at 12.5 and the rows follow 12.5 apart, starting at 32.5.
        Assert.Equal({12.5F, 32.5F, 45, 57.5F}, texts.Select(Function(d) d.Y).ToArray())
        Assert.True(texts.All(Function(d) d.X = 40))
    End Sub

    <Fact>
    Public Sub TickDrawsTheUnderlineUnderTheSecondRowAfterOneDown()
        Dim menu As Menuz = NewMenu("a", "b", "c")
        menu.Show()
        ' One Down moves the selection to the second row.
        menu.keydown(Keys.Down)
        Dim lines As List(Of DrawCall) = Frame(menu).Where(Function(d) d.Kind = "Line").ToList()
        ' Two lines mark the selected row: a black one drawn first, then a white one.
        Assert.Equal({Color.Black, Color.White}, lines.Select(Function(d) d.Color).ToArray())
        ' The black line is at 115 and the white one 2 pixels above it, at 113.
        Assert.Equal({25 + 40 + 25 + 25, 25 + 40 + 23 + 25}, lines.Select(Function(d) CInt(d.Y)).ToArray())
    End Sub

    <Fact>
    Public Sub BackgroundStyleMarksTheSelectedRowWithoutLines()
        Dim menu As Menuz = NewMenu("a", "b")
        ' With lineSelectionStyle off, the selected row is marked by its colour and a background
        ' rectangle.
        menu.lineSelectionStyle = False
        menu.Show()
        Dim drawn As List(Of DrawCall) = Frame(menu)
        Assert.DoesNotContain(drawn, Function(d) d.Kind = "Line")
        Assert.Equal(menu.textSelColor, drawn.Single(Function(d) d.Text = "a text").Color)
        Assert.Equal(menu.textColor, drawn.Single(Function(d) d.Text = "b text").Color)
        ' Exactly one rectangle uses the selected background colour.
        Assert.Single(drawn, Function(d) d.Kind = "Rectangle" AndAlso d.Color = menu.textSelBackColor)
    End Sub

    <Fact>
    Public Sub BorderReplacesTheShadowCopies()
        Dim menu As Menuz = NewMenu("a")
        menu.items(0).descriptionAdd2 = "value"
        menu.Show()
        ' By default each of the three texts, the title, the row and the descriptionAdd2 value,
        ' gets a black shadow copy.
        Assert.Equal(3, Frame(menu).Where(Function(d) d.Kind = "Text" AndAlso d.Color = Color.Black).Count)
        menu.useBorderInsteadOfShadow(True)
        Dim drawn As List(Of DrawCall) = Frame(menu)
        ' With a border, black is used only for rectangles.
        Assert.DoesNotContain(drawn, Function(d) d.Color = Color.Black AndAlso d.Kind <> "Rectangle")
        Assert.True(drawn.Where(Function(d) d.Kind = "Text").All(Function(d) d.Font.Effect = FontEffect.Border))
        ' The descriptionAdd2 value is right-aligned.
        Assert.Equal(TextAlignment.Right, drawn.Single(Function(d) d.Text = "value").Alignment)
    End Sub

    <Fact>
    Public Sub FullDescriptionGoesUnderTheListOrOnTheRight()
        Dim menu As Menuz = NewMenu("a", "b", "c")
        menu.items(0).description_full.AddRange({"one", "two"})
        menu.Show()
        Dim drawn As List(Of DrawCall) = Frame(menu)
        ' Under the list, the full description lines are at 145 and 165, 20 apart.
        Assert.Equal({145.0F, 165}, drawn.Where(Function(d) d.Text = "one" OrElse d.Text = "two").Where(Function(d) d.Color = Color.White).Select(Function(d) d.Y).ToArray())
        ' A 2-pixel-high rectangle at 142 separates them from the list.
        Assert.Single(drawn, Function(d) d.Kind = "Rectangle" AndAlso d.Y = 142 AndAlso d.Height = 2)
        menu.full_descriptionPos = Menuz.descrPosition.right
        drawn = Frame(menu).Where(Function(d) (d.Text = "one" OrElse d.Text = "two") AndAlso d.Color = Color.White).ToList()
        ' On the right they start at 310 and sit 16 apart, all at an X of 420.
        Assert.Equal({310.0F, 326}, drawn.Select(Function(d) d.Y).ToArray())
        Assert.True(drawn.All(Function(d) d.X = 420))
    End Sub

    <Fact>
    Public Sub KeysMoveAndWrapAndEnterChooses()
        Dim menu As Menuz = NewMenu("a", "b", "c")
        ' Keys are ignored while the menu is hidden.
        menu.keydown(Keys.Down)
        Assert.Equal(0, menu.index)
        menu.Show()
        ' Up from the first item wraps to the last, and Down from the last wraps back to the
        ' first.
        menu.keydown(Keys.Up)
        Assert.Equal(2, menu.index)
        menu.keydown(Keys.Down)
        Assert.Equal(0, menu.index)
        ' Enter returns True, and keys the menu does not use return False.
        Assert.True(menu.keydown(Keys.Enter))
        Assert.False(menu.keydown(Keys.A))
    End Sub

    <Fact>
    Public Sub AKeyWhileShownStopsPhoneScriptsTheGameStarted()
        Dim menu As Menuz = NewMenu("a")
        menu.Show()
        ' The game starts a phone script after Show.
        Native.Function.Call("START_NEW_SCRIPT", "SPcellphoneNetwork", 16888)
        Native.Function.Log.Clear()
        menu.keydown(Keys.Down)
        ' Only the running script is terminated before the phone is destroyed. The GET_NUMBER
        ' queries are left out of the comparison.
        Assert.Equal({"TERMINATE_ALL_SCRIPTS_WITH_THIS_NAME SPcellphoneNetwork", "DESTROY_MOBILE_PHONE"}, Logged().Where(Function(l) Not l.StartsWith("GET_NUMBER")).ToArray())
    End Sub

    <Fact>
    Public Sub TypedTextGoesIntoTheSelectedItem()
        Dim menu As Menuz = NewMenu("a")
        ' Without Shift, letters come out lower case and Space adds a space, while Tab and Up add
        ' nothing. D2, NumPad3 and OemMinus add 2, 3 and -.
        For Each key As Keys In {Keys.H, Keys.Space, Keys.Tab, Keys.Up, Keys.D2, Keys.NumPad3, Keys.OemMinus}
            menu.getKeyInput(key)
        Next
        Game.KeysHeld.Add(Keys.ShiftKey)
        For Each key As Keys In {Keys.I, Keys.D1, Keys.D6, Keys.OemMinus, Keys.ShiftKey}
            menu.getKeyInput(key)
        Next
        Assert.Equal("h 23-I!6_", menu.items(0).descriptionAdd)
        ' Back removes the last character and returns the text.
        Assert.Equal("h 23-I!6", menu.getKeyInput(Keys.Back))
    End Sub

    <Fact>
    Public Sub NumbersAcceptOnlyWhatTheyAllow()
        Dim menu As Menuz = NewMenu("a")
        ' An integer takes a leading minus and digits and drops letters, giving -42.
        For Each key As Keys In {Keys.OemMinus, Keys.D4, Keys.A, Keys.NumPad2}
            menu.getKeyInputInteger(key)
        Next
        Assert.Equal("-42", menu.items(0).descriptionAdd)
        menu.items(0).descriptionAdd = ""
        ' With True the minus is refused, so only the 7 is kept.
        menu.getKeyInputInteger(Keys.Subtract, True)
        Assert.Equal("7", menu.getKeyInputInteger(Keys.D7, True))
        menu.items(0).descriptionAdd = ""
        ' A Double also accepts the keypad minus and a period, giving -1.5.
        For Each key As Keys In {Keys.Subtract, Keys.D1, Keys.B, Keys.OemPeriod, Keys.D5}
            menu.getKeyInputDouble(key)
        Next
        Assert.Equal("-1.5", menu.items(0).descriptionAdd)
    End Sub

    <Fact>
    Public Sub MouseMovesTheCursorAndLinksOverARow()
        Dim menu As Menuz = NewMenu("a", "b")
        menu.mouseEnabled = True
        menu.Show()
        ' The cursor texture is 11 and any other texture is 12, so the drawn sprite shows which
        ' one is in use.
        Native.Function.Handlers("GET_TEXTURE") = Function(a) If(a(1) = "mousepointer", 11, 12)
        Game.Mouse.MovementPixel = New Point(50, 32)
        ' A movement of 50, 32 is expected to put the cursor at 100, 64 pixels, sent as fractions
        ' of the 1680x1050 screen.
        menu.main_tick()
        Dim sprite As Object() = Calls("DRAW_SPRITE").Last()
        Assert.Equal({11.0, Math.Round(100 / 1680, 6), Math.Round(64 / 1050, 6)}, {CDbl(sprite(0)), Math.Round(sprite(1), 6), Math.Round(sprite(2), 6)})
        Game.Mouse.MovementPixel = Point.Empty
        ' After a frame has been drawn, the cursor, which has not moved, is over a row and the
        ' other texture is drawn.
        Frame(menu)
        menu.main_tick()
        Assert.Equal(12, Calls("DRAW_SPRITE").Last()(0))
        ' Camera controls are switched off and the texture dictionary is loaded once, not on every
        ' tick.
        Assert.Single(Calls("SET_GAME_CAMERA_CONTROLS_ACTIVE"))
        Assert.Single(Calls("LOAD_TXD"))
        ' A huge movement clamps the cursor to the screen's edge, 1 across and 0 down.
        Game.Mouse.MovementPixel = New Point(5000, -5000)
        menu.main_tick()
        Assert.Equal({1.0, 0.0}, {CDbl(Calls("DRAW_SPRITE").Last()(1)), CDbl(Calls("DRAW_SPRITE").Last()(2))})
        menu.mouseEnabled = False
        ' Turning the mouse off gives the camera controls back with a 1.
        menu.main_tick()
        Assert.Equal({0, 1}, Calls("SET_GAME_CAMERA_CONTROLS_ACTIVE").Select(Function(a) CInt(a(0))).ToArray())
    End Sub

    <Fact>
    Public Sub PadMovesChoosesAndGoesBack()
        Dim menu As Menuz = NewMenu("a", "b")
        menu.Show()
        Dim button As Integer = -1
        ' Only the button held in the button variable reads as just pressed.
        Native.Function.Handlers("IS_USING_CONTROLLER") = Function(a) True
        Native.Function.Handlers("IS_BUTTON_JUST_PRESSED") = Function(a) a(1) = button
        ' Button 9 moves down one row, and main_tick returns False for a move.
        button = 9
        Assert.False(menu.main_tick())
        Assert.Equal(1, menu.index)
        button = 8
        menu.main_tick()
        Assert.Equal(0, menu.index)
        ' Button 16 chooses the item: main_tick returns True and bEnterPressed is set.
        button = 16
        Assert.True(menu.main_tick())
        Assert.True(menu.bEnterPressed)
        ' Button 17 goes back: main_tick returns False, the menu is hidden and bBBackPressed is
        ' set.
        button = 17
        Assert.False(menu.main_tick())
        Assert.False(menu.bMenuON)
        Assert.True(menu.bBBackPressed)
    End Sub
End Class
