' Builds an on-screen list menu for a game script. Callers add TMenuItem entries, call startUp
' with the screen scaling factors, then call Show. Each frame they pass drawing to Tick, key
' presses to keydown or the getKeyInput functions, and polling to main_tick. Show terminates the
' three SPcellphone scripts and Hide reloads and restarts them, with shouldRestorePhoneScripts
' making that restart happen once per Show. The selected row lives in index, which keydown wraps
' and remove clamps; Tick reads it to highlight the row and draw its preview and full description,
' and sets bMouseOver, which main_tick uses for its software cursor.
Imports GTA
Imports GTA.Native
Imports System.Windows.Forms
Imports System.Collections.Generic
Imports System.Drawing


Public Class Menuz

    ''' <summary>
    ''' One menu row. description, descriptionAdd and descriptionAdd2 form the row text,
    ''' description_full holds extra lines drawn only while the row is selected, and oVariable
    ''' carries a caller value that this class never reads.
    ''' </summary>
    Public Class TMenuItem

        Public description, descriptionAdd, descriptionAdd2 As String
        Public imgPreview As String
        Public texturePreview As GTA.Texture
        ''' <summary>
        ''' Set only when the image file existed and loaded as a texture; Tick checks it before
        ''' drawing the preview.
        ''' </summary>
        Public bDrawTexture As Boolean = False
        Public name As String
        ''' <summary>
        ''' Multiplies the base preview size in Tick; 1 keeps the 200 by 200 base before height
        ''' scaling.
        ''' </summary>
        Public imageScale As Double = 1
        Public description_full As New List(Of String)
        Public oVariable As Object = Nothing
        Public bTextImput As Boolean = False

        Sub New(ByVal sDescr As String, ByVal sImg As String)
            description = sDescr
            imgPreview = sImg
            ' A missing file, or one that fails to load, leaves texturePreview unset and
            ' bDrawTexture False, so the item has no preview; the load exception is swallowed.
            If System.IO.File.Exists(sImg) Then
                Try
                    texturePreview = New GTA.Texture(System.IO.File.ReadAllBytes(imgPreview))
                    bDrawTexture = True
                Catch
                End Try
            End If

            ' Creating any item sets the shared flag, so the next main_tick with the mouse enabled
            ' switches game camera controls off again.
            bInitMouse = True
        End Sub
    End Class

    Enum descrPosition
        right = 0
        bottom = 1
    End Enum

    ''' <summary>
    ''' Base preview size in unscaled units; Tick multiplies both sides by height_Coef (not
    ''' width_Coef) and by imageScale.
    ''' </summary>
    Private Shared textureWidth As Short = 200
    Private Shared textureHeight As Short = 200
    ''' <summary>
    ''' Software cursor position in screen pixels, advanced by main_tick from mouse movement and
    ''' clamped to the resolution; only X and Y are used.
    ''' </summary>
    Public fakeMousePos As GTA.Vector3
    Public mouseEnabled As Boolean = False
    Private shouldRestorePhoneScripts As Boolean = False
    ''' <summary>
    ''' Shared by every menu instance: True means the next main_tick with mouseEnabled must disable
    ''' camera controls, after which bFinishMouse arranges their later restore.
    ''' </summary>
    Public Shared bInitMouse As Boolean = False
    Public bMenuON As Boolean = False
    ''' <summary>
    ''' Selected row; -1 means no selection, which remove produces when the list empties. addItem
    ''' turns -1 back into 0, and Tick skips selection drawing while it is -1.
    ''' </summary>
    Public index As Int16 = 0
    Public items As New List(Of TMenuItem)
    Private tmpItem As TMenuItem
    ''' <summary>
    ''' Scaling factors set by startUp; a width_Coef of 0 is how Show detects that startUp was never
    ''' called.
    ''' </summary>
    Private width_Coef As Double = 0
    Private height_Coef As Double = 0
    Public textColor As System.Drawing.Color = Color.White
    Public textShadowColor As System.Drawing.Color = Color.Black
    Public textBorderColor As Color = Color.Black
    ''' <summary>
    ''' Chooses a font border effect instead of a shadow drawn as offset text; set it through
    ''' useBorderInsteadOfShadow so the fonts are rebuilt.
    ''' </summary>
    Private bUseBorderInsteadOfShadow As Boolean = False
    Public borderSize As Double = 1
    Public textBackColor As System.Drawing.Color = Color.FromArgb(100, 0, 0, 0)
    Public textSelColor As System.Drawing.Color = Color.FromArgb(255, 185, 185, 185)
    Public textSelBackColor As System.Drawing.Color = Color.FromArgb(255, 255, 255, 255)
    ''' <summary>
    ''' Row spacing in unscaled units. Row i sits at lineHeight + spaceAfterTitle + lineHeight * i,
    ''' so with the defaults row 2 is at 25 + 40 + 50 = 115 before height_Coef.
    ''' </summary>
    Public lineHeight As Int16 = 25
    Public menuTitle As String = ""
    Public textureLeft As Int16 = 500
    Public textureTop As Int16 = 100
    Public player As GTA.Player
    Public lineSelectionStyle As Boolean = True
    Public spaceAfterTitle As Int16 = 40
    Public YOffset As Int16 = 0
    ''' <summary>
    ''' Alignment used when drawing descriptionAdd2 inside its rectangle; the integer is converted
    ''' to the library's TextAlignment enum.
    ''' </summary>
    Public descrAdd2Aligment As GTA.TextAlignment = 4
    Public textAddWidth As Int16 = 400
    ''' <summary>
    ''' Width of each row's background bar; also the x offset used when full descriptions are drawn
    ''' to the right.
    ''' </summary>
    Public backGroundWidth As Int16 = 400
    ''' <summary>
    ''' When True, Show returns the selection to the first row.
    ''' </summary>
    Public bResetIndexOnShow As Boolean = False
    Public full_descriptionPos As descrPosition = descrPosition.bottom

    Sub New(ByVal sTitle As String)
        menuTitle = sTitle
        player = Game.LocalPlayer
        width_Coef = 0
        height_Coef = 0

        ' -1 converted to Bone is compared with 0 and is unequal, so this block runs on every
        ' construction: it terminates all three cellphone scripts, reloads them and starts only
        ' SPcellphone.
        Dim boneAux As GTA.Bone = CType(-1, GTA.Bone)
        If boneAux <> 0 Then
            Native.Function.Call("TERMINATE_ALL_SCRIPTS_WITH_THIS_NAME", "SPcellphoneMain")
            Native.Function.Call("TERMINATE_ALL_SCRIPTS_WITH_THIS_NAME", "SPcellphone")
            Native.Function.Call("TERMINATE_ALL_SCRIPTS_WITH_THIS_NAME", "SPcellphoneNetwork")
            ' Short pause after termination before the scripts are requested again.
            GTA.Game.WaitInCurrentScript(100)

            Native.Function.Call("REQUEST_SCRIPT", "SPcellphoneMain")
            Native.Function.Call("REQUEST_SCRIPT", "SPcellphone")
            Native.Function.Call("REQUEST_SCRIPT", "SPcellphoneNetwork")

            ' Yields 5 ms at a time until all three scripts report loaded; there is no timeout.
            While Not Native.Function.Call(Of Boolean)("HAS_SCRIPT_LOADED", "SPcellphone") OrElse Not Native.Function.Call(Of Boolean)("HAS_SCRIPT_LOADED", "SPcellphoneMain") OrElse Not Native.Function.Call(Of Boolean)("HAS_SCRIPT_LOADED", "SPcellphoneNetwork")
                GTA.Game.WaitInCurrentScript(5)
            End While

            Native.Function.Call("START_NEW_SCRIPT", "SPcellphone", 16888)
        End If

    End Sub

    ''' <summary>
    ''' Returns the selected item, or the first one when index is -1, and throws on an empty list.
    ''' It relies on keydown and remove keeping index inside the list.
    ''' </summary>
    Function actualItem() As TMenuItem
        If items.Count = 0 Then Throw New Exception("No items found on menu...")
        If index > -1 Then
            Return items.Item(index)
        Else
            Return items.Item(0)
        End If
    End Function

    ''' <summary>
    ''' Requires startUp first; otherwise it only shows a reminder and leaves the menu off. Opening
    ''' destroys the phone, terminates the cellphone scripts and marks them for restart so the
    ''' matching Hide brings them back.
    ''' </summary>
    Public Sub Show()

        If width_Coef = 0 Then
            GTA.Game.DisplayText(menuTitle & "  -  You forgot to startup the menu :)")
            Exit Sub
        End If

        bMenuON = True

        GTA.Native.Function.Call("DESTROY_MOBILE_PHONE")
        GTA.Native.Function.Call("TERMINATE_ALL_SCRIPTS_WITH_THIS_NAME", "SPcellphone")
        GTA.Native.Function.Call("TERMINATE_ALL_SCRIPTS_WITH_THIS_NAME", "SPcellphoneMain")
        GTA.Native.Function.Call("TERMINATE_ALL_SCRIPTS_WITH_THIS_NAME", "SPcellphoneNetwork")
        If bResetIndexOnShow Then index = 0
        shouldRestorePhoneScripts = True
    End Sub
    ''' <summary>
    ''' The flag is cleared before reloading, so the restart happens once per Show, and a second
    ''' Hide only turns the menu off. Any exception during the reload is swallowed with the flag
    ''' already False, so nothing retries it.
    ''' </summary>
    Sub Hide()
        bMenuON = False
        Try
            If shouldRestorePhoneScripts Then
                shouldRestorePhoneScripts = False

                Native.Function.Call("REQUEST_SCRIPT", "SPcellphoneMain")
                Native.Function.Call("REQUEST_SCRIPT", "SPcellphone")
                Native.Function.Call("REQUEST_SCRIPT", "SPcellphoneNetwork")

                ' Waits until all three scripts are loaded before starting any of them.
                While Not Native.Function.Call(Of Boolean)("HAS_SCRIPT_LOADED", "SPcellphoneMain") OrElse Not Native.Function.Call(Of Boolean)("HAS_SCRIPT_LOADED", "SPcellphone") OrElse Not Native.Function.Call(Of Boolean)("HAS_SCRIPT_LOADED", "SPcellphoneNetwork")
                    GTA.Game.WaitInCurrentScript(5)
                End While

                Native.Function.Call("START_NEW_SCRIPT", "SPcellphoneMain", 16888)
                Native.Function.Call("START_NEW_SCRIPT", "SPcellphone", 16888)
                Native.Function.Call("START_NEW_SCRIPT", "SPcellphoneNetwork", 16888)

            End If
        Catch
        End Try

    End Sub

    ''' <summary>
    ''' Rebuilds both fonts and must run after height_Coef is set; startUp calls it for that reason.
    ''' The full-description font scales with height_Coef (hCoef 0.75 gives 15 px) while the row
    ''' font stays at 20 px. With the flag False the new fonts have no border, and drawTextAuxEffect
    ''' draws a shadow copy instead.
    ''' </summary>
    Sub useBorderInsteadOfShadow(ByVal bUseBorder As Boolean)
        bUseBorderInsteadOfShadow = bUseBorder

        fontAux = New GTA.Font(20, GTA.FontScaling.Pixel)
        fontFullDescr = New GTA.Font(Math.Round(20 * height_Coef, 0), GTA.FontScaling.Pixel)
        If bUseBorderInsteadOfShadow Then

            fontAux.Effect = FontEffect.Border
            fontAux.EffectColor = textBorderColor
            fontAux.EffectSize = borderSize

            fontFullDescr.Effect = FontEffect.Border
            fontFullDescr.EffectColor = textBorderColor
            fontFullDescr.EffectSize = borderSize

        End If

    End Sub

    ''' <summary>
    ''' Must be called before Show: it stores the scaling factors and rebuilds the fonts with them.
    ''' Passing wCoef of 0 leaves Show refusing to open.
    ''' </summary>
    Public Sub startUp(ByVal wCoef As Double, ByVal hCoef As Double)
        width_Coef = wCoef
        height_Coef = hCoef
        useBorderInsteadOfShadow(bUseBorderInsteadOfShadow)

    End Sub

    ''' <summary>
    ''' Creates the item (loading its preview if the path exists) and appends it. An index of -1
    ''' becomes 0 so the new item is selectable. Returns the item so callers can fill
    ''' description_full, imageScale or other fields.
    ''' </summary>
    Public Function addItem(ByVal sName As String, ByVal sDescr As String, ByVal sDescrAdd As String, ByVal sDescrAdd2 As String, Optional ByVal sImg As String = "", Optional ByVal sVariable As Object = Nothing) As TMenuItem
        tmpItem = New TMenuItem(sDescr, sImg)
        tmpItem.name = sName
        tmpItem.descriptionAdd = sDescrAdd
        tmpItem.descriptionAdd2 = sDescrAdd2
        tmpItem.oVariable = sVariable
        items.Add(tmpItem)
        If index = -1 Then
            index = 0
        End If
        Return tmpItem
    End Function

    ''' <summary>
    ''' With a name, removes the first item with that name, and Exit For stops the enumeration right
    ''' after the list changes. With no name, removes the selected item. The clamp then keeps index
    ''' in range: removing the last of three items at index 2 leaves 1, and emptying the list leaves
    ''' -1.
    ''' </summary>
    Sub remove(Optional ByVal sName As String = "")
        If sName <> "" Then
            For Each item As TMenuItem In items
                If item.name = sName Then items.Remove(item) : Exit For
            Next
        Else
            items.RemoveAt(index)
        End If
        If index > items.Count - 1 Then index = items.Count - 1

    End Sub

    ''' <summary>
    ''' Declared without a return type, so the item count comes back as Object.
    ''' </summary>
    Function count()
        Return items.Count
    End Function

    ''' <summary>
    ''' Changes the first matching item's description, or the selected item's when the name is
    ''' empty; an unknown name changes nothing.
    ''' </summary>
    Sub updateDescription(ByVal sName As String, ByVal sNewDescr As String)
        If sName <> "" Then
            For Each item As TMenuItem In items
                If item.name = sName Then item.description = sNewDescr : Exit For
            Next
        Else
            items.Item(index).description = sNewDescr
        End If

    End Sub
    ''' <summary>
    ''' Same lookup rule as updateDescription, applied to descriptionAdd.
    ''' </summary>
    Sub updateAdditionalDescription(ByVal sName As String, ByVal sNewDescr As String)
        If sName <> "" Then
            For Each item As TMenuItem In items
                If item.name = sName Then item.descriptionAdd = sNewDescr : Exit For
            Next
        Else
            items.Item(index).descriptionAdd = sNewDescr
        End If
    End Sub

    ''' <summary>
    ''' Same lookup rule as updateDescription, applied to descriptionAdd2.
    ''' </summary>
    Sub updateAdditionalDescription2(ByVal sName As String, ByVal sNewDescr As String)
        If sName <> "" Then
            For Each item As TMenuItem In items
                If item.name = sName Then item.descriptionAdd2 = sNewDescr : Exit For
            Next
        Else
            items.Item(index).descriptionAdd2 = sNewDescr
        End If
    End Sub

    ''' <summary>
    ''' Linear search that returns the first item with the given name, or Nothing when none matches.
    ''' </summary>
    Function findItem(ByVal sName As String) As TMenuItem
        For Each item As TMenuItem In items
            If item.name = sName Then Return item
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Row font; useBorderInsteadOfShadow replaces it, and fontFullDescr, during startUp.
    ''' </summary>
    Dim fontAux As New GTA.Font(22, GTA.FontScaling.Pixel)
    Private fontFullDescr As New GTA.Font(22, GTA.FontScaling.Pixel)
    ''' <summary>
    ''' Cursor texture handles loaded lazily by main_tick; -1 means they have not been fetched yet.
    ''' </summary>
    Private cursorIcon As Integer = -1
    Private cursorLinkIcon As Integer = 0
    ''' <summary>
    ''' Records that this menu disabled camera controls, so main_tick re-enables them once the mouse
    ''' is turned off.
    ''' </summary>
    Private bFinishMouse As Boolean = False
    Private mouseXPercent As Double
    Private mouseYPercent As Double
    ''' <summary>
    ''' Controller button codes passed to IS_BUTTON_JUST_PRESSED in main_tick.
    ''' </summary>
    Private BUTTON_A As Int16 = 16
    Private BUTTON_B As Int16 = 17
    Private BUTTON_DPAD_UP As Int16 = 8
    Private BUTTON_DPAD_DOWN As Int16 = 9
    ''' <summary>
    ''' Set by main_tick when the controller confirm or back button fires; nothing in this class
    ''' clears them, so the caller resets them after handling.
    ''' </summary>
    Public bEnterPressed As Boolean = False
    Public bBBackPressed As Boolean = False

    ''' <summary>
    ''' Draws one frame while the menu is on: the title, then each row at its computed y, then the
    ''' selected row's underline, preview texture and full description. It also recomputes
    ''' bMouseOver, and main_tick picks its cursor texture from the latest value.
    ''' </summary>
    Public Sub Tick(ByVal e As GTA.Graphics)
        If bMenuON Then

            Dim menuItemLine As Int16
            Dim itemAux As TMenuItem
            Dim separatorY As Int16
            Dim desc As String

            drawTextAuxEffect(e, menuTitle, "", 20, lineHeight, False, fontAux)

            bMouseOver = False
            For Each itemAux In items
                ' items.IndexOf gives the row number; with default spacing row 0 lands at 65
                ' before scaling.
                menuItemLine = lineHeight + spaceAfterTitle + (lineHeight * items.IndexOf(itemAux))
                drawTextAuxEffect(e, itemAux.description + itemAux.descriptionAdd, itemAux.descriptionAdd2, 20, menuItemLine, index = items.IndexOf(itemAux), fontAux)

                ' The hover test compares the unscaled row y with the pixel cursor, accepting less
                ' than 5 units vertically and x between 20 and 250.
                If fakeMousePos.X > (20) AndAlso fakeMousePos.X < (250) AndAlso Math.Abs(fakeMousePos.Y - (lineHeight + spaceAfterTitle + (lineHeight * items.IndexOf(itemAux)))) < 5 Then bMouseOver = True
            Next

            If index > -1 Then

                If lineSelectionStyle Then


                    If Not bUseBorderInsteadOfShadow Then
                        ' The underline spans x 20 to 270 and is 3 scaled units thick: a shadow
                        ' copy at +25, then the text-coloured line at +23. With the defaults and
                        ' index 1 the line sits at (65 + 23 + 25) * height_Coef = 113 *
                        ' height_Coef.
                        e.DrawLine((20 * width_Coef), (((lineHeight + spaceAfterTitle) + 25) * height_Coef) + ((lineHeight * index) * height_Coef), 270 * width_Coef, (((lineHeight + spaceAfterTitle) + 25) * height_Coef) + ((lineHeight * index) * height_Coef), 3 * height_Coef, textShadowColor)
                    End If
                    e.DrawLine((20 * width_Coef), (((lineHeight + spaceAfterTitle) + 23) * height_Coef) + ((lineHeight * index) * height_Coef), 270 * width_Coef, (((lineHeight + spaceAfterTitle) + 23) * height_Coef) + ((lineHeight * index) * height_Coef), 3 * height_Coef, textColor)

                End If

                ' The preview moves down one row per selected index. It scales both sides by
                ' height_Coef, so its proportions are kept, and drawing errors are swallowed.
                Try
                    If items.Item(index).bDrawTexture Then e.DrawSprite(items.Item(index).texturePreview, CSng(textureLeft * width_Coef), CSng(((lineHeight * index) + textureTop) * height_Coef), CSng(textureWidth * height_Coef * items.Item(index).imageScale), CSng(textureHeight * height_Coef * items.Item(index).imageScale), 0)
                Catch
                End Try

                If full_descriptionPos = Menuz.descrPosition.right Then
                    ' Right-hand layout: lines start below the preview, so index 0 gives 100 + 210
                    ' = 310, and each further line is 16 units lower.
                    menuItemLine = ((lineHeight * index) + textureTop) + (textureHeight + 10)
                    For Each desc In items.Item(index).description_full
                        drawTextAuxEffect(e, desc, "", backGroundWidth + 20, menuItemLine, False, fontFullDescr)
                        menuItemLine += 16
                    Next
                Else
                    If items.Item(index).description_full.Count > 0 Then

                        separatorY = menuItemLine + lineHeight + 2

                        menuItemLine += 5
                        For Each desc In items.Item(index).description_full
                            drawTextAuxEffect(e, desc, "", 20, menuItemLine + lineHeight, False, fontFullDescr)
                            menuItemLine += 20
                        Next

                        ' The separator is always 2 pixels high, while its position and width
                        ' follow the scaling factors.
                        e.DrawRectangle(168 * width_Coef, separatorY * height_Coef, backGroundWidth * width_Coef, 2, textSelBackColor)
                    End If

                End If

            End If

        End If

    End Sub

    ''' <summary>
    ''' While the menu is on, first kills any running cellphone script instance, then handles the
    ''' key. Up and Down move the selection and wrap at both ends: Up at 0 goes to the last row and
    ''' Down past the end goes to 0. Enter returns True at once without touching index; everything
    ''' else returns False.
    ''' </summary>
    Public Function keydown(ByVal key As Keys) As Boolean
        If bMenuON Then

            If GTA.Native.Function.Call(Of Integer)("GET_NUMBER_OF_INSTANCES_OF_STREAMED_SCRIPT", "SPcellphone") > 0 Then GTA.Native.Function.Call("TERMINATE_ALL_SCRIPTS_WITH_THIS_NAME", "SPcellphone") : GTA.Native.Function.Call("DESTROY_MOBILE_PHONE")
            If GTA.Native.Function.Call(Of Integer)("GET_NUMBER_OF_INSTANCES_OF_STREAMED_SCRIPT", "SPcellphoneMain") > 0 Then GTA.Native.Function.Call("TERMINATE_ALL_SCRIPTS_WITH_THIS_NAME", "SPcellphoneMain") : GTA.Native.Function.Call("DESTROY_MOBILE_PHONE")
            If GTA.Native.Function.Call(Of Integer)("GET_NUMBER_OF_INSTANCES_OF_STREAMED_SCRIPT", "SPcellphoneNetwork") > 0 Then GTA.Native.Function.Call("TERMINATE_ALL_SCRIPTS_WITH_THIS_NAME", "SPcellphoneNetwork") : GTA.Native.Function.Call("DESTROY_MOBILE_PHONE")

            If key = Keys.Up Then
                index -= 1
            ElseIf key = Keys.Down Then
                index += 1
            ElseIf key = Keys.Enter Then
                Return True
            End If

            If index > items.Count - 1 Then index = 0
            If index < 0 Then index = items.Count - 1

        End If
        Return False
    End Function

    Private bMouseOver As Boolean = False
    ''' <summary>
    ''' Draws one row: a background bar 148 units right of x, the text, and textAdd2 (when
    ''' non-empty) in a textAddWidth by lineHeight rectangle. In underline style the bar always uses
    ''' textBackColor and Tick marks the selection. Otherwise a selected row switches to
    ''' textSelBackColor and textSelColor.
    ''' </summary>
    Private Sub drawTextAuxEffect(ByVal e As GTA.Graphics, ByVal text As String, ByVal textAdd2 As String, ByVal x As Double, ByVal y As Double, ByVal bSelected As Boolean, ByVal pFont As GTA.Font)
        If Not lineSelectionStyle Then

            If bSelected Then
                e.DrawRectangle(((x + 148) * width_Coef), (((y) + (pFont.Height * 0.4)) * height_Coef), backGroundWidth * width_Coef, (pFont.Height) + (7 * height_Coef), textSelBackColor)
                ' YOffset is added after scaling, so it shifts text in screen pixels; the bar does
                ' not use it.
                e.DrawText(text, (x * width_Coef), (((y)) * height_Coef) + YOffset, textSelColor, pFont)
                If textAdd2 <> "" Then e.DrawText(textAdd2, New RectangleF(x * width_Coef, ((y) * height_Coef) + YOffset, textAddWidth, lineHeight), descrAdd2Aligment, textSelColor, pFont)
            Else


                e.DrawRectangle(((x + 148) * width_Coef), (((y) + (pFont.Height * 0.4)) * height_Coef), backGroundWidth * width_Coef, (pFont.Height) + (7 * height_Coef), textBackColor)
                e.DrawText(text, (x * width_Coef), (((y)) * height_Coef) + YOffset, textColor, pFont)

                If textAdd2 <> "" Then e.DrawText(textAdd2, New RectangleF(x * width_Coef, ((y) * height_Coef) + YOffset, textAddWidth, lineHeight), descrAdd2Aligment, textColor, pFont)
            End If

        Else

            e.DrawRectangle(((x + 148) * width_Coef), (((y) + (pFont.Height * 0.4)) * height_Coef), backGroundWidth * width_Coef, (pFont.Height) + (7 * height_Coef), textBackColor)
            ' The shadow copy is drawn 2 units right and down, and only when borders are off.
            If Not bUseBorderInsteadOfShadow Then e.DrawText(text, ((x + 2) * width_Coef), ((y + 2) * height_Coef) + YOffset, textShadowColor, pFont)
            e.DrawText(text, (x * width_Coef), (((y)) * height_Coef) + YOffset, textColor, pFont)
            If textAdd2 <> "" Then
                If Not bUseBorderInsteadOfShadow Then e.DrawText(textAdd2, New RectangleF((x + 2) * width_Coef, ((y + 2) * height_Coef) + YOffset, textAddWidth, lineHeight), descrAdd2Aligment, textShadowColor, pFont)
                e.DrawText(textAdd2, New RectangleF(x * width_Coef, ((y) * height_Coef) + YOffset, textAddWidth, lineHeight), descrAdd2Aligment, textColor, pFont)
            End If
        End If


    End Sub

    ''' <summary>
    ''' Applies one key to text: listed modifier and control keys change nothing and Back deletes
    ''' the last character. Any other key is mapped from its name to a character and appended. A
    ''' Shift read from the game upper-cases letters and turns digit-row keys into symbols; D6 has
    ''' no symbol entry, so it stays 6.
    ''' </summary>
    Private Sub getInputAux(ByVal key As Keys, ByRef text As String)

        If key = Keys.RWin OrElse key = Keys.LWin OrElse key = Keys.Delete OrElse key = Keys.Alt OrElse key = Keys.Control OrElse key = Keys.ControlKey OrElse key = Keys.LControlKey OrElse key = Keys.RControlKey OrElse key = Keys.LMenu OrElse key = Keys.RMenu OrElse key = Keys.Capital OrElse key = Keys.Return OrElse key = Keys.Tab OrElse key = Keys.Menu Then
        ElseIf key = Keys.Back Then
            If text.Length > 0 Then text = text.Substring(0, text.Length - 1)
        Else

            Dim keyText As String = key.ToString.ToLower
            ' Period-like keys become '.', and none of the later checks match '.', so it is kept.
            If key = Keys.OemPeriod OrElse key = Keys.Decimal OrElse key = Keys.Oemtilde Then keyText = "."
            If key = Keys.ShiftKey OrElse key = Keys.RShiftKey OrElse key = Keys.LShiftKey OrElse key = Keys.ControlKey OrElse key = Keys.RControlKey OrElse key = Keys.LControlKey Then
                keyText = ""
            ElseIf keyText = "space" Then
                keyText = " "
            ElseIf keyText = "oemminus" OrElse keyText = "subtract" Then
                keyText = "-"
            ElseIf keyText = "oemplus" Then
                keyText = "+"
            ElseIf keyText.Length = 2 AndAlso keyText.Substring(0, 1) = "d" Then
                keyText = keyText.Substring(1, 1)
            ElseIf keyText.Length = 7 AndAlso keyText.Substring(0, 6) = "numpad" Then
                keyText = keyText.Substring(6, 1)
            ElseIf keyText = "up" OrElse keyText = "down" OrElse keyText = "left" OrElse keyText = "right" Then
                keyText = ""
            End If

            ' Keys not mapped above keep their lowercase name: the A key gives a, and F1 appends
            ' f1.
            If keyText <> "" Then

                If Game.isKeyPressed(Keys.ShiftKey) Then
                    If keyText = "-" Then
                        keyText = "_"
                    ElseIf key = Keys.D1 Then
                        keyText = "!"
                    ElseIf key = Keys.D2 Then
                        keyText = "@"
                    ElseIf key = Keys.D3 Then
                        keyText = "#"
                    ElseIf key = Keys.D4 Then
                        keyText = "$"
                    ElseIf key = Keys.D5 Then
                        keyText = "%"
                    ElseIf key = Keys.D7 Then
                        keyText = "&"
                    ElseIf key = Keys.D8 Then
                        keyText = "*"
                    ElseIf key = Keys.D9 Then
                        keyText = "("
                    ElseIf key = Keys.D0 Then
                        keyText = ")"
                    Else
                        keyText = keyText.ToUpper
                    End If
                End If

                text &= keyText

            End If


        End If

    End Sub

    ''' <summary>
    ''' Numeric entry into the selected item's descriptionAdd. The key is first applied to an empty
    ''' scratch string, and only if that yields a number, or the key is Back, a decimal point key or
    ''' minus, is it applied to the real text. Letters fail IsNumeric and are dropped. Returns the
    ''' updated text.
    ''' </summary>
    Public Function getKeyInputDouble(ByVal key As Keys) As String

        Dim tmptext As String = ""
        getInputAux(key, tmptext)

        If IsNumeric(tmptext) OrElse key = Keys.Back OrElse key = Keys.OemPeriod OrElse key = Keys.Decimal OrElse key = Keys.Oemtilde OrElse key = Keys.OemMinus OrElse key = Keys.Subtract Then getInputAux(key, items.Item(index).descriptionAdd)
        Return items.Item(index).descriptionAdd

    End Function

    ''' <summary>
    ''' Same filter without the decimal point keys, and with bNonNegative the minus keys are
    ''' rejected too. For example, D3 gives scratch text 3, which is numeric, so 3 is appended.
    ''' </summary>
    Public Function getKeyInputInteger(ByVal key As Keys, Optional ByVal bNonNegative As Boolean = False) As String

        Dim tmptext As String = ""
        getInputAux(key, tmptext)
        If IsNumeric(tmptext) OrElse key = Keys.Back OrElse (Not bNonNegative AndAlso (key = Keys.OemMinus OrElse key = Keys.Subtract)) Then getInputAux(key, items.Item(index).descriptionAdd)
        Return items.Item(index).descriptionAdd

    End Function

    ''' <summary>
    ''' Unfiltered text entry into the selected item's descriptionAdd; returns the new text.
    ''' </summary>
    Public Function getKeyInput(ByVal key As Keys) As String

        getInputAux(key, items.Item(index).descriptionAdd)
        Return items.Item(index).descriptionAdd

    End Function

    ''' <summary>
    ''' Per-frame polling while the menu is on: runs the software cursor when mouseEnabled and
    ''' translates controller input. Returns True only for the controller confirm button, which also
    ''' sets bEnterPressed. The back button hides the menu and sets bBBackPressed but returns False.
    ''' </summary>
    Public Function main_tick() As Boolean
        If bMenuON Then

            If mouseEnabled Then

                ' Camera controls are switched off once, and bFinishMouse remembers to turn them
                ' back on later.
                If Menuz.bInitMouse Then
                    GTA.Native.Function.Call("SET_GAME_CAMERA_CONTROLS_ACTIVE", 0)
                    Menuz.bInitMouse = False
                    bFinishMouse = True
                End If

                ' Cursor textures are fetched on first use; if the texture dictionary handle is
                ' not positive, cursorIcon stays -1 and the fetch is retried next frame.
                If cursorIcon = -1 Then
                    Dim txd As Integer = GTA.Native.Function.Call(Of Integer)("load_txd", "computer")
                    If txd > 0 Then
                        cursorIcon = GTA.Native.Function.Call(Of Integer)("GET_TEXTURE", txd, "mousepointer")
                        cursorLinkIcon = GTA.Native.Function.Call(Of Integer)("GET_TEXTURE", txd, "mouselink")
                    End If

                End If

                ' Mouse movement is doubled and the position is clamped to the screen, so on a
                ' 1920-pixel-wide screen X never exceeds 1920.
                fakeMousePos.X += (GTA.Game.Mouse.MovementPixel.X * 2)
                fakeMousePos.Y += (GTA.Game.Mouse.MovementPixel.Y * 2)
                If fakeMousePos.X < 0 Then fakeMousePos.X = 0
                If fakeMousePos.Y < 0 Then fakeMousePos.Y = 0
                If fakeMousePos.X > GTA.Game.Resolution.Width Then fakeMousePos.X = GTA.Game.Resolution.Width
                If fakeMousePos.Y > GTA.Game.Resolution.Height Then fakeMousePos.Y = GTA.Game.Resolution.Height

                ' Converts to 0 to 1 screen fractions for DRAW_SPRITE; the multiply and divide by
                ' 100 cancel, so X 960 of 1920 gives 0.5.
                mouseXPercent = ((fakeMousePos.X) * 100 / GTA.Game.Resolution.Width) / 100
                mouseYPercent = ((fakeMousePos.Y) * 100 / GTA.Game.Resolution.Height) / 100

                ' Uses the link cursor while Tick found the cursor over a row.
                If Not bMouseOver Then
                    GTA.Native.Function.Call("DRAW_SPRITE", cursorIcon, mouseXPercent, mouseYPercent, 0.04, 0.056, 0, 255, 255, 255, 255)
                Else
                    GTA.Native.Function.Call("DRAW_SPRITE", cursorLinkIcon, mouseXPercent, mouseYPercent, 0.04, 0.056, 0, 255, 255, 255, 255)
                End If


            Else
                ' The mouse was turned off after being set up, so camera controls are restored and
                ' the shared init flag is armed again.
                If bFinishMouse Then
                    Menuz.bInitMouse = True
                    bFinishMouse = False
                    GTA.Native.Function.Call("SET_GAME_CAMERA_CONTROLS_ACTIVE", 1)
                End If
            End If

            ' Handles at most one controller action per frame, in the order up, down, confirm,
            ' back.
            If GTA.Native.Function.Call(Of Boolean)("IS_USING_CONTROLLER") Then
                If GTA.Native.Function.Call(Of Boolean)("IS_BUTTON_JUST_PRESSED", 0, BUTTON_DPAD_UP) Then
                    keydown(Keys.Up)
                ElseIf GTA.Native.Function.Call(Of Boolean)("IS_BUTTON_JUST_PRESSED", 0, BUTTON_DPAD_DOWN) Then
                    keydown(Keys.Down)
                ElseIf GTA.Native.Function.Call(Of Boolean)("IS_BUTTON_JUST_PRESSED", 0, BUTTON_A) Then
                    bEnterPressed = True
                    Return True
                ElseIf GTA.Native.Function.Call(Of Boolean)("IS_BUTTON_JUST_PRESSED", 0, BUTTON_B) Then
                    Hide()
                    bBBackPressed = True
                End If
            End If


        End If
        Return False
    End Function

End Class
