' Stand-in for ACadSharp's DxfReader: reads ASCII DXF, the header version, the layer table, the
' blocks, the entity kinds that CADD draws and the image definitions. Other kinds are skipped.
Namespace ACadSharp.IO

    Public Class DxfReader
        Implements IDisposable

        Private ReadOnly FilePath As String
        Private Document As CadDocument
        Private Blocks As Dictionary(Of String, BlockRecord)
        Private ImageFiles As Dictionary(Of String, String)
        Private PendingImages As List(Of Tuple(Of RasterImage, String))

        Public Sub New(path As String)
            FilePath = path
        End Sub

        Public Function Read() As CadDocument
            Document = New CadDocument()
            Blocks = New Dictionary(Of String, BlockRecord)(StringComparer.OrdinalIgnoreCase)
            ImageFiles = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            PendingImages = New List(Of Tuple(Of RasterImage, String))

            ' The version is read first, as it chooses the encoding of the text.
            Dim bytes As Byte() = File.ReadAllBytes(FilePath)
            ' Only ASCII DXF is parsed here: a binary DXF fails when its first code line goes
            ' through Integer.Parse, while ACadSharp's DxfReader reads binary DXF as well.
            Dim records As List(Of DxfRecord) = DxfRecord.Parse(bytes, Encoding.GetEncoding(1252))
            Dim version As ACadVersion
            Dim header As DxfRecord = records.FirstOrDefault(Function(r) r.Name = "SECTION" AndAlso r.Text(2) = "HEADER")
            Dim k As Integer = If(header Is Nothing, -1, header.Values.IndexOf("$ACADVER"))
            If k >= 0 AndAlso k + 1 < header.Values.Count AndAlso [Enum].TryParse(header.Values(k + 1), version) Then
                Document.Header.Version = version
                If version >= ACadVersion.AC1021 Then records = DxfRecord.Parse(bytes, New UTF8Encoding(False))
            End If

            Dim section As String = ""
            Dim block As BlockRecord = Nothing
            Dim i As Integer = 0
            While i < records.Count
                Dim record As DxfRecord = records(i)
                i += 1
                Select Case record.Name
                    Case "SECTION" : section = record.Text(2)
                    Case "ENDSEC" : section = ""
                    Case "LAYER" : If section = "TABLES" Then ReadLayer(record)
                    Case "BLOCK" : block = GetBlock(record.Text(2))
                    Case "ENDBLK" : block = Nothing
                    Case "IMAGEDEF" : ImageFiles(record.Text(5, "")) = record.Text(1)
                    Case Else
                        If section <> "ENTITIES" AndAlso block Is Nothing Then Continue While
                        Dim entity As Entity = ReadEntity(record, records, i)
                        If entity Is Nothing Then Continue While
                        If block IsNot Nothing Then block.Entities.Add(entity) Else Document.Entities.Add(entity)
                End Select
            End While

            ' OBJECTS comes after ENTITIES, so images are linked once everything is read.
            For Each pending In PendingImages
                Dim fileName As String = Nothing
                If ImageFiles.TryGetValue(pending.Item2, fileName) Then
                    pending.Item1.Definition = New ImageDefinition With {.FileName = fileName}
                End If
            Next
            Return Document
        End Function

        Private Function GetLayer(name As String) As Layer
            Dim layer As Layer = Document.Layers.FirstOrDefault(Function(l) String.Equals(l.Name, name, StringComparison.OrdinalIgnoreCase))
            If layer Is Nothing Then
                layer = New Layer(name)
                Document.Layers.Add(layer)
            End If
            Return layer
        End Function

        Private Function GetBlock(name As String) As BlockRecord
            Dim block As BlockRecord = Nothing
            If Not Blocks.TryGetValue(name, block) Then
                block = New BlockRecord(name)
                Blocks(name) = block
            End If
            Return block
        End Function

        ''' <summary>The block that an INSERT or DIMENSION names in its 2, if any.</summary>
        Private Function BlockOf(record As DxfRecord) As BlockRecord
            Return If(record.Text(2) Is Nothing, Nothing, GetBlock(record.Text(2)))
        End Function

        ''' <summary>A negative 62 means the layer is off.</summary>
        Private Sub ReadLayer(record As DxfRecord)
            ' A layer gets only its name, on/off state, colour, flags and lineweight in this stub;
            ' its linetype (code 6) is never read, unlike ACadSharp, which links each layer to its
            ' linetype.
            Dim layer As Layer = GetLayer(record.Text(2))
            layer.IsOn = record.Number(62, 7) >= 0
            layer.Color = ReadColor(record, 7)
            layer.Flags = CType(record.Number(70), LayerFlags)
            layer.LineWeight = CType(record.Number(370, LineWeightType.Default), LineWeightType)
        End Sub

        ''' <summary>A true colour (420) is packed as R·65536 + G·256 + B.</summary>
        Private Shared Function ReadColor(record As DxfRecord, defaultIndex As Short) As Color
            If record.Text(420) Is Nothing Then Return New Color(CShort(Math.Abs(record.Number(62, defaultIndex))))
            Dim rgb As Integer = CInt(record.Number(420))
            Return New Color(CByte((rgb >> 16) And &HFF), CByte((rgb >> 8) And &HFF), CByte(rgb And &HFF))
        End Function

        ''' <summary>Reads one entity. POLYLINE takes the VERTEX records after it and their SEQEND,
        ''' moving next on. Kinds that CADD does not draw give Nothing.</summary>
        Private Function ReadEntity(record As DxfRecord, records As List(Of DxfRecord), ByRef [next] As Integer) As Entity
            Dim entity As Entity
            Select Case record.Name
                Case "LINE"
                    entity = New Line(record.Point(10), record.Point(11))
                Case "POINT"
                    entity = New Point With {.Location = record.Point(10)}
                Case "CIRCLE", "ARC"
                    Dim circle As Circle = If(record.Name = "ARC", New Arc With {
                        .StartAngle = record.Angle(50),
                        .EndAngle = record.Angle(51)
                    }, New Circle())
                    circle.Center = record.Point(10)
                    circle.Radius = record.Number(40)
                    circle.Normal = New XYZ(record.Number(210), record.Number(220), record.Number(230, 1))
                    entity = circle
                Case "LWPOLYLINE"
                    entity = ReadLwPolyline(record)
                Case "POLYLINE"
                    entity = ReadPolyline(record, records, [next])
                Case "INSERT"
                    entity = New Insert With {
                        .Block = BlockOf(record),
                        .InsertPoint = record.Point(10),
                        .XScale = record.Number(41, 1),
                        .YScale = record.Number(42, 1),
                        .ZScale = record.Number(43, 1),
                        .Rotation = record.Angle(50)
                    }
                Case "DIMENSION"
                    entity = New Dimension With {.Block = BlockOf(record)}
                Case "3DFACE"
                    entity = New Face3D With {
                        .FirstCorner = record.Point(10),
                        .SecondCorner = record.Point(11),
                        .ThirdCorner = record.Point(12),
                        .FourthCorner = record.Point(13),
                        .Flags = CType(record.Number(70), InvisibleEdgeFlags)
                    }
                Case "HATCH"
                    entity = ReadHatch(record)
                Case "IMAGE"
                    Dim image As New RasterImage With {
                        .InsertPoint = record.Point(10),
                        .UVector = record.Point(11),
                        .VVector = record.Point(12),
                        .Size = New XY(record.Number(13), record.Number(23))
                    }
                    If record.Text(340) IsNot Nothing Then PendingImages.Add(Tuple.Create(image, record.Text(340)))
                    entity = image
                Case "TEXT"
                    entity = New TextEntity With {
                        .Value = record.Text(1, ""),
                        .InsertPoint = record.Point(10),
                        .AlignmentPoint = record.Point(11),
                        .Height = record.Number(40),
                        .Rotation = record.Angle(50),
                        .HorizontalAlignment = CType(record.Number(72), TextHorizontalAlignment)
                    }
                Case "MTEXT"
                    entity = New MText With {
                        .Value = String.Concat(record.All(3)) & record.Text(1, ""),
                        .InsertPoint = record.Point(10),
                        .Height = record.Number(40),
                        .Rotation = record.Angle(50),
                        .AttachmentPoint = CType(record.Number(71, 1), AttachmentPointType)
                    }
                ' ELLIPSE, SPLINE, SOLID and other kinds not listed above give Nothing and are
                ' dropped in this stub, while ACadSharp's reader builds entities for them.
                Case Else
                    Return Nothing
            End Select
            If entity Is Nothing Then Return Nothing

            ' Entities likewise get only layer, colour and lineweight here; their linetype (code
            ' 6) is ignored, unlike ACadSharp, which reads it.
            entity.Layer = GetLayer(record.Text(8, "0"))
            entity.Color = ReadColor(record, 256)
            entity.LineWeight = CType(record.Number(370, LineWeightType.ByLayer), LineWeightType)
            Return entity
        End Function

        ''' <summary>40, 41 and 42 belong to the vertex whose 10/20 comes before them.</summary>
        Private Shared Function ReadLwPolyline(record As DxfRecord) As LwPolyline
            Dim polyline As New LwPolyline With {
                .IsClosed = (CInt(record.Number(70)) And 1) <> 0,
                .ConstantWidth = record.Number(43),
                .Elevation = record.Number(38)
            }
            Dim x As Double = 0
            For k As Integer = 0 To record.Codes.Count - 1
                Dim value As Double = record.NumberAt(k)
                Select Case record.Codes(k)
                    Case 10 : x = value
                    Case 20 : polyline.Vertices.Add(New LwPolyline.Vertex With {.Location = New XY(x, value)})
                    Case 40 : polyline.Vertices.Last().StartWidth = value
                    Case 41 : polyline.Vertices.Last().EndWidth = value
                    Case 42 : polyline.Vertices.Last().Bulge = value
                End Select
            Next
            Return polyline
        End Function

        ''' <summary>70 bit 1 closed, 8 3D polyline, 16 polygon mesh (not drawn), 64 polyface mesh.
        ''' In a polyface mesh a VERTEX whose 70 has 128 without 64 is a face record.</summary>
        Private Shared Function ReadPolyline(record As DxfRecord, records As List(Of DxfRecord), ByRef [next] As Integer) As Entity
            Dim flags As Integer = CInt(record.Number(70))
            Dim vertices As New List(Of DxfRecord)
            While [next] < records.Count AndAlso records([next]).Name = "VERTEX"
                vertices.Add(records([next]))
                [next] += 1
            End While
            If [next] < records.Count AndAlso records([next]).Name = "SEQEND" Then [next] += 1

            Dim closed As Boolean = (flags And 1) <> 0
            If (flags And 64) <> 0 Then
                Dim mesh As New PolyfaceMesh With {.IsClosed = closed}
                For Each v In vertices
                    Dim vertexFlags As Integer = CInt(v.Number(70))
                    If (vertexFlags And 128) <> 0 AndAlso (vertexFlags And 64) = 0 Then
                        mesh.Vertices.Add(New VertexFaceRecord With {
                            .Index1 = CShort(v.Number(71)),
                            .Index2 = CShort(v.Number(72)),
                            .Index3 = CShort(v.Number(73)),
                            .Index4 = CShort(v.Number(74))
                        })
                    Else
                        mesh.Vertices.Add(New Vertex3D With {.Location = v.Point(10)})
                    End If
                Next
                Return mesh
            ElseIf (flags And 8) <> 0 Then
                Dim polyline3D As New Polyline3D With {.IsClosed = closed}
                polyline3D.Vertices.AddRange(vertices.Select(Function(v) New Vertex3D With {.Location = v.Point(10)}))
                Return polyline3D
            ElseIf (flags And 16) <> 0 Then
                Return Nothing
            End If
            Dim polyline2D As New Polyline2D With {.IsClosed = closed}
            polyline2D.Vertices.AddRange(vertices.Select(Function(v) New Vertex2D With {.Location = v.Point(10)}))
            Return polyline2D
        End Function

        ''' <summary>After 91, each path is read in order: 92 (bit 2 polyline: 72 bulges, 73, 93
        ''' vertices of 10/20 and 42 when 72 is 1; else 93 edges of 72 type, 1 line, 2 arc), then 97
        ''' and its 330s. Other edge types are skipped up to the next 72.</summary>
        Private Shared Function ReadHatch(record As DxfRecord) As Hatch
            ' Only the boundary paths are read in this stub: the pattern name, the solid-fill flag
            ' and the seed points are ignored, while ACadSharp's reader fills them in. Ellipse and
            ' spline edges are also dropped, where ACadSharp reads them.
            Dim hatch As New Hatch()
            Dim position As Integer = record.Codes.IndexOf(91) + 1
            Dim take = Function(code As Integer) record.NextNumber(code, position)
            For p As Integer = 1 To CInt(record.Number(91))
                Dim path As New Hatch.BoundaryPath()
                If (CInt(take(92)) And 2) <> 0 Then
                    Dim hasBulge As Boolean = take(72) = 1
                    Call take(73)
                    Dim polyline As New Hatch.BoundaryPath.Polyline()
                    For v As Integer = 1 To CInt(take(93))
                        polyline.Vertices.Add(New XYZ(take(10), take(20), If(hasBulge, take(42), 0)))
                    Next
                    path.Edges.Add(polyline)
                Else
                    For e As Integer = 1 To CInt(take(93))
                        Select Case CInt(take(72))
                            Case 1
                                path.Edges.Add(New Hatch.BoundaryPath.Line With {
                                    .Start = New XY(take(10), take(20)),
                                    .[End] = New XY(take(11), take(21))
                                })
                            Case 2
                                path.Edges.Add(New Hatch.BoundaryPath.Arc With {
                                    .Center = New XY(take(10), take(20)),
                                    .Radius = take(40),
                                    .StartAngle = take(50) * Math.PI / 180,
                                    .EndAngle = take(51) * Math.PI / 180,
                                    .CounterClockWise = take(73) <> 0
                                })
                        End Select
                    Next
                End If
                For s As Integer = 1 To CInt(take(97))
                    Call take(330)
                Next
                hatch.Paths.Add(path)
            Next
            Return hatch
        End Function

        ''' <summary>Nothing is held open: Read takes the file whole.</summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    ''' <summary>One DXF record: the value of its code 0 and the code/value pairs after it.</summary>
    Friend Class DxfRecord
        Public ReadOnly Name As String
        Public ReadOnly Codes As New List(Of Integer)
        Public ReadOnly Values As New List(Of String)

        Private Sub New(name As String)
            Me.Name = name
        End Sub

        ''' <summary>Splits the file into records, up to EOF. Values keep their spaces only for
        ''' text (codes 1 and 3).</summary>
        Public Shared Function Parse(bytes As Byte(), encoding As Encoding) As List(Of DxfRecord)
            Dim records As New List(Of DxfRecord)
            Dim current As New DxfRecord("")
            Using reader As New StreamReader(New MemoryStream(bytes), encoding, True)
                Dim codeLine As String = reader.ReadLine()
                While codeLine IsNot Nothing
                    Dim code As Integer = Integer.Parse(codeLine.Trim(), CultureInfo.InvariantCulture)
                    Dim value As String = If(reader.ReadLine(), "")
                    If code <> 1 AndAlso code <> 3 Then value = value.Trim()
                    If code = 0 AndAlso value = "EOF" Then Exit While
                    If code = 0 Then
                        current = New DxfRecord(value)
                        records.Add(current)
                    Else
                        current.Codes.Add(code)
                        current.Values.Add(value)
                    End If
                    codeLine = reader.ReadLine()
                End While
            End Using
            Return records
        End Function

        Public Function Text(code As Integer, Optional fallback As String = Nothing) As String
            Dim k As Integer = Codes.IndexOf(code)
            Return If(k < 0, fallback, Values(k))
        End Function

        Public Function All(code As Integer) As IEnumerable(Of String)
            Return Enumerable.Range(0, Codes.Count).Where(Function(k) Codes(k) = code).Select(Function(k) Values(k))
        End Function

        Public Function Number(code As Integer, Optional fallback As Double = 0) As Double
            Dim k As Integer = Codes.IndexOf(code)
            Return If(k < 0, fallback, NumberAt(k))
        End Function

        Public Function NumberAt(k As Integer) As Double
            Dim value As Double
            Double.TryParse(Values(k), NumberStyles.Float, CultureInfo.InvariantCulture, value)
            Return value
        End Function

        ''' <summary>Degrees in the file, radians in the model.</summary>
        Public Function Angle(code As Integer) As Double
            Return Number(code) * Math.PI / 180
        End Function

        Public Function Point(code As Integer) As XYZ
            Return New XYZ(Number(code), Number(code + 10), Number(code + 20))
        End Function

        ''' <summary>The value of the first pair with this code at or after position, which then
        ''' moves past it; 0 when there is none.</summary>
        Public Function NextNumber(code As Integer, ByRef position As Integer) As Double
            Dim k As Integer = Codes.IndexOf(code, Math.Min(position, Codes.Count))
            If k < 0 Then Return 0
            position = k + 1
            Return NumberAt(k)
        End Function
    End Class

End Namespace
