' Stand-in for the game's script API (namespace GTA.Native), which only the game's script hook
' provides. Every native call is logged; its answer comes from a handler that a caller can replace.
' The built-in handlers keep the little state the library waits on or reads back; any other native
' answers False, 0 or Nothing.
Imports System.Collections.Generic

Namespace GTA.Native

    Public Class NativeCall
        Public Name As String
        Public Args As Object()
    End Class

    ' What a native writes back; a handler sets Value.
    Public Class Pointer
        Public Value As Object

        Public Sub New(ByVal t As Type)
        End Sub

        Public Shared Narrowing Operator CType(ByVal p As Pointer) As Integer
            Return CInt(p.Value)
        End Operator
        Public Shared Narrowing Operator CType(ByVal p As Pointer) As Single
            Return CSng(p.Value)
        End Operator
        Public Shared Narrowing Operator CType(ByVal p As Pointer) As Blip
            Return p.Value
        End Operator
        Public Shared Narrowing Operator CType(ByVal p As Pointer) As Camera
            Return p.Value
        End Operator
    End Class

    Public Class [Function]
        Public Shared ReadOnly Log As New List(Of NativeCall)
        Public Shared ReadOnly Handlers As New Dictionary(Of String, Func(Of Object(), Object))(StringComparer.OrdinalIgnoreCase)

        ' Built-in game state.
        Public Shared ReadOnly ScriptsLoaded As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Public Shared ReadOnly ScriptInstances As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
        Public Shared ReadOnly Loaded As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Public Shared WantedLevel, MaxWantedLevel As Integer
        Public Shared ReadOnly Viewports As New Dictionary(Of Integer, Single())
        Private Shared lastId As Integer

        Shared Sub New()
            Reset()
        End Sub

        ' Empties the log and puts the game back in its first state with the built-in handlers.
        Public Shared Sub Reset()
            Log.Clear() : Handlers.Clear() : ScriptsLoaded.Clear() : ScriptInstances.Clear() : Loaded.Clear() : Viewports.Clear()
            WantedLevel = 0 : MaxWantedLevel = 6
            ' The game and radar viewports get fixed positions and sizes in this stub, whereas in
            ' the game these come from its current screen layout.
            Viewports(1) = {0, 0, 1, 1}
            Viewports(2) = {0.02, 0.78, 0.16, 0.2}
            Handlers("REQUEST_SCRIPT") = Function(a) ScriptsLoaded.Add(a(0))
            Handlers("HAS_SCRIPT_LOADED") = Function(a) ScriptsLoaded.Contains(a(0))
            Handlers("START_NEW_SCRIPT") = Function(a) SetInstances(a(0), Instances(a(0)) + 1)
            Handlers("TERMINATE_ALL_SCRIPTS_WITH_THIS_NAME") = Function(a) SetInstances(a(0), 0) AndAlso ScriptsLoaded.Remove(a(0))
            Handlers("GET_NUMBER_OF_INSTANCES_OF_STREAMED_SCRIPT") = Function(a) Instances(a(0))
            Handlers("REQUEST_MODEL") = Function(a) Loaded.Add("model " & a(0))
            Handlers("HAS_MODEL_LOADED") = Function(a) Loaded.Contains("model " & a(0))
            Handlers("REQUEST_ANIMS") = Function(a) Loaded.Add("anims " & a(0))
            Handlers("HAVE_ANIMS_LOADED") = Function(a) Loaded.Contains("anims " & a(0))
            Handlers("GET_MAX_WANTED_LEVEL") = Function(a) SetPointer(a(0), MaxWantedLevel)
            Handlers("SET_MAX_WANTED_LEVEL") = Function(a) SetMaxWanted(a(0))
            Handlers("ALTER_WANTED_LEVEL") = Function(a) SetWanted(a(1))
            Handlers("ALTER_WANTED_LEVEL_NO_DROP") = Function(a) SetWanted(Math.Max(WantedLevel, a(1)))
            Handlers("IS_WANTED_LEVEL_GREATER") = Function(a) WantedLevel > a(1)
            For Each idNative As String In {"GET_SOUND_ID", "START_PTFX", "START_PTFX_ON_PED", "START_PTFX_ON_PED_BONE", "START_PTFX_ON_OBJ", "START_PTFX_ON_VEH", "LOAD_TXD", "GET_TEXTURE"}
                Handlers(idNative) = Function(a) NewId()
            Next
            Handlers("ADD_BLIP_FOR_COORD") = Function(a) SetPointer(a(3), New Blip With {.Position = New Vector3(a(0), a(1), a(2))})
            Handlers("GET_GAME_CAM") = Function(a) SetPointer(a(0), Game.CurrentCamera)
            Handlers("GET_GAME_VIEWPORT_ID") = Function(a) SetPointer(a(0), 1)
            Handlers("GET_RADAR_VIEWPORT_ID") = Function(a) SetPointer(a(0), 2)
            Handlers("GET_VIEWPORT_POS_AND_SIZE") = Function(a) SetViewportPointers(a)
            Handlers("SET_OBJECT_RECORDS_COLLISIONS") = Function(a) SetRecordsCollisions(a(0), a(1))
            Handlers("HAS_OBJECT_COLLIDED_WITH_ANYTHING") = Function(a) a(0).HasCollided
        End Sub

        ''' <summary>
        ''' Nothing reaches a game here: the name and arguments are logged and handed to the handler
        ''' registered under that name, if any, while the script hook runs the game's native of that
        ''' name.
        ''' </summary>
        Public Shared Sub [Call](ByVal name As String, ByVal ParamArray args As Object())
            Answer(name, args)
        End Sub

        ''' <summary>
        ''' A native with no handler, or one whose handler returns Nothing, gives the default of T
        ''' (False, 0 or Nothing) in place of the game's answer.
        ''' </summary>
        Public Shared Function [Call](Of T)(ByVal name As String, ByVal ParamArray args As Object()) As T
            Dim result As Object = Answer(name, args)
            If result Is Nothing Then Return Nothing
            Return CTypeDynamic(Of T)(result)
        End Function

        Private Shared Function Answer(ByVal name As String, ByVal args As Object()) As Object
            SyncLock Log
                Log.Add(New NativeCall With {.Name = name, .Args = args})
            End SyncLock
            Dim handler As Func(Of Object(), Object) = Nothing
            If Handlers.TryGetValue(name, handler) Then Return handler(args)
            Return Nothing
        End Function

        Private Shared Function Instances(ByVal script As String) As Integer
            Dim n As Integer = 0
            ScriptInstances.TryGetValue(script, n)
            Return n
        End Function
        Private Shared Function SetInstances(ByVal script As String, ByVal n As Integer) As Boolean
            ScriptInstances(script) = n
            Return True
        End Function
        Private Shared Function SetPointer(ByVal p As Pointer, ByVal value As Object) As Boolean
            p.Value = value
            Return True
        End Function
        Private Shared Function SetMaxWanted(ByVal stars As Integer) As Boolean
            MaxWantedLevel = stars
            Return True
        End Function
        Private Shared Function SetWanted(ByVal stars As Integer) As Boolean
            WantedLevel = Math.Min(stars, MaxWantedLevel)
            Return True
        End Function
        Private Shared Function NewId() As Integer
            lastId += 1
            Return lastId
        End Function
        Private Shared Function SetViewportPointers(ByVal a As Object()) As Boolean
            Dim v As Single() = Viewports(a(0))
            For i As Integer = 0 To 3
                a(i + 1).Value = v(i)
            Next
            Return True
        End Function
        Private Shared Function SetRecordsCollisions(ByVal o As [Object], ByVal bRecord As Boolean) As Boolean
            o.RecordsCollisions = bRecord
            If Not bRecord Then o.HasCollided = False
            Return True
        End Function
    End Class

End Namespace

' SomeNativeCalls imports both GTA.Native and System.Reflection, which has a Pointer of its own; a type
' of the global namespace is found before any import, so this one settles the name.
Public Class Pointer
    Inherits GTA.Native.Pointer
    Public Sub New(ByVal t As Type)
        MyBase.New(t)
    End Sub
End Class
