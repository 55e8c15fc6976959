' Stand-in for the HelixToolkit.Wpf.SharpDX model readers: OBJ (with its .mtl diffuse colours) and
' STL, binary or ASCII, read for real into meshes.
Namespace HelixToolkit.Wpf.SharpDX

    Public Class Object3D
        Public Property Geometry As MeshGeometry3D
        ''' <summary>Nothing where the file gives no material.</summary>
        Public Property Material As MaterialCore
    End Class

    Public Class MaterialCore
        Public Property DiffuseColor As Color4 = Color4.White

        Public Function ConvertToMaterial() As Material
            Return New DiffuseMaterial With {.DiffuseColor = DiffuseColor}
        End Function
    End Class

    Public Class ObjReader

        ''' <summary>One Object3D for each run of faces under one usemtl, or for the whole file
        ''' where there is none. Each face is fanned into triangles from its first corner.</summary>
        Public Function Read(path As String) As List(Of Object3D)
            Dim positions As New List(Of Vector3)
            Dim materials As New Dictionary(Of String, MaterialCore)
            Dim runs As New List(Of Tuple(Of MeshBuilder, MaterialCore))
            Dim material As MaterialCore = Nothing
            Dim builder As MeshBuilder = Nothing
            For Each line In File.ReadLines(path)
                Dim parts As String() = line.Split({" "c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries)
                If parts.Length = 0 Then Continue For
                Dim rest As String = line.Trim().Substring(parts(0).Length).Trim()
                Select Case parts(0)
                    Case "v"
                        positions.Add(ParseVector(parts))
                    Case "mtllib"
                        ReadMaterials(System.IO.Path.Combine(System.IO.Path.GetDirectoryName(path), rest), materials)
                    Case "usemtl"
                        materials.TryGetValue(rest, material)
                        builder = Nothing
                    Case "f"
                        If builder Is Nothing Then
                            builder = New MeshBuilder()
                            runs.Add(Tuple.Create(builder, material))
                        End If
                        ' A corner is v, v/vt, v//vn or v/vt/vn; a negative v counts back from the
                        ' last position read.
                        Dim corners As Vector3() = parts.Skip(1).Select(
                            Function(c)
                                Dim index As Integer = Integer.Parse(c.Split("/"c)(0), CultureInfo.InvariantCulture)
                                Return positions(If(index < 0, positions.Count + index, index - 1))
                            End Function).ToArray()
                        For k As Integer = 1 To corners.Length - 2
                            builder.AddTriangle(corners(0), corners(k), corners(k + 1))
                        Next
                End Select
            Next
            Return runs.Select(Function(r) New Object3D With {.Geometry = r.Item1.ToMeshGeometry3D(), .Material = r.Item2}).ToList()
        End Function

        ''' <summary>newmtl starts a material and Kd gives its diffuse colour. A missing file gives
        ''' no materials.</summary>
        Private Shared Sub ReadMaterials(path As String, materials As Dictionary(Of String, MaterialCore))
            If Not File.Exists(path) Then Return
            Dim current As MaterialCore = Nothing
            For Each line In File.ReadLines(path)
                Dim parts As String() = line.Split({" "c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries)
                If parts.Length = 0 Then Continue For
                If parts(0) = "newmtl" Then
                    current = New MaterialCore()
                    materials(line.Trim().Substring(6).Trim()) = current
                ElseIf parts(0) = "Kd" AndAlso current IsNot Nothing Then
                    Dim rgb As Vector3 = ParseVector(parts)
                    current.DiffuseColor = New Color4(rgb, 1)
                End If
            Next
        End Sub

        ''' <summary>Parts 1 to 3 of a split line, as OBJ and ASCII STL write them.</summary>
        Friend Shared Function ParseVector(parts As String()) As Vector3
            Return New Vector3(Single.Parse(parts(1), CultureInfo.InvariantCulture),
                               Single.Parse(parts(2), CultureInfo.InvariantCulture),
                               Single.Parse(parts(3), CultureInfo.InvariantCulture))
        End Function
    End Class

    Public Class StLReader

        ''' <summary>One Object3D holding every triangle, with no material; none when the file holds
        ''' no triangle. A file whose length is 84 bytes plus 50 for each triangle its header counts
        ''' is binary; any other is read as ASCII, three vertex lines a triangle.</summary>
        Public Function Read(path As String) As List(Of Object3D)
            Dim bytes As Byte() = File.ReadAllBytes(path)
            Dim builder As New MeshBuilder()
            If bytes.Length >= 84 AndAlso 84 + 50L * BitConverter.ToUInt32(bytes, 80) = bytes.Length Then
                Dim corner = Function(at As Integer) New Vector3(BitConverter.ToSingle(bytes, at), BitConverter.ToSingle(bytes, at + 4), BitConverter.ToSingle(bytes, at + 8))
                ' Each triangle: its normal, three corners of three floats, two attribute bytes.
                For offset As Integer = 84 To bytes.Length - 50 Step 50
                    builder.AddTriangle(corner(offset + 12), corner(offset + 24), corner(offset + 36))
                Next
            Else
                Dim corners As Vector3() = Encoding.ASCII.GetString(bytes).Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries).
                    Select(Function(l) l.Split({" "c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries)).
                    Where(Function(p) p.Length = 4 AndAlso p(0) = "vertex").
                    Select(AddressOf ObjReader.ParseVector).ToArray()
                For k As Integer = 0 To corners.Length - 3 Step 3
                    builder.AddTriangle(corners(k), corners(k + 1), corners(k + 2))
                Next
            End If
            If builder.TriangleIndices.Count = 0 Then Return New List(Of Object3D)
            Return New List(Of Object3D) From {New Object3D With {.Geometry = builder.ToMeshGeometry3D()}}
        End Function
    End Class

End Namespace
