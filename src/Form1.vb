' Loads DWG/DXF drawings through ACadSharp and OBJ/STL meshes through HelixToolkit, and shows them
' in a SharpDX viewport hosted in a WinForms window with a toolbar, a layer grid and a selection
' status line. A CAD render walks every entity recursively, flattening blocks and dimensions
' through accumulated matrices. It batches lines by colour and thickness and meshes by colour, and
' turns these batches into scene models only after the walk. The same world-space segments are
' recorded per item in ListaEntitaSelezionabili, which then drives click picking, highlighting and
' vector printing. Each render rebuilds the bounds DisegnoMin/DisegnoMax, which feed
' zoom-to-extents and print scaling.
Imports System.IO
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports ACadSharp
Imports ACadSharp.IO
Imports ACadSharp.Entities
Imports ACadSharp.Tables
Imports HelixToolkit.Wpf.SharpDX
Imports SharpDX
Imports SharpDX.Direct3D11
Imports System.Windows.Media
Imports System.Windows.Media.Media3D
Imports System.Windows.Input

Public Class Form1
    ''' <summary>
    ''' One clickable item: the source entity, every world-space segment drawn for it (after block
    ''' and insert transforms), and its resolved display colour. The same segment list is reused by
    ''' the ray hit test, by the cyan highlight and by the vector printout, so geometry that is not
    ''' added here can be neither picked nor printed.
    ''' </summary>
    Private Class EntitaSelezionabile
        Public Property CadEntity As Entity
        Public Property Segmenti As New List(Of Tuple(Of Vector3, Vector3))
        Public Property Colore As System.Windows.Media.Color = System.Windows.Media.Colors.Black
    End Class

    ' Variabili per la selezione oggetti
    Private ListaEntitaSelezionabili As New List(Of EntitaSelezionabile)
    ''' <summary>
    ''' Current pick; Nothing means no selection. It is reset by every render and by mesh imports,
    ''' because those rebuild ListaEntitaSelezionabili and the old item would no longer belong to
    ''' it.
    ''' </summary>
    Private EntitaCorrenteSelezionata As EntitaSelezionabile = Nothing
    ''' <summary>
    ''' Highlight overlay placed directly in the viewport items, not in CadSceneGroup, so the
    ''' Children.Clear done by each render and import leaves it in place; only its Geometry is
    ''' swapped.
    ''' </summary>
    Private SelectedEntityModel As HelixToolkit.Wpf.SharpDX.LineGeometryModel3D
    Private LblInfoSelezione As Label
    ''' <summary>
    ''' Screen position at left-button press, compared with the release position to tell a selection
    ''' click from a pan drag.
    ''' </summary>
    Private MouseDownPos As System.Windows.Point

    ' Variabili per la stampa (Convenziale in AutoCAD)
    Private ScalaStampaDenominatore As Double = 100.0 ' Scala predefinita 1:100
    ''' <summary>
    ''' Written by AvviaStampaVettoriale just before the print preview opens and read by
    ''' OnPrintPageVettoriale when it converts drawing units to paper size at a fixed scale.
    ''' </summary>
    Private UnitaCadInMillimetri As Double = 1000.0   ' Default: 1000 se in metri, 1 se in millimetri
    ''' <summary>
    ''' When True the print page ignores the scale denominator and unit factor and fits the drawing
    ''' inside the page margins.
    ''' </summary>
    Private AdattaAlFoglioAutomatico As Boolean = False ' Default a scala fissa

    ''' <summary>
    ''' WithEvents is needed for the Handles clauses on the preview mouse handlers further down.
    ''' </summary>
    Private WithEvents CadViewport As HelixToolkit.Wpf.SharpDX.Viewport3DX
    Private HostControl As System.Windows.Forms.Integration.ElementHost

    ''' <summary>
    ''' MinValue makes the first middle press always count as a single click, since its gap to
    ''' MinValue is far above 400 ms.
    ''' </summary>
    Private LastMiddleClickTime As DateTime = DateTime.MinValue

    ''' <summary>
    ''' Document currently shown. For OBJ/STL imports it is a fresh document holding only a MOD3D_
    ''' layer, so the layer grid offers one switch for the whole mesh.
    ''' </summary>
    Private CurrentDoc As CadDocument
    ''' <summary>
    ''' Parent of every model produced from the document or an import; renders clear and refill it,
    ''' while lights and the highlight model stay outside it.
    ''' </summary>
    Private CadSceneGroup As HelixToolkit.Wpf.SharpDX.GroupModel3D

    Private CadLinesModel As HelixToolkit.Wpf.SharpDX.LineGeometryModel3D

    ' Variabile globale per gestire i buffer divisi per stile esatto
    Private BuildersPerStile As Dictionary(Of String, HelixToolkit.Wpf.SharpDX.LineBuilder)
    ''' <summary>
    ''' For each style key, the colour and thickness used for the LineGeometryModel3D built from the
    ''' builder with the same key in BuildersPerStile; OttieniBuilder and AggiungiTestoAllaScena
    ''' always fill both dictionaries together.
    ''' </summary>
    Private StiliInfo As Dictionary(Of String, Tuple(Of System.Windows.Media.Color, Double))

    ' ---- BUFFER PER LE POLILINEE LARGHE TRASFORMATE IN 3D ----
    Private WidePolylinesMeshBuilder As Dictionary(Of System.Windows.Media.Color, HelixToolkit.Wpf.SharpDX.MeshBuilder)

    ' CadTextBuilder per i Billboard in modalità nativa 3D
    Private CadTextBuilder As HelixToolkit.Wpf.SharpDX.BillboardText3D

    ' Cartella base per risolvere i percorsi relativi delle immagini linkate (.png, .jpg)
    Private CartellaFileCorrente As String = String.Empty

    ''' <summary>
    ''' Sentinel bounds: Min starts at the largest Single and Max at the smallest, so the first
    ''' Vector3.Min/Max takes the real value, and Min not below Max afterwards means nothing was
    ''' measured. Zoom-to-extents and printing both test for that.
    ''' </summary>
    Private DisegnoMin As New Vector3(Single.MaxValue, Single.MaxValue, Single.MaxValue)
    Private DisegnoMax As New Vector3(Single.MinValue, Single.MinValue, Single.MinValue)

    ' BUFFER PER I SOLIDI PIANI OPACHI (3DFACE/PolyfaceMesh) E PER I RETINI
    Private HatchMeshBuilders As Dictionary(Of System.Windows.Media.Color, HelixToolkit.Wpf.SharpDX.MeshBuilder)
    ''' <summary>
    ''' Opaque per-colour meshes for 3D faces and polyface meshes; the hatch dictionary above uses
    ''' the same colour key but is drawn at 0.65 alpha.
    ''' </summary>
    Private Faces3DMeshBuilders As Dictionary(Of System.Windows.Media.Color, HelixToolkit.Wpf.SharpDX.MeshBuilder)

    ' --- COMPONENTI PANNELLO LAYERS ---
    Private PanelLayers As System.Windows.Forms.Panel
    Private GridLayers As System.Windows.Forms.DataGridView
    ''' <summary>
    ''' True while the grid is being refilled, so the CellValueChanged raised by each Rows.Add is
    ''' ignored instead of writing back to the layer and re-rendering once per row.
    ''' </summary>
    Private StoCaricandoLayers As Boolean = False

    ' --- COMBOBOX SCALA STAMPA ---
    Private CmbScalaStampa As ComboBox

    ' --- TIPO DI DOCUMENTO APERTO ---
    ' 0 = Documento CAD (DXF/DWG) 
    ' 3 = File OBJ
    ' 4 = File STL
    Private TipoDocumentoAperto As Integer
    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.Text = "CADvet Mini CAD 2D/3D -1.0.0.0"
        Me.Size = New System.Drawing.Size(1100, 750)

        ' Order matters: the viewport and scene group must exist before the sample drawing
        ' renders, and the layer grid, created inside InizializzaControlloGrafico, must exist
        ' before AggiornaListaLayers fills it.
        InizializzaControlloGrafico()

        CreaDisegnoDiProva()

        ' Inizializza pannello layer
        AggiornaListaLayers()
    End Sub

    Private Sub InizializzaControlloGrafico()
        HostControl = New System.Windows.Forms.Integration.ElementHost With {
            .Dock = DockStyle.Fill
        }
        ' ZoomExtentsWhenLoaded frames the scene only when the viewport first loads; every later
        ' framing is done by EseguiZoomEstensioni from the drawing bounds.
        Me.CadViewport = New HelixToolkit.Wpf.SharpDX.Viewport3DX With {
            .EffectsManager = New HelixToolkit.Wpf.SharpDX.DefaultEffectsManager(),
            .BackgroundColor = System.Windows.Media.Color.FromRgb(25, 28, 32),
            .MSAA = HelixToolkit.Wpf.SharpDX.MSAALevel.Four,
            .ShowCoordinateSystem = True,
            .ShowViewCube = True,
            .ZoomExtentsWhenLoaded = True,
            .ZoomAroundMouseDownPoint = True,
            .RotateAroundMouseDownPoint = True,
            .IsZoomEnabled = True,
            .IsPanEnabled = True,
            .ZoomSensitivity = 1.5
        }

        CadViewport.Items.Add(New HelixToolkit.Wpf.SharpDX.AmbientLight3D With {.Color = System.Windows.Media.Color.FromRgb(80, 80, 80)})
        CadViewport.Items.Add(New HelixToolkit.Wpf.SharpDX.DirectionalLight3D() With {
            .Direction = New Vector3D(-1, -1, -1),
            .Color = System.Windows.Media.Colors.White
        })
        CadViewport.Items.Add(New HelixToolkit.Wpf.SharpDX.DirectionalLight3D() With {
            .Direction = New Vector3D(1, 1, 0.5),
            .Color = System.Windows.Media.Color.FromRgb(160, 160, 180)
        })

        ' Orthographic top view. Near and far planes reach ten million units in both directions,
        ' so geometry on either side of the camera position is not clipped; zoom-to-extents later
        ' places the camera only 1000 units from the drawing centre.
        CadViewport.Camera = New HelixToolkit.Wpf.SharpDX.OrthographicCamera() With {
            .Position = New Point3D(0, 0, 1000),
            .LookDirection = New Vector3D(0, 0, -1000),
            .UpDirection = New Vector3D(0, 1, 0),
            .Width = 200,
            .NearPlaneDistance = -10000000,
            .FarPlaneDistance = 10000000
        }

        CadViewport.Items.Add(
        New HelixToolkit.Wpf.SharpDX.DirectionalLight3D() With {
            .Direction = New System.Windows.Media.Media3D.Vector3D(-1, -1, -1)
        })

        ' Default gestures are removed and remapped: a left-button drag pans and a right-button
        ' drag rotates. The middle button is left unbound and its double click is caught in
        ' CadViewport_PreviewMouseDown; a left click without dragging becomes a selection in the
        ' preview mouse-up handler.
        CadViewport.InputBindings.Clear()
        CadViewport.InputBindings.Add(
        New System.Windows.Input.MouseBinding(
            HelixToolkit.Wpf.SharpDX.ViewportCommands.Pan,
            New System.Windows.Input.MouseGesture(System.Windows.Input.MouseAction.LeftClick)))
        CadViewport.InputBindings.Add(
        New System.Windows.Input.MouseBinding(
            HelixToolkit.Wpf.SharpDX.ViewportCommands.Rotate,
            New System.Windows.Input.MouseGesture(System.Windows.Input.MouseAction.RightClick)))

        ' Every document model goes into this group, so a render or import can discard the
        ' previous scene with a single Children.Clear.
        CadSceneGroup = New HelixToolkit.Wpf.SharpDX.GroupModel3D()
        CadViewport.Items.Add(CadSceneGroup)

        SelectedEntityModel = New HelixToolkit.Wpf.SharpDX.LineGeometryModel3D With {
            .Color = System.Windows.Media.Colors.Cyan,
            .Thickness = 3
        }
        CadViewport.Items.Add(SelectedEntityModel)

        LblInfoSelezione = New Label With {
            .Dock = DockStyle.Bottom,
            .Height = 26,
            .BackColor = System.Drawing.Color.FromArgb(30, 32, 36),
            .ForeColor = System.Drawing.Color.Cyan,
            .Font = New Font("Segoe UI", 9, FontStyle.Regular),
            .TextAlign = ContentAlignment.MiddleLeft,
            .Padding = New Padding(8, 0, 0, 0),
            .Text = "Pronto. Clicca su un'entità per selezionarla (tieni premuto per Pan)."
        }
        Me.Controls.Add(LblInfoSelezione)

        HostControl.Child = CadViewport
        ' The layer panel docks to the right and adds itself to the form inside
        ' CreaPannelloLayers, before the host control is added.
        CreaPannelloLayers()

        Me.Controls.Add(HostControl)

        CreaBarraStrumenti()

        ' BringToFront puts the fill-docked host at the front of the z-order, so WinForms lays it
        ' out last and it takes only the space left by the toolbar, the layer panel and the status
        ' label.
        HostControl.BringToFront()
    End Sub

    Private Sub CreaBarraStrumenti()
        Dim toolbar As New System.Windows.Forms.Panel With {
                .Dock = DockStyle.Top,
                .Height = 40,
                .BackColor = System.Drawing.Color.LightGray
            }
        Dim btnOpen As New Button With {
                .Text = "Apri DWG / DXF",
                .Left = 10,
                .Top = 7,
                .Width = 110
            }
        AddHandler btnOpen.Click, AddressOf ApriFileCad
        toolbar.Controls.Add(btnOpen)
        Dim btnSaveDxf As New Button With {
                .Text = "Salva DXF",
                .Left = 130,
                .Top = 7,
                .Width = 90
            }
        ' The two save buttons share SalvaFileCad: False writes DXF, True writes DWG.
        AddHandler btnSaveDxf.Click, Sub() SalvaFileCad(False)
        toolbar.Controls.Add(btnSaveDxf)
        Dim btnSaveDwg As New Button With {
                .Text = "Salva DWG",
                .Left = 230,
                .Top = 7,
                .Width = 90
            }
        AddHandler btnSaveDwg.Click, Sub() SalvaFileCad(True)
        toolbar.Controls.Add(btnSaveDwg)
        Dim btnView2D As New Button With {
                .Text = "Modalità 2D",
                .Left = 340,
                .Top = 7,
                .Width = 95
            }
        AddHandler btnView2D.Click, AddressOf ImpostaModalita2D
        toolbar.Controls.Add(btnView2D)
        Dim btnView3D As New Button With {
                .Text = "Modalità 3D",
                .Left = 445,
                .Top = 7,
                .Width = 95
            }
        AddHandler btnView3D.Click, AddressOf ImpostaModalita3D
        toolbar.Controls.Add(btnView3D)
        ' COMBOBOX PER SCALA DI STAMPA
        CmbScalaStampa = New ComboBox With {
                .Left = 550,
                .Top = 8,
                .Width = 85,
                .DropDownStyle = ComboBoxStyle.DropDownList
            }
        ' SelectedIndex 2 is "1:100". Stampa_print reads the selected text, not the index, so
        ' every item must be "Adatta" or of the form "1:N".
        CmbScalaStampa.Items.AddRange(New Object() {"Adatta", "1:50", "1:100", "1:200", "1:500"})
        CmbScalaStampa.SelectedIndex = 2 ' Imposta 1:100 come predefinita
        toolbar.Controls.Add(CmbScalaStampa)
        ' PULSANTE STAMPA
        Dim btnPrint As New Button With {
                .Text = "Stampa",
                .Left = 645,
                .Top = 7,
                .Width = 80
            }
        AddHandler btnPrint.Click, AddressOf Stampa_print
        toolbar.Controls.Add(btnPrint)
        Dim btnScreenshot As New Button With {
                .Text = "Screenshot ▾",
                .Left = 735,
                .Top = 7,
                .Width = 95
            }
        Dim cmsScreenshot As New ContextMenuStrip()
        cmsScreenshot.Items.Add("Salva PNG - Sfondo Schermo (Nero)", Nothing, Sub() EseguiSalvataggioPng(False))
        cmsScreenshot.Items.Add("Salva PNG - Sfondo Bianco", Nothing, Sub() EseguiSalvataggioPng(True))
        ' The menu is shown at the button's lower-left corner, so it drops down directly under the
        ' button.
        AddHandler btnScreenshot.Click, Sub(s, ev) cmsScreenshot.Show(btnScreenshot, New System.Drawing.Point(0, btnScreenshot.Height))
        toolbar.Controls.Add(btnScreenshot)
        Dim btnExit As New Button With {
                .Text = "Chiudi",
                .Left = 835,
                .Top = 7,
                .Width = 90,
                .BackColor = System.Drawing.Color.IndianRed,
                .ForeColor = System.Drawing.Color.White,
                .FlatStyle = FlatStyle.Flat
            }
        AddHandler btnExit.Click, Sub() Me.Close()
        toolbar.Controls.Add(btnExit)
        Me.Controls.Add(toolbar)
    End Sub

    ''' <summary>
    ''' Renders the viewport off-screen at a fixed 2560×1440, whatever the window size, and writes a
    ''' PNG. With sfondoBianco the background turns white only for the capture; the Finally block
    ''' restores the saved colour when rendering or writing fails, and also after the early Return
    ''' on a Nothing bitmap.
    ''' </summary>
    Private Sub EseguiSalvataggioPng(sfondoBianco As Boolean)
        If CadViewport Is Nothing Then Return

        Using sfd As New SaveFileDialog()
            sfd.Title = "Salva immagine disegno CAD"
            sfd.Filter = "Immagine PNG (*.png)|*.png"
            sfd.DefaultExt = "png"

            Dim prefisso As String = If(sfondoBianco, "_Bianco_", "_Nero_")
            ' The timestamp format yyyyMMdd_HHmmss makes default file names sort chronologically.
            sfd.FileName = $"Disegno_CAD{prefisso}{DateTime.Now.ToString("yyyyMMdd_HHmmss")}.png"

            If sfd.ShowDialog() = DialogResult.OK Then
                Dim coloreOriginale As System.Windows.Media.Color = CadViewport.BackgroundColor

                Try
                    If sfondoBianco Then
                        CadViewport.BackgroundColor = System.Windows.Media.Colors.White
                        CadViewport.UpdateLayout()
                    End If

                    Dim source As System.Windows.Media.Imaging.BitmapSource =
                    HelixToolkit.Wpf.SharpDX.ViewportExtensions.RenderBitmap(CadViewport, 2560, 1440)

                    If source Is Nothing Then
                        MessageBox.Show("Impossibile acquisire l'immagine dalla vista.", "Errore", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                        Return
                    End If

                    Dim encoder As New System.Windows.Media.Imaging.PngBitmapEncoder()
                    encoder.Frames.Add(System.Windows.Media.Imaging.BitmapFrame.Create(source))

                    ' FileMode.Create replaces an existing file of the same name; the dialog's
                    ' overwrite prompt is the only confirmation.
                    Using fs As New System.IO.FileStream(sfd.FileName, System.IO.FileMode.Create)
                        encoder.Save(fs)
                    End Using

                    MessageBox.Show("Immagine PNG salvata correttamente!", "Esportazione completata", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Catch ex As Exception
                    MessageBox.Show("Errore durante il salvataggio: " & ex.Message, "Errore", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Finally
                    If sfondoBianco Then
                        CadViewport.BackgroundColor = coloreOriginale
                        CadViewport.UpdateLayout()
                    End If
                End Try
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Turns the combo choice into print parameters. cadInMetri is always True from here, so one
    ''' drawing unit is printed as one metre.
    ''' </summary>
    Private Sub Stampa_print(sender As Object, e As EventArgs)
        ' Recupera il valore reale di scala leggendolo dalla ComboBox
        Dim sceltaScala As String = If(CmbScalaStampa?.SelectedItem?.ToString(), "Adatta")

        If sceltaScala = "Adatta" Then
            AvviaStampaVettoriale(100, cadInMetri:=True, fitToPage:=True)
        Else
            ' Estrae solo il numero denominatore (es. da "1:100" ottiene 100.0)
            Dim partiScala() As String = sceltaScala.Split(":"c)
            Dim denominatore As Double = 100.0
            If partiScala.Length = 2 Then
                Double.TryParse(partiScala(1), denominatore)
            End If

            AvviaStampaVettoriale(denominatore, cadInMetri:=True, fitToPage:=False)
        End If
    End Sub


    Private Sub ApriFileCad(sender As Object, e As EventArgs)
        Using ofd As New OpenFileDialog()
            ofd.Filter = "Tutti i file CAD/3D (*.dwg;*.dxf;*.obj;*.stl)|*.dwg;*.dxf;*.obj;*.stl|AutoCAD DWG/DXF (*.dwg;*.dxf)|*.dwg;*.dxf|Modelli 3D Mesh (*.obj;*.stl)|*.obj;*.stl"
            If ofd.ShowDialog() = DialogResult.OK Then
                ' Registra il percorso della cartella contenitore per risolvere immagini esterne relative
                CartellaFileCorrente = Path.GetDirectoryName(ofd.FileName)

                ' Lower-cased so ".DWG" and ".dwg" reach the same branch.
                Dim ext As String = Path.GetExtension(ofd.FileName).ToLower()
                ' impostazione flag riconoscimento tipo documento aperto: CAD.
                TipoDocumentoAperto = 0
                ' DWG and DXF share the same steps after reading: full render with zoom to
                ' extents, then the layer grid is rebuilt from the new document. OBJ and STL do
                ' their own rendering, layer setup and zoom. Any other extension does nothing,
                ' though the filter only offers these four.
                If ext = ".dwg" Then
                    Using reader As New DwgReader(ofd.FileName)
                        CurrentDoc = reader.Read()
                    End Using
                    RenderizzaDocumentoCad(True)
                    AggiornaListaLayers()
                ElseIf ext = ".dxf" Then
                    Using reader As New DxfReader(ofd.FileName)
                        CurrentDoc = reader.Read()
                    End Using
                    RenderizzaDocumentoCad(True)
                    AggiornaListaLayers()
                    ' impostazione flag riconoscimento tipo documento aperto: OBJ.
                ElseIf ext = ".obj" Then
                    TipoDocumentoAperto = 3
                    ApriFileObj(ofd.FileName)
                    ' impostazione flag riconoscimento tipo documento aperto: STL.
                ElseIf ext = ".stl" Then
                    TipoDocumentoAperto = 4
                    ApriFileStl(ofd.FileName)
                End If
            End If
        End Using
    End Sub

    ' ============================================================================
    ' Gestione file OBJ (Modelli 3D libreria HelixToolkit)
    ' ============================================================================
    Private Sub ApriFileObj(percorsoObj As String)
        ' Reads the OBJ into HelixToolkit Object3D parts; when nothing comes back the method
        ' returns before the scene, selection or document are touched.
        Dim reader As New HelixToolkit.Wpf.SharpDX.ObjReader()
        Dim geometrieImportate As List(Of HelixToolkit.Wpf.SharpDX.Object3D) = reader.Read(percorsoObj)

        If geometrieImportate Is Nothing OrElse geometrieImportate.Count = 0 Then
            MessageBox.Show("Nessuna geometria 3D trovata nel file OBJ.", "Importa OBJ", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        ' Replaces the current drawing: scene, selection list and highlight are cleared, and a new
        ' CadDocument with a single MOD3D_OBJ layer is created so the grid shows one switch.
        ' RenderizzaDocumentoCad recognises that prefix and only toggles IsRendering on these
        ' meshes instead of rebuilding them.
        CadSceneGroup.Children.Clear()
        ListaEntitaSelezionabili.Clear()
        EntitaCorrenteSelezionata = Nothing
        EvidenziaEntitaSelezionata()
        CurrentDoc = New CadDocument()
        Dim layerObj As New Layer("MOD3D_OBJ") With {.Color = New ACadSharp.Color(200, 200, 210)}
        CurrentDoc.Layers.Add(layerObj)
        AggiornaListaLayers()
        ' Bounds are reset and grown from each part's Bound after UpdateBounds, so zoom-to-extents
        ' frames the model; parts without Geometry are skipped entirely.
        DisegnoMin = New Vector3(Single.MaxValue, Single.MaxValue, Single.MaxValue)
        DisegnoMax = New Vector3(Single.MinValue, Single.MinValue, Single.MinValue)

        For Each obj In geometrieImportate
            If obj.Geometry Is Nothing Then Continue For

            obj.Geometry.UpdateBounds()
            DisegnoMin = Vector3.Min(DisegnoMin, obj.Geometry.Bound.Minimum)
            DisegnoMax = Vector3.Max(DisegnoMax, obj.Geometry.Bound.Maximum)

            Dim mat As HelixToolkit.Wpf.SharpDX.Material = Nothing
            ' The part's own material is converted when present, with LightGray as fallback.
            ' CullMode.None draws both sides, so faces with reversed winding still show.
            If obj.Material IsNot Nothing Then
                mat = obj.Material.ConvertToMaterial()
            End If
            If mat Is Nothing Then mat = HelixToolkit.Wpf.SharpDX.DiffuseMaterials.LightGray

            Dim solidModel As New HelixToolkit.Wpf.SharpDX.MeshGeometryModel3D With {
            .Geometry = obj.Geometry,
            .Material = mat,
            .CullMode = CullMode.None
        }
            CadSceneGroup.Children.Add(solidModel)
        Next

        ' Switching to the 3D camera already zooms to the new bounds; the following call repeats
        ' it with the same bounds.
        ImpostaModalita3D(Nothing, EventArgs.Empty)
        EseguiZoomEstensioni()
    End Sub

    ' ============================================================================
    ' Gestione file STL (Modelli 3D libreria HelixToolkit)
    ' ============================================================================
    Private Sub ApriFileStl(percorsoStl As String)
        ' Same flow as ApriFileObj, except that every part gets LightGray and the layer is
        ' MOD3D_STL.
        Dim reader As New HelixToolkit.Wpf.SharpDX.StLReader()
        Dim geometrieImportate As List(Of HelixToolkit.Wpf.SharpDX.Object3D) = reader.Read(percorsoStl)

        If geometrieImportate Is Nothing OrElse geometrieImportate.Count = 0 Then
            MessageBox.Show("Nessuna geometria 3D trovata nel file STL.", "Importa STL", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        CadSceneGroup.Children.Clear()
        ListaEntitaSelezionabili.Clear()
        EntitaCorrenteSelezionata = Nothing
        EvidenziaEntitaSelezionata()
        CurrentDoc = New CadDocument()
        Dim layerStl As New Layer("MOD3D_STL") With {.Color = New ACadSharp.Color(180, 200, 220)}
        CurrentDoc.Layers.Add(layerStl)
        AggiornaListaLayers()
        DisegnoMin = New Vector3(Single.MaxValue, Single.MaxValue, Single.MaxValue)
        DisegnoMax = New Vector3(Single.MinValue, Single.MinValue, Single.MinValue)


        For Each obj In geometrieImportate
            If obj.Geometry Is Nothing Then Continue For

            obj.Geometry.UpdateBounds()
            DisegnoMin = Vector3.Min(DisegnoMin, obj.Geometry.Bound.Minimum)
            DisegnoMax = Vector3.Max(DisegnoMax, obj.Geometry.Bound.Maximum)

            Dim solidModel As New HelixToolkit.Wpf.SharpDX.MeshGeometryModel3D With {
            .Geometry = obj.Geometry,
            .Material = HelixToolkit.Wpf.SharpDX.DiffuseMaterials.LightGray,
            .CullMode = CullMode.None
        }
            CadSceneGroup.Children.Add(solidModel)
        Next

        ImpostaModalita3D(Nothing, EventArgs.Empty)
        EseguiZoomEstensioni()
    End Sub

    Private Sub SalvaFileCad(isDwg As Boolean)
        ' Nothing happens without a document. OBJ/STL imports (TipoDocumentoAperto 3 or 4) are
        ' refused because their geometry exists only as scene meshes, not as entities in
        ' CurrentDoc.
        If CurrentDoc Is Nothing Then Return
        'blocco salvataggio file se OBJ o STL
        If TipoDocumentoAperto <> 0 Then
            MessageBox.Show("Il formato non può essere esportato!", "CAD", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Else
            'solo se CAD
            CurrentDoc.Header.Version = ACadVersion.AC1018
            Using sfd As New SaveFileDialog()
                sfd.Filter = If(isDwg, "AutoCAD DWG (*.dwg)|*.dwg", "AutoCAD DXF (*.dxf)|*.dxf")
                If sfd.ShowDialog() = DialogResult.OK Then
                    If isDwg Then
                        Using writer As New DwgWriter(sfd.FileName, CurrentDoc)
                            writer.Write()
                        End Using
                    Else
                        Using writer As New DxfWriter(sfd.FileName, CurrentDoc, False)
                            writer.Write()
                        End Using
                    End If
                    MessageBox.Show("File salvato correttamente!", "CAD", MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If
            End Using
        End If
    End Sub

    Private Sub CadViewport_PreviewMouseDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles CadViewport.PreviewMouseDown
        ' A middle press within 400 ms of the previous one runs zoom-to-extents and marks the
        ' event handled. The time is stored on every middle press, so three quick presses zoom
        ' twice.
        If e.ChangedButton = System.Windows.Input.MouseButton.Middle Then
            Dim currTime As DateTime = DateTime.Now
            If (currTime - LastMiddleClickTime).TotalMilliseconds < 400 Then
                EseguiZoomEstensioni()
                e.Handled = True
            End If
            LastMiddleClickTime = currTime
        End If
    End Sub

    ' =========================================================================================
    ' Utilizza WidePolylinesMeshBuilder per accorpare le polilinee larghe
    ' e i testi vengono generati e passati in modalità vettoriale nativa 3D.
    ' Include i builder specifici per retino e facce piene opache (Solid Pie) ottimizzati.
    ' =========================================================================================
    Private Sub RenderizzaDocumentoCad(Optional eseguiZoom As Boolean = True)
        ' An OBJ/STL document holds no entity, so its meshes stay in the scene and show while its
        ' MOD3D_ layer is on.
        Dim layerMesh As Layer = CurrentDoc.Layers.FirstOrDefault(Function(l) l.Name.StartsWith("MOD3D_"))
        ' TipoDocumentoAperto is tested as well, so a DWG/DXF document that happens to contain a
        ' layer starting with MOD3D_ still gets a full render.
        If TipoDocumentoAperto <> 0 AndAlso layerMesh IsNot Nothing Then
            For Each modello As HelixToolkit.Wpf.SharpDX.Element3D In CadSceneGroup.Children
                modello.IsRendering = layerMesh.IsOn
            Next
            Return
        End If

        ' Full rebuild: selection, highlight geometry, bounds, scene group and every batching
        ' dictionary are reset before the walk, so nothing from the previous render survives.
        ' Layer visibility and colour edits take effect only through this rebuild.
        ListaEntitaSelezionabili.Clear()
        EntitaCorrenteSelezionata = Nothing
        If SelectedEntityModel IsNot Nothing Then
            SelectedEntityModel.Geometry = Nothing
        End If

        DisegnoMin = New Vector3(Single.MaxValue, Single.MaxValue, Single.MaxValue)
        DisegnoMax = New Vector3(Single.MinValue, Single.MinValue, Single.MinValue)

        CadSceneGroup.Children.Clear()
        Faces3DMeshBuilders = New Dictionary(Of System.Windows.Media.Color, HelixToolkit.Wpf.SharpDX.MeshBuilder)
        HatchMeshBuilders = New Dictionary(Of System.Windows.Media.Color, HelixToolkit.Wpf.SharpDX.MeshBuilder)
        BuildersPerStile = New Dictionary(Of String, HelixToolkit.Wpf.SharpDX.LineBuilder)
        StiliInfo = New Dictionary(Of String, Tuple(Of System.Windows.Media.Color, Double))

        WidePolylinesMeshBuilder = New Dictionary(Of System.Windows.Media.Color, HelixToolkit.Wpf.SharpDX.MeshBuilder)
        CadTextBuilder = New HelixToolkit.Wpf.SharpDX.BillboardText3D()

        ' Top-level entities start with the identity matrix and a ByLayer parent colour, so a
        ' ByBlock entity outside any block resolves to its own layer colour.
        For Each ent In CurrentDoc.Entities
            ElaboraEntita(ent, SharpDX.Matrix.Identity, ACadSharp.Color.ByLayer)
        Next

        ' One line model per style key. Text outlines live in these builders too, so they extend
        ' the bounds; empty geometry is skipped for the bounds but still becomes a model.
        For Each kvp As KeyValuePair(Of String, LineBuilder) In BuildersPerStile
            Dim styleKey As String = kvp.Key
            Dim styleInfo As Tuple(Of System.Windows.Media.Color, Double) = StiliInfo(styleKey)
            Dim lnBuilder As HelixToolkit.Wpf.SharpDX.LineBuilder = kvp.Value

            Dim geometria As LineGeometry3D = lnBuilder.ToLineGeometry3D(False)
            If geometria IsNot Nothing AndAlso geometria.Positions IsNot Nothing AndAlso geometria.Positions.Count > 0 Then
                geometria.UpdateBounds()
                DisegnoMin = Vector3.Min(DisegnoMin, geometria.Bound.Minimum)
                DisegnoMax = Vector3.Max(DisegnoMax, geometria.Bound.Maximum)
            End If

            Dim lineModel As New HelixToolkit.Wpf.SharpDX.LineGeometryModel3D With {
            .Geometry = geometria,
            .Color = styleInfo.Item1,
            .Thickness = styleInfo.Item2
        }
            CadSceneGroup.Children.Add(lineModel)
        Next

        ' Wide polyline quads become one opaque mesh per colour; the colour's alpha is replaced by
        ' 1.
        For Each kvp In WidePolylinesMeshBuilder
            Dim wideMeshGeom As HelixToolkit.Wpf.SharpDX.MeshGeometry3D = kvp.Value.ToMeshGeometry3D()
            If wideMeshGeom IsNot Nothing AndAlso wideMeshGeom.Positions IsNot Nothing AndAlso wideMeshGeom.Positions.Count > 0 Then
                wideMeshGeom.UpdateBounds()
                DisegnoMin = Vector3.Min(DisegnoMin, wideMeshGeom.Bound.Minimum)
                DisegnoMax = Vector3.Max(DisegnoMax, wideMeshGeom.Bound.Maximum)

                Dim wideMeshModel As New HelixToolkit.Wpf.SharpDX.MeshGeometryModel3D With {
                .Geometry = wideMeshGeom,
                .Material = New HelixToolkit.Wpf.SharpDX.DiffuseMaterial With {.DiffuseColor = New SharpDX.Color4(kvp.Key.R / 255.0F, kvp.Key.G / 255.0F, kvp.Key.B / 255.0F, 1.0F)},
                .CullMode = CullMode.None
            }
                CadSceneGroup.Children.Add(wideMeshModel)
            End If
        Next

        ' The billboard text model is added only when it holds entries; text drawn by
        ' AggiungiTestoAllaScena goes into the line builders instead.
        If CadTextBuilder.TextInfo.Count > 0 Then
            Dim txtGeoModel3D As New HelixToolkit.Wpf.SharpDX.BillboardTextModel3D With {
            .Geometry = CadTextBuilder,
            .FixedSize = False
        }
            CadSceneGroup.Children.Add(txtGeoModel3D)
        End If

        ' Hatch fills use alpha 0.65 with IsTransparent. These meshes do not grow the bounds; the
        ' hatch outlines, which ElaboraRetino writes into the line builders, already did.
        For Each kvp As KeyValuePair(Of System.Windows.Media.Color, HelixToolkit.Wpf.SharpDX.MeshBuilder) In HatchMeshBuilders
            Dim colorefondo As System.Windows.Media.Color = kvp.Key
            Dim meshGeom As HelixToolkit.Wpf.SharpDX.MeshGeometry3D = kvp.Value.ToMeshGeometry3D()

            If meshGeom IsNot Nothing AndAlso meshGeom.Positions IsNot Nothing AndAlso meshGeom.Positions.Count > 0 Then
                Dim materialTransparent As New HelixToolkit.Wpf.SharpDX.DiffuseMaterial With {
                .DiffuseColor = New SharpDX.Color4(colorefondo.R / 255.0F, colorefondo.G / 255.0F, colorefondo.B / 255.0F, 0.65F)
            }
                Dim hatchModel As New HelixToolkit.Wpf.SharpDX.MeshGeometryModel3D With {
                .Geometry = meshGeom,
                .Material = materialTransparent,
                .CullMode = CullMode.None,
                .IsTransparent = True
            }
                CadSceneGroup.Children.Add(hatchModel)
            End If
        Next

        ' 3D faces and polyface meshes are opaque, one mesh per colour, and unlike hatch fills
        ' they do extend the bounds.
        For Each kvp In Faces3DMeshBuilders
            Dim col As System.Windows.Media.Color = kvp.Key
            Dim meshGeom = kvp.Value.ToMeshGeometry3D()

            If meshGeom IsNot Nothing AndAlso meshGeom.Positions IsNot Nothing AndAlso meshGeom.Positions.Count > 0 Then
                meshGeom.UpdateBounds()
                DisegnoMin = Vector3.Min(DisegnoMin, meshGeom.Bound.Minimum)
                DisegnoMax = Vector3.Max(DisegnoMax, meshGeom.Bound.Maximum)

                Dim materialOpaco As New HelixToolkit.Wpf.SharpDX.DiffuseMaterial With {
                .DiffuseColor = New SharpDX.Color4(col.R / 255.0F, col.G / 255.0F, col.B / 255.0F, 1.0F)
            }

                Dim solidModel As New HelixToolkit.Wpf.SharpDX.MeshGeometryModel3D With {
                .Geometry = meshGeom,
                .Material = materialOpaco,
                .CullMode = CullMode.None
            }
                CadSceneGroup.Children.Add(solidModel)
            End If
        Next

        ' UpdateLayout runs before the zoom so ActualWidth and ActualHeight are current for the
        ' aspect ratio. Layer edits pass False so the camera stays where the user left it.
        CadViewport.UpdateLayout()
        If eseguiZoom Then EseguiZoomEstensioni()
    End Sub

    ''' <summary>
    ''' Turns a line weight into a screen thickness. ByLayer is replaced by the layer's weight when
    ''' a layer exists; any weight of zero or less gives 1. Otherwise weight/100×6, never under 1:
    ''' weight 50 gives 3.0, weight 13 gives 0.78 and so 1.0.
    ''' </summary>
    Private Function OttieniSpessoreEffettivo(ent As Entity) As Double
        Dim selectedWeight As LineWeightType = ent.LineWeight
        If selectedWeight = LineWeightType.ByLayer AndAlso ent.Layer IsNot Nothing Then
            selectedWeight = ent.Layer.LineWeight
        End If

        Dim weightValue As Integer = CInt(selectedWeight)
        If weightValue <= 0 Then Return 1.0

        Return Math.Max(1.0, (weightValue / 100.0) * 6.0)
    End Function

    ''' <summary>
    ''' Recursive core of the render: resolves colour and thickness, skips entities on layers that
    ''' are off or frozen, registers a selectable item, then dispatches on type. transform maps the
    ''' entity's coordinates to world space and grows through nested inserts; parentBlockColor is
    ''' what ByBlock resolves to. entitaPadre attaches segments to an existing item; block and
    ''' dimension children are called without it, so each child gets its own item.
    ''' </summary>
    Private Sub ElaboraEntita(ent As Entity, transform As SharpDX.Matrix, parentBlockColor As ACadSharp.Color, Optional entitaPadre As EntitaSelezionabile = Nothing)
        Dim coloreWpf As System.Windows.Media.Color = RisolviColore(ent, parentBlockColor)
        Dim spessoreCalcolato As Double = OttieniSpessoreEffettivo(ent)

        Dim builder As LineBuilder = OttieniBuilder(coloreWpf, spessoreCalcolato)

        ' Only the entity's own layer is tested; block children are tested against their own
        ' layers when the recursion reaches them. Skipped entities add neither geometry nor a
        ' selectable item.
        If ent.Layer IsNot Nothing AndAlso (Not ent.Layer.IsOn OrElse ent.Layer.Flags.HasFlag(LayerFlags.Frozen)) Then
            Return
        End If

        Dim oggettoSelezionabile As EntitaSelezionabile = entitaPadre
        If oggettoSelezionabile Is Nothing Then
            ' Colore is stored because the printout takes each item's colour from here rather than
            ' from the scene models.
            oggettoSelezionabile = New EntitaSelezionabile() With {.CadEntity = ent, .Colore = coloreWpf}
            ListaEntitaSelezionabili.Add(oggettoSelezionabile)
        End If

        If TypeOf ent Is Line Then
            Dim linea As Line = CType(ent, Line)
            Dim p1 As New Vector3(CSng(linea.StartPoint.X), CSng(linea.StartPoint.Y), CSng(linea.StartPoint.Z))
            Dim p2 As New Vector3(CSng(linea.EndPoint.X), CSng(linea.EndPoint.Y), CSng(linea.EndPoint.Z))
            p1 = Vector3.TransformCoordinate(p1, transform)
            p2 = Vector3.TransformCoordinate(p2, transform)
            AggiungiLineaSelezionabile(builder, oggettoSelezionabile, p1, p2)

        ElseIf TypeOf ent Is ACadSharp.Entities.Point Then
            Dim pt As ACadSharp.Entities.Point = CType(ent, ACadSharp.Entities.Point)
            Dim sharpDxPt As New Vector3(CSng(pt.Location.X), CSng(pt.Location.Y), CSng(pt.Location.Z))
            sharpDxPt = Vector3.TransformCoordinate(sharpDxPt, transform)
            ' Points become a cross with arms of 0.25 each side (0.5 across), built after the
            ' transform, so its size does not follow insert scaling.
            Dim metaCroce As Single = 0.25F
            Dim px1 As New Vector3(sharpDxPt.X - metaCroce, sharpDxPt.Y, sharpDxPt.Z)
            Dim px2 As New Vector3(sharpDxPt.X + metaCroce, sharpDxPt.Y, sharpDxPt.Z)
            Dim py1 As New Vector3(sharpDxPt.X, sharpDxPt.Y - metaCroce, sharpDxPt.Z)
            Dim py2 As New Vector3(sharpDxPt.X, sharpDxPt.Y + metaCroce, sharpDxPt.Z)
            AggiungiLineaSelezionabile(builder, oggettoSelezionabile, px1, px2)
            AggiungiLineaSelezionabile(builder, oggettoSelezionabile, py1, py2)

        ElseIf TypeOf ent Is Arc Then
            Dim arco As Arc = CType(ent, Arc)
            Dim adjustedStart As Double = arco.StartAngle
            Dim adjustedEnd As Double = arco.EndAngle
            Dim centerX As Double = arco.Center.X

            ' An arc whose normal points down appears mirrored in the top view: the centre's X is
            ' negated and the angles are reflected about the Y axis, start becoming π−end and end
            ' π−start, which keeps the sweep counter-clockwise. Example: 0 to π/2 around (5,0)
            ' becomes π/2 to π around (−5,0).
            If arco.Normal.Z < 0 Then
                centerX = -centerX
                Dim tempStart As Double = adjustedStart
                adjustedStart = Math.PI - adjustedEnd
                adjustedEnd = Math.PI - tempStart
            End If
            AggiungiArcoTrasformato(builder, centerX, arco.Center.Y, arco.Center.Z, arco.Radius, adjustedStart, adjustedEnd, 32, transform, oggettoSelezionabile)

        ElseIf TypeOf ent Is Circle Then
            Dim cerchio As Circle = CType(ent, Circle)
            ' Same mirroring as for arcs; a full circle only needs its centre flipped, and it is
            ' always drawn with 32 chords.
            Dim baseCenterX As Double = If(cerchio.Normal.Z < 0, -cerchio.Center.X, cerchio.Center.X)
            AggiungiArcoTrasformato(builder, baseCenterX, cerchio.Center.Y, cerchio.Center.Z, cerchio.Radius, 0, 2 * Math.PI, 32, transform, oggettoSelezionabile)

        ElseIf TypeOf ent Is LwPolyline Then
            Dim pline As LwPolyline = CType(ent, LwPolyline)
            Dim vCount As Integer = pline.Vertices.Count
            If vCount < 2 Then Return
            ' Closed polylines add the wrap-around segment through the Mod below. Example: 4
            ' vertices closed give segments 0–1, 1–2, 2–3, 3–0; open they stop at 2–3.
            Dim lastSegmentIndex As Integer = If(pline.IsClosed, vCount - 1, vCount - 2)

            For i As Integer = 0 To lastSegmentIndex
                Dim v1 As LwPolyline.Vertex = pline.Vertices(i)
                Dim v2 As LwPolyline.Vertex = pline.Vertices((i + 1) Mod vCount)
                ' Each segment takes the start and end widths stored on its first vertex; a
                ' non-zero ConstantWidth overrides both.
                Dim sw1 As Double = If(pline.ConstantWidth > 0.0, pline.ConstantWidth, v1.StartWidth)
                Dim ew2 As Double = If(pline.ConstantWidth > 0.0, pline.ConstantWidth, v1.EndWidth)

                ' Branch order: straight segments with any width above 0.0001 become quads, any
                ' bulged segment becomes an arc drawn as plain lines, and the rest are single
                ' lines.
                If (sw1 > 0.0001 OrElse ew2 > 0.0001) AndAlso Math.Abs(v1.Bulge) <= 0.0001 Then
                    AggiungiSegmentoLargo(builder, v1.Location.X, v1.Location.Y, v2.Location.X, v2.Location.Y, pline.Elevation, sw1, ew2, coloreWpf, transform, oggettoSelezionabile)
                ElseIf Math.Abs(v1.Bulge) > 0.0001 Then
                    AggiungiSegmentoBulge(builder, v1.Location.X, v1.Location.Y, v2.Location.X, v2.Location.Y, pline.Elevation, v1.Bulge, transform, oggettoSelezionabile)
                Else
                    Dim p1Sharp As New Vector3(CSng(v1.Location.X), CSng(v1.Location.Y), CSng(pline.Elevation))
                    Dim p2Sharp As New Vector3(CSng(v2.Location.X), CSng(v2.Location.Y), CSng(pline.Elevation))
                    p1Sharp = Vector3.TransformCoordinate(p1Sharp, transform)
                    p2Sharp = Vector3.TransformCoordinate(p2Sharp, transform)
                    AggiungiLineaSelezionabile(builder, oggettoSelezionabile, p1Sharp, p2Sharp)
                End If
            Next

        ElseIf TypeOf ent Is Polyline2D Then
            Dim pline2D As Polyline2D = CType(ent, Polyline2D)
            Dim vertices As List(Of Vertex2D) = pline2D.Vertices.ToList()
            ' Fewer than two vertices draw nothing; otherwise the closing rule matches the
            ' LwPolyline case, and each vertex keeps its own Z.
            If vertices.Count > 1 Then
                Dim lastSegmentIndex As Integer = If(pline2D.IsClosed, vertices.Count - 1, vertices.Count - 2)
                For i As Integer = 0 To lastSegmentIndex
                    Dim v1 As Vertex2D = vertices(i)
                    Dim v2 As Vertex2D = vertices((i + 1) Mod vertices.Count)
                    Dim p1 As New Vector3(CSng(v1.Location.X), CSng(v1.Location.Y), CSng(v1.Location.Z))
                    Dim p2 As New Vector3(CSng(v2.Location.X), CSng(v2.Location.Y), CSng(v2.Location.Z))
                    p1 = Vector3.TransformCoordinate(p1, transform)
                    p2 = Vector3.TransformCoordinate(p2, transform)
                    AggiungiLineaSelezionabile(builder, oggettoSelezionabile, p1, p2)
                Next
            End If

        ElseIf TypeOf ent Is Polyline3D Then
            Dim pline3D As Polyline3D = CType(ent, Polyline3D)
            Dim vertices As List(Of Vertex3D) = pline3D.Vertices.ToList()
            If vertices.Count > 1 Then
                Dim lastSegmentIndex As Integer = If(pline3D.IsClosed, vertices.Count - 1, vertices.Count - 2)
                For i As Integer = 0 To lastSegmentIndex
                    Dim v1 As Vertex3D = vertices(i)
                    Dim v2 As Vertex3D = vertices((i + 1) Mod vertices.Count)
                    Dim p1 As New Vector3(CSng(v1.Location.X), CSng(v1.Location.Y), CSng(v1.Location.Z))
                    Dim p2 As New Vector3(CSng(v2.Location.X), CSng(v2.Location.Y), CSng(v2.Location.Z))
                    p1 = Vector3.TransformCoordinate(p1, transform)
                    p2 = Vector3.TransformCoordinate(p2, transform)
                    AggiungiLineaSelezionabile(builder, oggettoSelezionabile, p1, p2)
                Next
            End If

        ElseIf TypeOf ent Is Dimension Then
            Dim quota As Dimension = CType(ent, Dimension)
            ' Dimensions are drawn from their generated block with the dimension's own transform,
            ' passing its resolved colour down for ByBlock children; a dimension without a block
            ' draws nothing.
            If quota.Block IsNot Nothing Then
                Dim refColor As ACadSharp.Color = If(quota.Color.IsByLayer AndAlso quota.Layer IsNot Nothing, quota.Layer.Color, quota.Color)
                For Each child In quota.Block.Entities
                    ElaboraEntita(child, transform, refColor)
                Next
            End If

        ElseIf TypeOf ent Is Insert Then
            Dim blkRef As Insert = CType(ent, Insert)
            If blkRef.Block IsNot Nothing Then
                ' SharpDX multiplies row vectors, so block points are scaled, then rotated about
                ' Z, then moved to the insertion point, then taken through the parent transform.
                ' Example: block point (1,0,0), XScale 2, Rotation π/2, insert at (10,0,0) gives
                ' (2,0,0), then (0,2,0), then (10,2,0).
                Dim scaleMat As SharpDX.Matrix = SharpDX.Matrix.Scaling(CSng(blkRef.XScale), CSng(blkRef.YScale), CSng(blkRef.ZScale))
                Dim rotMat As SharpDX.Matrix = SharpDX.Matrix.RotationZ(CSng(blkRef.Rotation))
                Dim transMat As SharpDX.Matrix = SharpDX.Matrix.Translation(CSng(blkRef.InsertPoint.X), CSng(blkRef.InsertPoint.Y), CSng(blkRef.InsertPoint.Z))
                Dim finalTransform As SharpDX.Matrix = scaleMat * rotMat * transMat * transform
                ' ByBlock children inherit the insert's colour; when the insert itself is ByLayer,
                ' its layer colour is passed down instead.
                Dim refColor As ACadSharp.Color = If(blkRef.Color.IsByLayer AndAlso blkRef.Layer IsNot Nothing, blkRef.Layer.Color, blkRef.Color)
                For Each child In blkRef.Block.Entities
                    ElaboraEntita(child, finalTransform, refColor)
                Next
            End If
        ElseIf TypeOf ent Is PolyfaceMesh Then
            'ELABORA FACCE 3D POLYFACEMESH
            Dim pfMesh As PolyfaceMesh = CType(ent, PolyfaceMesh)
            ' Polyface meshes, 3D faces and hatches write their visible edges straight into this
            ' style's line builder, not through AggiungiLineaSelezionabile, so those edges are not
            ' stored as selection segments.
            ElaboraPolyfaceMesh(pfMesh, coloreWpf, builder, transform)

        ElseIf TypeOf ent Is Face3D Then
            'ELABORA FACCE 3D
            Dim f3d As Face3D = CType(ent, Face3D)
            ElaboraFaccia3D(f3d, coloreWpf, builder, transform)
        ElseIf TypeOf ent Is Hatch Then
            'ELABORA RETINI
            Dim hatchEnt As Hatch = CType(ent, Hatch)
            ElaboraRetino(hatchEnt, coloreWpf, builder, transform)

        ElseIf TypeOf ent Is RasterImage Then
            'ELABORA IMMAGINI 
            Dim imgEnt As RasterImage = CType(ent, RasterImage)
            ' Images are added directly to the scene group during the walk instead of being
            ' batched with the other geometry.
            AggiungiImmagineRaster(imgEnt, transform)

        ElseIf TypeOf ent Is TextEntity Then
            'GESTISCE I TESTI IN FORMATO DXF
            Dim textEnt As TextEntity = CType(ent, TextEntity)

            If Not String.IsNullOrWhiteSpace(textEnt.Value) Then
                ' Determina l'allineamento corretto muovendo il punto di ancoraggio sugli allineamenti (Left, Center, Right, Aligned, Fit, Middle)
                Dim grafAlignment As System.Windows.HorizontalAlignment = System.Windows.HorizontalAlignment.Left
                If textEnt.HorizontalAlignment = TextHorizontalAlignment.Center OrElse
               textEnt.HorizontalAlignment = TextHorizontalAlignment.Middle OrElse
               textEnt.HorizontalAlignment = TextHorizontalAlignment.Aligned OrElse
               textEnt.HorizontalAlignment = TextHorizontalAlignment.Fit Then
                    grafAlignment = System.Windows.HorizontalAlignment.Center
                ElseIf textEnt.HorizontalAlignment = TextHorizontalAlignment.Right Then
                    grafAlignment = System.Windows.HorizontalAlignment.Right
                End If

                Dim anchorPt As CSMath.XYZ
                ' The alignment point is used only for non-left alignments and only when it is
                ' away from the origin; a zero alignment point falls back to the insertion point.
                If grafAlignment <> System.Windows.HorizontalAlignment.Left AndAlso (System.Math.Abs(textEnt.AlignmentPoint.X) > 0.0001 OrElse System.Math.Abs(textEnt.AlignmentPoint.Y) > 0.0001) Then
                    anchorPt = textEnt.AlignmentPoint
                Else
                    anchorPt = textEnt.InsertPoint
                End If

                Dim tPos As New Vector3(CSng(anchorPt.X), CSng(anchorPt.Y), CSng(anchorPt.Z))
                tPos = Vector3.TransformCoordinate(tPos, transform)

                Dim cleanedText As String = PulisciTestoCad(textEnt.Value)

                ' Applica il moltiplicatore (Scala) della matrice di trasformazione alla dimensione fisica del font
                Dim matrixScale As Single = CSng(System.Math.Sqrt(transform.M11 * transform.M11 + transform.M12 * transform.M12))
                Dim scaledHeight As Single = CSng(textEnt.Height) * If(matrixScale > 0, matrixScale, 1.0F)

                Dim matrixAngle As Double = System.Math.Atan2(transform.M12, transform.M11)
                Dim renderAngle As Single = CSng(textEnt.Rotation + matrixAngle)

                AggiungiTestoAllaScena(cleanedText, tPos, coloreWpf, scaledHeight, grafAlignment, oggettoSelezionabile, renderAngle)
            End If

        ElseIf TypeOf ent Is MText Then
            Dim mtestoEnt As MText = CType(ent, MText)
            If Not String.IsNullOrWhiteSpace(mtestoEnt.Value) Then
                ' AutoCAD: Determina l'allineamento visuale per tutte le 9 posizioni di AttachmentPoint
                Dim grafAlignment As System.Windows.HorizontalAlignment = System.Windows.HorizontalAlignment.Left
                ' Only the horizontal part of the attachment point is used; the text is always
                ' placed from the insertion point with its baseline there, whatever the top,
                ' middle or bottom row.
                Select Case mtestoEnt.AttachmentPoint
                    Case AttachmentPointType.TopCenter, AttachmentPointType.MiddleCenter, AttachmentPointType.BottomCenter
                        grafAlignment = System.Windows.HorizontalAlignment.Center
                    Case AttachmentPointType.TopRight, AttachmentPointType.MiddleRight, AttachmentPointType.BottomRight
                        grafAlignment = System.Windows.HorizontalAlignment.Right
                End Select

                Dim tPos As New Vector3(CSng(mtestoEnt.InsertPoint.X), CSng(mtestoEnt.InsertPoint.Y), CSng(mtestoEnt.InsertPoint.Z))
                tPos = Vector3.TransformCoordinate(tPos, transform)

                Dim cleanedMText As String = PulisciTestoCad(mtestoEnt.Value)

                ' Scala l'altezza dell'Mtext per riflettere i moltiplicatori delle trasformazioni di inserimento
                Dim matrixScale As Single = CSng(System.Math.Sqrt(transform.M11 * transform.M11 + transform.M12 * transform.M12))
                Dim scaledHeight As Single = CSng(mtestoEnt.Height) * If(matrixScale > 0, matrixScale, 1.0F)

                Dim matrixAngle As Double = System.Math.Atan2(transform.M12, transform.M11)
                Dim renderAngle As Single = CSng(mtestoEnt.Rotation + matrixAngle)

                AggiungiTestoAllaScena(cleanedMText, tPos, coloreWpf, scaledHeight, grafAlignment, oggettoSelezionabile, renderAngle)
            End If

        End If
    End Sub

    ''' <summary>
    ''' Draws a bulged polyline segment as 16 chords. included = 4·atan(bulge) is the arc's sweep,
    ''' radius follows from the chord, L is the sagitta and d = radius − L is how far the centre
    ''' lies from the chord midpoint along the chord's left normal. Example: (0,0) to (2,0), bulge
    ''' 1: sweep π, radius 1, L 1, d 0, centre (1,0); the arc runs from angle π to 2π through
    ''' (1,−1).
    ''' </summary>
    Private Sub AggiungiSegmentoBulge(builder As LineBuilder, x1 As Double, y1 As Double, x2 As Double, y2 As Double, z As Double, bulge As Double, transform As SharpDX.Matrix, Optional itemSel As EntitaSelezionabile = Nothing)
        Dim dx As Double = x2 - x1
        Dim dy As Double = y2 - y1
        Dim chord As Double = Math.Sqrt(dx * dx + dy * dy)
        ' Coincident endpoints have no chord and no defined arc, so nothing is drawn.
        If chord < 0.0001 Then Return

        Dim included As Double = 4.0 * Math.Atan(bulge)
        Dim radius As Double = chord / (2.0 * Math.Sin(Math.Abs(included) / 2.0))
        Dim L As Double = (Math.Abs(bulge) * chord) / 2.0
        Dim d As Double = radius - L

        Dim midX As Double = (x1 + x2) / 2.0
        Dim midY As Double = (y1 + y2) / 2.0
        Dim nx As Double = -dy / chord
        Dim ny As Double = dx / chord

        ' Positive bulge puts the centre on the left of p1→p2 and sweeps counter-clockwise;
        ' negative bulge mirrors the centre to the right and the sign of included makes the sweep
        ' clockwise.
        Dim sign As Integer = If(bulge > 0, 1, -1)

        Dim cx As Double = midX + sign * d * nx
        Dim cy As Double = midY + sign * d * ny
        Dim startAngle As Double = Math.Atan2(y1 - cy, x1 - cx)

        Dim segmentsCount As Integer = 16
        For i As Integer = 0 To segmentsCount - 1
            Dim angle1 As Double = startAngle + included * i / segmentsCount
            Dim angle2 As Double = startAngle + included * (i + 1) / segmentsCount

            Dim pt1 As New Vector3(CSng(cx + radius * Math.Cos(angle1)), CSng(cy + radius * Math.Sin(angle1)), CSng(z))
            Dim pt2 As New Vector3(CSng(cx + radius * Math.Cos(angle2)), CSng(cy + radius * Math.Sin(angle2)), CSng(z))

            pt1 = Vector3.TransformCoordinate(pt1, transform)
            pt2 = Vector3.TransformCoordinate(pt2, transform)
            AggiungiLineaSelezionabile(builder, itemSel, pt1, pt2)
        Next
    End Sub

    ''' <summary>
    ''' Splits an arc into segmenti chords, transforming each end to world space. The sweep is made
    ''' positive: start 350° and end 10° give −340°, plus 360° equals 20°; equal start and end give
    ''' a full turn. Sweeps above a full turn are capped at 2π.
    ''' </summary>
    Private Sub AggiungiArcoTrasformato(builder As LineBuilder, cx As Double, cy As Double, cz As Double, r As Double, startAngleRad As Double, endAngleRad As Double, segmenti As Integer, transform As SharpDX.Matrix, Optional itemSel As EntitaSelezionabile = Nothing)
        Dim deltaAngle As Double = endAngleRad - startAngleRad
        While deltaAngle <= 0
            deltaAngle += 2 * Math.PI
        End While
        If deltaAngle > (2 * Math.PI + 0.001) Then deltaAngle = 2 * Math.PI
        For i As Integer = 0 To segmenti - 1
            Dim ang1 As Double = startAngleRad + deltaAngle * i / segmenti
            Dim ang2 As Double = startAngleRad + deltaAngle * (i + 1) / segmenti
            Dim p1 As New Vector3(CSng(cx + r * Math.Cos(ang1)), CSng(cy + r * Math.Sin(ang1)), CSng(cz))
            Dim p2 As New Vector3(CSng(cx + r * Math.Cos(ang2)), CSng(cy + r * Math.Sin(ang2)), CSng(cz))
            p1 = Vector3.TransformCoordinate(p1, transform)
            p2 = Vector3.TransformCoordinate(p2, transform)
            AggiungiLineaSelezionabile(builder, itemSel, p1, p2)
        Next
    End Sub

    Private Sub ImpostaModalita2D(sender As Object, e As EventArgs)
        ' Locks rotation and looks straight down −Z with +Y up; zoom then re-centres on the bounds
        ' and rescales the look vector to length 1000.
        CadViewport.IsRotationEnabled = False
        CadViewport.ShowViewCube = False
        CadViewport.Camera.Position = New System.Windows.Media.Media3D.Point3D(0, 0, 150)
        CadViewport.Camera.LookDirection = New System.Windows.Media.Media3D.Vector3D(0, 0, -150)
        CadViewport.Camera.UpDirection = New System.Windows.Media.Media3D.Vector3D(0, 1, 0)
        EseguiZoomEstensioni()
    End Sub

    Private Sub ImpostaModalita3D(sender As Object, e As EventArgs)
        ' Views from +X, −Y, +Z with Z up and rotation enabled; zoom then re-centres the camera
        ' along this same direction.
        CadViewport.IsRotationEnabled = True
        CadViewport.ShowViewCube = True
        CadViewport.Camera.Position = New System.Windows.Media.Media3D.Point3D(100, -100, 100)
        CadViewport.Camera.LookDirection = New System.Windows.Media.Media3D.Vector3D(-100, 100, -100)
        CadViewport.Camera.UpDirection = New System.Windows.Media.Media3D.Vector3D(0, 0, 1)
        EseguiZoomEstensioni()
    End Sub

    Private Sub CreaDisegnoDiProva()
        ' Sample wireframe box 50×50×30: a square at Z 0, a square at Z 30 and four verticals,
        ' shown at start-up.
        CurrentDoc = New CadDocument()
        CurrentDoc.Entities.Add(New Line(New CSMath.XYZ(0, 0, 0), New CSMath.XYZ(50, 0, 0)))
        CurrentDoc.Entities.Add(New Line(New CSMath.XYZ(50, 0, 0), New CSMath.XYZ(50, 50, 0)))
        CurrentDoc.Entities.Add(New Line(New CSMath.XYZ(50, 50, 0), New CSMath.XYZ(0, 50, 0)))
        CurrentDoc.Entities.Add(New Line(New CSMath.XYZ(0, 50, 0), New CSMath.XYZ(0, 0, 0)))
        CurrentDoc.Entities.Add(New Line(New CSMath.XYZ(0, 0, 30), New CSMath.XYZ(50, 0, 30)))
        CurrentDoc.Entities.Add(New Line(New CSMath.XYZ(50, 0, 30), New CSMath.XYZ(50, 50, 30)))
        CurrentDoc.Entities.Add(New Line(New CSMath.XYZ(50, 50, 30), New CSMath.XYZ(0, 50, 30)))
        CurrentDoc.Entities.Add(New Line(New CSMath.XYZ(0, 50, 30), New CSMath.XYZ(0, 0, 30)))
        CurrentDoc.Entities.Add(New Line(New CSMath.XYZ(0, 0, 0), New CSMath.XYZ(0, 0, 30)))
        CurrentDoc.Entities.Add(New Line(New CSMath.XYZ(50, 0, 0), New CSMath.XYZ(50, 0, 30)))
        CurrentDoc.Entities.Add(New Line(New CSMath.XYZ(50, 50, 0), New CSMath.XYZ(50, 50, 30)))
        CurrentDoc.Entities.Add(New Line(New CSMath.XYZ(0, 50, 0), New CSMath.XYZ(0, 50, 30)))
        RenderizzaDocumentoCad(True)
    End Sub

    Private Sub Form1_FormClosing(sender As Object, e As FormClosingEventArgs) Handles MyBase.FormClosing
        ' Tear-down order: detach the WPF viewport from its host, dispose the host, dispose the
        ' effects manager that owns the DirectX resources, then end the whole process with
        ' Environment.Exit(0).
        If HostControl IsNot Nothing Then
            HostControl.Child = Nothing
            Me.Controls.Remove(HostControl)
            HostControl.Dispose()
            HostControl = Nothing
        End If
        If CadViewport IsNot Nothing Then
            If CadViewport.EffectsManager IsNot Nothing Then
                DirectCast(CadViewport.EffectsManager, IDisposable).Dispose()
                CadViewport.EffectsManager = Nothing
            End If
            CadViewport = Nothing
        End If
        Environment.Exit(0)
    End Sub

    ''' <summary>
    ''' Builds a wide straight segment as one quad in the WidePolylinesMeshBuilder mesh of its
    ''' colour. Start and end widths may differ, which gives a tapered quad.
    ''' </summary>
    Private Sub AggiungiSegmentoLargo(builder As LineBuilder, x1 As Double, y1 As Double, x2 As Double, y2 As Double, z As Double, w1 As Double, w2 As Double, colore As System.Windows.Media.Color, transform As SharpDX.Matrix, Optional itemSel As EntitaSelezionabile = Nothing)
        Dim dx As Double = x2 - x1
        Dim dy As Double = y2 - y1
        Dim length As Double = Math.Sqrt(dx * dx + dy * dy)
        If length < 0.00001 Then Return

        ' Left normal of the segment, scaled by half width at each end. Example: (0,0) to (10,0)
        ' with widths 2 and 0 gives normal (0,1) and corners (0,1), (0,−1), (10,0), (10,0), a
        ' tapered quad ending in a point.
        Dim normalX As Double = -dy / length
        Dim normalY As Double = dx / length
        Dim halfW1 As Double = w1 / 2.0
        Dim halfW2 As Double = w2 / 2.0

        Dim p1l As New Vector3(CSng(x1 + normalX * halfW1), CSng(y1 + normalY * halfW1), CSng(z))
        Dim p1r As New Vector3(CSng(x1 - normalX * halfW1), CSng(y1 - normalY * halfW1), CSng(z))
        Dim p2r As New Vector3(CSng(x2 - normalX * halfW2), CSng(y2 - normalY * halfW2), CSng(z))
        Dim p2l As New Vector3(CSng(x2 + normalX * halfW2), CSng(y2 + normalY * halfW2), CSng(z))

        p1l = Vector3.TransformCoordinate(p1l, transform)
        p1r = Vector3.TransformCoordinate(p1r, transform)
        p2r = Vector3.TransformCoordinate(p2r, transform)
        p2l = Vector3.TransformCoordinate(p2l, transform)

        If Not WidePolylinesMeshBuilder.ContainsKey(colore) Then
            WidePolylinesMeshBuilder(colore) = New HelixToolkit.Wpf.SharpDX.MeshBuilder()
        End If
        ' Only the start cross-line p1l–p1r goes to the line builder and to the selection
        ' segments, so that short edge is what a click must hit and what the printout draws.
        WidePolylinesMeshBuilder(colore).AddQuad(p1l, p1r, p2r, p2l)
        AggiungiLineaSelezionabile(builder, itemSel, p1l, p1r)
    End Sub

    ' =========================================================================================
    ' Estrazione coordinate vettoriali nativa dal testo per 
    ' caratteri di progetto. Inserisce i contorni dei caratteri nel LineBuilder dello stile testo.
    ' =========================================================================================
    Private Sub AggiungiTestoAllaScena(testo As String, posizione As Vector3, coloreWpf As System.Windows.Media.Color, altezzaCad As Single, Optional allineamento As System.Windows.HorizontalAlignment = System.Windows.HorizontalAlignment.Left, Optional itemSel As EntitaSelezionabile = Nothing, Optional angoloRad As Single = 0.0F)
        If String.IsNullOrWhiteSpace(testo) OrElse altezzaCad <= 0 Then Return

        ' Text outlines get their own style key, TEXT_ followed by the colour's string form,
        ' always at thickness 1; the prefix keeps them apart from the "R,G,B|thickness" keys made
        ' by OttieniBuilder.
        Dim textBuilderStr As String = $"TEXT_{coloreWpf.ToString()}"
        Dim tBuilder As HelixToolkit.Wpf.SharpDX.LineBuilder = Nothing
        If Not BuildersPerStile.TryGetValue(textBuilderStr, tBuilder) Then
            tBuilder = New HelixToolkit.Wpf.SharpDX.LineBuilder()
            BuildersPerStile(textBuilderStr) = tBuilder
            StiliInfo(textBuilderStr) = Tuple.Create(coloreWpf, 1.0)
        End If

        Dim tipoCarattere As New Typeface("Arial")
        ' The CAD height is used directly as the em size, so glyph outlines come out in drawing
        ' units; typeface and culture are fixed, independent of the entity's text style.
        Dim testoFormattato As New FormattedText(testo, CultureInfo.InvariantCulture, System.Windows.FlowDirection.LeftToRight, tipoCarattere, altezzaCad, System.Windows.Media.Brushes.White, 1.0)

        Dim offsetX As Double = 0.0
        If allineamento = System.Windows.HorizontalAlignment.Center Then
            offsetX = -testoFormattato.Width / 2.0
        ElseIf allineamento = System.Windows.HorizontalAlignment.Right Then
            offsetX = -testoFormattato.Width
        End If

        ' The offsets put the baseline at y = 0 and shift the start left by the full or half width
        ' for right and centre alignment. Example: width 20 centred gives glyphs from −10 to +10
        ' around the anchor.
        Dim offsetY As Double = -testoFormattato.Baseline

        ' Recupera la geometria vettoriale del font
        Dim textPathGeo As System.Windows.Media.Geometry = testoFormattato.BuildGeometry(New System.Windows.Point(offsetX, offsetY))
        ' Curves are flattened into straight runs with a tolerance of 5% of the height, e.g. 0.125
        ' for height 2.5, so the loop below only meets line and polyline segments.
        Dim textCurvePath As PathGeometry = textPathGeo.GetFlattenedPathGeometry(0.05 * altezzaCad, ToleranceType.Absolute)

        ' With SharpDX row vectors, each point is rotated about the origin first and then moved to
        ' the anchor, so the text turns around its anchor.
        Dim transMat As SharpDX.Matrix = SharpDX.Matrix.RotationZ(angoloRad) * SharpDX.Matrix.Translation(posizione)

        For Each figure As PathFigure In textCurvePath.Figures
            ' Y is negated because WPF geometry grows downward while the drawing grows upward.
            Dim startPt3D As New Vector3(CSng(figure.StartPoint.X), CSng(-figure.StartPoint.Y), 0.0F)
            Dim currentPt As Vector3 = Vector3.TransformCoordinate(startPt3D, transMat)
            Dim figureStartPt As Vector3 = currentPt

            For Each segment As PathSegment In figure.Segments
                If TypeOf segment Is PolyLineSegment Then
                    Dim pline As PolyLineSegment = CType(segment, PolyLineSegment)
                    For Each pt In pline.Points
                        Dim nextPt As Vector3 = Vector3.TransformCoordinate(New Vector3(CSng(pt.X), CSng(-pt.Y), 0.0F), transMat)
                        AggiungiLineaSelezionabile(tBuilder, itemSel, currentPt, nextPt)
                        currentPt = nextPt
                    Next
                ElseIf TypeOf segment Is LineSegment Then
                    Dim lSeg As LineSegment = CType(segment, LineSegment)
                    Dim nextPt As Vector3 = Vector3.TransformCoordinate(New Vector3(CSng(lSeg.Point.X), CSng(-lSeg.Point.Y), 0.0F), transMat)
                    AggiungiLineaSelezionabile(tBuilder, itemSel, currentPt, nextPt)
                    currentPt = nextPt
                End If
            Next

            ' Closed figures get a closing edge back to their start unless the last point already
            ' lies there (squared distance up to 0.00001).
            If figure.IsClosed Then
                If Vector3.DistanceSquared(currentPt, figureStartPt) > 0.00001F Then
                    AggiungiLineaSelezionabile(tBuilder, itemSel, currentPt, figureStartPt)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Strips formatting codes from TEXT/MTEXT strings. \P becomes a newline first; the regex would
    ''' otherwise take it as a code and delete everything up to the next ';'. Example:
    ''' "{\fArial|b0;Ciao}\PMondo" gives "Ciao", newline, "Mondo".
    ''' </summary>
    Private Function PulisciTestoCad(rawText As String) As String
        If String.IsNullOrEmpty(rawText) Then Return String.Empty

        Dim cleaned As String = rawText.Replace("\P", Environment.NewLine)

        cleaned = cleaned.Replace("%%c", "Ø").Replace("%%C", "Ø").Replace("%%d", "°").Replace("%%D", "°").Replace("%%p", "±").Replace("%%P", "±")
        ' Removes codes that carry a value ending in ';' (font, height, width, colour, alignment
        ' and others), then the bare on/off toggles for underline, overline and strike, then
        ' grouping braces.
        cleaned = Regex.Replace(cleaned, "\\[pPfFhHwWcCaAqQtT][^;]*;", "")
        cleaned = Regex.Replace(cleaned, "\\[LloOkK]", "")
        cleaned = cleaned.Replace("{", "").Replace("}", "")

        Return cleaned.Trim()
    End Function

    Private Sub AggiungiImmagineRaster(imgEnt As RasterImage, transform As SharpDX.Matrix)
        If imgEnt.Definition Is Nothing OrElse String.IsNullOrWhiteSpace(imgEnt.Definition.FileName) Then Return

        Dim percorsoImg As String = imgEnt.Definition.FileName

        ' Rettifica percorso relativo risolvendolo nella cartella corrente dell'elaborato CAD
        If Not File.Exists(percorsoImg) AndAlso Not String.IsNullOrEmpty(CartellaFileCorrente) Then
            Dim nomePuro As String = Path.GetFileName(percorsoImg)
            Dim combinato As String = Path.Combine(CartellaFileCorrente, nomePuro)
            If File.Exists(combinato) Then
                percorsoImg = combinato
            End If
        End If

        ' When neither the stored path nor the same file name in the drawing's folder exists, the
        ' image is left out without notice.
        If Not File.Exists(percorsoImg) Then Return

        ' Any exception while building the quad or loading the texture is caught and discarded, so
        ' one unreadable image does not stop the render.
        Try
            Dim larghezzaImg As Double = imgEnt.Size.X
            Dim altezzaImg As Double = imgEnt.Size.Y

            Dim puntoInserimento As New Vector3(CSng(imgEnt.InsertPoint.X), CSng(imgEnt.InsertPoint.Y), CSng(imgEnt.InsertPoint.Z))
            ' U and V are per-pixel vectors, so multiplying by the pixel size gives the full image
            ' edges. Example: UVector (0.01,0,0) and 800 pixels across give an edge 8 units long
            ' along X.
            Dim vectorU As New Vector3(CSng(imgEnt.UVector.X * larghezzaImg), CSng(imgEnt.UVector.Y * larghezzaImg), CSng(imgEnt.UVector.Z * larghezzaImg))
            Dim vectorV As New Vector3(CSng(imgEnt.VVector.X * altezzaImg), CSng(imgEnt.VVector.Y * altezzaImg), CSng(imgEnt.VVector.Z * altezzaImg))

            Dim v1 As Vector3 = Vector3.TransformCoordinate(puntoInserimento, transform)
            Dim v2 As Vector3 = Vector3.TransformCoordinate(puntoInserimento + vectorU, transform)
            Dim v3 As Vector3 = Vector3.TransformCoordinate(puntoInserimento + vectorU + vectorV, transform)
            Dim v4 As Vector3 = Vector3.TransformCoordinate(puntoInserimento + vectorV, transform)

            ' The quad is moved 0.01 below its transformed Z so lines at the same height draw in
            ' front of the picture.
            v1.Z -= 0.01F
            v2.Z -= 0.01F
            v3.Z -= 0.01F
            v4.Z -= 0.01F

            Dim meshImgBuilder As New HelixToolkit.Wpf.SharpDX.MeshBuilder()
            meshImgBuilder.Positions.Add(v1)
            meshImgBuilder.Positions.Add(v2)
            meshImgBuilder.Positions.Add(v3)
            meshImgBuilder.Positions.Add(v4)

            ' Texture V runs downward, so the insertion corner (bottom-left in the drawing) takes
            ' (0,1) and the corner along V takes (0,0), which keeps the picture upright.
            meshImgBuilder.TextureCoordinates.Add(New Vector2(0, 1))
            meshImgBuilder.TextureCoordinates.Add(New Vector2(1, 1))
            meshImgBuilder.TextureCoordinates.Add(New Vector2(1, 0))
            meshImgBuilder.TextureCoordinates.Add(New Vector2(0, 0))

            ' Two triangles, 0-1-2 and 0-2-3, cover the quad.
            meshImgBuilder.TriangleIndices.Add(0)
            meshImgBuilder.TriangleIndices.Add(1)
            meshImgBuilder.TriangleIndices.Add(2)
            meshImgBuilder.TriangleIndices.Add(0)
            meshImgBuilder.TriangleIndices.Add(2)
            meshImgBuilder.TriangleIndices.Add(3)

            meshImgBuilder.ComputeNormalsAndTangents(MeshFaces.Default, False)

            Dim streamImg As MemoryStream = New MemoryStream(File.ReadAllBytes(percorsoImg))
            Dim materialImmagine As New HelixToolkit.Wpf.SharpDX.DiffuseMaterial With {
                  .DiffuseMap = New HelixToolkit.Wpf.SharpDX.TextureModel(streamImg, False),
                  .DiffuseColor = New SharpDX.Color4(1.0F, 1.0F, 1.0F, 1.0F)
              }

            Dim imgMeshModel3D As New HelixToolkit.Wpf.SharpDX.MeshGeometryModel3D With {
                  .Geometry = meshImgBuilder.ToMeshGeometry3D(),
                  .Material = materialImmagine,
                  .CullMode = CullMode.None
              }

            CadSceneGroup.Children.Add(imgMeshModel3D)

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Resolution order: ByBlock takes the parent's colour first, then ByLayer takes the layer
    ''' colour, so a ByBlock child of a ByLayer insert on a red layer ends up red.
    ''' </summary>
    Private Function RisolviColore(ent As Entity, parentBlockColor As ACadSharp.Color) As System.Windows.Media.Color
        Dim acCadColor As ACadSharp.Color = ent.Color
        If acCadColor.IsByBlock Then acCadColor = parentBlockColor
        If acCadColor.IsByLayer AndAlso ent.Layer IsNot Nothing Then acCadColor = ent.Layer.Color

        ' Colour index 7 and pure black both become light grey 235 so they stay visible on the
        ' dark background.
        If acCadColor.Index = 7 OrElse (acCadColor.R = 0 AndAlso acCadColor.G = 0 AndAlso acCadColor.B = 0) Then
            Return System.Windows.Media.Color.FromRgb(235, 235, 235)
        End If
        Return System.Windows.Media.Color.FromRgb(acCadColor.R, acCadColor.G, acCadColor.B)
    End Function

    ''' <summary>
    ''' Returns the shared builder for a colour and thickness, creating it on first use. The
    ''' thickness is rounded to two decimals so close weights share one batch. Example: red at 3.0
    ''' gives key "255,0,0|3", and 0.784 is stored as 0.78. Alpha is not part of the key.
    ''' </summary>
    Private Function OttieniBuilder(colore As System.Windows.Media.Color, spessore As Double) As LineBuilder
        Dim roundedSpessore As Double = Math.Round(spessore, 2)
        Dim chiaveStile As String = $"{colore.R},{colore.G},{colore.B}|{roundedSpessore}"
        If Not BuildersPerStile.ContainsKey(chiaveStile) Then
            BuildersPerStile(chiaveStile) = New LineBuilder()
            StiliInfo(chiaveStile) = Tuple.Create(colore, roundedSpessore)
        End If
        Return BuildersPerStile(chiaveStile)
    End Function

    ''' <summary>
    ''' Fits the orthographic camera to the drawing bounds. A drawing with no X or Y extent, or the
    ''' untouched sentinel bounds, leaves the camera as it is.
    ''' </summary>
    Private Sub EseguiZoomEstensioni()
        ' Se le coordinate limite non sono valide lascia invariata l'inquadratura
        If DisegnoMin.X >= DisegnoMax.X OrElse DisegnoMin.Y >= DisegnoMax.Y Then
            Return
        End If


        ' Calcola il centro oggettivo della geometria dell'intero progetto
        Dim centroX As Double = (DisegnoMin.X + DisegnoMax.X) / 2.0
        Dim centroY As Double = (DisegnoMin.Y + DisegnoMax.Y) / 2.0
        Dim centroZ As Double = (DisegnoMin.Z + DisegnoMax.Z) / 2.0

        ' The camera width covers the wider of the drawing width and height × aspect, plus 12%
        ' margin. Example: a 50×50 drawing in a 1000×500 view gives aspect 2, max(50, 100) = 100,
        ' width 112.
        Dim larghezzaDisegno As Double = DisegnoMax.X - DisegnoMin.X
        Dim altezzaDisegno As Double = DisegnoMax.Y - DisegnoMin.Y

        ' Calcola il rapporto che c'è tra altezza e larghezza della vista
        Dim aspectRatio As Double = If(CadViewport.ActualHeight > 0, CadViewport.ActualWidth / CadViewport.ActualHeight, 1.5)

        ' Calcola la larghezza della telecamera ortografica
        Dim nuovaLarghezzaCamera As Double = Math.Max(larghezzaDisegno, altezzaDisegno * aspectRatio) * 1.12

        Dim ortCamera = TryCast(CadViewport.Camera, HelixToolkit.Wpf.SharpDX.OrthographicCamera)
        If ortCamera IsNot Nothing Then
            ' Keeps the view direction and up direction the caller set. The position is 1000 back
            ' from the centre along the view direction. Cameras that are not orthographic are left
            ' untouched.
            ortCamera.LookDirection = ortCamera.LookDirection * (1000 / ortCamera.LookDirection.Length)
            ' Example: in the 2D view, centre (25,25,15) and look (0,0,−150) become look
            ' (0,0,−1000) and position (25,25,1015).
            ortCamera.Position = New Point3D(centroX, centroY, centroZ) - ortCamera.LookDirection
            ortCamera.Width = nuovaLarghezzaCamera
        End If
    End Sub

    ' =========================================================================================
    ' GENERAZIONE STRUTTURA FACCE 3D / RETINI
    ' =========================================================================================
#Region "SEZIONE RETINO CAD CON APPROCCIO CAMBIO MATERIALE - ctrl-k-v"
    ' =========================================================================================
    Private Sub ElaboraRetino(hatchEnt As Hatch, colore As System.Windows.Media.Color, lnBuilder As HelixToolkit.Wpf.SharpDX.LineBuilder, transform As SharpDX.Matrix)
        ' Fills each hatch boundary loop with a fan of triangles in the per-colour hatch mesh and
        ' draws its outline in the caller's line builder. A hatch without paths draws nothing. The
        ' outline is not stored as selection segments.
        If hatchEnt.Paths Is Nothing OrElse hatchEnt.Paths.Count = 0 Then Return

        ' Inizializza il buffer dedicato al retino della stessa tonalità RGB
        If Not HatchMeshBuilders.ContainsKey(colore) Then
            HatchMeshBuilders(colore) = New HelixToolkit.Wpf.SharpDX.MeshBuilder()
        End If

        Dim mshBuilder As HelixToolkit.Wpf.SharpDX.MeshBuilder = HatchMeshBuilders(colore)

        For Each [loop] As Hatch.BoundaryPath In hatchEnt.Paths
            Dim boundaryPoints As New List(Of Vector3)

            ' -- STEP 1: ACCORPAMENTO TOTALE DEI VERTICI DEL CONTORNO DI CONTENIMENTO --
            If [loop].IsPolyline Then
                ' Estrae i vertici puntuali dei tratti polilinea del contorno
                For Each edge In [loop].Edges
                    If TypeOf edge Is Hatch.BoundaryPath.Polyline Then
                        Dim polyEdge As Hatch.BoundaryPath.Polyline = CType(edge, Hatch.BoundaryPath.Polyline)
                        For Each vertex As CSMath.XYZ In polyEdge.Vertices
                            ' Boundary points take Z −0.005 in local space, before the transform,
                            ' so the fill sits just behind lines at Z 0.
                            Dim v As New Vector3(CSng(vertex.X), CSng(vertex.Y), -0.005F)
                            boundaryPoints.Add(Vector3.TransformCoordinate(v, transform))
                        Next
                    End If
                Next
            Else
                ' Suddivide linearmente gli archi ed i segmenti standard
                For Each edge In [loop].Edges
                    If TypeOf edge Is Hatch.BoundaryPath.Line Then
                        Dim l As Hatch.BoundaryPath.Line = CType(edge, Hatch.BoundaryPath.Line)
                        Dim v1 As New Vector3(CSng(l.Start.X), CSng(l.Start.Y), -0.005F)
                        Dim v2 As New Vector3(CSng(l.[End].X), CSng(l.[End].Y), -0.005F)
                        boundaryPoints.Add(Vector3.TransformCoordinate(v1, transform))
                        ' Both ends of every line edge are added; the shared end repeated by the
                        ' next edge is removed in step 2.
                        boundaryPoints.Add(Vector3.TransformCoordinate(v2, transform))

                    ElseIf TypeOf edge Is Hatch.BoundaryPath.Arc Then
                        Dim a As Hatch.BoundaryPath.Arc = CType(edge, Hatch.BoundaryPath.Arc)

                        Dim sAngle As Double = a.StartAngle
                        Dim eAngle As Double = a.EndAngle

                        Dim arcDeltaAngle As Double = eAngle - sAngle
                        If arcDeltaAngle <= 0 Then arcDeltaAngle += 2 * Math.PI

                        ' Each arc edge adds 17 points (i from 0 to 16), ends included; a
                        ' non-positive sweep is raised by one full turn.
                        For i As Integer = 0 To 16
                            Dim ang As Double = sAngle + arcDeltaAngle * i / 16.0
                            Dim fx As Single = CSng(a.Center.X + a.Radius * Math.Cos(ang))
                            Dim fy As Single = CSng(a.Center.Y + a.Radius * Math.Sin(ang))

                            Dim vp As New Vector3(fx, fy, -0.005F)
                            boundaryPoints.Add(Vector3.TransformCoordinate(vp, transform))
                        Next
                    End If
                Next
            End If

            ' -- STEP 2: FILTRO VERTICI DUPLICATI DI SALDATURA --
            Dim cleanBoundary As New List(Of Vector3)
            For Each ptv As Vector3 In boundaryPoints
                ' Only consecutive points closer than 0.0001 are merged; equal points further
                ' apart in the list are kept.
                If cleanBoundary.Count = 0 OrElse Vector3.Distance(cleanBoundary(cleanBoundary.Count - 1), ptv) > 0.0001F Then
                    cleanBoundary.Add(ptv)
                End If
            Next

            ' A loop with fewer than three distinct points cannot form a triangle and is skipped.
            If cleanBoundary.Count < 3 Then Continue For

            ' -- STEP 3: COSTRUZIONE DEL CONTORNO VETTORIALE DEL RETINO --
            For i As Integer = 0 To cleanBoundary.Count - 1
                ' The Mod closes the outline from the last point back to the first.
                lnBuilder.AddLine(cleanBoundary(i), cleanBoundary((i + 1) Mod cleanBoundary.Count))
            Next

            ' -- STEP 4: RIEMPIMENTO SUPERFICIE PONENDO TUTTA L'AREA PRECEDENTE IN UNA MESH 3D --
            Dim startIdx As Integer = mshBuilder.Positions.Count
            ' Several hatches of one colour share this builder, so new triangle indices must start
            ' at the count of positions already present.
            For Each ptv As Vector3 In cleanBoundary
                mshBuilder.Positions.Add(ptv)
            Next
            ' Triangolazione a ventaglio a partire dal primo vertice del contorno
            For i As Integer = 1 To cleanBoundary.Count - 2
                ' A fan from the loop's first point: n points give n−2 triangles. Example: a
                ' 4-point loop appended at index 10 gives (10,11,12) and (10,12,13).
                mshBuilder.TriangleIndices.Add(startIdx)
                mshBuilder.TriangleIndices.Add(startIdx + i)
                mshBuilder.TriangleIndices.Add(startIdx + i + 1)
            Next
        Next
    End Sub
#End Region

#Region "SEZIONE DIPINGI TRI-V 3DFACE\POLYFACE 3D SOLIDI - ctrl-k-f"
    ' elaborazione oggetti DWG "Face3D"
    Private Sub ElaboraFaccia3D(f3d As Face3D, colore As System.Windows.Media.Color, lnBuilder As HelixToolkit.Wpf.SharpDX.LineBuilder, transform As SharpDX.Matrix)
        ' Adds a 3D face to the per-colour opaque mesh and its visible edges to the line builder,
        ' after transforming all four corners to world space.
        If Not Faces3DMeshBuilders.ContainsKey(colore) Then
            Faces3DMeshBuilders(colore) = New HelixToolkit.Wpf.SharpDX.MeshBuilder()
        End If

        Dim mshBuilder As HelixToolkit.Wpf.SharpDX.MeshBuilder = Faces3DMeshBuilders(colore)

        Dim v1 As Vector3 = Vector3.TransformCoordinate(New Vector3(CSng(f3d.FirstCorner.X), CSng(f3d.FirstCorner.Y), CSng(f3d.FirstCorner.Z)), transform)
        Dim v2 As Vector3 = Vector3.TransformCoordinate(New Vector3(CSng(f3d.SecondCorner.X), CSng(f3d.SecondCorner.Y), CSng(f3d.SecondCorner.Z)), transform)
        Dim v3 As Vector3 = Vector3.TransformCoordinate(New Vector3(CSng(f3d.ThirdCorner.X), CSng(f3d.ThirdCorner.Y), CSng(f3d.ThirdCorner.Z)), transform)
        Dim v4 As Vector3 = Vector3.TransformCoordinate(New Vector3(CSng(f3d.FourthCorner.X), CSng(f3d.FourthCorner.Y), CSng(f3d.FourthCorner.Z)), transform)

        ' A face whose third and fourth corners coincide (within 0.0001) is a triangle, with edges
        ' v1-v2, v2-v3 and v3-v1.
        Dim isTriangle As Boolean = (Vector3.Distance(v3, v4) < 0.0001F)

        If isTriangle Then
            mshBuilder.AddTriangle(v1, v2, v3)

            ' Render the edges respecting invisible flags
            If Not f3d.Flags.HasFlag(InvisibleEdgeFlags.First) Then lnBuilder.AddLine(v1, v2)
            If Not f3d.Flags.HasFlag(InvisibleEdgeFlags.Second) Then lnBuilder.AddLine(v2, v3)
            If Not f3d.Flags.HasFlag(InvisibleEdgeFlags.Third) Then lnBuilder.AddLine(v3, v1)
        Else
            mshBuilder.AddQuad(v1, v2, v3, v4)

            ' Render the edges respecting invisible flags
            If Not f3d.Flags.HasFlag(InvisibleEdgeFlags.First) Then lnBuilder.AddLine(v1, v2)
            If Not f3d.Flags.HasFlag(InvisibleEdgeFlags.Second) Then lnBuilder.AddLine(v2, v3)
            If Not f3d.Flags.HasFlag(InvisibleEdgeFlags.Third) Then lnBuilder.AddLine(v3, v4)
            If Not f3d.Flags.HasFlag(InvisibleEdgeFlags.Fourth) Then lnBuilder.AddLine(v4, v1)
        End If
    End Sub

    ''' <summary>
    ''' Splits the polyface vertex list into positions and face records, then turns each record into
    ''' a triangle or quad. A mesh without vertices draws nothing.
    ''' </summary>
    Private Sub ElaboraPolyfaceMesh(pfMesh As PolyfaceMesh, colore As System.Windows.Media.Color, lnBuilder As HelixToolkit.Wpf.SharpDX.LineBuilder, transform As SharpDX.Matrix)
        If pfMesh.Vertices Is Nothing OrElse pfMesh.Vertices.Count = 0 Then Return

        If Not Faces3DMeshBuilders.ContainsKey(colore) Then
            Faces3DMeshBuilders(colore) = New HelixToolkit.Wpf.SharpDX.MeshBuilder()
        End If

        Dim mshBuilder As HelixToolkit.Wpf.SharpDX.MeshBuilder = Faces3DMeshBuilders(colore)

        Dim positions As New List(Of Vector3)
        Dim faceRecords As New List(Of VertexFaceRecord)

        ' First pass: Separate the geometry points from the connectivity records
        For Each vtx As Vertex In pfMesh.Vertices
            ' Location vertices are collected in list order, so face index k refers to positions(k
            ' − 1).
            If TypeOf vtx Is VertexFaceRecord Then
                faceRecords.Add(CType(vtx, VertexFaceRecord))
            Else
                positions.Add(Vector3.TransformCoordinate(New Vector3(CSng(vtx.Location.X), CSng(vtx.Location.Y), CSng(vtx.Location.Z)), transform))
            End If
        Next

        ' Second pass: Assemble vertices into solid filled triangles and quads
        For Each record In faceRecords
            ' Indices are 1-based, 0 marks an unused slot and a negative value hides the edge that
            ' starts at that corner. Example: (1,2,−3,0) gives positions 0,1,2 with visibility
            ' True, True, False: edges 1–2 and 2–3 are drawn, 3–1 is not. Indices outside the
            ' position list are dropped.
            Dim indexes As Integer() = {record.Index1, record.Index2, record.Index3, record.Index4}
            Dim validIndexes As New List(Of Integer)
            Dim validVisibility As New List(Of Boolean)

            For Each idx In indexes
                If idx <> 0 Then
                    Dim vIndex As Integer = Math.Abs(idx) - 1
                    If vIndex >= 0 AndAlso vIndex < positions.Count Then
                        validIndexes.Add(vIndex)
                        validVisibility.Add(idx > 0) ' Negative index values define invisible edge traces
                    End If
                End If
            Next

            ' Records with fewer than three usable indices add nothing.
            If validIndexes.Count = 3 Then
                ' Configura direttamente un triangolo
                Dim t1 As Vector3 = positions(validIndexes(0))
                Dim t2 As Vector3 = positions(validIndexes(1))
                Dim t3 As Vector3 = positions(validIndexes(2))

                mshBuilder.AddTriangle(t1, t2, t3)

                ' Draws schematic render lines
                If validVisibility(0) Then lnBuilder.AddLine(t1, t2)
                If validVisibility(1) Then lnBuilder.AddLine(t2, t3)
                If validVisibility(2) Then lnBuilder.AddLine(t3, t1)

            ElseIf validIndexes.Count = 4 Then
                ' Configura direttamente un quadrilatero
                Dim q1 As Vector3 = positions(validIndexes(0))
                Dim q2 As Vector3 = positions(validIndexes(1))
                Dim q3 As Vector3 = positions(validIndexes(2))
                Dim q4 As Vector3 = positions(validIndexes(3))

                mshBuilder.AddQuad(q1, q2, q3, q4)

                ' Draw AutoCAD render wireframe components
                If validVisibility(0) Then lnBuilder.AddLine(q1, q2)
                If validVisibility(1) Then lnBuilder.AddLine(q2, q3)
                If validVisibility(2) Then lnBuilder.AddLine(q3, q4)
                If validVisibility(3) Then lnBuilder.AddLine(q4, q1)
            End If
        Next
    End Sub
#End Region

#Region "SEZIONE PANNELLO ELENCO LAYER E DESUNTI STILISTICII CAD - ctrl-k-l"
    ' =========================================================================================
    ' FUNZIONI PER LA CREAZIONE E LA GESTIONE DINAMICA DEL PANNELLO GRAFICO DEI LAYERS
    ' =========================================================================================
    Private Sub CreaPannelloLayers()
        ' Inizializza il pannello principale container
        PanelLayers = New System.Windows.Forms.Panel With {
            .Dock = DockStyle.Right,
            .Width = 250,
            .BackColor = System.Drawing.Color.FromArgb(40, 42, 48),
            .Padding = New Padding(4)
        }

        ' Controlli in cima alla finestra: Mostra Tutti / Nascondi Tutti
        Dim panelControlliTop As New System.Windows.Forms.Panel With {
            .Dock = DockStyle.Top,
            .Height = 55
        }

        Dim lblTitle As New Label With {
            .Text = "GESTIONE LAYER",
            .ForeColor = System.Drawing.Color.White,
            .Font = New Font("Segoe UI", 9.5F, FontStyle.Bold),
            .Dock = DockStyle.Top,
            .Height = 22
        }

        Dim btnMostraTutti As New Button With {
            .Text = "Tutti ON",
            .Left = 2,
            .Top = 25,
            .Width = 75,
            .Height = 24,
            .BackColor = System.Drawing.Color.FromArgb(65, 68, 75),
            .ForeColor = System.Drawing.Color.White,
            .FlatStyle = FlatStyle.Flat
        }
        AddHandler btnMostraTutti.Click, Sub() ImpostaTuttiILayer(True)

        Dim btnNascondiTutti As New Button With {
            .Text = "Tutti OFF",
            .Left = 82,
            .Top = 25,
            .Width = 75,
            .Height = 24,
            .BackColor = System.Drawing.Color.FromArgb(65, 68, 75),
            .ForeColor = System.Drawing.Color.White,
            .FlatStyle = FlatStyle.Flat
        }
        AddHandler btnNascondiTutti.Click, Sub() ImpostaTuttiILayer(False)

        panelControlliTop.Controls.AddRange(New System.Windows.Forms.Control() {lblTitle, btnMostraTutti, btnNascondiTutti})

        ' Inizializza la griglia del pannello
        GridLayers = New System.Windows.Forms.DataGridView With {
            .Dock = DockStyle.Fill,
            .BackgroundColor = System.Drawing.Color.FromArgb(30, 32, 36),
            .BorderStyle = BorderStyle.None,
            .AllowUserToAddRows = False,
            .AllowUserToDeleteRows = False,
            .AllowUserToResizeRows = False,
            .RowHeadersVisible = False,
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
            .MultiSelect = False,
            .ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.AutoSize,
            .EnableHeadersVisualStyles = False
        }
        ' Stile celle della griglia
        GridLayers.ColumnHeadersDefaultCellStyle.BackColor = System.Drawing.Color.FromArgb(50, 52, 58)
        GridLayers.ColumnHeadersDefaultCellStyle.ForeColor = System.Drawing.Color.White
        GridLayers.DefaultCellStyle.BackColor = System.Drawing.Color.FromArgb(35, 37, 42)
        GridLayers.DefaultCellStyle.ForeColor = System.Drawing.Color.White
        GridLayers.DefaultCellStyle.SelectionBackColor = System.Drawing.Color.FromArgb(60, 90, 130)

        ' Definizione delle colonne della griglia
        Dim colOn As New DataGridViewCheckBoxColumn With {.Name = "ColOn", .HeaderText = "ON", .Width = 36}
        Dim colColor As New DataGridViewTextBoxColumn With {.Name = "ColColor", .HeaderText = "Col", .Width = 34, .ReadOnly = True}
        Dim colName As New DataGridViewTextBoxColumn With {.Name = "ColName", .HeaderText = "Nome Layer", .AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill, .ReadOnly = True}

        GridLayers.Columns.AddRange(colOn, colColor, colName)

        ' Collegamento agli eventi interattivi della griglia
        AddHandler GridLayers.CurrentCellDirtyStateChanged, AddressOf GridLayers_CurrentCellDirtyStateChanged
        AddHandler GridLayers.CellValueChanged, AddressOf GridLayers_CellValueChanged
        AddHandler GridLayers.CellClick, AddressOf GridLayers_CellClick

        PanelLayers.Controls.Add(GridLayers)
        PanelLayers.Controls.Add(panelControlliTop)
        Me.Controls.Add(PanelLayers)
    End Sub

    Private Sub AggiornaListaLayers()
        ' Rebuilds one row per layer, storing the Layer object in the row's Tag so grid events can
        ' change it directly.
        If CurrentDoc Is Nothing OrElse GridLayers Is Nothing Then Return

        StoCaricandoLayers = True
        GridLayers.Rows.Clear()

        For Each layerCad In CurrentDoc.Layers
            ' Un layer è considerato visibile nel rendering se non spento (IsOn = True) 
            ' e se non è "Congelato" (Frozen)
            Dim isVisible As Boolean = layerCad.IsOn AndAlso Not layerCad.Flags.HasFlag(LayerFlags.Frozen)

            ' The checkbox shows effective visibility: a frozen layer appears unchecked even when
            ' it is on.
            Dim rowIndex As Integer = GridLayers.Rows.Add(isVisible, "", layerCad.Name)
            Dim row As DataGridViewRow = GridLayers.Rows(rowIndex)

            ' Salviamo il riferimento all'oggetto layer direttamente nel tag della riga
            row.Tag = layerCad

            ' Disegna l'anteprima del colore nella sua cella
            Dim c As ACadSharp.Color = layerCad.Color
            ' Index 7 or black is previewed as white here, while the render draws the same colours
            ' as light grey 235.
            Dim uiColor As System.Drawing.Color = If(c.Index = 7 OrElse (c.R = 0 AndAlso c.G = 0 AndAlso c.B = 0),
                                  System.Drawing.Color.White,
                                  System.Drawing.Color.FromArgb(c.R, c.G, c.B))
            row.Cells("ColColor").Style.BackColor = uiColor
            row.Cells("ColColor").Style.SelectionBackColor = uiColor
        Next

        StoCaricandoLayers = False
    End Sub

    Private Sub GridLayers_CurrentCellDirtyStateChanged(sender As Object, e As EventArgs)
        ' Effettua il commit immediato per recepire subito lo stato cliccato
        If GridLayers.IsCurrentCellDirty Then
            GridLayers.CommitEdit(DataGridViewDataErrorContexts.Commit)
        End If
    End Sub

    Private Sub GridLayers_CellValueChanged(sender As Object, e As DataGridViewCellEventArgs)
        ' Ignores events raised while the grid is being filled and header-row events.
        If StoCaricandoLayers OrElse e.RowIndex < 0 Then Return

        If GridLayers.Columns(e.ColumnIndex).Name = "ColOn" Then
            Dim row As DataGridViewRow = GridLayers.Rows(e.RowIndex)
            Dim layerCad As Layer = TryCast(row.Tag, Layer)

            If layerCad IsNot Nothing Then
                Dim isChecked As Boolean = CBool(row.Cells("ColOn").Value)
                layerCad.IsOn = isChecked

                ' Scongela il layer quando viene riacceso
                If isChecked AndAlso layerCad.Flags.HasFlag(LayerFlags.Frozen) Then
                    ' Checking a row also clears Frozen, otherwise the render would still skip the
                    ' layer. Unchecking only turns the layer off and leaves its flags as they are.
                    layerCad.Flags = layerCad.Flags And (Not LayerFlags.Frozen)
                End If

                RenderizzaDocumentoCad(False) ' Applica visibilità senza resettare l'inquadratura
            End If
        End If
    End Sub

    Private Sub GridLayers_CellClick(sender As Object, e As DataGridViewCellEventArgs)
        If e.RowIndex < 0 Then Return

        ' Apre il selettore colore standard di Windows sulla colonna dei quadratini
        If GridLayers.Columns(e.ColumnIndex).Name = "ColColor" Then
            Dim row As DataGridViewRow = GridLayers.Rows(e.RowIndex)
            Dim layerCad As Layer = TryCast(row.Tag, Layer)

            If layerCad IsNot Nothing Then
                Using cd As New ColorDialog()
                    cd.Color = row.Cells("ColColor").Style.BackColor
                    If cd.ShowDialog() = DialogResult.OK Then
                        row.Cells("ColColor").Style.BackColor = cd.Color
                        row.Cells("ColColor").Style.SelectionBackColor = cd.Color

                        ' Salva il nuovo colore nell'oggetto layer
                        layerCad.Color = New ACadSharp.Color(cd.Color.R, cd.Color.G, cd.Color.B)
                        RenderizzaDocumentoCad(False)
                    End If
                End Using
            End If
        End If
    End Sub

    Private Sub ImpostaTuttiILayer(stato As Boolean)
        ' Turns every layer on or off, clearing Frozen only when turning on, then refreshes the
        ' grid and re-renders without moving the camera.
        If CurrentDoc Is Nothing Then Return

        For Each layerCad As Layer In CurrentDoc.Layers
            layerCad.IsOn = stato
            If stato AndAlso layerCad.Flags.HasFlag(LayerFlags.Frozen) Then
                layerCad.Flags = layerCad.Flags And (Not LayerFlags.Frozen)
            End If
        Next

        AggiornaListaLayers()
        RenderizzaDocumentoCad(False)
    End Sub

#End Region
    ' =========================================================================================
    ' SEZIONE SELEZIONE CAD
    ' =========================================================================================

    Private Sub CadViewport_PreviewMouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs) Handles CadViewport.PreviewMouseLeftButtonDown
        ' Position relative to the root element, matched with the same call on release.
        MouseDownPos = e.GetPosition(Nothing)
    End Sub

    Private Sub CadViewport_PreviewMouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs) Handles CadViewport.PreviewMouseLeftButtonUp
        Dim upPos As System.Windows.Point = e.GetPosition(Nothing)
        Dim distanza As Double = (upPos - MouseDownPos).Length

        ' Se il cursore è stato spostato di 5 pixel o più, il movimento è un "Pan/Orbita" e non un click di selezione
        If distanza < 5.0 Then
            ' The release position is the one used for the pick.
            SelezionaEntitaAlPunto(upPos)
        End If
    End Sub

    ''' <summary>
    ''' Picks the item whose stored segments pass closest to the click ray within a tolerance tied
    ''' to the current zoom.
    ''' </summary>
    Private Sub SelezionaEntitaAlPunto(puntoSchermo As System.Windows.Point)
        If ListaEntitaSelezionabili.Count = 0 Then
            LblInfoSelezione.Text = "Nessuna entità registrata per la selezione."
            Return
        End If

        ' Unprojection di coordinate per ottenere origine e direzione dello sguardo 
        Dim raggio As SharpDX.Ray = HelixToolkit.Wpf.SharpDX.ViewportExtensions.UnProject(CadViewport, puntoSchermo)

        ' Recupero della larghezza di zoom della camera ortogonale
        Dim ortCamera = TryCast(CadViewport.Camera, HelixToolkit.Wpf.SharpDX.OrthographicCamera)
        ' The tolerance is 1.5% of the visible camera width, so it scales with zoom: a width of
        ' 112 gives 1.68 drawing units. A non-orthographic camera uses 1.
        Dim tolleranzaSelezione As Single = If(ortCamera IsNot Nothing, CSng(ortCamera.Width * 0.015), 1.0F)

        ' Raggio di tolleranza minimo della mira
        Dim entitaPiuVicina As EntitaSelezionabile = Nothing
        ' The tolerance doubles as the starting best distance, so only segments strictly closer
        ' than it qualify, and the closest segment over all items decides.
        Dim minDistanza As Single = tolleranzaSelezione

        ' Test di distanza tra il raggio e ogni singolo segmento
        For Each entitaOggetto As EntitaSelezionabile In ListaEntitaSelezionabili
            For Each segmento As Tuple(Of Vector3, Vector3) In entitaOggetto.Segmenti
                Dim d As Single = DistanzaRaggioSegmento(raggio.Position, raggio.Direction, segmento.Item1, segmento.Item2)
                If d < minDistanza Then
                    minDistanza = d
                    entitaPiuVicina = entitaOggetto
                End If
            Next
        Next

        ' When nothing qualifies, Nothing is stored and the highlight and label are cleared.
        EntitaCorrenteSelezionata = entitaPiuVicina
        EvidenziaEntitaSelezionata()
    End Sub

    ' Evidenzia l'entità selezionata e ne mostra le informazioni principali
    Private Sub EvidenziaEntitaSelezionata()
        ' An item with no segments is treated as no selection, so the same call also clears the
        ' highlight.
        If EntitaCorrenteSelezionata Is Nothing OrElse EntitaCorrenteSelezionata.Segmenti.Count = 0 Then
            SelectedEntityModel.Geometry = Nothing
            LblInfoSelezione.Text = "Nessuna entità selezionata."
            Return
        End If

        ' Generazione del contorno evidenziato intorno all'oggetto selezionato
        Dim builder As New LineBuilder()
        ' The length sums every stored segment, so for text it is the total length of the glyph
        ' outlines.
        Dim lunghezzaTotale As Double = 0.0

        For Each segmento As Tuple(Of Vector3, Vector3) In EntitaCorrenteSelezionata.Segmenti
            builder.AddLine(segmento.Item1, segmento.Item2)
            lunghezzaTotale += Vector3.Distance(segmento.Item1, segmento.Item2)
        Next

        SelectedEntityModel.Geometry = builder.ToLineGeometry3D(False)

        Dim originalEnt As Entity = EntitaCorrenteSelezionata.CadEntity
        ' The layer name falls back to "0" when the entity has no layer.
        Dim nomeLayer As String = If(originalEnt.Layer IsNot Nothing, originalEnt.Layer.Name, "0")
        Dim infoParams As String = $"Lunghezza: {lunghezzaTotale:F3}"

        ' Circles, arcs, inserts, texts and MTexts show their own data instead of the length, read
        ' from the entity's own coordinates rather than the transformed ones.
        If TypeOf originalEnt Is Circle Then
            Dim c As Circle = CType(originalEnt, Circle)
            infoParams = $"Centro: ({c.Center.X:F2}; {c.Center.Y:F2}) | Raggio: {c.Radius:F3}"
        ElseIf TypeOf originalEnt Is Arc Then
            Dim a As Arc = CType(originalEnt, Arc)
            infoParams = $"Centro: ({a.Center.X:F2}; {a.Center.Y:F2}) | Raggio: {a.Radius:F3}"
        ElseIf TypeOf originalEnt Is Insert Then
            Dim ins As Insert = CType(originalEnt, Insert)
            infoParams = $"Blocco: '{ins.Block.Name}' | Pos: ({ins.InsertPoint.X:F2}; {ins.InsertPoint.Y:F2})"
        ElseIf TypeOf originalEnt Is TextEntity Then
            Dim t As TextEntity = CType(originalEnt, TextEntity)
            infoParams = $"Testo: ""{PulisciTestoCad(t.Value)}"" | Altezza: {t.Height:F2}"
        ElseIf TypeOf originalEnt Is MText Then
            Dim mt As MText = CType(originalEnt, MText)
            infoParams = $"MTesto: ""{PulisciTestoCad(mt.Value).Replace(Environment.NewLine, " ")}"" | Altezza: {mt.Height:F2}"
        End If

        LblInfoSelezione.Text = $"SELEZIONATO -> Tipo: {originalEnt.ObjectName}  |  Layer: {nomeLayer}  |  {infoParams}"
    End Sub

    ''' <summary>
    ''' Restituisce la distanza minima tra il raggio della telecamera e un singolo segmento estratto dal disegno
    ''' </summary>
    Private Function DistanzaRaggioSegmento(rayOrigin As Vector3, rayDir As Vector3, p1 As Vector3, p2 As Vector3) As Single
        ' Closest distance between the click ray and a segment. sc is the parameter along the ray
        ' and tc along the segment; the result is the gap between those two points. Example: ray
        ' from (0,0,10) along (0,0,−1), segment (−1,1,0)-(1,1,0): a=1, b=0, c=4, d=−10, e=2, denom
        ' 4, sc=10, tc=0.5, distance 1.
        Dim u As Vector3 = rayDir
        Dim v As Vector3 = p2 - p1
        Dim w As Vector3 = rayOrigin - p1

        Dim a As Single = Vector3.Dot(u, u)
        Dim b As Single = Vector3.Dot(u, v)
        Dim c As Single = Vector3.Dot(v, v)
        Dim d As Single = Vector3.Dot(u, w)
        Dim e As Single = Vector3.Dot(v, w)

        Dim denom As Single = a * c - b * b
        Dim sc As Single, tc As Single

        ' Near-parallel lines leave the ray parameter at the origin and project the origin onto
        ' the segment.
        If denom < 0.000001F Then
            ' Vettori paralleli/coincidenti
            sc = 0.0F
            tc = If(b > c, d / b, e / c)
        Else
            sc = (b * e - c * d) / denom
            tc = (a * e - b * d) / denom
        End If

        ' Confina la proiezione tra gli estremi del segmento
        If sc < 0.0F Then sc = 0.0F
        ' Clamping keeps the ray from reaching behind its origin and the segment point between its
        ' ends.
        If tc < 0.0F Then
            tc = 0.0F
        ElseIf tc > 1.0F Then
            tc = 1.0F
        End If

        Return (w + sc * u - tc * v).Length()
    End Function

    ''' <summary>
    ''' The only route by which drawn lines become pickable: every line goes to the render builder,
    ''' and also to the item's segments when an item is given. Calls with Nothing only draw.
    ''' </summary>
    Private Sub AggiungiLineaSelezionabile(builder As LineBuilder, itemSel As EntitaSelezionabile, p1 As Vector3, p2 As Vector3)
        builder.AddLine(p1, p2)
        If itemSel IsNot Nothing Then
            itemSel.Segmenti.Add(Tuple.Create(p1, p2))
        End If
    End Sub

    ''' <summary>
    ''' Adds a rough box around a text, sized 0.55 of the height per character and 1.2 of the height
    ''' per line and centred on posFinale, plus both diagonals so a click inside the box lands near
    ''' a segment. Example: "ABC" at height 2 gives half width 1.65 and half height 1.2.
    ''' </summary>
    Private Sub RegistraBoxTestoSelezionabile(itemSel As EntitaSelezionabile, testo As String, posFinale As Vector3, altezzaCad As Single)
        If itemSel Is Nothing OrElse String.IsNullOrEmpty(testo) Then Return

        Dim righe As String() = testo.Split(New String() {Environment.NewLine}, StringSplitOptions.None)
        Dim lunghezzaRigaMax As Integer = righe.Max(Function(r) r.Length)
        Dim metaLarghezza As Single = (lunghezzaRigaMax * altezzaCad * 0.55F) / 2.0F
        Dim metaAltezza As Single = (righe.Length * altezzaCad * 1.2F) / 2.0F

        Dim pBL As New Vector3(posFinale.X - metaLarghezza, posFinale.Y - metaAltezza, posFinale.Z)
        Dim pBR As New Vector3(posFinale.X + metaLarghezza, posFinale.Y - metaAltezza, posFinale.Z)
        Dim pTR As New Vector3(posFinale.X + metaLarghezza, posFinale.Y + metaAltezza, posFinale.Z)
        Dim pTL As New Vector3(posFinale.X - metaLarghezza, posFinale.Y + metaAltezza, posFinale.Z)

        itemSel.Segmenti.Add(Tuple.Create(pBL, pBR))
        itemSel.Segmenti.Add(Tuple.Create(pBR, pTR))
        itemSel.Segmenti.Add(Tuple.Create(pTR, pTL))
        itemSel.Segmenti.Add(Tuple.Create(pTL, pBL))
        itemSel.Segmenti.Add(Tuple.Create(pBL, pTR))
        itemSel.Segmenti.Add(Tuple.Create(pBR, pTL))
    End Sub

    ''' <summary>
    ''' Lancia l'anteprima di Stampa Vettoriale. 
    ''' </summary>
    ''' <param name="denominatoreScala">Es: 100 per la scala 1:100 o 50 per la scala 1:50</param>
    ''' <param name="cadInMetri">Impostare su True se l'unità del DWG è configurata in METRI, False se in MILLIMETRI</param>
    Public Sub AvviaStampaVettoriale(Optional denominatoreScala As Double = 100.0, Optional cadInMetri As Boolean = True, Optional fitToPage As Boolean = False)
        ' Stores the print settings in fields for the page handler, picks landscape when the
        ' drawing is wider than tall, and opens a maximised print preview. Without any selectable
        ' items there is nothing to print.
        If ListaEntitaSelezionabili Is Nothing OrElse ListaEntitaSelezionabili.Count = 0 Then
            MessageBox.Show("Nessun disegno caricato da stampare.", "Stampa CAD", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        ScalaStampaDenominatore = denominatoreScala
        UnitaCadInMillimetri = If(cadInMetri, 1000.0, 1.0)
        AdattaAlFoglioAutomatico = fitToPage

        Dim printDoc As New System.Drawing.Printing.PrintDocument()
        printDoc.DocumentName = $"Stampa_CAD_1_{CInt(denominatoreScala)}"

        Dim widthDisegno As Double = DisegnoMax.X - DisegnoMin.X
        Dim heightDisegno As Double = DisegnoMax.Y - DisegnoMin.Y
        ' Orientamento orizzontale automatico se il disegno è più largo che alto
        printDoc.DefaultPageSettings.Landscape = (widthDisegno > heightDisegno)

        ' PrintPage runs for each page the preview renders; the handler sets HasMorePages to
        ' False, so the output is a single page.
        AddHandler printDoc.PrintPage, AddressOf OnPrintPageVettoriale

        Using ppd As New PrintPreviewDialog()
            ppd.Document = printDoc
            ppd.WindowState = FormWindowState.Maximized
            ppd.ShowDialog()
        End Using
    End Sub

    ' =========================================================================================
    ' MOTORE GDI PER RIDIMENSIONAMENTO:
    ' Effettua calcoli automatici e proporzionali sui parametri di dimensioni fisici del foglio
    ' =========================================================================================
    Private Sub OnPrintPageVettoriale(sender As Object, e As System.Drawing.Printing.PrintPageEventArgs)
        ' Draws every stored segment with GDI, either fitted to the margins or at a fixed scale,
        ' centred and with Y flipped, then writes the scale caption under the margins.
        Dim g As System.Drawing.Graphics = e.Graphics
        g.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.AntiAlias

        ' Estrae la dimensione reale del disegno CAD del progetto
        Dim widthCAD As Double = DisegnoMax.X - DisegnoMin.X
        Dim heightCAD As Double = DisegnoMax.Y - DisegnoMin.Y
        ' Drawings with no width or height, including the untouched sentinel bounds, print
        ' nothing.
        If widthCAD <= 0 OrElse heightCAD <= 0 Then Return

        Dim rectArea As System.Drawing.RectangleF = e.MarginBounds

        ' --- LOGICA CALCOLO SCALA ---
        Dim fattoreDiZoom As Double
        ' Fit mode keeps the smaller ratio so both directions fit. Example: margins 1000×650 and a
        ' 50×50 drawing give min(20, 13) = 13.
        If AdattaAlFoglioAutomatico Then
            ' Calcola dinamicamente il rapporto prevalente affinché il disegno CAD venga perfettamente racchiuso nel foglio
            Dim finalScaleW As Double = rectArea.Width / widthCAD
            Dim finalScaleH As Double = rectArea.Height / heightCAD
            fattoreDiZoom = Math.Min(finalScaleW, finalScaleH)
        Else
            ' Converte il denominatore 1:N in millimetri sul foglio, tenendo conto dell'unità sorgente del CAD
            fattoreDiZoom = (UnitaCadInMillimetri / ScalaStampaDenominatore) * 3.937007874015748 ' mm -> centesimi di pollice (100 / 25.4)
        End If

        ' Example at fixed scale: 1:100 with metres gives (1000/100)×3.937 = 39.37 hundredths of
        ' an inch per unit, so a 20-unit drawing is 787.4 wide. A scaled drawing larger than the
        ' margins overflows equally on both sides.
        Dim finalWidth As Single = CSng(widthCAD * fattoreDiZoom)
        Dim finalHeight As Single = CSng(heightCAD * fattoreDiZoom)

        ' Centra il disegno nell'area stampabile del foglio
        Dim originX As Single = rectArea.Left + (rectArea.Width - finalWidth) / 2.0F
        ' Centring: a 650-wide drawing in 1000-wide margins starts 175 in from the left margin.
        Dim originY As Single = rectArea.Top + (rectArea.Height - finalHeight) / 2.0F
        Dim spessorePenna As Single = 0.5905512F

        ' --- DISEGNO CARTOGRAFICO DEI VETTORI MAPPATI ---
        ' Utilizziamo un Pool di Penne GDI per evitare Out of Memory Exception e HandleExhaustion
        Dim penCache As New Dictionary(Of System.Drawing.Color, System.Drawing.Pen)

        Try
            ' Only segments recorded in the selection list reach the paper: text outlines print,
            ' while wide-polyline fills, hatch fills, 3D faces and images do not.
            For Each entitaOggetto As EntitaSelezionabile In ListaEntitaSelezionabili
                Dim wpfColor As System.Windows.Media.Color = entitaOggetto.Colore
                Dim rgbColor As System.Drawing.Color = System.Drawing.Color.FromArgb(wpfColor.A, wpfColor.R, wpfColor.G, wpfColor.B)

                ' Correzione automatica del colore pensando al bianco sul foglio bianco
                If rgbColor.R > 235 AndAlso rgbColor.G > 235 AndAlso rgbColor.B > 235 Then
                    ' Colours with all channels above 235 would not show on white paper, so they
                    ' print black.
                    rgbColor = System.Drawing.Color.Black
                End If

                Dim linePen As System.Drawing.Pen = Nothing
                ' One pen per colour is shared by all items of that colour and disposed in the
                ' Finally block, even if a draw call throws.
                If Not penCache.TryGetValue(rgbColor, linePen) Then
                    ' Se la penna con questo specifico colore non esiste, creala e aggiungila al dizionario cache
                    linePen = New System.Drawing.Pen(rgbColor, spessorePenna)
                    penCache(rgbColor) = linePen
                End If

                For Each segmento As Tuple(Of Vector3, Vector3) In entitaOggetto.Segmenti
                    Dim screenX1 As Single = originX + CSng((segmento.Item1.X - DisegnoMin.X) * fattoreDiZoom)
                    ' Page Y grows downward, so Y is measured from DisegnoMax.Y: the top of the
                    ' drawing lands on originY and the bottom on originY + finalHeight.
                    Dim screenY1 As Single = originY + CSng((DisegnoMax.Y - segmento.Item1.Y) * fattoreDiZoom)
                    Dim screenX2 As Single = originX + CSng((segmento.Item2.X - DisegnoMin.X) * fattoreDiZoom)
                    Dim screenY2 As Single = originY + CSng((DisegnoMax.Y - segmento.Item2.Y) * fattoreDiZoom)

                    g.DrawLine(linePen, screenX1, screenY1, screenX2, screenY2)
                Next
            Next
        Finally
            ' Pulizia sicura della memoria di Cache GDI allocata
            For Each pn As System.Drawing.Pen In penCache.Values
                pn.Dispose()
            Next
        End Try

        ' Stampa la descrizione della scala sul foglio di output
        Using f As New System.Drawing.Font("Arial", 8.0F)
            Dim stringaScala As String = If(AdattaAlFoglioAutomatico, "Scala: Adattata al foglio", $"Scala 1:{CInt(ScalaStampaDenominatore)}")
            ' The caption goes 5 units below the bottom margin, inside the margin strip of the
            ' page.
            g.DrawString(stringaScala, f, System.Drawing.Brushes.DimGray, rectArea.Left, rectArea.Bottom + 5)
        End Using

        e.HasMorePages = False
    End Sub

End Class
