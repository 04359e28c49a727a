' Builds a label command string from etiqueta XML and sends it raw to a printer through the SATO
' driver, reporting whether the driver accepted it. Eight required elements are read and traced,
' and the supplier text is decorated. All values are then spliced into a fixed command sequence
' that starts with a setup block ended by ^XZ, followed by the label block. Exceptions are logged
' and give False.
Imports System.Xml

Public Class Modelo5
    Inherits ModeloImpresion

    Public Overrides Function Imprimir(ByVal datos As String, ByVal driver As SATOPrinterAPI.Driver, ByVal impresora As String) As Boolean
        Dim res As Boolean = False
        Try

            log.Trace("Comienzo del Sub Imprimir en Modelo2")
            Dim d As New XmlDocument()
            ' No XmlResolver is set, so no external DTD or entity is fetched while loading.
            d.XmlResolver = Nothing
            log.Debug("Carga de los datos a formato XML")
            ' Ampersands that start no entity are removed before parsing, so 'A&B' prints as 'AB'.
            d.LoadXml(Regex.Replace(datos, "&(?!#?\w+;)", ""))
            Dim nEnc As XmlNode = d.DocumentElement.SelectSingleNode("/etiqueta")

            log.Debug("Comienzo de lectura de campos del XML")
            ' A missing element makes SelectSingleNode return Nothing and InnerText throw, and the
            ' Catch then returns False.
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

            ' A non-empty supplier such as 123 turns into PROVE 123 INGRESO, and an empty one
            ' stays empty.
            If provedor.Length > 0 Then
                provedor = "PROVE " & provedor & " INGRESO"
            End If
            log.Trace(String.Format("Provedor: {0}", provedor))

            If ingreso.Length > 0 Then
                ingreso = ingreso & "DEL " & Today.ToShortDateString
            End If
            log.Trace(String.Format("Ingreso: {0}", ingreso))

            ' The description is placed in full, with no length cut, and the company name is the
            ' first field of the label block. The barcode and the supplier field both start at
            ' ^FT50,245, and cantidad is placed after ^PQ.
            Dim cadena As String = "^XA~TA000~JSN^LT25^MNW^MTT^PON^PMN^LH0,0^JMA^PR5,5~SD8^JUS^LRN^CI0^XZ" _
                                    & "^XA" _
                                    & "^MMT" _
                                    & "^PW800" _
                                    & "^LL280" _
                                    & "^LS5" _
                                    & String.Format("^FT25,265^A0B,19,24^FR^FD {0} ^FS", empresaDes) _
                        & "^FO40,5^GB630,250,4^FS" _
                        & String.Format("^FT50,75^A0N,80,75^FD{0}^FS", codigo) _
                        & String.Format("^FT50,120^A0N,45,50^FDC.O.:{0}^FS", codigoOri) _
                        & String.Format("^FT50,170^A0N,45,50^FD{0}^FS", descripcion) _
                        & String.Format("^FT340,215^A0N,30,^FD{0}^FS", ubicacion) _
                        & String.Format("^FT50,245^AAN,20,10^FD{0}^FS", provedor) _
                        & String.Format("^FT425,245^AAN,20,10^FD{0}^FS", ingreso) _
                        & "^BY2,3,1" _
                        & "^FT50,245^BCN,60,N,N,Y,A" _
                        & String.Format("^FD{0}^FS", codigoBarras) _
                        & String.Format("^PQ{0},0,1,Y^XZ", cantidad)

            log.Trace("Cadena de comandos a eviar: {0}", cadena)
            log.Debug("Envío de cadena de impresión al driver {0}", impresora)

            ' The command text is converted with StringToByteArray using the name ansi before it
            ' reaches SendRawData. A False from the driver becomes a False result.
            If (driver.SendRawData(impresora, SATOPrinterAPI.Utils.StringToByteArray(cadena, "ansi"))) Then
                log.Debug("Impresión enviada correctamente al driver {0}", impresora)
                res = True
            Else
                log.Debug("Impresión enviada incorrectamente al driver {0}", impresora)
                res = False
            End If


        Catch ex As Exception
            ' Once the exception is logged, execution falls through with res still False.
            log.Error(ex)

        End Try
        log.Trace("Fin Sub Imprimir del Formato99")
        Return (res)
    End Function

End Class
