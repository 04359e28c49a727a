Imports System.Configuration
Imports System.Text
Imports MySqlConnector

''' <summary>
''' Printers for the driver stand-in, and plain SQL on the test database.
''' </summary>
Public Module Ayudas

    Public Const Etiqueta As String = "<etiqueta><empresa>ACME</empresa><codigo>A1</codigo><codOri>O1</codOri>" _
        & "<descripcion>TORNILLO HEXAGONAL 10X50 ZINC</descripcion><barras>123</barras><deposito>D1</deposito>" _
        & "<ubicacion>U1</ubicacion><provedor>9</provedor><cantidad>2</cantidad></etiqueta>"

    ''' <summary>Installs the printer with an empty file and returns that file.</summary>
    Public Function Instalar(ByVal impresora As String) As String
        Dim archivo As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "impresoras", impresora & ".prn")
        Directory.CreateDirectory(Path.GetDirectoryName(archivo))
        File.WriteAllBytes(archivo, New Byte() {})
        Return archivo
    End Function

    Public Function Impreso(ByVal archivo As String) As String
        Return File.ReadAllText(archivo, Encoding.GetEncoding(1252))
    End Function

    ''' <summary>Runs sql with the values as @p0, @p1...; returns what it selects.</summary>
    Public Function Sql(ByVal texto As String, ParamArray valores() As Object) As DataTable
        Dim tabla As New DataTable()
        Using conexion As New MySqlConnection(ConfigurationManager.ConnectionStrings("Conexion").ConnectionString)
            Dim comando As New MySqlCommand(texto, conexion)
            For i As Integer = 0 To valores.Length - 1
                comando.Parameters.AddWithValue("@p" & i, valores(i))
            Next
            Using adaptador As New MySqlDataAdapter(comando)
                adaptador.Fill(tabla)
            End Using
        End Using
        Return tabla
    End Function

End Module
