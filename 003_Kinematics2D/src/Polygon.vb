' Declares the Contact record kept in bodies' contacts lists, and a Polygon body with a vertex
' list whose overrides have empty bodies.
Imports Microsoft.DirectX
Public Structure Contact

    Public contactingBody As PhysicalBody
    Public reactionaryForce As Vector2
    Public contactPoint As Vector2

End Structure

Public Class Polygon
    Inherits PhysicalBody

    Public Overrides Sub recalculateBoundingBox()
    End Sub

    Public verteces As New List(Of Vector2)

    Public Overrides Sub applyForce(ByVal force As Vector2, ByVal contactPoint As Vector2)
    End Sub

    Public Overrides Sub advancePosition(ByVal deltaTime As Single)
    End Sub
End Class
