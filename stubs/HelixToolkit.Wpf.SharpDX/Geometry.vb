' Stand-in for the HelixToolkit.Wpf.SharpDX geometry and its builders: the positions, indices and
' bounds that CADD's zoom, print and picking read, built for real.
Namespace HelixToolkit.Wpf.SharpDX

    Public MustInherit Class Geometry3D
        Public Property Positions As New List(Of Vector3)
        Public Property Indices As New List(Of Integer)
        Public Property Bound As BoundingBox

        ''' <summary>With no positions the box stays inverted, from +MaxValue to −MaxValue.</summary>
        Public Sub UpdateBounds()
            Bound = BoundingBox.FromPoints(Positions.ToArray())
        End Sub
    End Class

    Public Class LineGeometry3D
        Inherits Geometry3D
    End Class

    Public Class MeshGeometry3D
        Inherits Geometry3D
        Public Property Normals As New List(Of Vector3)
        Public Property TextureCoordinates As New List(Of Vector2)
    End Class

    Public Class BillboardText3D
        Inherits Geometry3D
        Public ReadOnly Property TextInfo As New List(Of Object)
    End Class

    Public Class LineBuilder
        Private ReadOnly Points As New List(Of Vector3)

        Public Sub AddLine(p1 As Vector3, p2 As Vector3)
            Points.Add(p1)
            Points.Add(p2)
        End Sub

        ''' <summary>Every line in the order added, as two positions and an index pair. Equal
        ''' positions are kept apart whatever unique says.</summary>
        Public Function ToLineGeometry3D(unique As Boolean) As LineGeometry3D
            Return New LineGeometry3D With {
                .Positions = New List(Of Vector3)(Points),
                .Indices = Enumerable.Range(0, Points.Count).ToList()
            }
        End Function
    End Class

    Public Enum MeshFaces
        [Default]
    End Enum

    Public Class MeshBuilder
        Public ReadOnly Property Positions As New List(Of Vector3)
        Public ReadOnly Property TextureCoordinates As New List(Of Vector2)
        Public ReadOnly Property TriangleIndices As New List(Of Integer)
        Private ReadOnly Normals As New List(Of Vector3)

        Public Sub AddTriangle(p1 As Vector3, p2 As Vector3, p3 As Vector3)
            Dim start As Integer = Positions.Count
            Positions.AddRange({p1, p2, p3})
            TriangleIndices.AddRange({start, start + 1, start + 2})
        End Sub

        ''' <summary>Triangles p1 p2 p3 and p1 p3 p4.</summary>
        Public Sub AddQuad(p1 As Vector3, p2 As Vector3, p3 As Vector3, p4 As Vector3)
            Dim start As Integer = Positions.Count
            Positions.AddRange({p1, p2, p3, p4})
            TriangleIndices.AddRange({start, start + 1, start + 2, start, start + 2, start + 3})
        End Sub

        ''' <summary>Each position's normal is the normalised sum of the normals of the triangles
        ''' that use it. No tangents are made.</summary>
        Public Sub ComputeNormalsAndTangents(faces As MeshFaces, tangents As Boolean)
            Normals.Clear()
            Normals.AddRange(Enumerable.Repeat(Vector3.Zero, Positions.Count))
            For t As Integer = 0 To TriangleIndices.Count - 3 Step 3
                Dim a As Integer = TriangleIndices(t), b As Integer = TriangleIndices(t + 1), c As Integer = TriangleIndices(t + 2)
                Dim normal As Vector3 = Vector3.Cross(Positions(b) - Positions(a), Positions(c) - Positions(a))
                Normals(a) += normal
                Normals(b) += normal
                Normals(c) += normal
            Next
            For n As Integer = 0 To Normals.Count - 1
                Normals(n) = Vector3.Normalize(Normals(n))
            Next
        End Sub

        Public Function ToMeshGeometry3D() As MeshGeometry3D
            Return New MeshGeometry3D With {
                .Positions = Positions,
                .Indices = TriangleIndices,
                .Normals = Normals,
                .TextureCoordinates = TextureCoordinates
            }
        End Function
    End Class

End Namespace
