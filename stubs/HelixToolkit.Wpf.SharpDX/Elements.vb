' Stand-in for the HelixToolkit.Wpf.SharpDX scene elements: they hold what CADD gives them and
' draw nothing.
Namespace HelixToolkit.Wpf.SharpDX

    Public MustInherit Class Element3D
        Public Property IsRendering As Boolean = True
    End Class

    Public MustInherit Class Light3D
        Inherits Element3D
        Public Property Color As System.Windows.Media.Color
    End Class

    Public Class AmbientLight3D
        Inherits Light3D
    End Class

    Public Class DirectionalLight3D
        Inherits Light3D
        Public Property Direction As Vector3D
    End Class

    Public Class GroupModel3D
        Inherits Element3D
        Public ReadOnly Property Children As New List(Of Element3D)
    End Class

    Public MustInherit Class GeometryModel3D
        Inherits Element3D
        Public Property Geometry As Geometry3D
    End Class

    Public Class LineGeometryModel3D
        Inherits GeometryModel3D
        Public Property Color As System.Windows.Media.Color
        Public Property Thickness As Double
    End Class

    Public Class MeshGeometryModel3D
        Inherits GeometryModel3D
        Public Property Material As Material
        Public Property CullMode As CullMode
        Public Property IsTransparent As Boolean
    End Class

    Public Class BillboardTextModel3D
        Inherits GeometryModel3D
        Public Property FixedSize As Boolean
    End Class

    Public MustInherit Class Material
    End Class

    Public Class DiffuseMaterial
        Inherits Material
        Public Property DiffuseColor As Color4 = Color4.White
        Public Property DiffuseMap As TextureModel
    End Class

    Public Module DiffuseMaterials
        Public ReadOnly LightGray As New DiffuseMaterial With {.DiffuseColor = New Color4(211 / 255.0F, 211 / 255.0F, 211 / 255.0F, 1)}
        Public ReadOnly White As New DiffuseMaterial()
    End Module

    ''' <summary>An image file's bytes, kept for the material that shows it.</summary>
    Public Class TextureModel
        Public ReadOnly Property ImageStream As Stream

        ''' <summary>
        ''' The stub ignores autoCloseStream and only keeps the stream, so it is never closed;
        ''' HelixToolkit's TextureModel closes the stream after loading it when that flag is set.
        ''' </summary>
        Public Sub New(stream As Stream, autoCloseStream As Boolean)
            ImageStream = stream
        End Sub
    End Class

End Namespace
