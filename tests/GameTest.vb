Imports System.IO

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' Plays the host's part before each test: the game's folder with its Scripts folder as the working
' folder, no App.ini yet, and the game's stand-in back in its first state.
Public MustInherit Class GameTest
    Protected Shared ReadOnly GameFolder As String = Path.Combine(Path.GetTempPath(), "game-" & Process.GetCurrentProcess().Id)

    Sub New()
        Directory.CreateDirectory(Path.Combine(GameFolder, "Scripts"))
        Directory.SetCurrentDirectory(GameFolder)
        File.Delete(Path.Combine("Scripts", "App.ini"))
        Native.Function.Reset()
        World.Peds.Clear() : World.Vehicles.Clear() : World.Objects.Clear()
        Game.Resolution = New Drawing.Size(1680, 1050)
        Game.LocalPlayer = New Player
        Game.CurrentCamera = New Camera
        Game.KeysHeld.Clear()
        Game.Mouse.MovementPixel = Drawing.Point.Empty
    End Sub

    ' The calls logged under a native's name, whatever its case.
    Protected Function Calls(ByVal name As String) As List(Of Object())
        Return Native.Function.Log.FindAll(Function(c) String.Equals(c.Name, name, StringComparison.OrdinalIgnoreCase)).ConvertAll(Function(c) c.Args)
    End Function

    ' Each logged call as its name and first argument, in order.
    Protected Function Logged() As List(Of String)
        Return Native.Function.Log.Select(Function(c) c.Name & If(c.Args.Length > 0, " " & Convert.ToString(c.Args(0)), "")).ToList()
    End Function

    ' What the code printed while running the action.
    Protected Function Printed(ByVal action As Action) As String
        Dim out As New StringWriter
        Dim before As TextWriter = Console.Out
        Console.SetOut(out)
        Try
            action()
        Finally
            Console.SetOut(before)
        End Try
        Return out.ToString()
    End Function
End Class
