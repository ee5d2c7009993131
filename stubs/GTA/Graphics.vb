' Stand-in for the game's script API (namespace GTA): drawing. Nothing is rendered; each draw call
' is recorded with what it was given, so that a caller can read what a frame drew.
Imports System.Collections.Generic
Imports System.Drawing

Namespace GTA

    Public Class Font
        Public ReadOnly Height As Single
        Public ReadOnly Scaling As FontScaling
        Public Effect As FontEffect = FontEffect.None
        Public EffectColor As Color
        Public EffectSize As Single

        Public Sub New(ByVal size As Single, ByVal scaling As FontScaling)
            Height = size
            Me.Scaling = scaling
        End Sub
    End Class

    Public Class Texture
        Public ReadOnly Data As Byte()
        Public Sub New(ByVal data As Byte())
            Me.Data = data
        End Sub
    End Class

    Public Class DrawCall
        Public Kind, Text As String
        Public X, Y, Width, Height As Single
        Public Color As Color
        Public Alignment As TextAlignment
        Public Font As Font
        Public Texture As Texture
    End Class

    Public Class Graphics
        Public ReadOnly Drawn As New List(Of DrawCall)

        Public Sub DrawText(ByVal text As String, ByVal x As Single, ByVal y As Single, ByVal color As Color, ByVal font As Font)
            Drawn.Add(New DrawCall With {.Kind = "Text", .Text = text, .X = x, .Y = y, .Color = color, .Font = font})
        End Sub
        Public Sub DrawText(ByVal text As String, ByVal rect As RectangleF, ByVal alignment As TextAlignment, ByVal color As Color, ByVal font As Font)
            Drawn.Add(New DrawCall With {.Kind = "Text", .Text = text, .X = rect.X, .Y = rect.Y, .Width = rect.Width, .Height = rect.Height, .Alignment = alignment, .Color = color, .Font = font})
        End Sub
        ' A rectangle is given by its centre and size.
        Public Sub DrawRectangle(ByVal centerX As Single, ByVal centerY As Single, ByVal width As Single, ByVal height As Single, ByVal color As Color)
            Drawn.Add(New DrawCall With {.Kind = "Rectangle", .X = centerX, .Y = centerY, .Width = width, .Height = height, .Color = color})
        End Sub
        ' A line from (x1, y1) to (x2, y2): Width and Height hold its end point.
        Public Sub DrawLine(ByVal x1 As Single, ByVal y1 As Single, ByVal x2 As Single, ByVal y2 As Single, ByVal thickness As Single, ByVal color As Color)
            Drawn.Add(New DrawCall With {.Kind = "Line", .X = x1, .Y = y1, .Width = x2, .Height = y2, .Color = color})
        End Sub
        Public Sub DrawSprite(ByVal texture As Texture, ByVal x As Single, ByVal y As Single, ByVal width As Single, ByVal height As Single, ByVal rotation As Single)
            Drawn.Add(New DrawCall With {.Kind = "Sprite", .Texture = texture, .X = x, .Y = y, .Width = width, .Height = height})
        End Sub
    End Class

    Public Class GraphicsEventArgs
        Inherits EventArgs
        Public ReadOnly Graphics As Graphics
        Public Sub New(ByVal g As Graphics)
            Graphics = g
        End Sub
    End Class

End Namespace
