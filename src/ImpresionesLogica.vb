' Wraps three stored procedures for label print jobs: one reads the pending jobs, one reads a
' template by id, and one records the outcome of a job. Each method builds a SqlCommand on the
' inherited Conexion() connection and hands it to oDat, along with the optional transaction. oDat
' returns either a DataTable or a Boolean.
Imports System.Data.SqlClient

Public Class ImpresionesLogica
    Inherits WINDAZ4.BaseClass

    Friend Function TraerPendientes(Optional ByVal transaccion As SqlTransaction = Nothing) As DataTable

        Dim SPcmd As New SqlCommand("[WETIQ_TRAER_PENDIENTES]", Conexion())
        SPcmd.CommandType = CommandType.StoredProcedure

        ' The name etiquetas is passed along with the command, and MessageError receives any error
        ' text from oDat.
        Return oDat.SP(SPcmd, transaccion, "etiquetas", MessageError)

    End Function

    ''' <summary>
    ''' Estado travels as one character and Log as at most 50. A fechaImp of Nothing is sent as
    ''' DBNull, so the procedure receives SQL NULL instead of a date.
    ''' </summary>
    Friend Function ActualizarHistorial(ByVal id As Integer, ByVal estado As String, ByVal log As String, ByVal fechaImp As Nullable(Of Date), Optional ByVal transaccion As SqlTransaction = Nothing) As Boolean
        Dim SPcmd As New SqlCommand("[WETIQ_TRABAJOS_UPDATE]", Conexion())
        SPcmd.CommandType = CommandType.StoredProcedure

        Dim pId As New SqlParameter("Id", SqlDbType.Int)
        pId.Value = id
        SPcmd.Parameters.Add(pId)

        Dim pEstado As New SqlParameter("Estado", SqlDbType.Char, 1)
        pEstado.Value = estado
        SPcmd.Parameters.Add(pEstado)

        Dim pLog As New SqlParameter("Log", SqlDbType.VarChar, 50)
        pLog.Value = log
        SPcmd.Parameters.Add(pLog)

        Dim pFecha As New SqlParameter("Fecha", SqlDbType.DateTime)
        If fechaImp.HasValue Then
            pFecha.Value = fechaImp
        Else
            pFecha.Value = DBNull.Value
        End If
        SPcmd.Parameters.Add(pFecha)

        Return oDat.SP_Ejecutar(SPcmd, transaccion, MessageError, Nothing)
    End Function

    ''' <summary>
    ''' Same pattern as TraerPendientes, but with a single Id parameter and the name Plantilla
    ''' passed to oDat.
    ''' </summary>
    Friend Function TraerPlantilla(ByVal id As Integer, Optional ByVal transaccion As SqlTransaction = Nothing) As DataTable
        Dim SPcmd As New SqlCommand("[WETIQ_TRAER_PLANTILLA]", Conexion())
        SPcmd.CommandType = CommandType.StoredProcedure

        Dim pId As New SqlParameter("Id", SqlDbType.Int)
        pId.Value = id
        SPcmd.Parameters.Add(pId)

        Return oDat.SP(SPcmd, transaccion, "Plantilla", MessageError)
    End Function
End Class
