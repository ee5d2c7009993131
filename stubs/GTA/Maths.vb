' Stand-in for the game's script API (namespace GTA): vectors and the rotation helpers, with real
' maths. Rotations are in degrees: X pitch, Y roll, Z heading; heading 0 faces +Y; the ground is Z 0.

Namespace GTA

    Public Structure Vector2
        Public X, Y As Single
        Public Sub New(ByVal x As Single, ByVal y As Single)
            Me.X = x : Me.Y = y
        End Sub
    End Structure

    Public Structure Vector3
        Public X, Y, Z As Single

        Public Sub New(ByVal x As Single, ByVal y As Single, ByVal z As Single)
            Me.X = x : Me.Y = y : Me.Z = z
        End Sub

        Public Shared ReadOnly Property Zero As Vector3
            Get
                Return New Vector3(0, 0, 0)
            End Get
        End Property
        Public Shared ReadOnly Property WorldUp As Vector3
            Get
                Return New Vector3(0, 0, 1)
            End Get
        End Property
        Public Shared ReadOnly Property RelativeRight As Vector3
            Get
                Return New Vector3(1, 0, 0)
            End Get
        End Property
        Public Shared ReadOnly Property RelativeLeft As Vector3
            Get
                Return New Vector3(-1, 0, 0)
            End Get
        End Property
        Public Shared ReadOnly Property RelativeTop As Vector3
            Get
                Return New Vector3(0, 0, 1)
            End Get
        End Property
        Public Shared ReadOnly Property RelativeBottom As Vector3
            Get
                Return New Vector3(0, 0, -1)
            End Get
        End Property

        Private ReadOnly Property Length As Single
            Get
                Return Math.Sqrt(X * X + Y * Y + Z * Z)
            End Get
        End Property

        Public Shared Function Normalize(ByVal v As Vector3) As Vector3
            If v.Length = 0 Then Return v
            Return v * (1 / v.Length)
        End Function

        Public Function DistanceTo(ByVal other As Vector3) As Single
            Return (other - Me).Length
        End Function

        ' A point at the given distance from this one, in a random direction on the ground plane.
        Public Function Around(ByVal distance As Single) As Vector3
            Dim angle As Double = New Random().NextDouble() * 2 * Math.PI
            Return Me + New Vector3(Math.Cos(angle) * distance, Math.Sin(angle) * distance, 0)
        End Function

        Public Function ToGround() As Vector3
            Return New Vector3(X, Y, 0)
        End Function

        Public Shared Operator +(ByVal a As Vector3, ByVal b As Vector3) As Vector3
            Return New Vector3(a.X + b.X, a.Y + b.Y, a.Z + b.Z)
        End Operator
        Public Shared Operator -(ByVal a As Vector3, ByVal b As Vector3) As Vector3
            Return New Vector3(a.X - b.X, a.Y - b.Y, a.Z - b.Z)
        End Operator
        Public Shared Operator *(ByVal a As Vector3, ByVal f As Single) As Vector3
            Return New Vector3(a.X * f, a.Y * f, a.Z * f)
        End Operator
        Public Shared Operator =(ByVal a As Vector3, ByVal b As Vector3) As Boolean
            Return a.X = b.X AndAlso a.Y = b.Y AndAlso a.Z = b.Z
        End Operator
        Public Shared Operator <>(ByVal a As Vector3, ByVal b As Vector3) As Boolean
            Return Not a = b
        End Operator

        ' Turns an offset in an entity's own frame (X right, Y front, Z up) into the world's.
        Friend Function Rotate(ByVal rotation As Vector3) As Vector3
            Dim p As Double = Helper.DegreeToRadian(rotation.X), r As Double = Helper.DegreeToRadian(rotation.Y), h As Double = Helper.DegreeToRadian(rotation.Z)
            ' Roll about Y, then pitch about X, then heading about Z.
            Dim x1 As Double = X * Math.Cos(r) + Z * Math.Sin(r), z1 As Double = -X * Math.Sin(r) + Z * Math.Cos(r)
            Dim y2 As Double = Y * Math.Cos(p) - z1 * Math.Sin(p), z2 As Double = Y * Math.Sin(p) + z1 * Math.Cos(p)
            Return New Vector3(x1 * Math.Cos(h) - y2 * Math.Sin(h), x1 * Math.Sin(h) + y2 * Math.Cos(h), z2)
        End Function
    End Structure

    Public Class Helper
        Public Shared Function DegreeToRadian(ByVal degree As Single) As Single
            Return degree * Math.PI / 180
        End Function
        Public Shared Function RadianToDegree(ByVal radian As Single) As Single
            Return radian * 180 / Math.PI
        End Function
        Public Shared Function RotationToDirection(ByVal rotation As Vector3) As Vector3
            Return New Vector3(0, 1, 0).Rotate(New Vector3(rotation.X, 0, rotation.Z))
        End Function
        Public Shared Function DirectionToRotation(ByVal direction As Vector3, ByVal roll As Single) As Vector3
            direction = Vector3.Normalize(direction)
            Dim pitch As Single = RadianToDegree(Math.Atan2(direction.Z, Math.Sqrt(direction.X * direction.X + direction.Y * direction.Y)))
            Return New Vector3(pitch, roll, RadianToDegree(Math.Atan2(-direction.X, direction.Y)))
        End Function
    End Class

End Namespace
