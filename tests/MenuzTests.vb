Public Class MenuzTests
    Inherits GameTest

    Private Function NewMenu(ByVal ParamArray names As String()) As Menuz
        Dim menu As New Menuz("Title")
        For Each n As String In names
            menu.addItem(n, n & " text", "", "")
        Next
        menu.startUp(1, 1)
        Return menu
    End Function

    <Fact>
    Public Sub TickDrawsTheUnderlineUnderTheSecondRowAfterOneDown()
        Dim menu As Menuz = NewMenu("a", "b", "c")
        menu.Show()
        menu.keydown(Keys.Down)
        Dim g As New Graphics
        menu.Tick(g)
        Dim underline As DrawCall = g.Drawn.Last(Function(d) d.Kind = "Line")
        Assert.Equal(25 + 40 + 23 + 25, underline.Y)
        Assert.Equal(Drawing.Color.White, underline.Color)
    End Sub
End Class
