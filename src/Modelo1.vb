' Turns the XML data for one label into a single printer command string and sends it raw to the
' named printer through the SATO driver. Fields are read from the etiqueta root and placed into
' fixed command text. Afterwards the <STX>, <ETX> and <ESC> tokens are replaced with their control
' characters. Any exception, such as a missing element, is logged and the result is False.
Imports System.Xml

Public Class Modelo1
    Inherits ModeloImpresion

    Public Overrides Function Imprimir(ByVal datos As String, ByVal driver As SATOPrinterAPI.Driver, ByVal impresora As String) As Boolean
        Dim res As Boolean = False
        Try

            log.Trace("Comienzo del Sub Imprimir en Modelo1")
            Dim d As New XmlDocument()
            ' With no resolver set, loading does not fetch external DTDs or entities.
            d.XmlResolver = Nothing
            log.Debug("Carga de los datos a formato XML")
            ' Every ampersand that starts no entity is dropped before parsing, so 'A&B' prints as 'AB'.
            d.LoadXml(Regex.Replace(datos, "&(?!#?\w+;)", ""))
            Dim nEnc As XmlNode = d.DocumentElement.SelectSingleNode("/etiqueta")

            log.Debug("Comienzo de lectura de campos del XML")
            ' SelectSingleNode returns Nothing for an absent element, and reading InnerText then
            ' throws. The Catch handles it and the result is False.
            Dim codigo As String = nEnc.SelectSingleNode("codigo").InnerText
            Dim descripcion As String = nEnc.SelectSingleNode("descripcion").InnerText
            Dim codigoBarras As String = nEnc.SelectSingleNode("barras").InnerText
            Dim deposito As String = nEnc.SelectSingleNode("deposito").InnerText
            Dim ubicacion As String = nEnc.SelectSingleNode("ubicacion").InnerText
            Dim cantidad As String = nEnc.SelectSingleNode("cantidad").InnerText

            log.Trace("Comienzo de armado de caneda de impresión")
            ' cantidad is placed right after <ESC>Q. The date line uses today's short date in the
            ' current culture, not a value from the XML. The barcode text is wrapped in asterisks,
            ' so barras 123 becomes *123*.
            Dim cadena As String = "<STX><ESC>A<ESC>#E5" _
                                & String.Format("<ESC>Q{0}", cantidad) _
                                & "<ESC>A103190240<ESC>A3V00H00" _
                                & String.Format("<ESC>H000<ESC>V005<ESC>L0102<ESC>XS{0}", codigo) _
                                & String.Format("<ESC>H000<ESC>V040<ESC>L0102<ESC>XS{0}", descripcion) _
                                & String.Format("<ESC>H000<ESC>V080<ESC>L0202<ESC>XU{0}", Today.ToShortDateString()) _
                                & String.Format("<ESC>H000<ESC>V100<ESC>L0202<ESC>XU{0}", deposito) _
                                & String.Format("<ESC>H000<ESC>V120<ESC>L0202<ESC>XU{0}", ubicacion) _
                                & String.Format("<ESC>H026<ESC>V150<ESC>L0101<ESC>B101060{0}", "*" & codigoBarras & "*") _
                                & "<ESC>Z<ETX>"

            ' Tokens are written as readable text and replaced only after the whole string is
            ' built. <STX> becomes ASCII 2, <ETX> becomes ASCII 3 and <ESC> becomes ASCII 27.
            cadena = cadena.Replace("<STX>", Chr(2).ToString)
            cadena = cadena.Replace("<ETX>", Chr(3).ToString)

            cadena = cadena.Replace("<ESC>", Chr(27).ToString)

            log.Debug("Envío de cadena de impresión al driver {0}", impresora)
            ' Before sending, the text is converted with StringToByteArray using the name ansi.
            ' The Boolean returned by the driver becomes the result.
            If (driver.SendRawData(impresora, SATOPrinterAPI.Utils.StringToByteArray(cadena, "ansi"))) Then
                log.Debug("Impresión enviada correctamente al driver {0}", impresora)
                res = True
            Else
                log.Debug("Impresión enviada incorrectamente al driver {0}", impresora)
                res = False
            End If


        Catch ex As Exception
            log.Error(ex)

        End Try
        log.Trace("Fin Sub Imprimir del Formato1")
        Return (res)
    End Function

End Class
