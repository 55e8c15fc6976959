' Stand-in for ACadSharp's tables: layers and block records.
Namespace ACadSharp

    ''' <summary>ByLayer, ByBlock and Default are codes; other values are hundredths of a millimetre.</summary>
    Public Enum LineWeightType As Short
        [Default] = -3
        ByBlock = -2
        ByLayer = -1
    End Enum

End Namespace

Namespace ACadSharp.Tables

    <Flags>
    Public Enum LayerFlags As Short
        None = 0
        Frozen = 1
    End Enum

    Public Class Layer
        Public Property Name As String
        Public Property Color As Color = New Color(7S)
        Public Property IsOn As Boolean = True
        Public Property Flags As LayerFlags
        Public Property LineWeight As LineWeightType = LineWeightType.Default

        Public Sub New(name As String)
            Me.Name = name
        End Sub
    End Class

    Public Class BlockRecord
        Public Property Name As String
        Public ReadOnly Property Entities As New List(Of Entity)

        Public Sub New(name As String)
            Me.Name = name
        End Sub
    End Class

End Namespace
