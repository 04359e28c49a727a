' Stand-in for the maker's data library and for SQL Server, neither of which can be had here, with
' only the members ServiceEtiquetas calls. The SqlCommand names a stored procedure and carries its
' parameters; Datos runs that procedure on MariaDB through MySqlConnector, on the same connection
' string. The transaction and SP_Ejecutar's last argument come as Nothing from every caller and are
' not used.
Imports System.Configuration
Imports System.Data.SqlClient
Imports MySqlConnector

Public Class BaseClass

    Public MessageError As String
    Public oDat As New Datos()

    ''' <summary>
    ''' The connection on the program's connection string named Conexion in its App.config.
    ''' </summary>
    Public Function Conexion() As SqlConnection
        Return New SqlConnection(ConfigurationManager.ConnectionStrings("Conexion").ConnectionString)
    End Function

End Class

Public Class Datos

    ''' <summary>
    ''' Returns the procedure's result set as a table named nombreTabla, or Nothing with the error
    ''' in mensaje.
    ''' </summary>
    Public Function SP(ByVal comando As SqlCommand, ByVal transaccion As SqlTransaction, ByVal nombreTabla As String, ByRef mensaje As String) As DataTable
        Try
            Dim tabla As New DataTable(nombreTabla)
            Using conexion As New MySqlConnection(comando.Connection.ConnectionString), adaptador As New MySqlDataAdapter(Traducir(comando, conexion))
                adaptador.Fill(tabla)
            End Using
            Return tabla
        Catch ex As Exception
            mensaje = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Runs the procedure for its effect; False with the error in mensaje.
    ''' </summary>
    Public Function SP_Ejecutar(ByVal comando As SqlCommand, ByVal transaccion As SqlTransaction, ByRef mensaje As String, ByVal salida As Object) As Boolean
        Try
            Using conexion As New MySqlConnection(comando.Connection.ConnectionString)
                conexion.Open()
                Traducir(comando, conexion).ExecuteNonQuery()
            End Using
            Return True
        Catch ex As Exception
            mensaje = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The same procedure call for MariaDB: the name without brackets, and each parameter's value,
    ''' a string cut to the parameter's size as SQL Server's client does.
    ''' </summary>
    Private Function Traducir(ByVal comando As SqlCommand, ByVal conexion As MySqlConnection) As MySqlCommand
        Dim resultado As New MySqlCommand(comando.CommandText.Replace("[", "").Replace("]", ""), conexion)
        resultado.CommandType = comando.CommandType
        For Each p As SqlParameter In comando.Parameters
            Dim valor As Object = p.Value
            If TypeOf valor Is String AndAlso p.Size > 0 AndAlso CStr(valor).Length > p.Size Then
                valor = CStr(valor).Substring(0, p.Size)
            End If
            resultado.Parameters.AddWithValue(p.ParameterName, valor)
        Next
        Return resultado
    End Function

End Class
