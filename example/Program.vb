Imports System.Windows.Forms

' Plays the host's part for one menu: the game's folder layout, the script's objects, a key press,
' a frame, Enter, and the chosen item's name shown as a message.
Module Program
    Sub Main()
        IO.Directory.CreateDirectory("Scripts")
        Dim calls As New SomeNativeCalls()
        Dim menu As New Menuz("Example menu")
        menu.addItem("first", "First item", "", "")
        menu.addItem("second", "Second item", "", "")
        menu.addItem("third", "Third item", "", "")
        menu.startUp(calls.getWidthCoef, calls.getHeightCoef)
        menu.Show()
        menu.keydown(Keys.Down)

        Dim frame As New GTA.Graphics
        menu.Tick(frame)
        Console.WriteLine("Menu frame:")
        PrintDrawn(frame)

        If menu.keydown(Keys.Enter) Then
            Dim msg As New SomeNativeCalls.TDisplayMsg
            msg.Display("Chosen: " & menu.actualItem.name)
            Dim msgFrame As New GTA.Graphics
            msg.Tick(New GTA.GraphicsEventArgs(msgFrame))
            Console.WriteLine("Message frame:")
            PrintDrawn(msgFrame)
        End If
        menu.Hide()
    End Sub

    Sub PrintDrawn(ByVal g As GTA.Graphics)
        For Each d As GTA.DrawCall In g.Drawn
            Console.WriteLine("  {0,-9} {1,-24} x={2,7:0.0} y={3,7:0.0} w={4,7:0.0} h={5,7:0.0} {6}", d.Kind, d.Text, d.X, d.Y, d.Width, d.Height, d.Color.Name)
        Next
    End Sub
End Module
