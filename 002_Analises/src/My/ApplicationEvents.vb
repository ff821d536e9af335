Namespace My

    Partial Friend Class MyApplication

        ''' <summary>
        ''' Runs the start-up (Inicializacao) before the main window; the program ends when it fails.
        ''' </summary>
        Private Sub MyApplication_Startup(sender As Object, e As ApplicationServices.StartupEventArgs) Handles Me.Startup
            Try
                e.Cancel = Not Task.Run(Function() Inicializacao.IniciaAsync()).GetAwaiter().GetResult()
            Catch ex As Exception
                MsgBox(ex.Message, MsgBoxStyle.Critical)
                e.Cancel = True
            End Try
        End Sub

        Private Sub MyApplication_Shutdown(sender As Object, e As EventArgs) Handles Me.Shutdown
            Cyreren.Analises.Services.TelemetriaStorage.RegistrarEncerramentoAsync().Wait()
        End Sub

    End Class

End Namespace
