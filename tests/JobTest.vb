''' <summary>
''' Il server di prova, avviato da start.sh alla prima prova con i dati in una cartella propria,
''' e fermato alla fine.
''' </summary>
Public Class ServerDiProva
    Implements IDisposable

    Public ReadOnly Dati As String = NuovaCartella()

    Public Sub Dispose() Implements IDisposable.Dispose
        ' pkill -f matches the folder path anywhere in a process's command line, so Dispose stops
        ' each process started with these data.
        Process.Start("pkill", "-f " & Dati).WaitForExit()
    End Sub

End Class

''' <summary>
''' IClassFixture gives every test here the same ServerDiProva, so all jobs write into one data
''' folder and a test sees what earlier runs left.
''' </summary>
Public Class JobTest
    Implements IClassFixture(Of ServerDiProva)

    Private ReadOnly Dati As String
    ''' <summary>
    ''' xUnit builds a new instance per test, so program and source folders are fresh each time
    ''' while Dati is shared.
    ''' </summary>
    Private ReadOnly Programma As String = NuovaCartella()
    Private ReadOnly Sorgente As String = NuovaCartella()

    Public Sub New(ByVal Server As ServerDiProva)
        Dati = Server.Dati
        Scrivi(Path.Combine(Programma, "set"), "[MAIN]", "IP=127.0.0.1", "USER=backup", "PASS=b100", "SHADOW=0")
        Scrivi(Path.Combine(Sorgente, "uno", "a.txt"), "a")
        Scrivi(Path.Combine(Sorgente, "uno", "escluso", "x.txt"), "x")
        Scrivi(Path.Combine(Sorgente, "due", "b.txt"), "b")
        Scrivi(Path.Combine(Programma, "conf", "JOB.files"), DiscoC(Sorgente & "/uno"), DiscoC(Sorgente & "/due"))
    End Sub

    ''' <summary>Dove il server ha ricevuto la cartella Sorgente, sotto agent/PCPROVA/Sotto.</summary>
    Private Function Ricevuto(ByVal Sotto As String) As String
        ' rsync keeps the whole source path: C:\tmp\s arrives as
        ' <Dati>/agent/PCPROVA/<Sotto>/cygdrive/C/tmp/s, and an empty Sotto is dropped by
        ' Path.Combine.
        Return Path.Combine(Dati, "agent", "PCPROVA", Sotto) & "/cygdrive/C" & Sorgente
    End Function

    Private Sub Esegui(ByVal ParamArray Conf As String())
        Scrivi(Path.Combine(Programma, "conf", "JOB.conf"), Conf)
        ' A job still alive after two minutes comes back as Nothing, failing NotNull rather than
        ' hanging the run.
        Dim Avviato As Process = AvviaJob(Programma, Dati, "JOB")
        Assert.NotNull(Avviato)
        Assert.Equal(0, Avviato.ExitCode)
    End Sub

    <Fact>
    Public Sub IlJobSenzaUtenteCopiaLeCartelleSulServer()
        Scrivi(Path.Combine(Programma, "conf", "JOB.pre"), "echo prima > """ & Sorgente & "/pre.txt""")
        Scrivi(Path.Combine(Programma, "conf", "JOB.post"), "echo dopo > """ & Sorgente & "/post.txt""")
        Scrivi(Path.Combine(Programma, "conf", "JOB.exclude"), DiscoC(Sorgente & "/uno/escluso"))
        ' Without DIFFE, WEEKD or TWOWA the copy lands directly under the PC folder, as
        ' Ricevuto("") expects.
        Esegui("EMAIL=io@example.com")

        Assert.True(File.Exists(Ricevuto("") & "/uno/a.txt"))
        Assert.True(File.Exists(Ricevuto("") & "/due/b.txt"))
        Assert.False(Directory.Exists(Ricevuto("") & "/uno/escluso"))
        Assert.True(File.Exists(Sorgente & "/pre.txt"))
        Assert.True(File.Exists(Sorgente & "/post.txt"))
        Dim Api As String = File.ReadAllText(Path.Combine(Dati, "api.log"))
        ' The opening call sends START=1, PATCH=1 and the job name as written; the closing one
        ' sends it lower-cased, plus EMAIL.
        Assert.Contains("START &START=1&PC=PCPROVA&PATCH=1&JOB=JOB&", Api)
        Assert.Contains("END &PC=PCPROVA&JOB=job&EMAIL=io@example.com&", Api)
        Assert.Contains("To: io@example.com", File.ReadAllText(Path.Combine(Dati, "outbox")))
    End Sub

    <Fact>
    Public Sub ConShadowLaCopiaPassaPerLaLetteraTemporanea()
        Scrivi(Path.Combine(Programma, "set"), "[MAIN]", "IP=127.0.0.1", "USER=backup", "PASS=b100", "SHADOW=1")
        Esegui()

        ' With shadow on, the files are read through drive B:, so they arrive under cygdrive/B
        ' instead of cygdrive/C.
        Dim Ricevuta As String = Path.Combine(Dati, "agent", "PCPROVA") & "/cygdrive/B" & Sorgente
        Assert.True(File.Exists(Ricevuta & "/uno/a.txt"))
        Assert.True(File.Exists(Ricevuta & "/due/b.txt"))
        Assert.False(File.Exists("/cygdrive/B"))
        Assert.False(Directory.Exists("/cygdrive/B"))

        ' Molti errori di rsync (cartelle che non ci sono) non bloccano il job.
        Dim Cartelle As New List(Of String) From {DiscoC(Sorgente & "/uno")}
        ' 400 entries, each name over 200 characters long, so the error output is large.
        For N As Integer = 1 To 400
            Cartelle.Add(DiscoC(Sorgente & "/manca" & N & New String("x"c, 200)))
        Next
        Scrivi(Path.Combine(Programma, "conf", "JOB.files"), Cartelle.ToArray())
        Esegui()
    End Sub

    <Fact>
    Public Sub LaConfigurazioneSceglieDoveVaLaCopia()
        ' DayOfWeek counts Sunday as 0 while DIFFE counts from 1, hence Oggi + 1 for today: on a
        ' Wednesday Oggi is 3 and DIFFE=4.
        Dim Oggi As Integer = Now.DayOfWeek

        ' DIFFE=N nel giorno N: copia completa in fullbackup.
        Esegui("DIFFE=" & (Oggi + 1))
        Assert.True(File.Exists(Ricevuto("fullbackup") & "/uno/a.txt"))

        ' DIFFE=N in un altro giorno: nella cartella del giorno solo quel che differisce da fullbackup.
        Scrivi(Path.Combine(Sorgente, "uno", "nuovo.txt"), "nuovo")
        ' (Oggi + 1) Mod 7 + 1 is tomorrow on the 1 to 7 scale, never today: Saturday gives 7 Mod
        ' 7 + 1 = 1.
        Esegui("DIFFE=" & ((Oggi + 1) Mod 7 + 1))
        Assert.True(File.Exists(Ricevuto(NumDateToString(Oggi)) & "/uno/nuovo.txt"))
        Assert.False(File.Exists(Ricevuto(NumDateToString(Oggi)) & "/uno/a.txt"))

        ' WEEKD=1: nella cartella del giorno della settimana.
        Esegui("WEEKD=1")
        ' ddd is the abbreviated day name in the current culture, so the folder name follows it.
        Assert.True(File.Exists(Ricevuto(Now.ToString("ddd")) & "/uno/a.txt"))

        ' TWOWA: quel che manca sul PC sparisce anche dal server.
        Esegui()
        File.Delete(Path.Combine(Sorgente, "uno", "nuovo.txt"))
        Esegui()
        Assert.True(File.Exists(Ricevuto("") & "/uno/nuovo.txt"))
        Esegui("TWOWA=1")
        Assert.False(File.Exists(Ricevuto("") & "/uno/nuovo.txt"))
        Assert.True(File.Exists(Ricevuto("") & "/uno/a.txt"))

        ' TWOWA prima di WEEKD: la cartella del giorno resta la destinazione.
        Esegui("TWOWA=1", "WEEKD=1")
        ' nuovo.txt entered the day folder at the earlier WEEKD run, so its absence shows TWOWA
        ' deleted it there.
        Assert.False(File.Exists(Ricevuto(Now.ToString("ddd")) & "/uno/nuovo.txt"))
        Assert.True(File.Exists(Ricevuto(Now.ToString("ddd")) & "/uno/a.txt"))
    End Sub

    <Fact>
    Public Sub SenzaConfigurazioneOServerIlJobSiFerma()
        Dim Registro As String = NuovaCartella()
        ' Mono's local event log writes entries as files under this folder, which Voci joins into
        ' one string.
        Environment.SetEnvironmentVariable("MONO_EVENTLOG_TYPE", "local:" & Registro)
        Dim Voci = Function() String.Join("", Directory.GetFiles(Registro, "*.log", SearchOption.AllDirectories).Select(AddressOf File.ReadAllText))
        ' If DoJob ran this pre script without a configuration, pre.txt would appear.
        Scrivi(Path.Combine(My.Application.Info.DirectoryPath, "conf", "MANCA.pre"), "echo prima > """ & Sorgente & "/pre.txt""")
        ' DoJob runs in this process as a job without user; Finally restores Interattivo for later
        ' tests.
        Interattivo = False
        Try
            DoJob("MANCA")
        Finally
            Interattivo = True
        End Try
        Assert.False(File.Exists(Sorgente & "/pre.txt"))
        Assert.Contains("NON esiste una configurazione di nome MANCA", Voci())

        ' Il server non risponde: il job senza utente lo scrive nel registro e si chiude.
        Scrivi(Path.Combine(Programma, "set"), "[MAIN]", "IP=127.0.0.2", "USER=backup", "PASS=b100", "SHADOW=0")
        Esegui()
        Assert.Contains("Il server di backup non risponde", Voci())
    End Sub

End Class
