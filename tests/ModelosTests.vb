Imports SATOPrinterAPI

''' <summary>
''' Each test installs a printer named after its layout. It reads back the appended bytes as
''' Windows-1252, the encoding the driver writes.
''' </summary>
Public Class ModelosTests

    Private ReadOnly driver As New Driver()

    <Fact>
    Public Sub Modelo1_EnviaSbplConBytesDeControl()
        Dim archivo As String = Instalar("Modelo1")
        Assert.True(New Modelo1().Imprimir(Etiqueta, driver, "Modelo1"))
        ' ESC is character 27. Characters 2 and 3 open and close the whole job.
        Dim esc As String = Chr(27)
        Dim cadena As String = Impreso(archivo)
        ' The 2 after Q is the cantidad value.
        Assert.StartsWith(Chr(2) & esc & "A" & esc & "#E5" & esc & "Q2", cadena)
        Assert.Contains(esc & "XSA1" & esc & "H000" & esc & "V040" & esc & "L0102" & esc & "XSTORNILLO HEXAGONAL 10X50 ZINC", cadena)
        ' The date is today's short date in the current culture, so the test builds it instead of
        ' fixing it.
        Assert.Contains(esc & "XU" & Today.ToShortDateString() & esc & "H000" & esc & "V100" & esc & "L0202" & esc & "XUD1", cadena)
        ' The barras value 123 is sent between asterisks.
        Assert.EndsWith(esc & "B101060*123*" & esc & "Z" & Chr(3), cadena)
    End Sub

    <Fact>
    Public Sub Modelo2_EnviaZplConDescripcionCortada()
        Dim archivo As String = Instalar("Modelo2")
        Assert.True(New Modelo2().Imprimir(Etiqueta, driver, "Modelo2"))
        Dim cadena As String = Impreso(archivo)
        Assert.StartsWith("^XA~TA000", cadena)
        ' The empresa value is padded with one space on each side. C.O.: prefixes codOri.
        Assert.Contains("^FD ACME ^FS^FO40,5^GB630,250,4^FS^FT50,75^A0N,80,75^FDA1^FS^FT50,120^A0N,45,50^FDC.O.:O1^FS", cadena)
        ' The descripcion is cut to its first 25 characters. The 29-character value keeps
        ' "TORNILLO HEXAGONAL 10X50 " including the trailing space. The provedor value sits
        ' between PROVE and INGRESO.
        Assert.Contains("^FDTORNILLO HEXAGONAL 10X50 ^FS^FT50,215^A0N,30,^FDU1^FS^FT50,245^AAN,20,10^FDPROVE 9 INGRESO^FS", cadena)
        ' The 2 in ^PQ2 is the cantidad value.
        Assert.EndsWith("^FT680,5^BCR,,Y,Y,Y,A^FD123^FS^PQ2,0,1,Y^XZ", cadena)
    End Sub

    <Fact>
    Public Sub Modelo3_EnviaLineasConCrLf()
        Dim archivo As String = Instalar("Modelo3")
        Assert.True(New Modelo3().Imprimir(Etiqueta, driver, "Modelo3"))
        ' The whole output is compared. It shows every line ending in CrLf, codOri and ubicacion
        ' sharing one line, and a trailing space inside the PROVE quotes.
        Assert.Equal(vbCrLf & "Q280,24" & vbCrLf & "R000,000" & vbCrLf & "N" & vbCrLf & "S1" & vbCrLf & "D02" & vbCrLf _
            & "X104,8,4,705,265" & vbCrLf & "A48,248,3,3,1,1,R,""ACME""" & vbCrLf & "A120,24,0,5,1,1,N,""A1""" & vbCrLf _
            & "A120,80,0,4,1,2,N,""C.O.:O1 U1""" & vbCrLf & "A120,136,0,4,1,2,N,""TORNILLO HEXAGONAL 10X50 ZINC""" & vbCrLf _
            & "A120,240,0,3,1,1,N,""PROVE 9 INGRESO """ & vbCrLf & "B720,256,3,1,1,3,80,N,""123""" & vbCrLf _
            & "P2" & vbCrLf, Impreso(archivo))
    End Sub

    ''' <summary>
    ''' The first case has a description with spaces and the optional ingreso elements. It splits
    ''' into an 18-character line ending before a space. The second case has 26 letters and no
    ''' space. It splits after exactly 20 letters, and with no optional elements the ingreso text
    ''' becomes " del ".
    ''' </summary>
    <Theory>
    <InlineData("TORNILLO HEXAGONAL 10X50 ZINC", "<ingreso>77</ingreso><fechaingreso>2026-12-01</fechaingreso>", "TORNILLO HEXAGONAL", "10X50 ZINC", "77 del 01/12/26")>
    <InlineData("ABCDEFGHIJKLMNOPQRSTUVWXYZ", "", "ABCDEFGHIJKLMNOPQRST", "UVWXYZ", " del ")>
    Public Sub Modelo4_ParteLaDescripcionEnDosLineas(descripcion As String, opcionales As String, linea1 As String, linea2 As String, ingreso As String)
        Dim archivo As String = Instalar("Modelo4")
        Dim datos As String = Etiqueta.Replace("TORNILLO HEXAGONAL 10X50 ZINC", descripcion).Replace("</etiqueta>", opcionales & "</etiqueta>")
        Assert.True(New Modelo4().Imprimir(datos, driver, "Modelo4"))
        Dim cadena As String = Impreso(archivo)
        Assert.Contains("A120,24,0,5,1,1,N,""A1""" & vbCrLf & "A120,80,0,4,1,2,N,""" & linea1 & """" & vbCrLf _
            & "A120,125,0,4,1,2,N,""" & linea2 & """" & vbCrLf, cadena)
        ' The slashes are swapped for the culture's date separator, so the expected text matches
        ' on any culture.
        Assert.Contains("A120,225,0,3,1,1,N,""PROVEDOR 9 ING. " & ingreso.Replace("/", Globalization.CultureInfo.CurrentCulture.DateTimeFormat.DateSeparator) & """" & vbCrLf, cadena)
        Assert.EndsWith("B720,240,3,1,2,0,80,N,""123""" & vbCrLf & "P2" & vbCrLf, cadena)
    End Sub

    <Fact>
    Public Sub Modelo5_EnviaZplConDescripcionCompletaYEmpresa()
        Dim archivo As String = Instalar("Modelo5")
        Assert.True(New Modelo5().Imprimir(Etiqueta, driver, "Modelo5"))
        Dim cadena As String = Impreso(archivo)
        Assert.Contains("^LS5^FT25,265^A0B,19,24^FR^FD ACME ^FS^FO40,5^GB630,250,4^FS^FT50,75^A0N,80,75^FDA1^FS", cadena)
        ' Unlike Modelo2, the full 29-character description is kept, and ubicacion moves to x 340.
        Assert.Contains("^FDTORNILLO HEXAGONAL 10X50 ZINC^FS^FT340,215^A0N,30,^FDU1^FS", cadena)
        Assert.EndsWith("^BY2,3,1^FT50,245^BCN,60,N,N,Y,A^FD123^FS^PQ2,0,1,Y^XZ", cadena)
    End Sub

    <Fact>
    Public Sub Modelo99_EnviaLineasConCrLf()
        Dim archivo As String = Instalar("Modelo99")
        ' With provedor emptied, its line holds a single space and no PROVE text.
        Assert.True(New Modelo99().Imprimir(Etiqueta.Replace("<provedor>9</provedor>", "<provedor></provedor>"), driver, "Modelo99"))
        Dim cadena As String = Impreso(archivo)
        Assert.StartsWith(vbCrLf & "Q280,24" & vbCrLf & "R000,000" & vbCrLf, cadena)
        Assert.Contains("A120,80,0,4,1,2,N,""C.O.:O1 U1""" & vbCrLf & "A120,136,0,4,1,2,N,""TORNILLO HEXAGONAL 10X50 ZINC""" & vbCrLf _
            & "A120,240,0,3,1,1,N,"" """ & vbCrLf, cadena)
        ' This barcode line differs from Modelo3's only in its fourth value, 3 instead of 1.
        Assert.EndsWith("B720,256,3,3,1,3,80,N,""123""" & vbCrLf & "P2" & vbCrLf, cadena)
    End Sub

    <Fact>
    Public Sub ModeloPlantilla_LlenaCadaTokenAunqueSeRepita()
        Dim archivo As String = Instalar("Plantilla")
        ' $codigo$ appears twice, and $nada$ names no element in the data.
        Dim plantilla As String = "^XA^FD$codigo$^FS^FD$codigo$ $descripcion$^FS^FD$nada$^FS^XZ"
        Assert.True(New ModeloPlantilla().Imprimir(plantilla, Etiqueta, driver, "Plantilla"))
        ' Every occurrence of a token is replaced. A token with no matching element becomes empty.
        Assert.Equal("^XA^FDA1^FS^FDA1 TORNILLO HEXAGONAL 10X50 ZINC^FS^FD^FS^XZ", Impreso(archivo))
    End Sub

    <Fact>
    Public Sub UnCampoFaltante_NoImprime()
        Dim archivo As String = Instalar("Faltante")
        ' Without codigo, Imprimir returns False and appends nothing, so the printer file stays
        ' empty.
        Assert.False(New Modelo2().Imprimir(Etiqueta.Replace("<codigo>A1</codigo>", ""), driver, "Faltante"))
        Assert.Equal("", Impreso(archivo))
    End Sub

End Class
