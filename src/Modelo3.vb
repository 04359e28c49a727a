' Fills a fixed, line-based command template with values read from an etiqueta XML document and
' sends it raw to a printer through the SATO driver. The fields are read and traced in order, and
' the supplier text is decorated. One String.Format call then places all nine values into the
' template. A failure, from a missing element to a refusal by the driver, gives False, and
' exceptions are logged.
Imports System.Xml

Public Class Modelo3
    Inherits ModeloImpresion

    Public Overrides Function Imprimir(ByVal datos As String, ByVal driver As SATOPrinterAPI.Driver, ByVal impresora As String) As Boolean
        Dim res As Boolean = False
        Try

            log.Trace("Comienzo del Sub Imprimir en Modelo3")
            Dim d As New XmlDocument()
            ' Leaving XmlResolver as Nothing stops LoadXml from fetching external DTDs or
            ' entities.
            d.XmlResolver = Nothing
            log.Debug("Carga de los datos a formato XML")
            ' Ampersands that start no entity are removed before parsing, so 'A&B' prints as 'AB'.
            d.LoadXml(Regex.Replace(datos, "&(?!#?\w+;)", ""))
            Dim nEnc As XmlNode = d.DocumentElement.SelectSingleNode("/etiqueta")

            log.Debug("Comienzo de lectura de campos del XML")
            ' A missing element makes SelectSingleNode return Nothing. InnerText then throws, and
            ' the Catch returns False.
            Dim empresaDes As String = nEnc.SelectSingleNode("empresa").InnerText
            log.Trace(String.Format("Empresa des: {0}", empresaDes))
            Dim codigo As String = nEnc.SelectSingleNode("codigo").InnerText
            log.Trace(String.Format("Codigo: {0}", codigo))
            Dim codigoOri As String = nEnc.SelectSingleNode("codOri").InnerText
            log.Trace(String.Format("Codigo original: {0}", codigoOri))
            Dim descripcion As String = nEnc.SelectSingleNode("descripcion").InnerText
            log.Trace(String.Format("Descripción: {0}", descripcion))
            Dim codigoBarras As String = nEnc.SelectSingleNode("barras").InnerText
            log.Trace(String.Format("Código de barras: {0}", codigoBarras))
            Dim ubicacion As String = nEnc.SelectSingleNode("ubicacion").InnerText
            log.Trace(String.Format("Ubicación: {0}", ubicacion))
            Dim provedor As String = nEnc.SelectSingleNode("provedor").InnerText
            log.Trace(String.Format("Provedor: {0}", provedor))
            Dim cantidad As String = nEnc.SelectSingleNode("cantidad").InnerText
            log.Trace(String.Format("Cantidad: {0}", cantidad))

            Dim ingreso = String.Empty

            ' A supplier of 123 becomes PROVE 123 INGRESO, and an empty supplier is left empty.
            If provedor.Length > 0 Then
                provedor = "PROVE " & provedor & " INGRESO"
            End If
            log.Trace(String.Format("Provedor: {0}", provedor))

            If ingreso.Length > 0 Then
                ingreso = ingreso & "DEL " & Today.ToShortDateString
            End If
            log.Trace(String.Format("Ingreso: {0}", ingreso))

            ' Each command sits on its own CRLF-ended line, and the string opens with an empty
            ' line. Doubled quotes produce literal quotes around each value. Placeholders follow
            ' argument order, so {2} is codOri and {3} is ubicacion: codOri A1 with ubicacion R2
            ' prints C.O.:A1 R2. cantidad ends up after P.
            Dim cadena As String = String.Format("" + vbCrLf _
            & "Q280,24" + vbCrLf _
            & "R000,000" + vbCrLf _
            & "N" + vbCrLf _
            & "S1" + vbCrLf _
            & "D02" + vbCrLf _
            & "X104,8,4,705,265" + vbCrLf _
            & "A48,248,3,3,1,1,R,""{0}""" + vbCrLf _
            & "A120,24,0,5,1,1,N,""{1}""" + vbCrLf _
            & "A120,80,0,4,1,2,N,""C.O.:{2} {3}""" + vbCrLf _
            & "A120,136,0,4,1,2,N,""{4}""" + vbCrLf _
            & "A120,240,0,3,1,1,N,""{5} {6}""" + vbCrLf _
            & "B720,256,3,1,1,3,80,N,""{7}""" + vbCrLf _
            & "P{8}" + vbCrLf _
            , empresaDes, codigo, codigoOri, ubicacion, descripcion, provedor, ingreso, codigoBarras, cantidad)

            log.Trace("Cadena de comandos a eviar: {0}", cadena)
            log.Debug("Envío de cadena de impresión al driver {0}", impresora)

            ' The text goes to the string overload of SendRawData as is, with no StringToByteArray
            ' conversion.
            If (driver.SendRawData(impresora, cadena)) Then
                log.Debug("Impresión enviada correctamente al driver {0}", impresora)
                res = True
            Else
                log.Debug("Impresión enviada incorrectamente al driver {0}", impresora)
                res = False
            End If


        Catch ex As Exception
            log.Error(ex)

        End Try
        log.Trace("Fin Sub Imprimir del Formato3")
        Return (res)
    End Function

End Class
