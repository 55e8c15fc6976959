' Stand-in for the HelixToolkit.Wpf.SharpDX viewport. The Direct3D renderer is not rebuilt: the
' element draws no scene and paints its whole area with BackgroundColor, so it takes the mouse and a
' capture shows that colour. The settings are kept as they are given.
Namespace HelixToolkit.Wpf.SharpDX

    Public Class Viewport3DX
        Inherits FrameworkElement

        Private Background As System.Windows.Media.Color

        Public ReadOnly Property Items As New List(Of Element3D)
        Public Property Camera As Camera
        Public Property EffectsManager As DefaultEffectsManager
        Public Property MSAA As MSAALevel
        Public Property ShowCoordinateSystem As Boolean
        Public Property ShowViewCube As Boolean
        Public Property ZoomExtentsWhenLoaded As Boolean
        Public Property ZoomAroundMouseDownPoint As Boolean
        Public Property RotateAroundMouseDownPoint As Boolean
        Public Property IsZoomEnabled As Boolean
        Public Property IsPanEnabled As Boolean
        Public Property IsRotationEnabled As Boolean
        Public Property ZoomSensitivity As Double

        Public Property BackgroundColor As System.Windows.Media.Color
            Get
                Return Background
            End Get
            Set(value As System.Windows.Media.Color)
                Background = value
                InvalidateVisual()
            End Set
        End Property

        Protected Overrides Sub OnRender(drawingContext As DrawingContext)
            drawingContext.DrawRectangle(New SolidColorBrush(Background), Nothing, New Rect(RenderSize))
        End Sub
    End Class

    ''' <summary>Holds no Direct3D resources here, so there is nothing to release.</summary>
    Public Class DefaultEffectsManager
        Implements IDisposable

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Enum MSAALevel
        Four = 4
    End Enum

    Public NotInheritable Class ViewportCommands
        Public Shared ReadOnly Pan As New RoutedCommand()
        Public Shared ReadOnly Rotate As New RoutedCommand()
    End Class

    Public MustInherit Class Camera
        Public Property Position As Point3D
        Public Property LookDirection As Vector3D
        Public Property UpDirection As Vector3D
    End Class

    Public Class OrthographicCamera
        Inherits Camera
        ''' <summary>The width of the view in scene units.</summary>
        Public Property Width As Double
        Public Property NearPlaneDistance As Double
        Public Property FarPlaneDistance As Double
    End Class

    Public Module ViewportExtensions

        ''' <summary>Renders the element itself, stretched to width × height pixels.</summary>
        Public Function RenderBitmap(viewport As Viewport3DX, width As Integer, height As Integer) As BitmapSource
            Dim visual As New DrawingVisual()
            Using context As DrawingContext = visual.RenderOpen()
                context.DrawRectangle(New VisualBrush(viewport), Nothing, New Rect(0, 0, width, height))
            End Using
            Dim bitmap As New RenderTargetBitmap(width, height, 96, 96, PixelFormats.Pbgra32)
            bitmap.Render(visual)
            Return bitmap
        End Function

        ''' <summary>The ray through a point of the element, for the orthographic camera: it runs
        ''' along LookDirection from the camera plane, where the view spans Width across the element
        ''' and Width · ActualHeight / ActualWidth down it.</summary>
        Public Function UnProject(viewport As Viewport3DX, point As System.Windows.Point) As Ray
            Dim camera As OrthographicCamera = DirectCast(viewport.Camera, OrthographicCamera)
            Dim look As Vector3D = camera.LookDirection
            look.Normalize()
            Dim right As Vector3D = Vector3D.CrossProduct(look, camera.UpDirection)
            right.Normalize()
            Dim up As Vector3D = Vector3D.CrossProduct(right, look)
            up.Normalize()
            Dim origin As Point3D = camera.Position +
                right * (point.X / viewport.ActualWidth - 0.5) * camera.Width +
                up * (0.5 - point.Y / viewport.ActualHeight) * camera.Width * viewport.ActualHeight / viewport.ActualWidth
            Return New Ray(New Vector3(CSng(origin.X), CSng(origin.Y), CSng(origin.Z)), New Vector3(CSng(look.X), CSng(look.Y), CSng(look.Z)))
        End Function

    End Module

End Namespace
