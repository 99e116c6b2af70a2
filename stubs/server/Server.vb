''' <summary>
''' Stand-in for the B100 backup server, to try the agent on this machine. On 127.0.0.1 it runs
''' Debian's rsync as the daemon on port 873, with the writable module "agent" (user backup,
''' password b100, in rsyncd.secrets), and the web API that the agent calls on port 80.
''' Uso: mono B100Server.exe CARTELLA_DATI
''' </summary>
Module Server

    Private Dati As String

    Sub Main(ByVal Argomenti As String())
        Dati = Path.GetFullPath(If(Argomenti.Length > 0, Argomenti(0), "data"))
        Directory.CreateDirectory(Path.Combine(Dati, "agent"))
        Dim Configurazione As String = Path.Combine(Dati, "rsyncd.conf")
        If Not File.Exists(Configurazione) Then
            File.WriteAllText(Path.Combine(Dati, "rsyncd.secrets"), "backup:b100" & vbLf)
            File.WriteAllText(Configurazione, "port = 873" & vbLf & "address = 127.0.0.1" & vbLf &
                "use chroot = no" & vbLf & "uid = root" & vbLf & "gid = root" & vbLf & "strict modes = false" & vbLf &
                "[agent]" & vbLf & "path = " & Path.Combine(Dati, "agent") & vbLf & "read only = false" & vbLf &
                "auth users = backup" & vbLf & "secrets file = " & Path.Combine(Dati, "rsyncd.secrets") & vbLf)
        End If
        Process.Start("rsync", "--daemon --no-detach --config=""" & Configurazione & """")

        Dim Ascolto As New HttpListener
        Ascolto.Prefixes.Add("http://127.0.0.1:80/")
        Ascolto.Start()
        Console.WriteLine("Server di backup in ascolto su 127.0.0.1 (rsync 873, API 80), dati in " & Dati)
        Do
            Dim Contesto As HttpListenerContext = Ascolto.GetContext()
            Contesto.Response.StatusCode = Rispondi(Contesto.Request.RawUrl)
            Contesto.Response.Close()
        Loop
    End Sub

    ''' <summary>
    ''' GET /adm/api/noauth_backupagent/&amp;KEY=VALUE&amp;...: START=1 apre il job e crea la cartella
    ''' del PC nel modulo; la chiamata di chiusura registra la fine e scrive la mail per EMAIL,
    ''' con il log del job se è arrivato nel modulo.
    ''' </summary>
    Function Rispondi(ByVal Indirizzo As String) As Integer
        Const Api As String = "/adm/api/noauth_backupagent/"
        If Not Indirizzo.StartsWith(Api) Then Return 404
        Dim Valori As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For Each Coppia As String In Indirizzo.Substring(Api.Length).Split("&"c)
            Dim Uguale As Integer = Coppia.IndexOf("="c)
            If Uguale > 0 Then Valori(Coppia.Substring(0, Uguale)) = Uri.UnescapeDataString(Coppia.Substring(Uguale + 1))
        Next
        Dim PC As String = If(Valori.ContainsKey("PC"), Valori("PC"), "")
        Dim Job As String = If(Valori.ContainsKey("JOB"), Valori("JOB"), "")
        If PC = "" Or Job = "" Then Return 400

        If Valori.ContainsKey("START") AndAlso Valori("START") = "1" Then
            Directory.CreateDirectory(Path.Combine(Dati, "agent", PC))
            File.AppendAllText(Path.Combine(Dati, "api.log"), "START " & Indirizzo.Substring(Api.Length) & vbLf)
        Else
            File.AppendAllText(Path.Combine(Dati, "api.log"), "END " & Indirizzo.Substring(Api.Length) & vbLf)
            Dim LogJob As String = Path.Combine(Dati, "agent", PC, Job.ToLower & ".doc")
            Dim Testo As String = If(File.Exists(LogJob), File.ReadAllText(LogJob), "Log del job non pervenuto." & vbLf)
            Dim Email As String = If(Valori.ContainsKey("EMAIL"), Valori("EMAIL"), "")
            File.AppendAllText(Path.Combine(Dati, "outbox"), "To: " & Email & vbLf & "Subject: Backup " & PC & " " & Job & vbLf & vbLf & Testo & "." & vbLf)
        End If
        Return 200
    End Function

End Module
