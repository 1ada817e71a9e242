' Bundles collision flags and a push-out vector; Vertex.identifyCollision declares this type as
' its result.
Imports Microsoft.DirectX
Public Structure CollisionDescriptor

    Public upcomingCollision As Boolean
    Public ongoingCollision As Boolean
    Public minimalTransposition As Vector2
    Public stableContact As Boolean

End Structure
