' Stand-in for SATO's printer driver API (a device that can't be had here), with only the members
' ServiceEtiquetas calls. A printer NAME is installed when impresoras/NAME.prn exists beside the
' running program; the raw data sent to it is appended to that file.
Imports System.IO
Imports System.Text

Public Class Driver

    Public Function SendRawData(ByVal impresora As String, ByVal datos As Byte()) As Boolean
        Dim archivo As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "impresoras", impresora & ".prn")
        If Not File.Exists(archivo) Then
            Return False
        End If
        Using salida As New FileStream(archivo, FileMode.Append, FileAccess.Write)
            salida.Write(datos, 0, datos.Length)
        End Using
        Return True
    End Function

    Public Function SendRawData(ByVal impresora As String, ByVal datos As String) As Boolean
        Return SendRawData(impresora, Utils.StringToByteArray(datos, "ansi"))
    End Function

End Class

Public Class Utils

    ''' <summary>
    ''' "ansi" is the Windows-1252 code page; any other name is looked up as an encoding name.
    ''' </summary>
    Public Shared Function StringToByteArray(ByVal texto As String, ByVal codificacion As String) As Byte()
        If codificacion = "ansi" Then
            Return Encoding.GetEncoding(1252).GetBytes(texto)
        End If
        Return Encoding.GetEncoding(codificacion).GetBytes(texto)
    End Function

End Class
