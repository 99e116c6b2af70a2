Namespace My

    Partial Friend Class MyApplication

        ''' <summary>
        ''' Avviato come "B100Agent.exe -JOB" il programma lavora senza utente: frmDOSOutput esegue
        ''' il job al caricamento e alla fine chiude il programma.
        ''' </summary>
        Private Sub MyApplication_Startup(ByVal sender As Object, ByVal e As Microsoft.VisualBasic.ApplicationServices.StartupEventArgs) Handles Me.Startup
            If Left(Command(), 1) = "-" Then Interattivo = False
        End Sub

    End Class

End Namespace
