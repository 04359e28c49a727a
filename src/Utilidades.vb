Imports System.Runtime.CompilerServices

''' <summary>
''' The log that every layout writes to, and the String extensions they use.
''' </summary>
Public Module Utilidades

    Public ReadOnly log As NLog.Logger = NLog.LogManager.GetLogger("ServiceEtiquetas")

    ''' <summary>
    ''' Replaces only the first occurrence, so a repeated token is filled one match at a time.
    ''' </summary>
    <Extension()>
    Public Function ReplaceFirst(ByVal texto As String, ByVal buscado As String, ByVal reemplazo As String) As String
        Dim pos As Integer = texto.IndexOf(buscado, StringComparison.Ordinal)
        If pos < 0 Then
            Return texto
        End If
        Return texto.Substring(0, pos) & reemplazo & texto.Substring(pos + buscado.Length)
    End Function

End Module
