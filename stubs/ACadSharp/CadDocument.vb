' Stand-in for ACadSharp's CadDocument: the header version, the layers and the model space entities.
Namespace ACadSharp

    ''' <summary>The DXF version names, oldest first.</summary>
    Public Enum ACadVersion
        AC1009
        AC1012
        AC1014
        AC1015
        AC1018
        AC1021
        AC1024
        AC1027
        AC1032
    End Enum

    Public Class CadHeader
        Public Property Version As ACadVersion = ACadVersion.AC1018
    End Class

    Public Class CadDocument
        Public ReadOnly Property Header As New CadHeader()
        Public ReadOnly Property Layers As New List(Of Layer) From {New Layer("0")}
        Public ReadOnly Property Entities As EntityCollection

        Public Sub New()
            Entities = New EntityCollection(Me)
        End Sub
    End Class

    ''' <summary>An entity added without a layer is put on layer "0".</summary>
    Public Class EntityCollection
        Inherits ObjectModel.Collection(Of Entity)

        Private ReadOnly Document As CadDocument

        Friend Sub New(document As CadDocument)
            Me.Document = document
        End Sub

        Protected Overrides Sub InsertItem(index As Integer, item As Entity)
            If item.Layer Is Nothing Then item.Layer = Document.Layers.First(Function(l) l.Name = "0")
            MyBase.InsertItem(index, item)
        End Sub
    End Class

End Namespace
