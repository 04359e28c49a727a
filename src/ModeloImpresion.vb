' Base type for the label formats: each one overrides Imprimir, and StreamFromString gives derived
' types a readable in-memory stream of text.
Imports System.IO

Public MustInherit Class ModeloImpresion

    Public MustOverride Function Imprimir(ByVal datos As String, ByVal driver As SATOPrinterAPI.Driver, ByVal impresora As String) As Boolean

    Protected Function StreamFromString(ByVal s As String) As Stream
        Dim stream As New MemoryStream()
        Dim writer As New StreamWriter(stream)
        writer.Write(s)
        writer.Flush()
        stream.Position = 0
        Return stream
    End Function

End Class
