<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Cartelle e avvio del programma per le prove: la radice del progetto, una cartella nuova, un
''' file scritto con le righe di Windows e il programma avviato con start.sh.
''' </summary>
Module Prova

    Public ReadOnly Radice As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", ".."))

    Private Declare Function XOpenDisplay Lib "libX11.so.6" (ByVal Nome As IntPtr) As IntPtr

    ''' <summary>
    ''' Attende che il display di xvfb-run accetti una connessione, e la tiene aperta, prima che
    ''' Windows Forms apra il suo: se quella prima apertura fallisce, nel processo delle prove
    ''' nessuna finestra si può più creare.
    ''' </summary>
    Public Sub AttendiSchermo()
        For Tentativo As Integer = 1 To 50
            If XOpenDisplay(IntPtr.Zero) <> IntPtr.Zero Then Return
            Sleep(200)
        Next
    End Sub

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
