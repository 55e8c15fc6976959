' Stand-in for ACadSharp's entities: the kinds that CADD draws, with the values it reads.
' Angles are in radians.
Namespace ACadSharp

    Public Class ImageDefinition
        Public Property FileName As String
    End Class

End Namespace

Namespace ACadSharp.Entities

    Public MustInherit Class Entity
        Public Property Color As Color = Color.ByLayer
        Public Property Layer As Layer
        Public Property LineWeight As LineWeightType = LineWeightType.ByLayer

        ''' <summary>The entity's DXF name.</summary>
        Public MustOverride ReadOnly Property ObjectName As String
    End Class

    Public Class Line
        Inherits Entity
        Public Property StartPoint As XYZ
        Public Property EndPoint As XYZ

        Public Sub New()
        End Sub

        Public Sub New(start As XYZ, [end] As XYZ)
            StartPoint = start
            EndPoint = [end]
        End Sub

        Public Overrides ReadOnly Property ObjectName As String = "LINE"
    End Class

    Public Class Point
        Inherits Entity
        Public Property Location As XYZ
        Public Overrides ReadOnly Property ObjectName As String = "POINT"
    End Class

    Public Class Circle
        Inherits Entity
        Public Property Center As XYZ
        Public Property Radius As Double
        Public Property Normal As New XYZ(0, 0, 1)
        Public Overrides ReadOnly Property ObjectName As String = "CIRCLE"
    End Class

    Public Class Arc
        Inherits Circle
        Public Property StartAngle As Double
        Public Property EndAngle As Double
        Public Overrides ReadOnly Property ObjectName As String = "ARC"
    End Class

    Public Class LwPolyline
        Inherits Entity
        Public ReadOnly Property Vertices As New List(Of Vertex)
        Public Property ConstantWidth As Double
        Public Property Elevation As Double
        Public Property IsClosed As Boolean
        Public Overrides ReadOnly Property ObjectName As String = "LWPOLYLINE"

        Public Class Vertex
            Public Property Location As XY
            Public Property Bulge As Double
            Public Property StartWidth As Double
            Public Property EndWidth As Double
        End Class
    End Class

    Public Class Vertex
        Public Property Location As XYZ
    End Class

    Public Class Vertex2D
        Inherits Vertex
    End Class

    Public Class Vertex3D
        Inherits Vertex
    End Class

    ''' <summary>A polyface face: 1-based position indexes, negative where the edge from that corner
    ''' is hidden, 0 where the corner is unused.</summary>
    Public Class VertexFaceRecord
        Inherits Vertex
        Public Property Index1 As Short
        Public Property Index2 As Short
        Public Property Index3 As Short
        Public Property Index4 As Short
    End Class

    Public MustInherit Class Polyline(Of T As Vertex)
        Inherits Entity
        Public ReadOnly Property Vertices As New List(Of T)
        Public Property IsClosed As Boolean
        Public Overrides ReadOnly Property ObjectName As String = "POLYLINE"
    End Class

    Public Class Polyline2D
        Inherits Polyline(Of Vertex2D)
    End Class

    Public Class Polyline3D
        Inherits Polyline(Of Vertex3D)
    End Class

    ''' <summary>Vertices holds the positions and the VertexFaceRecord entries in file order.</summary>
    Public Class PolyfaceMesh
        Inherits Polyline(Of Vertex)
    End Class

    ''' <summary>
    ''' Unlike ACadSharp, where Dimension is abstract and each kind of dimension is its own
    ''' subclass, this stub's Dimension can be created directly, so one class stands for every kind.
    ''' </summary>
    Public Class Dimension
        Inherits Entity
        Public Property Block As BlockRecord
        Public Overrides ReadOnly Property ObjectName As String = "DIMENSION"
    End Class

    Public Class Insert
        Inherits Entity
        Public Property Block As BlockRecord
        Public Property InsertPoint As XYZ
        Public Property XScale As Double = 1
        Public Property YScale As Double = 1
        Public Property ZScale As Double = 1
        Public Property Rotation As Double
        Public Overrides ReadOnly Property ObjectName As String = "INSERT"
    End Class

    <Flags>
    Public Enum InvisibleEdgeFlags As Short
        None = 0
        First = 1
        Second = 2
        Third = 4
        Fourth = 8
    End Enum

    Public Class Face3D
        Inherits Entity
        Public Property FirstCorner As XYZ
        Public Property SecondCorner As XYZ
        Public Property ThirdCorner As XYZ
        Public Property FourthCorner As XYZ
        Public Property Flags As InvisibleEdgeFlags
        Public Overrides ReadOnly Property ObjectName As String = "3DFACE"
    End Class

    Public Class Hatch
        Inherits Entity
        Public ReadOnly Property Paths As New List(Of BoundaryPath)
        Public Overrides ReadOnly Property ObjectName As String = "HATCH"

        Public Class BoundaryPath
            Public ReadOnly Property Edges As New List(Of Edge)

            Public ReadOnly Property IsPolyline As Boolean
                Get
                    Return Edges.OfType(Of Polyline)().Any()
                End Get
            End Property

            Public MustInherit Class Edge
            End Class

            ''' <summary>Each vertex holds X, Y and the bulge of the segment that starts there as Z.</summary>
            Public Class Polyline
                Inherits Edge
                Public ReadOnly Property Vertices As New List(Of XYZ)
            End Class

            Public Class Line
                Inherits Edge
                Public Property Start As XY
                Public Property [End] As XY
            End Class

            Public Class Arc
                Inherits Edge
                Public Property Center As XY
                Public Property Radius As Double
                Public Property StartAngle As Double
                Public Property EndAngle As Double
                Public Property CounterClockWise As Boolean = True
            End Class
        End Class
    End Class

    ''' <summary>UVector and VVector measure one pixel; Size is in pixels.</summary>
    Public Class RasterImage
        Inherits Entity
        Public Property Definition As ImageDefinition
        Public Property InsertPoint As XYZ
        Public Property UVector As XYZ
        Public Property VVector As XYZ
        Public Property Size As XY
        Public Overrides ReadOnly Property ObjectName As String = "IMAGE"
    End Class

    Public Enum TextHorizontalAlignment As Short
        Left = 0
        Center = 1
        Right = 2
        Aligned = 3
        Middle = 4
        Fit = 5
    End Enum

    Public Class TextEntity
        Inherits Entity
        Public Property Value As String
        Public Property InsertPoint As XYZ
        Public Property AlignmentPoint As XYZ
        Public Property Height As Double
        Public Property Rotation As Double
        Public Property HorizontalAlignment As TextHorizontalAlignment
        Public Overrides ReadOnly Property ObjectName As String = "TEXT"
    End Class

    Public Enum AttachmentPointType As Short
        TopLeft = 1
        TopCenter = 2
        TopRight = 3
        MiddleLeft = 4
        MiddleCenter = 5
        MiddleRight = 6
        BottomLeft = 7
        BottomCenter = 8
        BottomRight = 9
    End Enum

    Public Class MText
        Inherits Entity
        Public Property Value As String
        Public Property InsertPoint As XYZ
        Public Property Height As Double
        Public Property Rotation As Double
        Public Property AttachmentPoint As AttachmentPointType = AttachmentPointType.TopLeft
        Public Overrides ReadOnly Property ObjectName As String = "MTEXT"
    End Class

End Namespace
