' Stand-in for the host CAD program's colour type (BricsCAD .NET, namespace Teigha.Colors).
Namespace Teigha.Colors

    Public Enum ColorMethod
        ByLayer = 192
        ByBlock = 193
        ByColor = 194
        ByAci = 195
    End Enum

    ''' <summary>An entity colour: ByLayer, an index (ACI) or a true RGB colour.</summary>
    <Serializable>
    Public Class Color
        ''' <summary>
        ''' The properties can be set in this stub, so `With` initialisers and callers can change a
        ''' colour; in the real `Teigha.Colors.Color` they are read-only, and a colour comes only
        ''' from the factory methods.
        ''' </summary>
        Public Property ColorMethod As ColorMethod = ColorMethod.ByLayer
        Public Property ColorIndex As Short = 256
        Public Property Red As Byte
        Public Property Green As Byte
        Public Property Blue As Byte

        Public Shared Function FromRgb(red As Byte, green As Byte, blue As Byte) As Color
            Return New Color With {.ColorMethod = ColorMethod.ByColor, .Red = red, .Green = green, .Blue = blue, .ColorIndex = -1}
        End Function

        Public Shared Function FromColorIndex(method As ColorMethod, index As Short) As Color
            Return New Color With {.ColorMethod = method, .ColorIndex = index}
        End Function

        Public Overrides Function Equals(obj As Object) As Boolean
            Dim c As Color = TryCast(obj, Color)
            Return c IsNot Nothing AndAlso c.ColorMethod = ColorMethod AndAlso c.ColorIndex = ColorIndex AndAlso
                c.Red = Red AndAlso c.Green = Green AndAlso c.Blue = Blue
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return (CInt(ColorMethod) << 24) Xor (CInt(Red) << 16) Xor (CInt(Green) << 8) Xor Blue Xor ColorIndex
        End Function

        Public Overrides Function ToString() As String
            If ColorMethod = ColorMethod.ByColor Then Return String.Format("{0},{1},{2}", Red, Green, Blue)
            Return ColorMethod.ToString() & ":" & ColorIndex
        End Function
    End Class

End Namespace
