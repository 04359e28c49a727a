' Prints a label from etiqueta XML by filling a line-based command template and sending it raw
' through the SATO driver. Beyond the usual fields, it splits the description into two lines at a
' word boundary. It also reads the optional ingreso and fechaingreso elements and rewrites the
' date as dd/MM/yy. The filled template goes to SendRawData as a string, and any exception is
' logged with a False result.
Imports System.Xml

Public Class Modelo4
    Inherits ModeloImpresion

    Public Overrides Function Imprimir(ByVal datos As String, ByVal driver As SATOPrinterAPI.Driver, ByVal impresora As String) As Boolean
        Dim res As Boolean = False
        Try

            log.Trace("Comienzo del Sub Imprimir en Modelo3")
            Dim d As New XmlDocument()
            ' With no resolver, LoadXml does not fetch external DTDs or entities.
            d.XmlResolver = Nothing
            log.Debug("Carga de los datos a formato XML")
            ' Ampersands that start no entity are removed before parsing, so 'A&B' prints as 'AB'.
            d.LoadXml(Regex.Replace(datos, "&(?!#?\w+;)", ""))
            Dim nEnc As XmlNode = d.DocumentElement.SelectSingleNode("/etiqueta")

            log.Debug("Comienzo de lectura de campos del XML")
            ' These fields are required. For an absent element SelectSingleNode returns Nothing
            ' and InnerText throws, which ends in the Catch with False.
            Dim empresaDes As String = nEnc.SelectSingleNode("empresa").InnerText
            log.Trace(String.Format("Empresa des: {0}", empresaDes))
            Dim codigo As String = nEnc.SelectSingleNode("codigo").InnerText
            log.Trace(String.Format("Codigo: {0}", codigo))
            Dim codigoOri As String = nEnc.SelectSingleNode("codOri").InnerText
            log.Trace(String.Format("Codigo original: {0}", codigoOri))
            Dim descripcion As String = nEnc.SelectSingleNode("descripcion").InnerText
            log.Trace(String.Format("Descripción: {0}", descripcion))
            Dim descripcionLinea1 As String = descripcion
            Dim descripcionLinea2 As String = String.Empty
            ' A description over 20 characters is split at the last space within its first 20
            ' characters, or at 20 when there is none. For TORNILLO HEXAGONAL GALVANIZADO that
            ' space is at index 18, giving TORNILLO HEXAGONAL and GALVANIZADO. A single 25-letter
            ' word gives its first 20 letters and its last 5. The second line is not shortened.
            If (descripcion.Length > 20) Then
                Dim pos As Integer = descripcion.Substring(0, 20).LastIndexOf(" ")
                If (pos = -1) Then
                    pos = 20
                End If
                descripcionLinea1 = descripcion.Substring(0, pos).Trim()
                descripcionLinea2 = descripcion.Substring(pos).Trim()
            End If
            Dim codigoBarras As String = nEnc.SelectSingleNode("barras").InnerText
            log.Trace(String.Format("Código de barras: {0}", codigoBarras))
            Dim ubicacion As String = nEnc.SelectSingleNode("ubicacion").InnerText
            log.Trace(String.Format("Ubicación: {0}", ubicacion))
            Dim provedor As String = nEnc.SelectSingleNode("provedor").InnerText
            log.Trace(String.Format("Provedor: {0}", provedor))
            Dim cantidad As String = nEnc.SelectSingleNode("cantidad").InnerText
            log.Trace(String.Format("Cantidad: {0}", cantidad))
            Dim ingreso As String = String.Empty
            ' ingreso and fechaingreso may be absent from the XML, in which case each stays empty.
            If nEnc.SelectSingleNode("ingreso") IsNot Nothing Then
                ingreso = nEnc.SelectSingleNode("ingreso").InnerText
            End If
            log.Trace(String.Format("Ingreso: {0}", ingreso))
            Dim fechaIngreso As String = String.Empty
            If (nEnc.SelectSingleNode("fechaingreso") IsNot Nothing) Then
                fechaIngreso = nEnc.SelectSingleNode("fechaingreso").InnerText
            End If
            ' Date.Parse reads the text with the current culture, and the output has a two-digit
            ' day, month and year. Text it cannot parse throws, and the method returns False.
            If (fechaIngreso.Length > 0) Then
                fechaIngreso = Date.Parse(fechaIngreso).ToString("dd/MM/yy")
            End If
            log.Trace(String.Format("Fecha Ingreso: {0}", fechaIngreso))
            ' Placeholders follow argument order, so {2} and {3} are the two description lines.
            ' {4} to {6} fill PROVEDOR {4} ING. {5} del {6}, and those fixed words print even when
            ' the values are empty. cantidad goes after P.
            Dim cadena As String = String.Format("" + vbCrLf _
            & "R000,000" + vbCrLf _
            & "N" + vbCrLf _
            & "S1" + vbCrLf _
            & "D02" + vbCrLf _
            & "X104,8,4,705,250" + vbCrLf _
            & "A48,248,3,3,1,1,R,""{0}""" + vbCrLf _
            & "A120,24,0,5,1,1,N,""{1}""" + vbCrLf _
            & "A120,80,0,4,1,2,N,""{2}""" + vbCrLf _
            & "A120,125,0,4,1,2,N,""{3}""" + vbCrLf _
            & "A120,225,0,3,1,1,N,""PROVEDOR {4} ING. {5} del {6}""" + vbCrLf _
            & "B720,240,3,1,2,0,80,N,""{7}""" + vbCrLf _
            & "P{8}" + vbCrLf _
            , empresaDes, codigo, descripcionLinea1, descripcionLinea2, provedor, ingreso, fechaIngreso, codigoBarras, cantidad)

            log.Trace("Cadena de comandos a eviar: {0}", cadena)
            log.Debug("Envío de cadena de impresión al driver {0}", impresora)

            ' The filled template is passed as a string, not converted to bytes first. The Boolean
            ' returned by the driver decides the result.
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
