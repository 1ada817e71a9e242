' Wraps a bitmap in an offscreen plain DirectDraw surface sized to the bitmap's rectangle and
' copies it onto another surface at a stored position. RestoreSurface rebuilds the surface from
' the bitmap. It first builds the description, then the surface, because the surface constructor
' reads the width and height that the description carries.
Option Explicit On
Option Strict On

Imports Microsoft.DirectX
Imports Microsoft.DirectX.DirectDraw
Imports System.Drawing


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
        _BitmapSurface = New Microsoft.DirectX.DirectDraw.Surface(_SourceBitmap, _SurfaceDesc, targetDevice)
    End Sub

    ''' <summary>
    ''' Copies the _BitmapDim region of the bitmap surface so that its corner lands at _DrawPos on
    ''' the target, and waits until the copy can be issued.
    ''' </summary>
    Public Sub DrawBitmap(ByVal TargetSurface As Surface)
        TargetSurface.DrawFast(Me._DrawPos.X, Me._DrawPos.Y, _BitmapSurface, _BitmapDim, DrawFastFlags.Wait)
    End Sub

    ''' <summary>
    ''' Disposes any existing surface first. A surface that was never created is skipped rather than
    ''' dereferenced.
    ''' </summary>
    Public Sub RestoreSurface()
        If _BitmapSurface IsNot Nothing Then _BitmapSurface.Dispose()
        initializeSurfaceDescription()
        initializeSurface()
    End Sub

End Class
