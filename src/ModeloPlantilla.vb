' Fills a text template whose $name$ tokens are replaced by the child elements of the etiqueta XML
' that have the same name, then sends the result raw through the SATO driver. A token with no
' matching element becomes empty text. Any exception is logged and the result is False.
Imports System.Text.RegularExpressions
Imports System.Xml

Public Class ModeloPlantilla

    Public Function Imprimir(ByVal plantilla As String, ByVal datos As String, ByVal driver As SATOPrinterAPI.Driver, ByVal impresora As String) As Boolean
        Dim res As Boolean = False
        Try

            log.Trace("Comienzo del Sub Imprimir en ModeloPlantilla")
            Dim d As New XmlDocument()
            d.XmlResolver = Nothing
            log.Debug("Carga de los datos a formato XML")
            ' Ampersands that start no entity reference are removed so that LoadXml accepts the
            ' text.
            d.LoadXml(Regex.Replace(datos, "&(?!#?\w+;)", ""))
            Dim nEnc As XmlNode = d.DocumentElement.SelectSingleNode("/etiqueta")

            Dim cadena As String = plantilla
            ' Running length change from earlier replacements, used to map the original index of
            ' each match onto the edited string.
            Dim desplazamiento As Integer = 0
            ' Matches come from the unfilled template and each is replaced at its own place, so
            ' inserted values are never scanned for tokens.
            Dim matchDatos = Regex.Matches(cadena, "\$\w+\$", RegexOptions.IgnoreCase)
            For Each m As Match In matchDatos
                If (m.Success) Then
                    Dim etiqueta As String = m.Value.Replace("$", "")
                    Dim valor As String = String.Empty
                    Dim nItem As XmlNode = nEnc.SelectSingleNode(etiqueta)
                    If (nItem IsNot Nothing) Then
                        valor = nItem.InnerText
                    End If
                    ' Example: $codigo$ at index 10 with the value AB12 shrinks 8 characters to 4.
                    ' desplazamiento drops by 4, so a later token originally at index 30 is edited
                    ' at 26.
                    cadena = cadena.Remove(m.Index + desplazamiento, m.Length).Insert(m.Index + desplazamiento, valor)
                    desplazamiento += valor.Length - m.Length
                End If
            Next

            log.Trace("Cadena de comandos a eviar: {0}", cadena)
            log.Debug("Envío de cadena de impresión al driver {0}", impresora)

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
        log.Trace("Fin Sub Imprimir del Formato Plantilla")
        Return (res)
    End Function

End Class
