' Stand-in for the game's script API (namespace GTA): players, peds, vehicles, objects, cameras and
' blips as plain properties. There is no physics: tasks, animations, forces, ragdolls, attachments
' and explosions are recorded so that a caller can read them.
Imports System.Collections.Generic

Namespace GTA

    Public MustInherit Class Entity
        Public Property Position As Vector3
        Public Property Rotation As Vector3
        Public ReadOnly Forces As New List(Of Vector3)
        Public NoLongerNeededCalled As Boolean

        Public Function GetOffsetPosition(ByVal offset As Vector3) As Vector3
            Return Position + offset.Rotate(Rotation)
        End Function
        ''' <summary>
        ''' Nothing moves in this stub: the direction is only added to Forces and the rotation
        ''' argument is dropped, whereas in the game the force pushes the entity.
        ''' </summary>
        Public Sub ApplyForce(ByVal direction As Vector3, Optional ByVal rotation As Vector3 = Nothing)
            Forces.Add(direction)
        End Sub
        Public Sub NoLongerNeeded()
            NoLongerNeededCalled = True
        End Sub
    End Class

    Public Class Player
        Public Character As New Ped
    End Class

    Public Class AnimationSet
        Public ReadOnly Name As String
        Public Sub New(ByVal name As String)
            Me.Name = name
        End Sub
    End Class

    ' An animation plays only once the game has loaded its set.
    Public Class PedAnimation
        Public ReadOnly Playing As New List(Of String)
        Public Sub Play(ByVal animSet As AnimationSet, ByVal animName As String, ByVal speed As Single, ByVal flags As AnimationFlags)
            If Native.Function.Loaded.Contains("anims " & animSet.Name) Then Playing.Add(animSet.Name & "/" & animName)
        End Sub
        Public Function isPlaying(ByVal animSet As AnimationSet, ByVal animName As String) As Boolean
            Return Playing.Contains(animSet.Name & "/" & animName)
        End Function
    End Class

    Public Class PedTasks
        Public ReadOnly Given As New List(Of String)
        Public FleeFrom As Object
        ''' <summary>
        ''' Tasks are only named in Given here, and no ped drives or flees, unlike the game, where
        ''' the ped carries the task out.
        ''' </summary>
        Public Sub CruiseWithVehicle(ByVal vehicle As Vehicle, ByVal speed As Single, ByVal obeyTrafficLaws As Boolean)
            Given.Add("CruiseWithVehicle")
        End Sub
        Public Sub FleeFromChar(ByVal ped As Ped)
            Given.Add("FleeFromChar")
            FleeFrom = ped
        End Sub
        Public Sub FleeFromChar(ByVal player As Player)
            Given.Add("FleeFromChar")
            FleeFrom = player
        End Sub
    End Class

    Public Class Ped
        Inherits Entity
        Public Health As Integer = 100
        Public PedType As PedType = PedType.CivMale
        Public isRequiredForMission As Boolean
        Public CurrentVehicle As Vehicle
        Public ControllingPlayer As Player
        Public PreventRagdoll As Boolean = True
        Public RagdollTime As Integer
        Public ReadOnly Task As New PedTasks
        Public ReadOnly Animation As New PedAnimation

        Public Function GetControllingPlayer() As Player
            Return ControllingPlayer
        End Function
        Public Function isSittingInVehicle() As Boolean
            Return CurrentVehicle IsNot Nothing
        End Function
        ''' <summary>
        ''' Only the duration is stored and bForce is ignored, so the ped never goes limp here as it
        ''' does in the game.
        ''' </summary>
        Public Sub ForceRagdoll(ByVal duration As Integer, ByVal bForce As Boolean)
            RagdollTime = duration
        End Sub
        ' The head stands 0.7 above the ped's position; other bones are at the position.
        Public Function GetBonePosition(ByVal bone As Bone) As Vector3
            If bone = Bone.Head Then Return Position + New Vector3(0, 0, 0.7)
            Return Position
        End Function
    End Class

    Public Class Vehicle
        Inherits Entity
        Public Health As Integer = 1000
        Public Exploded As Boolean
        Public ReadOnly Seats As New Dictionary(Of VehicleSeat, Ped)

        Public Function GetPedOnSeat(ByVal seat As VehicleSeat) As Ped
            Dim p As Ped = Nothing
            Seats.TryGetValue(seat, p)
            Return p
        End Function
        ''' <summary>
        ''' Only a flag is set here; in the game the vehicle blows up, while in this stub its Health
        ''' and Seats stay as they were.
        ''' </summary>
        Public Sub Explode()
            Exploded = True
        End Sub
    End Class

    Public Class [Object]
        Inherits Entity
        Public Model As String
        Public FreezePosition As Boolean
        Public Visible As Boolean = True
        Public Collision As Boolean = True
        Public AttachedTo As Vehicle
        Public RecordsCollisions, HasCollided As Boolean

        Public Sub AttachToVehicle(ByVal vehicle As Vehicle, ByVal offset As Vector3, ByVal rotation As Vector3)
            AttachedTo = vehicle
            Position = vehicle.GetOffsetPosition(offset)
            Me.Rotation = vehicle.Rotation + rotation
        End Sub
        Public Sub Detach()
            AttachedTo = Nothing
        End Sub
    End Class

    Public Class Camera
        Public Property Position As Vector3
        Public Property Rotation As Vector3
        Public ReadOnly Property Direction As Vector3
            Get
                Return Helper.RotationToDirection(Rotation)
            End Get
        End Property
    End Class

    Public Class Blip
        Public Property Position As Vector3
    End Class

    Public Class World
        Public Shared ReadOnly Peds As New List(Of Ped)
        Public Shared ReadOnly Vehicles As New List(Of Vehicle)
        Public Shared ReadOnly Objects As New List(Of [Object])

        Public Shared Function CreateObject(ByVal model As String, ByVal position As Vector3) As [Object]
            Dim o As New [Object] With {.Model = model, .Position = position}
            Objects.Add(o)
            Return o
        End Function

        ' The peds within the radius, nearest first.
        Public Shared Function GetPeds(ByVal position As Vector3, ByVal radius As Single) As Ped()
            Return Nearest(Peds, position, radius)
        End Function
        Public Shared Function GetVehicles(ByVal position As Vector3, ByVal radius As Single) As Vehicle()
            Return Nearest(Vehicles, position, radius)
        End Function
        Private Shared Function Nearest(Of T As Entity)(ByVal entities As List(Of T), ByVal position As Vector3, ByVal radius As Single) As T()
            Return entities.Where(Function(e) e.Position.DistanceTo(position) <= radius).OrderBy(Function(e) e.Position.DistanceTo(position)).ToArray()
        End Function

        Public Shared Sub AddExplosion(ByVal position As Vector3, ByVal type As ExplosionType, ByVal power As Single, ByVal playSound As Boolean, ByVal noVisual As Boolean, ByVal cameraShake As Single)
            Native.Function.Call("World.AddExplosion", position, type, power, playSound, noVisual, cameraShake)
        End Sub
    End Class

End Namespace
