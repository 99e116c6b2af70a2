<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Cartelle e avvio del programma per le prove: la radice del progetto, una cartella nuova, un
''' file scritto con le righe di Windows e il programma avviato con start.sh.
''' </summary>
Module Prova

    Public ReadOnly Radice As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", ".."))

    Public Function NuovaCartella() As String
        Dim Cartella As String = Path.Combine(Path.GetTempPath(), "b100prova", Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(Cartella)
        Return Cartella
    End Function

    Public Sub Scrivi(ByVal Nome As String, ByVal ParamArray Righe As String())
        Directory.CreateDirectory(Path.GetDirectoryName(Nome))
        File.WriteAllText(Nome, String.Join(vbCrLf, Righe) & vbCrLf)
    End Sub

    ''' <summary>La cartella come la vede il programma, sul disco C:.</summary>
    Public Function DiscoC(ByVal Cartella As String) As String
        Return "C:" & Cartella.Replace("/", "\")
    End Function

    ''' <summary>
    ''' Avvia "start.sh -JOB" come farebbe l'utente, con il programma in Programma e i dati del
    ''' server in Dati; restituisce il processo terminato, o Nothing se dopo due minuti è ancora vivo.
    ''' </summary>
    Public Function AvviaJob(ByVal Programma As String, ByVal Dati As String, ByVal Job As String) As Process
        Dim Info As New ProcessStartInfo("bash", """" & Path.Combine(Radice, "start.sh") & """ -" & Job)
        Info.UseShellExecute = False
        Info.EnvironmentVariables("B100AGENT_DIR") = Programma
        Info.EnvironmentVariables("B100SERVER_DATA") = Dati
        Info.EnvironmentVariables("computername") = "PCPROVA"
        Dim Avviato As Process = Process.Start(Info)
        If Avviato.WaitForExit(120000) Then Return Avviato
        Avviato.Kill()
        Return Nothing
    End Function

End Module
