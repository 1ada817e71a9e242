Imports Microsoft.DirectX

Public Class Beam
    Inherits Edge

    Sub New(ByVal left As Vector2, ByVal right As Vector2)
        MyBase.New(left, right)
    End Sub

    ''' <summary>
    ''' Left empty so a beam never moves, unlike Edge, which integrates its velocity.
    ''' </summary>
    Overrides Sub advancePosition(ByVal deltaTime As Single)
        'Nothing for now, since beam is not active

    End Sub

    Overrides Sub applyForce(ByVal force As Vector2, ByVal contactPoint As Vector2)

    End Sub

End Class
