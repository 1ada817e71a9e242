' Stand-in for Managed DirectX (Microsoft.DirectX): the vector math and the base exception that the
' programs use. Plain math with real results; no DirectX is loaded.
Namespace Microsoft.DirectX

    Public Class DirectXException
        Inherits System.Exception
    End Class

    Public Structure Vector2
        Public X As Single
        Public Y As Single

        Public Sub New(ByVal x As Single, ByVal y As Single)
            Me.X = x
            Me.Y = y
        End Sub

        Public Shared Function Add(ByVal left As Vector2, ByVal right As Vector2) As Vector2
            Return New Vector2(left.X + right.X, left.Y + right.Y)
        End Function

        Public Shared Function Subtract(ByVal left As Vector2, ByVal right As Vector2) As Vector2
            Return New Vector2(left.X - right.X, left.Y - right.Y)
        End Function

        Public Shared Function Multiply(ByVal source As Vector2, ByVal scale As Single) As Vector2
            Return New Vector2(source.X * scale, source.Y * scale)
        End Function

        Public Shared Function Dot(ByVal left As Vector2, ByVal right As Vector2) As Single
            Return left.X * right.X + left.Y * right.Y
        End Function

        ''' <summary>The z component of the cross product left x right.</summary>
        Public Shared Function Ccw(ByVal left As Vector2, ByVal right As Vector2) As Single
            Return left.X * right.Y - left.Y * right.X
        End Function

        Public Shared Function Length(ByVal source As Vector2) As Single
            Return CSng(System.Math.Sqrt(source.X * source.X + source.Y * source.Y))
        End Function

        Public Function Length() As Single
            Return Length(Me)
        End Function

        Public Sub Normalize()
            Dim size As Single = Length(Me)
            X /= size
            Y /= size
        End Sub

        Public Shared Operator +(ByVal left As Vector2, ByVal right As Vector2) As Vector2
            Return Add(left, right)
        End Operator

        Public Shared Operator -(ByVal left As Vector2, ByVal right As Vector2) As Vector2
            Return Subtract(left, right)
        End Operator

        Public Shared Operator -(ByVal source As Vector2) As Vector2
            Return New Vector2(-source.X, -source.Y)
        End Operator

        Public Shared Operator *(ByVal source As Vector2, ByVal scale As Single) As Vector2
            Return Multiply(source, scale)
        End Operator

        Public Shared Operator *(ByVal scale As Single, ByVal source As Vector2) As Vector2
            Return Multiply(source, scale)
        End Operator
    End Structure

End Namespace
