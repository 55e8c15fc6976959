' Stand-in for ACadSharp's DxfWriter: writes ASCII DXF with the header version, the layer table,
' the blocks that inserts and dimensions use, the entities that DxfReader reads and an IMAGEDEF
' for each image. Angles are written in degrees.
Namespace ACadSharp.IO

    Public Class DxfWriter
        Implements IDisposable

        Private ReadOnly FilePath As String
        Private ReadOnly Document As CadDocument
        Private ReadOnly Binary As Boolean
        Private Output As StreamWriter
        Private ImageHandles As Dictionary(Of ImageDefinition, String)

        Public Sub New(path As String, document As CadDocument, binary As Boolean)
            FilePath = path
            Me.Document = document
            Me.Binary = binary
        End Sub

        Public Sub Write()
            ' In this stub a binary request throws, whereas ACadSharp's DxfWriter writes binary
            ' DXF when binary is True.
            If Binary Then Throw New NotSupportedException("Only ASCII DXF is written.")

            ' Blocks used inside other blocks are gathered too; each is written once.
            Dim blocks As New List(Of BlockRecord)
            Dim pending As New Queue(Of IEnumerable(Of Entity))
            pending.Enqueue(Document.Entities)
            ImageHandles = New Dictionary(Of ImageDefinition, String)
            While pending.Count > 0
                For Each entity In pending.Dequeue()
                    Dim block As BlockRecord = If(TryCast(entity, Insert)?.Block, TryCast(entity, Dimension)?.Block)
                    If block IsNot Nothing AndAlso Not blocks.Contains(block) Then
                        blocks.Add(block)
                        pending.Enqueue(block.Entities)
                    End If
                    Dim definition As ImageDefinition = TryCast(entity, RasterImage)?.Definition
                    If definition IsNot Nothing AndAlso Not ImageHandles.ContainsKey(definition) Then
                        ImageHandles(definition) = (&H100 + ImageHandles.Count).ToString("X")
                    End If
                Next
            End While

            Dim encoding As Encoding = If(Document.Header.Version >= ACadVersion.AC1021, New UTF8Encoding(False), Encoding.GetEncoding(1252))
            Using writer As New StreamWriter(FilePath, False, encoding)
                writer.NewLine = vbCrLf
                Output = writer
                ' Only the version, the layer table, the used blocks, the entities and the image
                ' definitions are written. ACadSharp's writer also writes the other tables, such
                ' as linetypes and text styles, and gives every object a handle.
                Section("HEADER")
                Pair(9, "$ACADVER")
                Pair(1, Document.Header.Version.ToString())
                Pair(0, "ENDSEC")

                Section("TABLES")
                Pair(0, "TABLE")
                Pair(2, "LAYER")
                Pair(70, Document.Layers.Count)
                For Each layer In Document.Layers
                    Pair(0, "LAYER")
                    Pair(2, layer.Name)
                    Pair(70, CInt(layer.Flags))
                    Dim index As Integer = If(layer.Color.Index > 0, layer.Color.Index, 7)
                    Pair(62, If(layer.IsOn, index, -index))
                    If layer.Color.Index < 0 Then Pair(420, TrueColor(layer.Color))
                    ' Every layer is written with the fixed linetype CONTINUOUS in this stub,
                    ' unlike ACadSharp, which writes the layer's own linetype.
                    Pair(6, "CONTINUOUS")
                    Pair(370, CInt(layer.LineWeight))
                Next
                Pair(0, "ENDTAB")
                Pair(0, "ENDSEC")

                Section("BLOCKS")
                For Each block In blocks
                    Pair(0, "BLOCK")
                    Pair(8, "0")
                    Pair(2, block.Name)
                    Pair(70, 0)
                    Point(10, New XYZ())
                    Pair(3, block.Name)
                    block.Entities.ForEach(AddressOf WriteEntity)
                    Pair(0, "ENDBLK")
                    Pair(8, "0")
                Next
                Pair(0, "ENDSEC")

                Section("ENTITIES")
                For Each entity In Document.Entities
                    WriteEntity(entity)
                Next
                Pair(0, "ENDSEC")

                Section("OBJECTS")
                For Each image In ImageHandles
                    Pair(0, "IMAGEDEF")
                    Pair(5, image.Value)
                    Pair(1, image.Key.FileName)
                Next
                Pair(0, "ENDSEC")
                Pair(0, "EOF")
            End Using
        End Sub

        Private Sub WriteEntity(entity As Entity)
            Common(entity.ObjectName, entity)
            Select Case True
                Case TypeOf entity Is Line
                    Dim line As Line = DirectCast(entity, Line)
                    Point(10, line.StartPoint)
                    Point(11, line.EndPoint)
                Case TypeOf entity Is Point
                    Point(10, DirectCast(entity, Point).Location)
                Case TypeOf entity Is Circle
                    Dim circle As Circle = DirectCast(entity, Circle)
                    Point(10, circle.Center)
                    Pair(40, circle.Radius)
                    Point(210, circle.Normal)
                    Dim arc As Arc = TryCast(entity, Arc)
                    If arc IsNot Nothing Then
                        Pair(50, Degrees(arc.StartAngle))
                        Pair(51, Degrees(arc.EndAngle))
                    End If
                Case TypeOf entity Is LwPolyline
                    Dim polyline As LwPolyline = DirectCast(entity, LwPolyline)
                    Pair(90, polyline.Vertices.Count)
                    Pair(70, If(polyline.IsClosed, 1, 0))
                    Pair(43, polyline.ConstantWidth)
                    Pair(38, polyline.Elevation)
                    For Each v In polyline.Vertices
                        Pair(10, v.Location.X)
                        Pair(20, v.Location.Y)
                        Pair(40, v.StartWidth)
                        Pair(41, v.EndWidth)
                        Pair(42, v.Bulge)
                    Next
                Case TypeOf entity Is Polyline2D
                    Dim polyline As Polyline2D = DirectCast(entity, Polyline2D)
                    WritePolyline(polyline, If(polyline.IsClosed, 1, 0), polyline.Vertices)
                Case TypeOf entity Is Polyline3D
                    Dim polyline As Polyline3D = DirectCast(entity, Polyline3D)
                    WritePolyline(polyline, If(polyline.IsClosed, 9, 8), polyline.Vertices)
                Case TypeOf entity Is PolyfaceMesh
                    Dim mesh As PolyfaceMesh = DirectCast(entity, PolyfaceMesh)
                    WritePolyline(mesh, If(mesh.IsClosed, 65, 64), mesh.Vertices)
                ' A dimension is written in this stub as just its common codes and block name,
                ' with none of its measurement points or text, which ACadSharp's writer does
                ' write.
                Case TypeOf entity Is Dimension
                    Dim block As BlockRecord = DirectCast(entity, Dimension).Block
                    If block IsNot Nothing Then Pair(2, block.Name)
                Case TypeOf entity Is Insert
                    Dim insert As Insert = DirectCast(entity, Insert)
                    If insert.Block IsNot Nothing Then Pair(2, insert.Block.Name)
                    Point(10, insert.InsertPoint)
                    Pair(41, insert.XScale)
                    Pair(42, insert.YScale)
                    Pair(43, insert.ZScale)
                    Pair(50, Degrees(insert.Rotation))
                Case TypeOf entity Is Face3D
                    Dim face As Face3D = DirectCast(entity, Face3D)
                    Point(10, face.FirstCorner)
                    Point(11, face.SecondCorner)
                    Point(12, face.ThirdCorner)
                    Point(13, face.FourthCorner)
                    Pair(70, CInt(face.Flags))
                Case TypeOf entity Is Hatch
                    WriteHatch(DirectCast(entity, Hatch))
                Case TypeOf entity Is RasterImage
                    Dim image As RasterImage = DirectCast(entity, RasterImage)
                    Point(10, image.InsertPoint)
                    Point(11, image.UVector)
                    Point(12, image.VVector)
                    Pair(13, image.Size.X)
                    Pair(23, image.Size.Y)
                    If image.Definition IsNot Nothing Then Pair(340, ImageHandles(image.Definition))
                Case TypeOf entity Is TextEntity
                    Dim text As TextEntity = DirectCast(entity, TextEntity)
                    Point(10, text.InsertPoint)
                    Pair(40, text.Height)
                    Pair(1, text.Value)
                    Pair(50, Degrees(text.Rotation))
                    Pair(72, CInt(text.HorizontalAlignment))
                    Point(11, text.AlignmentPoint)
                Case TypeOf entity Is MText
                    Dim text As MText = DirectCast(entity, MText)
                    Point(10, text.InsertPoint)
                    Pair(40, text.Height)
                    Pair(71, CInt(text.AttachmentPoint))
                    ' Text past 250 characters goes ahead in pieces of code 3.
                    Dim value As String = If(text.Value, "")
                    While value.Length > 250
                        Pair(3, value.Substring(0, 250))
                        value = value.Substring(250)
                    End While
                    Pair(1, value)
                    Pair(50, Degrees(text.Rotation))
            End Select
        End Sub

        ''' <summary>In a polyface mesh, positions are written with 70 = 192 and face records with 128.</summary>
        Private Sub WritePolyline(polyline As Entity, flags As Integer, vertices As IEnumerable(Of Vertex))
            Pair(66, 1)
            Point(10, New XYZ())
            Pair(70, flags)
            Dim faces As Integer = vertices.OfType(Of VertexFaceRecord)().Count()
            If (flags And 64) <> 0 Then
                Pair(71, vertices.Count() - faces)
                Pair(72, faces)
            End If
            For Each v In vertices
                Common("VERTEX", polyline)
                Point(10, v.Location)
                Dim face As VertexFaceRecord = TryCast(v, VertexFaceRecord)
                If face IsNot Nothing Then
                    Pair(70, 128)
                    Pair(71, face.Index1)
                    Pair(72, face.Index2)
                    Pair(73, face.Index3)
                    Pair(74, face.Index4)
                Else
                    Pair(70, If((flags And 64) <> 0, 192, If((flags And 8) <> 0, 32, 0)))
                End If
            Next
            Common("SEQEND", polyline)
        End Sub

        Private Sub WriteHatch(hatch As Hatch)
            Point(10, New XYZ())
            Point(210, New XYZ(0, 0, 1))
            ' The pattern name, the solid-fill flag and the style are fixed values in this stub,
            ' so every hatch comes out as a solid fill with no seed points, unlike ACadSharp,
            ' which writes the hatch's own pattern.
            Pair(2, "SOLID")
            Pair(70, 1)
            Pair(71, 0)
            Pair(91, hatch.Paths.Count)
            For Each path In hatch.Paths
                Pair(92, If(path.IsPolyline, 2, 0))
                If path.IsPolyline Then
                    Dim vertices As List(Of XYZ) = path.Edges.OfType(Of Hatch.BoundaryPath.Polyline)().SelectMany(Function(p) p.Vertices).ToList()
                    Dim hasBulge As Boolean = vertices.Any(Function(v) v.Z <> 0)
                    Pair(72, If(hasBulge, 1, 0))
                    Pair(73, 1)
                    Pair(93, vertices.Count)
                    For Each v In vertices
                        Pair(10, v.X)
                        Pair(20, v.Y)
                        If hasBulge Then Pair(42, v.Z)
                    Next
                Else
                    Pair(93, path.Edges.Count)
                    For Each edge In path.Edges
                        Dim line As Hatch.BoundaryPath.Line = TryCast(edge, Hatch.BoundaryPath.Line)
                        Dim arc As Hatch.BoundaryPath.Arc = TryCast(edge, Hatch.BoundaryPath.Arc)
                        If line IsNot Nothing Then
                            Pair(72, 1)
                            Point(10, New XYZ(line.Start.X, line.Start.Y, 0), False)
                            Point(11, New XYZ(line.End.X, line.End.Y, 0), False)
                        ElseIf arc IsNot Nothing Then
                            Pair(72, 2)
                            Point(10, New XYZ(arc.Center.X, arc.Center.Y, 0), False)
                            Pair(40, arc.Radius)
                            Pair(50, Degrees(arc.StartAngle))
                            Pair(51, Degrees(arc.EndAngle))
                            Pair(73, If(arc.CounterClockWise, 1, 0))
                        End If
                    Next
                End If
                Pair(97, 0)
            Next
            Pair(75, 0)
            Pair(76, 1)
            Pair(98, 0)
        End Sub

        ''' <summary>The record's name and the codes every entity has: layer, colour (62 for an
        ''' index, 420 for a true colour) and lineweight.</summary>
        Private Sub Common(name As String, entity As Entity)
            Pair(0, name)
            Pair(8, If(entity.Layer?.Name, "0"))
            If entity.Color.Index < 0 Then Pair(420, TrueColor(entity.Color)) Else Pair(62, entity.Color.Index)
            Pair(370, CInt(entity.LineWeight))
        End Sub

        Private Sub Section(name As String)
            Pair(0, "SECTION")
            Pair(2, name)
        End Sub

        Private Sub Point(code As Integer, value As XYZ, Optional withZ As Boolean = True)
            Pair(code, value.X)
            Pair(code + 10, value.Y)
            If withZ Then Pair(code + 20, value.Z)
        End Sub

        Private Sub Pair(code As Integer, value As Object)
            Output.WriteLine(code.ToString().PadLeft(3))
            Output.WriteLine(If(TypeOf value Is Double, DirectCast(value, Double).ToString("R", CultureInfo.InvariantCulture), Convert.ToString(value, CultureInfo.InvariantCulture)))
        End Sub

        Private Shared Function TrueColor(color As Color) As Integer
            Return CInt(color.R) << 16 Or CInt(color.G) << 8 Or color.B
        End Function

        Private Shared Function Degrees(radians As Double) As Double
            Return radians * 180 / Math.PI
        End Function

        ''' <summary>The file is closed at the end of Write.</summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace
