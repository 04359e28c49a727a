''' <summary>
''' Against the test database that setup.sh loads; these run one after the other, each on emptied
''' tables.
''' </summary>
Public Class BaseDeDatosTests

    Public Sub New()
        ' xUnit builds a new instance for each test, so every test starts with both tables
        ' emptied.
        Sql("DELETE FROM Trabajos; DELETE FROM Plantillas")
    End Sub

    Private Function Encolar(ByVal modelo As Integer, ByVal impresora As String, ByVal datos As String) As Integer
        ' Both statements run in one command on one connection, so LAST_INSERT_ID returns the Id
        ' this insert generated.
        Return Sql("INSERT INTO Trabajos (Modelo, Impresora, Datos) VALUES (@p0, @p1, @p2); SELECT LAST_INSERT_ID()", modelo, impresora, datos).Rows(0)(0)
    End Function

    <Fact>
    Public Sub ImpresionesLogica_TraePendientesActualizaYTraePlantilla()
        Dim logica As New ImpresionesLogica()
        Dim primero As Integer = Encolar(2, "A", Etiqueta)
        ' Model 50 has no built-in layout, so it can only print through the template inserted
        ' next.
        Dim segundo As Integer = Encolar(50, "B", "<etiqueta/>")
        Sql("INSERT INTO Plantillas (Id, Plantilla) VALUES (50, '^XA$codigo$^XZ')")

        Dim pendientes As DataTable = logica.TraerPendientes()
        ' Pending jobs come back in Id order, with the Id and Impresora columns.
        Assert.Equal({primero, segundo}, pendientes.Rows.Cast(Of DataRow).Select(Function(f) CInt(f("Id"))))
        Assert.Equal("B", pendientes.Rows(1)("Impresora"))

        Assert.True(logica.ActualizarHistorial(primero, "I", "Impreso", New Date(2026, 12, 1, 10, 30, 0)))
        Assert.True(logica.ActualizarHistorial(segundo, "E", "Error", Nothing))
        Dim trabajos As DataTable = Sql("SELECT Estado, Log, Fecha FROM Trabajos ORDER BY Id")
        Assert.Equal({"I", "Impreso", New Date(2026, 12, 1, 10, 30, 0)}, trabajos.Rows(0).ItemArray)
        Assert.Equal({"E", "Error", DBNull.Value}, trabajos.Rows(1).ItemArray)
        ' Once both jobs have an outcome, neither is pending any longer.
        Assert.Equal(0, logica.TraerPendientes().Rows.Count)

        Assert.Equal("^XA$codigo$^XZ", logica.TraerPlantilla(50).Rows(0)("Plantilla"))
        ' A missing template gives an empty table, not Nothing.
        Assert.Equal(0, logica.TraerPlantilla(51).Rows.Count)
    End Sub

    <Fact>
    Public Sub UnCiclo_ImprimeYRegistraCadaTrabajo()
        Dim zebra As String = Instalar("ZEBRA1")
        Sql("INSERT INTO Plantillas (Id, Plantilla) VALUES (50, '^XA^FD$codigo$^FS^XZ')")
        ' There are five jobs: one built-in, one template, one unknown printer, one with missing
        ' fields, and one model without a template.
        Dim modelo2 As Integer = Encolar(2, "ZEBRA1", Etiqueta)
        Dim plantilla As Integer = Encolar(50, "ZEBRA1", Etiqueta)
        Dim desconocida As Integer = Encolar(2, "NINGUNA", Etiqueta)
        Dim faltante As Integer = Encolar(3, "ZEBRA1", "<etiqueta><codigo>A1</codigo></etiqueta>")
        Dim sinPlantilla As Integer = Encolar(51, "ZEBRA1", Etiqueta)

        ' One cycle is run directly, with no timer.
        Call New ServicioEtiquetas().ProcesarPendientes()

        Dim cadena As String = Impreso(zebra)
        Assert.StartsWith("^XA~TA000", cadena)
        ' Output is appended in Id order. The template output ending the file shows that the later
        ' model 3 and model 51 jobs on ZEBRA1 wrote nothing.
        Assert.EndsWith("^PQ2,0,1,Y^XZ^XA^FDA1^FS^XZ", cadena)
        ' Fecha IS NOT NULL yields 1 for a printed job and 0 for a failed one.
        Dim trabajos As DataTable = Sql("SELECT Id, Estado, Fecha IS NOT NULL FROM Trabajos ORDER BY Id")
        Assert.Equal({modelo2, "I", 1}, trabajos.Rows(0).ItemArray)
        Assert.Equal({plantilla, "I", 1}, trabajos.Rows(1).ItemArray)
        ' An uninstalled printer makes the driver return False, which records 'E'.
        Assert.Equal({desconocida, "E", 0}, trabajos.Rows(2).ItemArray)
        Assert.Equal({faltante, "E", 0}, trabajos.Rows(3).ItemArray)
        Assert.Equal({sinPlantilla, "E", 0}, trabajos.Rows(4).ItemArray)
    End Sub

End Class
