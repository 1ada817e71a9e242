' Wraps a bitmap in an off-screen DirectDraw surface and copies it onto another surface at
' _DrawPos. RestoreSurface disposes any old surface and builds a new one from the bitmap's size,
' so it must run before DrawBitmap.
Imports Microsoft.DirectX.DirectDraw

Public Class BitmapObject
    Private _SourceBitmap As Bitmap
    Private targetDevice As Device
    Private _BitmapDim As Rectangle
    Private _SurfaceDesc As SurfaceDescription
    Private _BitmapSurface As Surface
    Private _DrawPos As Point

    Private Sub initializeSurfaceDescription()
        _SurfaceDesc = New SurfaceDescription()
        With _SurfaceDesc
            .SurfaceCaps.OffScreenPlain = True
            .Width = _BitmapDim.Width
            .Height = _BitmapDim.Height
        End With
    End Sub

    Private Sub initializeSurface()
        _BitmapSurface = New Surface(_SourceBitmap, _SurfaceDesc, targetDevice)
    End Sub

    Public Sub DrawBitmap(ByVal TargetSurface As Surface)
        ' Copies only the _BitmapDim area of the source, and Wait blocks until the blit can be
        ' done.
        TargetSurface.DrawFast(_DrawPos.X, _DrawPos.Y, _BitmapSurface, _BitmapDim, DrawFastFlags.Wait)
    End Sub

    Public Sub RestoreSurface()
        If _BitmapSurface IsNot Nothing Then _BitmapSurface.Dispose()
        initializeSurfaceDescription()
        initializeSurface()
    End Sub
End Class
