' Stand-in for ACadSharp's DwgReader and DwgWriter. DWG is a binary format that no served package
' reads or writes and that would outgrow all of CADD, so both refuse and point to DXF.
Namespace ACadSharp.IO

    Public Class DwgReader
        Implements IDisposable

        Public Sub New(path As String)
        End Sub

        Public Function Read() As CadDocument
            Throw New NotSupportedException("I file DWG non possono essere letti in questa versione: aprire il disegno in formato DXF.")
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class DwgWriter
        Implements IDisposable

        Public Sub New(path As String, document As CadDocument)
        End Sub

        Public Sub Write()
            Throw New NotSupportedException("I file DWG non possono essere salvati in questa versione: salvare il disegno in formato DXF.")
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace
