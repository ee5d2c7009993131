' Stand-in for the game's script API (namespace GTA): the game itself, as the script hook shows it
' to a script. A caller sets the resolution, the keys held and the mouse movement; waits really
' wait, texts are printed and screen fades are logged with the native calls.
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Windows.Forms

Namespace GTA

    Public Class GameConsole
        Public Sub Print(ByVal text As String)
            System.Console.WriteLine(text)
        End Sub
    End Class

    Public Class Mouse
        Public MovementPixel As Point
    End Class

    Public Class Game
        Public Shared Resolution As New Size(1680, 1050)
        Public Shared LocalPlayer As New Player
        Public Shared CurrentCamera As New Camera
        Public Shared ReadOnly Mouse As New Mouse
        Public Shared ReadOnly Console As New GameConsole
        Public Shared ReadOnly KeysHeld As New HashSet(Of Keys)

        Public Shared Function isKeyPressed(ByVal key As Keys) As Boolean
            Return KeysHeld.Contains(key)
        End Function

        Public Shared Sub WaitInCurrentScript(ByVal ms As Integer)
            Threading.Thread.Sleep(ms)
        End Sub

        Public Shared Sub DisplayText(ByVal text As String)
            Console.Print(text)
        End Sub

        Public Shared Sub FadeScreenOut(ByVal ms As Integer, ByVal bWait As Boolean)
            Native.Function.Call("Game.FadeScreenOut", ms, bWait)
        End Sub

        Public Shared Sub FadeScreenIn(ByVal ms As Integer, ByVal bWait As Boolean)
            Native.Function.Call("Game.FadeScreenIn", ms, bWait)
        End Sub
    End Class

End Namespace
