''' <summary>
''' The service: every few seconds it prints the pending label jobs with the layout that each one's
''' model names and records each outcome. A cycle still running skips the next tick.
''' </summary>
Public Class ServicioEtiquetas
    Inherits ServiceBase

    ''' <summary>
    ''' Elapsed fires every 5000 ms, which is every five seconds. System.Timers.Timer raises it on a
    ''' thread-pool thread, so a slow cycle could overlap the next tick without the guard in the
    ''' handler.
    ''' </summary>
    Private WithEvents temporizador As New Timers.Timer(5000)
    Private ReadOnly logica As New ImpresionesLogica()
    Private ReadOnly driver As New SATOPrinterAPI.Driver()
    ''' <summary>
    ''' Model numbers with a built-in layout. Any other number is printed from the template table.
    ''' </summary>
    Private ReadOnly modelos As New Dictionary(Of Integer, ModeloImpresion) From {
        {1, New Modelo1()}, {2, New Modelo2()}, {3, New Modelo3()}, {4, New Modelo4()}, {5, New Modelo5()}, {99, New Modelo99()}}
    ''' <summary>
    ''' One template layout serves every model number that is not a key above.
    ''' </summary>
    Private ReadOnly modeloPlantilla As New ModeloPlantilla()

    Shared Sub Main()
        ServiceBase.Run(New ServicioEtiquetas())
    End Sub

    Protected Overrides Sub OnStart(ByVal args() As String)
        log.Debug("Inicio del servicio")
        temporizador.Start()
    End Sub

    Protected Overrides Sub OnStop()
        temporizador.Stop()
        log.Debug("Fin del servicio")
    End Sub

    Private Sub temporizador_Elapsed(ByVal sender As Object, ByVal e As Timers.ElapsedEventArgs) Handles temporizador.Elapsed
        ' TryEnter returns at once if an earlier tick still holds the lock. That tick is dropped,
        ' not queued. The Finally block releases the lock even if the cycle throws.
        If Threading.Monitor.TryEnter(temporizador) Then
            Try
                ProcesarPendientes()
            Finally
                Threading.Monitor.Exit(temporizador)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' One cycle: prints each pending job and records it 'I' with the print date, or 'E' with none.
    ''' </summary>
    Friend Sub ProcesarPendientes()
        Try
            log.Trace("Comienzo del ciclo de impresión")
            ' Nothing means the query failed, and its text is left in logica.MessageError.
            Dim pendientes As DataTable = logica.TraerPendientes()
            If pendientes Is Nothing Then
                log.Error(logica.MessageError)
                Return
            End If
            For Each trabajo As DataRow In pendientes.Rows
                log.Debug("Trabajo {0}, modelo {1}, impresora {2}", trabajo("Id"), trabajo("Modelo"), trabajo("Impresora"))
                If Imprimir(trabajo("Modelo"), trabajo("Datos"), trabajo("Impresora")) Then
                    logica.ActualizarHistorial(trabajo("Id"), "I", "Impreso", Now)
                Else
                    logica.ActualizarHistorial(trabajo("Id"), "E", "Error de impresión", Nothing)
                End If
            Next
        Catch ex As Exception
            log.Error(ex)
        End Try
        log.Trace("Fin del ciclo de impresión")
    End Sub

    Private Function Imprimir(ByVal modelo As Integer, ByVal datos As String, ByVal impresora As String) As Boolean
        ' A built-in layout takes precedence over a template stored under the same number.
        If modelos.ContainsKey(modelo) Then
            Return modelos(modelo).Imprimir(datos, driver, impresora)
        End If
        ' The template is read from the database again for each job. An empty table counts as no
        ' template, just like Nothing.
        Dim plantilla As DataTable = logica.TraerPlantilla(modelo)
        If plantilla Is Nothing OrElse plantilla.Rows.Count = 0 Then
            log.Debug("No hay plantilla para el modelo {0}", modelo)
            Return False
        End If
        ' Only the first row's Plantilla column is used.
        Return modeloPlantilla.Imprimir(plantilla.Rows(0)("Plantilla"), datos, driver, impresora)
    End Function

End Class
