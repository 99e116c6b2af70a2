Option Compare Text
Imports System.IO
Imports Microsoft.Win32
Imports System.Net
Imports System.Threading
Imports System.Text
Imports System.Environment

Module MDL_B100
    ''' <summary>
    ''' When True, problems are shown in message boxes and progress lines are appended to
    ''' frmDOSOutput; when False, the same problems are written to the Windows event log under the
    ''' application's product name. Some progress lines ignore this flag and always go to
    ''' frmDOSOutput.
    ''' </summary>
    Public Interattivo As Boolean = True
    ''' <summary>
    ''' Gates every Writedebug call, so with it False the FrmDebug text box gets nothing from this
    ''' module.
    ''' </summary>
    Public InDebug As Boolean = False
    ''' <summary>
    ''' Bounds are inclusive in VB, so this holds 8 × 2356 string slots, indexed 0..7 and 0..2355.
    ''' </summary>
    Public ArConfigs(7, 2355) As String
    Public ConfigFile As String
    ''' <summary>
    ''' Shared command buffer. DoJob and SendLog overwrite it many times: with pre/post lines, with
    ''' the rsync command, and with vscsc arguments. Whatever it holds when frmDOSOutput.ExecCommand
    ''' or Shell is called is the command in play at that step.
    ''' </summary>
    Public txtcmd As String
    Public SoftwareVER As String
    Public GlobalLOG As String
    ''' <summary>
    ''' Appends one line to FrmDebug.TextBox1. The text is never trimmed, so a long debug session
    ''' keeps growing it.
    ''' </summary>
    Sub Writedebug(ByRef Text As String)
        FrmDebug.TextBox1.Text = FrmDebug.TextBox1.Text & Text & vbNewLine
    End Sub
    ''' <summary>
    ''' Runs one backup job named by Config. It checks that conf\&lt;Config&gt;.conf exists and runs
    ''' the optional .pre lines. It then builds an rsync command from .exclude, .files and the
    ''' options in .conf, and clears the old log. It checks that the server answers on port 873 and
    ''' calls the start API. Next it runs the command either directly or inside a volume shadow
    ''' copy, runs the optional .post lines and hands over to SendLog.
    ''' </summary>
    Sub DoJob(ByRef Config As String)
        Dim UUID As String
        Dim RLine As String
        Dim UseSnapshot As Boolean
        Dim SnapshotDrive As String
        Dim LogDire As String
        Dim DriveLetterTest As String 'used to check if a drive letter is present
        Dim StrOldDrive As String
        Dim StrNewDrive As String
        Dim TempCommand As String
        Dim ShadowCmd As String
        Dim GiornoRichiesto As String
        Dim TimeStart As String 'Job starting time
        ' 14-digit local timestamp from year down to second. It is sent as TIMESTART in the start
        ' API call.
        TimeStart = Format(Now, "yyyyMMddHHmmss")
        'Check Config Exsist
        UseSnapshot = False
        Dim CurrentTime As Date
        Dim Filename As String = My.Application.Info.DirectoryPath & "\conf\" & Config & ".conf"
        ' A missing .conf ends the job before any command runs or any file is touched.
        If Not FileExist(Filename) Then
            If Interattivo = True Then
                MsgBox("NON esiste una configurazione di nome " & Config, MsgBoxStyle.Critical)
            Else
                EventLog.WriteEntry(System.Windows.Forms.Application.ProductName, "NON esiste una configurazione di nome " & Config, EventLogEntryType.Error)
            End If
            Exit Sub
        End If
        ' Same 14-digit format as TimeStart but read a moment later, so the two can differ when a
        ' second boundary falls between them. The UUID ties the start API call to the log call
        ' made in SendLog.
        UUID = Now.ToString("yyyyMMddHHmmss")
        If InDebug = True Then
            Writedebug("UUID:" & UUID)
        End If
        '*********************************************Snapshot stuff *********************************
        LogDire = My.Application.Info.DirectoryPath & "/log/" & LCase(Config) & ".doc "
        CurrentTime = Now
        ''''''''' Execute Pre jobs
        Filename = My.Application.Info.DirectoryPath & "\conf\" & Config & ".pre"
        ' The .pre file is optional. Each non-empty line runs through "cmd /C" via the shared
        ' txtcmd, one line at a time in file order, before anything else is built.
        If FileExist(Filename) Then
            ' File number 1 is reused by every block in this method, so each block must close it
            ' before the next FileOpen(1, ...) or the open fails.
            FileOpen(1, My.Application.Info.DirectoryPath & "\conf\" & Config & ".pre", OpenMode.Input)
            'Scan all line
            While EOF(1) = False
                RLine = LineInput(1)
                If RLine <> "" Then
                    txtcmd = " cmd /C " & RLine
                    ' The line is echoed to the output form only in interactive mode.
                    If Interattivo = True Then frmDOSOutput.txtOutputs.Text = frmDOSOutput.txtOutputs.Text & RLine & vbNewLine
                    frmDOSOutput.ExecCommand()
                End If
            End While
            FileClose(1)
        End If
        ' The rsync command uses relative paths (bin\rsync.exe, set.pwd, log/), so the working
        ' directory must be the application folder before those commands run.
        Try
            ''change to app path
            ChDir(My.Application.Info.DirectoryPath)
        Catch ex As Exception
            MsgBox("chdri error" & ex.Message)
        End Try
        ' "System Volume Information" is always excluded; each line of the .exclude file adds one
        ' more --exclude.
        Dim Excludeparam As String = " --exclude ""System Volume Information"" "
        'Attention file shlod be on linux format
        Try
            FileOpen(1, My.Application.Info.DirectoryPath & "\conf\" & Config & ".exclude", OpenMode.Input)
            While EOF(1) = False
                RLine = LineInput(1)
                If RLine <> "" Then
                    Excludeparam = Excludeparam & " --exclude " & """" & ArchivePath(RLine) & """" & " "
                End If
            End While
            FileClose(1)
        Catch ex As Exception
        End Try
        ' set.pwd, named by --password-file, is written from Password only when it is absent. An
        ' existing file is left as it is, so a later change to Password does not reach it.
        Filename = My.Application.Info.DirectoryPath & "\set.pwd"
        If Not FileExist(Filename) Then
            FileOpen(1, My.Application.Info.DirectoryPath & "\set.pwd", OpenMode.Output)
            PrintLine(1, Password)
            FileClose(1)
        End If

        ' Collects the converted paths only for the debug trace below; the command itself is built
        ' in the next pass over the same file.
        Dim PathtoCopy As String = ""
        'Check For File to copy config
        FileOpen(1, My.Application.Info.DirectoryPath & "\conf\" & Config & ".files", OpenMode.Input)
        While EOF(1) = False
            RLine = LineInput(1)
            If RLine <> "" Then
                PathtoCopy = PathtoCopy & " " & """" & ArchivePath(RLine) & """"
            End If
        End While
        If InDebug = True Then
            Writedebug("Paths to copy are " & PathtoCopy)
        End If
        FileClose(1)

        ' -R keeps each source path in full under the destination, which makes the
        ' /cygdrive/<letter>/... form decide where files land on the server. The log goes to
        ' log/<config>.doc, which SendLog later uploads.
        txtcmd = "bin\rsync.exe --password-file=set.pwd --compress --stats  -R --recursive --times --perms -h --log-file=log/" & LCase(Config) & ".doc " & Excludeparam

        'Add all path to txtCmd
        FileOpen(1, My.Application.Info.DirectoryPath & "\conf\" & Config & ".files", OpenMode.Input)
        'Scan all line
        While EOF(1) = False
            RLine = LineInput(1)
            If RLine <> "" Then
                ' Without shadow copy each path is converted now, e.g. "D:\Data" to
                ' "/cygdrive/D/Data/". With shadow copy the raw Windows path is kept, so the
                ' snapshot branch can find the drive letter and rewrite "D:\" to the temporary
                ' letter's /cygdrive prefix.
                If UseShadow = False Then
                    txtcmd = txtcmd & " " & """" & ArchivePath(RLine) & """"
                Else
                    txtcmd = txtcmd & " " & """" & RLine & """"
                End If
                'Add To backup command
            End If
        End While
        FileClose(1)
        ' rsync daemon syntax: host::module/path, here module "agent" with a folder named after
        ' the local computer name. The DIFFE and WEEKD options below append to this destination,
        ' so the order matters.
        txtcmd = txtcmd & " " & User & "@" & LinuxServerIP & "::agent/" & Environ("computername")
        ' Each option line is recognised by its first five characters only. Lines are applied in
        ' file order.
        FileOpen(1, My.Application.Info.DirectoryPath & "\conf\" & Config & ".conf", OpenMode.Input)
        While EOF(1) = False
            RLine = LineInput(1)
            Select Case Mid(RLine, 1, 5)
                ' Inserts --delete right after the executable name, so files removed locally are
                ' also removed on the server.
                Case "TWOWA" 'We shoul use --delete On rsync
                    'Add Delete parameter to command
                    txtcmd = Replace(txtcmd, "rsync.exe ", "rsync.exe --delete ")
                ' "DIFFE=0" disables the option. Otherwise the last character is the full-backup
                ' day, counted 1 = Sunday (DayOfWeek + 1). Example: DIFFE=1 on a Wednesday gives
                ' DayOfWeek 3, so "4" ≠ "1" and the destination gets "/mer
                ' --compare-dest=/<pc>/fullbackup/ --delete". On a Sunday, "1" = "1" and the
                ' destination becomes "/fullbackup".
                Case "DIFFE"
                    If RLine <> "DIFFE=0" Then
                        Dim GiornoCorrente As String
                        GiornoCorrente = Trim(Str(CurrentTime.DayOfWeek))
                        ' The string "3" plus 1 is evaluated numerically as 4 and stored back as
                        ' the string "4", which is then compared with the single configured
                        ' character.
                        GiornoCorrente = GiornoCorrente + 1
                        GiornoRichiesto = Right(RLine, 1)
                        If GiornoCorrente <> GiornoRichiesto Then
                            txtcmd = txtcmd & "/" & NumDateToString(CurrentTime.DayOfWeek)
                            txtcmd = txtcmd & " --compare-dest=/" & Environ("computername") & "/fullbackup/ --delete "
                        Else
                            txtcmd = txtcmd & "/fullbackup"
                        End If
                        ' The GoTo below skips the FileClose after the loop, so the file is closed
                        ' here. It also means any .conf lines after an active DIFFE line are never
                        ' applied.
                        FileClose(1)
                        If InDebug = True Then
                            Writedebug("Exec:")
                            Writedebug(txtcmd)
                        End If
                        GoTo ContinuaA
                    End If
                ' Only the exact value "WEEKD=1" appends a day folder. Its name comes from the
                ' "ddd" format of the current culture, unlike DIFFE, which uses NumDateToString.
                Case "WEEKD"
                    If RLine = "WEEKD=1" Then
                        txtcmd = txtcmd & "/" & CurrentTime.ToString("ddd")
                    End If
            End Select
        End While
        FileClose(1)
ContinuaA:
        ' Removes the previous run's log so that rsync's --log-file holds only this run before
        ' SendLog uploads it. If the delete fails, the problem is reported and the job goes on.
        Filename = My.Application.Info.DirectoryPath & "\log\" & Config.ToLower & ".doc"
        If FileExist(Filename) Then
            Try
                IO.File.Delete(My.Application.Info.DirectoryPath & "\log\" & Config.ToLower & ".doc")
            Catch ex As Exception
                If Interattivo = True Then
                    MsgBox("Impossibile rimuovere il file di LOG  ", MsgBoxStyle.Exclamation)
                Else
                    EventLog.WriteEntry(System.Windows.Forms.Application.ProductName, "Impossibile rimuovere il file di log ", System.Diagnostics.EventLogEntryType.Error)
                End If
            End Try
        End If
        If Interattivo = True Then frmDOSOutput.txtOutputs.Text = frmDOSOutput.txtOutputs.Text & "Eseguo Backup" & vbNewLine
        ' Probes the rsync port with an HTTP request. An rsync daemon does not answer in HTTP, and
        ' the resulting status usually reaches WebNavigateTO as -1, which it treats as reachable
        ' only for URLs containing ":873". An unreachable server ends the job here.
        If WebNavigateTO("http://" & LinuxServerIP & ":873") = False Then
            If Interattivo = True Then
                MsgBox("Il server di backup " & LinuxServerIP & " non risponde", MsgBoxStyle.Exclamation)
            Else
                EventLog.WriteEntry(System.Windows.Forms.Application.ProductName, "Il server di backup non risponde RSYNC " & Command(), System.Diagnostics.EventLogEntryType.Error)
            End If
            Exit Sub
        End If
        If InDebug = True Then
            Writedebug("Il server di backup " & LinuxServerIP & " Risponde")
        End If

        ' Start notification with START=1. Unlike the port check, a failure here is only reported
        ' and the backup still runs.
        If WebNavigateTO("http://" & LinuxServerIP & "/adm/api/noauth_backupagent/&START=1&PC=" & Environ("computername") & "&PATCH=1&JOB=" & Config & "&UUID=" & UUID & "&VER=" & SoftwareVER & "&TIMESTART=" & TimeStart) = False Then
            If Interattivo = True Then
                MsgBox("Le API del server non rispondono " & LinuxServerIP & " ", MsgBoxStyle.Exclamation)
            Else
                EventLog.WriteEntry(System.Windows.Forms.Application.ProductName, "Le API del server non rispondono ", EventLogEntryType.Error)
            End If
        Else
            If InDebug = True Then
                Writedebug("Creo le Directory Remote via API " & LinuxServerIP & " ")
            End If
        End If

        ''''''''' IF Shadow Is not active
        If UseShadow = False Then
            frmDOSOutput.txtOutputs.Text = frmDOSOutput.txtOutputs.Text & "VSS is Disabled" & vbNewLine
            If InDebug = True Then
                Writedebug("Shadow Copy is Disabled")
            End If
        Else
            frmDOSOutput.txtOutputs.Text = frmDOSOutput.txtOutputs.Text & "VSS is Enabled " & vbNewLine
            Dim Win32API As New myWIN32API
            ' X: is the fallback temporary letter. The nested checks pick the first letter not in
            ' use in the order B, X, Y, Z, Q, S, T; if all of them exist, X: is kept.
            StrOldDrive = "C:"
            StrNewDrive = "X:"  'Default Drive
            DriveLetterTest = "B:\"
            If DriveExist(DriveLetterTest) = False Then
                StrNewDrive = "B:"
            Else
                DriveLetterTest = "X:\"
                If DriveExist(DriveLetterTest) = False Then
                    StrNewDrive = "X:"
                Else
                    DriveLetterTest = "Y:\"
                    If DriveExist(DriveLetterTest) = False Then
                        StrNewDrive = "Y:"
                    Else
                        DriveLetterTest = "Z:\"
                        If DriveExist(DriveLetterTest) = False Then
                            StrNewDrive = "Z:"
                        Else
                            DriveLetterTest = "Q:\"
                            If DriveExist(DriveLetterTest) = False Then
                                StrNewDrive = "Q:"
                            Else
                                DriveLetterTest = "S:\"
                                If DriveExist(DriveLetterTest) = False Then
                                    StrNewDrive = "S:"
                                Else
                                    DriveLetterTest = "T:\"
                                    If DriveExist(DriveLetterTest) = False Then
                                        StrNewDrive = "T:"
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If
            If InDebug = True Then
                Writedebug("Assegnata la lettera temporanea " & StrNewDrive)
            End If
            frmDOSOutput.txtOutputs.Text = frmDOSOutput.txtOutputs.Text & "Assegnata la lettera temporanea " & StrNewDrive & vbNewLine
            'Search for drive letter for SNAPSHOT
            SnapshotDrive = ""
            If InStr(txtcmd, "C:") > 0 Then SnapshotDrive = "C"
            '"D:\"
            If InStr(txtcmd, "D:") > 0 Then
                SnapshotDrive = "D"
                StrOldDrive = "D:"
            End If
            '"E:\"
            If InStr(txtcmd, "E:") > 0 Then
                SnapshotDrive = "E"
                StrOldDrive = "E:"
            End If
            '"F:\"
            If InStr(txtcmd, "F:") > 0 Then
                SnapshotDrive = "F"
                StrOldDrive = "F:"
            End If
            '"G:\"
            If InStr(txtcmd, "G:") > 0 Then
                SnapshotDrive = "G"
                StrOldDrive = "G:"
            End If
            '"H:\"
            If InStr(txtcmd, "H:") > 0 Then
                SnapshotDrive = "H"
                StrOldDrive = "H:"
            End If
            '"I:\"
            If InStr(txtcmd, "I:") > 0 Then
                SnapshotDrive = "I"
                StrOldDrive = "I:"
            End If
            '"L:\"
            If InStr(txtcmd, "L:") > 0 Then
                SnapshotDrive = "L"
                StrOldDrive = "L:"
            End If
            '"M:\"
            If InStr(txtcmd, "M:") > 0 Then
                SnapshotDrive = "M"
                StrOldDrive = "M:"
            End If
            '"N:\"
            If InStr(txtcmd, "N:") > 0 Then
                SnapshotDrive = "N"
                StrOldDrive = "N:"
            End If
            '"O:\"
            If InStr(txtcmd, "O:") > 0 Then
                SnapshotDrive = "O"
                StrOldDrive = "O:"
            End If
            '"P:\"
            If InStr(txtcmd, "P:") > 0 Then
                SnapshotDrive = "P"
                StrOldDrive = "P:"
            End If
            '"Q:\"
            If InStr(txtcmd, "Q:") > 0 Then
                SnapshotDrive = "Q"
                StrOldDrive = "Q:"
            End If
            '"R:\"
            If InStr(txtcmd, "R:") > 0 Then
                SnapshotDrive = "R"
                StrOldDrive = "R:"
            End If
            '"S:\"
            If InStr(txtcmd, "S:") > 0 Then
                SnapshotDrive = "S"
                StrOldDrive = "S:"
            End If
            '"T:\"
            If InStr(txtcmd, "T:") > 0 Then
                SnapshotDrive = "T"
                StrOldDrive = "T:"
            End If
            '"U:\"
            If InStr(txtcmd, "U:") > 0 Then
                SnapshotDrive = "U"
                StrOldDrive = "U:"
            End If
            '"V:\"
            If InStr(txtcmd, "V:") > 0 Then
                SnapshotDrive = "V"
                StrOldDrive = "V:"
            End If
            '"Y:\"
            If InStr(txtcmd, "Y:") > 0 Then
                SnapshotDrive = "Y"
                StrOldDrive = "Y:"
            End If
            '"Z:\"
            If InStr(txtcmd, "Z:") > 0 Then
                SnapshotDrive = "Z"
                StrOldDrive = "Z:"
            End If
            '"K:\"
            If InStr(txtcmd, "K:") > 0 Then
                SnapshotDrive = "K"
                StrOldDrive = "K:"
            End If


            ' When no drive letter is found, no snapshot is made and UseSnapshot stays False, so
            ' the plain run after this branch does the backup.
            If SnapshotDrive <> "" Then
                Try
                    'For Windows 2008 and systems without vssc.exe
                    Filename = My.Application.Info.DirectoryPath & "\bin\vscsc.exe"
                    If FileExist(Filename) Then
                        If InDebug = True Then
                            Writedebug("Going to NO XP Sanpshot " & My.Application.Info.DirectoryPath & "\bin\vscsc.exe")
                        End If
                        frmDOSOutput.txtOutputs.Text = frmDOSOutput.txtOutputs.Text & "Not XP " & vbNewLine
                        GoTo SH2008
                    End If

                    ' Create the snapshot and mount it.
                    Dim ss As New frmDOSOutput.Snapshot(StrOldDrive & "\")

                    frmDOSOutput.txtOutputs.Text = frmDOSOutput.txtOutputs.Text & "XP Creo Snapshot di (" & ss.DeviceName & ")" & vbNewLine

                    ' A zero result from DriveMount is treated as failure. UseSnapshot then stays
                    ' False, so the backup still runs later, directly from the live drive.
                    If Win32API.DriveMount(StrNewDrive, ss.DeviceName) = 0 Then
                        Console.WriteLine("Fallito il mount di " & StrNewDrive & ss.DeviceName)
                        frmDOSOutput.txtOutputs.Text = frmDOSOutput.txtOutputs.Text & "Fallito il mount di " & StrNewDrive & ss.DeviceName & vbNewLine
                    Else
                        Console.WriteLine("Snapshot Montato  " & StrNewDrive & ss.DeviceName)
                        frmDOSOutput.txtOutputs.Text = frmDOSOutput.txtOutputs.Text & "Snapshot Montato con lettera " & StrNewDrive & vbNewLine
                        ''''' Accorcio il path rinominandolo con Newletter
                        txtcmd = Replace(txtcmd, SnapshotDrive & ":\", "/cygdrive/" & Mid(StrNewDrive, 1, 1) & "/", 1, -1, CompareMethod.Text)

                        ''' sostituisce la lettera del drive con la nuova Lettera temporanea
                        TempCommand = My.Application.Info.DirectoryPath
                        ' Builds the application folder with its first letter swapped for the
                        ' temporary one and maps any such text back to the real folder. Example:
                        ' app in "E:\Agent" with temp "B:" maps "B:\Agent" back to "E:\Agent".
                        TempCommand = Mid(StrNewDrive, 1, 1) & Mid(My.Application.Info.DirectoryPath, 2, Len(TempCommand) - 1)
                        txtcmd = Replace(txtcmd, TempCommand, My.Application.Info.DirectoryPath, 1, -1, CompareMethod.Text)
                        UseSnapshot = True
                        ' UseSnapshot is set first so that the plain run after this branch is
                        ' skipped once the snapshot backup has been started here.
                        frmDOSOutput.ExecCommand()
                        ' Remove the mount and delete the snapshot.
                        If Win32API.DriveUnMount(StrNewDrive, ss.DeviceName) = 0 Then
                            Console.WriteLine("Failed to remove " & StrNewDrive & " from snapshot.")
                        End If
                        ' The snapshot is deleted even when unmounting the temporary letter
                        ' reports failure.
                        ss.Delete()
                    End If
                Catch ex As Exception
                    If Interattivo = True Then
                        frmDOSOutput.txtOutputs.Text = frmDOSOutput.txtOutputs.Text & "Creazione Snapshot Fallita " & ex.ToString & vbNewLine
                    Else
                        EventLog.WriteEntry(System.Windows.Forms.Application.ProductName, "Creazione Snapshot Fallita " & ex.ToString, EventLogEntryType.Error)
                    End If
                    frmDOSOutput.txtOutputs.Text = frmDOSOutput.txtOutputs.Text & "Error Creating Snapshot " & ex.ToString & vbNewLine
                    UseSnapshot = False
                End Try
            End If
            ' Skips the SH2008 block when the in-process snapshot path was used; SH2008 is entered
            ' only through the GoTo above.
            GoTo SH2003
SH2008:
            If InDebug = True Then
                Writedebug("Backup on non XP PC With VSS")
            End If
            Filename = My.Application.Info.DirectoryPath & "\bin\vscsc.exe"
            If FileExist(Filename) Then
                'DOS VCSC
                If InDebug = True Then
                    Writedebug("Using VSS vscsc.exe")
                End If
                frmDOSOutput.txtOutputs.Text = frmDOSOutput.txtOutputs.Text & "Creating VSS 2003+" & vbNewLine
                ' Replace cdrive on final exec comand
                txtcmd = Replace(txtcmd, SnapshotDrive & ":\", "/cygdrive/" & Mid(StrNewDrive, 1, 1) & "/", 1, -1, CompareMethod.Text)
                If InDebug = True Then
                    Writedebug("Backup Command = " & txtcmd)
                End If
                ''' sostituisce la lettera del drive con la nuova Lettera temporanea
                TempCommand = My.Application.Info.DirectoryPath
                TempCommand = Mid(StrNewDrive, 1, 1) & Mid(My.Application.Info.DirectoryPath, 2, Len(TempCommand) - 1)
                txtcmd = Replace(txtcmd, TempCommand, My.Application.Info.DirectoryPath, 1, -1, CompareMethod.Text)
                'We Should Write a Temp File in /bin For execute on vsc call
                ShadowCmd = "bin\dosdev.exe " & Mid(StrNewDrive, 1, 1) & ": %1" & vbNewLine
                ShadowCmd = ShadowCmd & txtcmd & vbNewLine
                ShadowCmd = ShadowCmd & "bin\dosdev.exe /D " & Mid(StrNewDrive, 1, 1) & ":"
                'Now we should call vcsc.exe
                txtcmd = My.Application.Info.DirectoryPath & "\bin\vscsc.exe -exec=bin\shadow.cmd " & StrOldDrive
                UseSnapshot = True
                ' The script must be written before vscsc.exe starts, because its -exec argument
                ' names this file.
                CreateFile(My.Application.Info.DirectoryPath & "\bin\shadow.cmd", ShadowCmd)
                ' Assignment, not append: earlier output text in the form is replaced at this
                ' point.
                frmDOSOutput.txtOutputs.Text = "Execute Shadow Backup"
                If InDebug = True Then
                    Writedebug("Starting command " & txtcmd)
                End If
                txtcmd = " -exec=""" & My.Application.Info.DirectoryPath & "\bin\shadow.cmd"" " & StrOldDrive
                Dim strOutput As String = ""
                Dim strError As String = ""
                ' Blocks until vscsc.exe exits, so the post job cannot start while the shadow
                ' backup is still running. Only standard output is added to the form; strError is
                ' collected but not shown.
                ExecuteInteractive(My.Application.Info.DirectoryPath & "\bin\vscsc.exe", txtcmd, strOutput, strError)
                If InDebug = True Then
                    Writedebug("Snashot result for " & StrOldDrive & " :" & frmDOSOutput.txtOutputs.Text)
                End If
                If strOutput <> "" Then frmDOSOutput.txtOutputs.Text = frmDOSOutput.txtOutputs.Text & strOutput
            Else
                If InDebug = True Then
                    Writedebug("Erro Can not find vscsc.exe to create VSS")
                End If
                frmDOSOutput.txtOutputs.Text = frmDOSOutput.txtOutputs.Text & "Error Can Not Find:" & My.Application.Info.DirectoryPath & "\bin\vscsc.exe" & vbNewLine
            End If
SH2003:
        End If
        ' The plain run covers shadow copy disabled, no drive letter detected, a failed mount and
        ' a snapshot exception.
        If UseSnapshot = False Then
            If InDebug = True Then
                Writedebug("Without SNAPSHOT ")
            End If
            frmDOSOutput.ExecCommand()
        End If
        '''''''' Execute Post JOb
        Filename = My.Application.Info.DirectoryPath & "\conf\" & Config & ".post"
        If FileExist(Filename) Then
            FileOpen(1, My.Application.Info.DirectoryPath & "\conf\" & Config & ".post", OpenMode.Input)
            'Scan all line
            While EOF(1) = False
                RLine = LineInput(1)
                If RLine <> "" Then
                    txtcmd = " cmd /C " & RLine
                    frmDOSOutput.ExecCommand()
                End If
            End While
            FileClose(1)
        End If
        ' Must be the last step: in automated mode SendLog ends the whole process with End.
        SendLog(Config, UUID)
    End Sub
    ''' <summary>
    ''' Converts a Windows path to the /cygdrive form with a trailing slash. Percorso is ByRef, so
    ''' the caller's variable is changed too. Example: "D:\Data" becomes "D:/Data", then every "D:"
    ''' is replaced by "/cygdrive/D", giving "/cygdrive/D/Data", and a final "/" gives
    ''' "/cygdrive/D/Data/". Callers pass only non-empty lines.
    ''' </summary>
    Function ArchivePath(ByRef Percorso As String)
        Percorso = Replace(Percorso, "\", "/", 1, -1, CompareMethod.Text)
        Percorso = Replace(Percorso, Strings.Left(Percorso, 2), "/cygdrive/" & Strings.Left(Percorso, 1), 1, -1, CompareMethod.Text)
        '' aggiunge / Finale
        Dim LastChar As String = Right(Percorso, 1)
        If LastChar <> "/" Then Percorso = Percorso & "/"
        Return (Percorso)
    End Function
    ''' <summary>
    ''' Uploads the job log with netsyncAAA.exe, passing Password as an argument, then reads EMAIL
    ''' from the .conf. It notifies the API including TIMESTART and, in automated mode, closes the
    ''' forms and ends the process.
    ''' </summary>
    Sub SendLog_DELETEME_OLD(ByRef Config As String, ByRef UUID As String, ByRef TimeStart As String)
        Dim RLine As String
        Dim Email As String
        Dim Inviato As Boolean
        Config = Config.ToLower
        Dim LogPath As String
        LogPath = My.Application.Info.DirectoryPath & "\log\" & Config
        txtcmd = "netsyncAAA.exe -R --toroot --password " & Password & " """ & LogPath & ".doc"" "
        txtcmd = txtcmd & " rsync://" & User & "@" & LinuxServerIP & "/agent"
        If InDebug = True Then
            Writedebug("Rsync:")
            Writedebug(txtcmd)
        End If
        ' Shell used for netsync for Windows
        Try
            ' Shell starts the upload and returns without waiting for it to finish.
            Shell(txtcmd, AppWinStyle.MinimizedFocus)
        Catch ex As Exception
            MsgBox("shell error: " & txtcmd & ex.Message)
        End Try

        FileOpen(2, My.Application.Info.DirectoryPath & "\conf\" & Config & ".conf", OpenMode.Input)
        Dim SubRString As String
        While EOF(2) = False
            RLine = LineInput(2)
            SubRString = Mid(RLine, 1, 5)
            ' Mid from position 7 skips "EMAIL=" and keeps up to 100 characters. The last EMAIL
            ' line wins; with none, Email stays Nothing and is concatenated into the URL as empty
            ' text.
            If SubRString = "EMAIL" Then Email = Mid(RLine, 7, 100)
        End While
        FileClose(2)
        If Interattivo = True Then frmDOSOutput.txtOutputs.Text = frmDOSOutput.txtOutputs.Text & "Invio Log " & vbNewLine
        Inviato = WebNavigateTO("http://" & LinuxServerIP & "/adm/api/noauth_backupagent/&PC=" & Environ("computername") & "&JOB=" & Config.ToLower & "&EMAIL=" & Email & "&UUID=" & UUID & "&VER=" & SoftwareVER & "&TIMESTART=" & TimeStart)
        ' A command line starting with "-" marks an unattended run, which logs completion, closes
        ' both forms and terminates with End.
        If Left(Command(), 1) = "-" Then 'If Automated mode Exit
            Sleep(2000)
            EventLog.WriteEntry(System.Windows.Forms.Application.ProductName, " Job Terminato:" & Command(), EventLogEntryType.Information)
            FrmJob.Close()
            frmDOSOutput.Close()
            End
        End If
    End Sub
    ''' <summary>
    ''' Uploads the job log to the same agent/&lt;computer&gt; destination as the backup and reads
    ''' the EMAIL option. It then sends the closing API call with the UUID from DoJob. Config is
    ''' ByRef and lowercased, so the caller's variable changes as well.
    ''' </summary>
    Sub SendLog(ByRef Config As String, ByRef UUID As String)
        Dim RLine As String
        Dim Email As String
        Dim Inviato As Boolean
        Config = Config.ToLower
        Dim LogPath As String
        LogPath = My.Application.Info.DirectoryPath & "\log\" & Config

        ' Same conversion as ArchivePath but without the trailing slash. Example: "C:\App\log\job"
        ' becomes "/cygdrive/C/App/log/job", and ".doc" is appended below after LCase.
        LogPath = Replace(LogPath, "\", "/", 1, -1, CompareMethod.Text)
        LogPath = Replace(LogPath, Strings.Left(LogPath, 2), "/cygdrive/" & Strings.Left(LogPath, 1), 1, -1, CompareMethod.Text)
        txtcmd = "bin\rsync.exe --password-file=set.pwd --perms " & """" & LCase(LogPath) & ".doc"" "
        txtcmd = txtcmd & " " & User & "@" & LinuxServerIP & "::agent/" & Environ("computername")
        If InDebug = True Then
            Writedebug("Rsync:")
            Writedebug(txtcmd)
        End If
        ' Relies on the working directory set in DoJob for bin\rsync.exe and set.pwd. Shell
        ' returns at once, so the upload can still be running during the API call below.
        Shell(txtcmd, AppWinStyle.MinimizedFocus)

        FileOpen(2, My.Application.Info.DirectoryPath & "\conf\" & Config & ".conf", OpenMode.Input)
        Dim SubRString As String
        While EOF(2) = False
            RLine = LineInput(2)
            SubRString = Mid(RLine, 1, 5)
            If SubRString = "EMAIL" Then Email = Mid(RLine, 7, 100)
        End While
        FileClose(2)
        If Interattivo = True Then frmDOSOutput.txtOutputs.Text = frmDOSOutput.txtOutputs.Text & "Invio Log " & vbNewLine
        'la velocità di invio log è amplificata affinchè non si
        'sovrappongono le API di STOP e DI LOG
        Sleep(5000)
        ' Differs from the start call by having no START or TIMESTART and by carrying EMAIL. The
        ' result is stored but not checked.
        Inviato = WebNavigateTO("http://" & LinuxServerIP & "/adm/api/noauth_backupagent/&PC=" & Environ("computername") & "&JOB=" & Config.ToLower & "&EMAIL=" & Email & "&UUID=" & UUID & "&VER=" & SoftwareVER)
        If Left(Command(), 1) = "-" Then 'If Automated mode Exit
            Sleep(2000)
            EventLog.WriteEntry(System.Windows.Forms.Application.ProductName, " Job Terminato:" & Command(), EventLogEntryType.Information)
            FrmJob.Close()
            frmDOSOutput.Close()
            End
        End If
    End Sub


#Region "Navigate"
    ''' <summary>
    ''' Negative values and 1–4 are local outcome codes; the rest are HTTP codes. GetPage only
    ''' returns members of this enum.
    ''' </summary>
    Public Enum HTTP_STATUS As Integer
        ' Not an actual HTTP status, returned when the request cannot be created.
        FAILED = -2
        ' Not an actual HTTP status.
        NOT_SUPPORTED = -1
        ' Not an actual HTTP status.
        UNKNOWN = 0
        ' Not an actual HTTP status, but returned when a WebExceptionStatus.Timeout is returned
        APP_TIMED_OUT = 1
        ' Not an actual HTTP status, but returned when a WebExceptionStatus.NameResolutionFailure is returned
        NAME_RESOLUTION_FAILURE = 2
        ' Aka SSLTrustFailure, not an actual HTTP status, but returned when a WebExceptionStatus.TrustFailure is returned
        TRUST_FAILURE = 3
        ' Not an actual HTTP status, but returned when Connection terminated
        CONNECTION_CLOSED = 4
        ' Successful request (Retrieved in SendReceive operation)
        OK = 200
        ' File moved
        MOVED = 301
        ' Redirected to another page
        [REDIRECT] = 302
        ' Bad request
        BAD_REQUEST = 400
        ' Forbidden
        [FORBIDDEN] = 403
        ' Page not found
        PAGE_NOT_FOUND = 404
        ' Request timed out
        REQUEST_TIMEOUT = 408
        ' Internal server error
        INTERNAL_SERVER_ERROR = 500
    End Enum


    ''' <summary>
    ''' Fetches URL with a 20-second timeout. It returns the body in PageHTML, the response
    ''' character set in CharSet and a status in StatusCode. Any WebException or response code is
    ''' run through MapWebExceptionStatusToHttpException and then IsSupportedStatusCode, so a code
    ''' outside HTTP_STATUS comes back as NOT_SUPPORTED (-1).
    ''' </summary>
    Sub GetPage(ByVal URL As String, ByRef PageHTML As String, ByRef [StatusCode] As HTTP_STATUS, ByRef CharSet As String)
        ' Initialize the output params
        PageHTML = ""
        [StatusCode] = HTTP_STATUS.NOT_SUPPORTED
        Dim HttpWebRequest As HttpWebRequest
        Dim HTTPStatusCode As Integer = -1
        Dim bProceed As Boolean
        Dim stmResp As IO.Stream
        Dim _srIn As StreamReader
        Dim _hwrWebResponse As HttpWebResponse = Nothing
        ' Initialize
        CharSet = ""
        bProceed = True
        ' Create the web request
        Try
            HttpWebRequest = Net.HttpWebRequest.Create(URL)
            HttpWebRequest.Timeout = 20000 '20 secondi
        Catch ex As Exception
            HttpWebRequest = Nothing
            bProceed = False
            ' Return exits before the mapping at the end, so StatusCode keeps the NOT_SUPPORTED
            ' set at the top rather than FAILED.
            HTTPStatusCode = HTTP_STATUS.FAILED
            Return
        End Try

        ' Handle any exceptions
        If bProceed Then
            ' Try and get the response
            Try
                ' For 4xx and 5xx replies, GetResponse throws a WebException with status
                ' ProtocolError, which the mapping below turns into BAD_REQUEST (400). A 404
                ' therefore reaches callers as 400.
                _hwrWebResponse = HttpWebRequest.GetResponse()
            Catch We As Net.WebException
                ' Record any errors
                If We.Status = Net.WebExceptionStatus.Timeout Then
                    HTTPStatusCode = CType(We.Status, Integer)
                Else
                    ' some other error
                    HTTPStatusCode = CType(We.Status, Integer)
                End If

                _hwrWebResponse = Nothing
                bProceed = False
            Catch ex As Exception
                ' Check if response was partially assigned
                If Not _hwrWebResponse Is Nothing Then
                    ' Store error code
                    HTTPStatusCode = _hwrWebResponse.StatusCode
                Else
                    ' Payload never reached the server
                    HTTPStatusCode = -1
                End If

                _hwrWebResponse = Nothing
                bProceed = False
            End Try
        End If

        ' Did we get anywhere?
        If bProceed Then
            ' Yep, get the stream
            Try
                ' Try and get the ResponseStream regardles of HTTPStatus

                ' Record the HTTP Status Code
                HTTPStatusCode = _hwrWebResponse.StatusCode
                ' Reached only after a response without an exception, so HTTPStatusCode is a real
                ' HTTP code here.
                stmResp = _hwrWebResponse.GetResponseStream()

                If stmResp IsNot Stream.Null Then
                    ' Get the stream
                    Dim sEncoding As String = _hwrWebResponse.CharacterSet.ToUpper().Trim()

                    If sEncoding = "UTF-8" Then
                        _srIn = New StreamReader(stmResp, Encoding.UTF8)
                    Else
                        _srIn = New StreamReader(stmResp, Encoding.Default)
                    End If

                    ' Populate the output param with the stream from the web page
                    If _srIn.BaseStream IsNot Nothing Then
                        CharSet = _hwrWebResponse.CharacterSet
                        _hwrWebResponse.ToString()
                        PageHTML = _srIn.ReadToEnd()
                    Else
                        ' Return failure with empty string
                        PageHTML = ""
                        HTTPStatusCode = -1
                    End If
                Else
                    ' Could not retrieve stream
                    PageHTML = ""
                    HTTPStatusCode = -1
                End If
            Catch ex As Exception
                ' Return empty string and status code
                PageHTML = ""
            Finally
                ' Runs for both the success and the failure path of the body read.
                _hwrWebResponse.Close()
            End Try
        End If

        ' Map WebExceptionStatus to HTTP_STATUS
        HTTPStatusCode = MapWebExceptionStatusToHttpException(HTTPStatusCode)
        ' Map to supported code
        If IsSupportedStatusCode(HTTPStatusCode) Then
            [StatusCode] = HTTPStatusCode
        Else
            [StatusCode] = HTTP_STATUS.NOT_SUPPORTED
        End If
    End Sub

    ''<summary>Determines whether the meaning is supported by HTTP_STATUS</summary>
    ''<param name="value">Value to test</param>
    ''<return>True if compatible HTTP_STATUS exists false otherwise</return>
    Function IsSupportedStatusCode(ByVal value As Integer) As Boolean
        Try
            Select Case value
                Case HTTP_STATUS.APP_TIMED_OUT
                    Return True
                Case HTTP_STATUS.BAD_REQUEST
                    Return True
                Case HTTP_STATUS.CONNECTION_CLOSED
                    Return True
                Case HTTP_STATUS.FAILED
                    Return True
                Case HTTP_STATUS.FORBIDDEN
                    Return True
                Case HTTP_STATUS.INTERNAL_SERVER_ERROR
                    Return True
                Case HTTP_STATUS.MOVED
                    Return True
                Case HTTP_STATUS.NAME_RESOLUTION_FAILURE
                    Return True
                Case HTTP_STATUS.NOT_SUPPORTED
                    Return True
                Case HTTP_STATUS.OK
                    Return True
                Case HTTP_STATUS.PAGE_NOT_FOUND
                    Return True
                Case HTTP_STATUS.REDIRECT
                    Return True
                Case HTTP_STATUS.REQUEST_TIMEOUT
                    Return True
                Case HTTP_STATUS.TRUST_FAILURE
                    Return True
                Case HTTP_STATUS.UNKNOWN
                    Return True
                Case Else
                    Return False
            End Select
        Catch ex As Exception
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Turns GetPage's status into reachable or not by looking at its decimal text. 200, 301 and
    ''' 302 give True. 400, 403, 404, 408 and 500 give False. -1 gives True only for ":873" URLs.
    ''' Codes 1–3 give False, and 4 starts with "4" so it also gives False. Anything else (0, -2)
    ''' raises an "HTTP ERROR" box in interactive mode and gives False.
    ''' </summary>
    Function WebNavigateTO(ByVal Pagina As String) As Boolean
        Dim MyStringWebResponse As String = ""
        Dim charset As String = ""
        Dim StatusCode As Integer
        Dim QueryResult As String = ""
        Dim Risultato As HTTP_STATUS
        Call GetPage(Pagina, MyStringWebResponse, Risultato, charset)

        StatusCode = Risultato
        QueryResult = StatusCode
        ' The numeric checks keep local codes 2 and 3, whose text also starts with "2" or "3", out
        ' of the success branches; they fall through to the 1–3 branch and return False.
        If QueryResult.StartsWith("2") And StatusCode >= 200 Then
            Return True
        ElseIf QueryResult.StartsWith("3") And StatusCode >= 300 Then
            Return True
        ElseIf QueryResult.StartsWith("4") Then
            Return False
        ElseIf QueryResult.StartsWith("5") Then
            Return False
        ElseIf QueryResult.StartsWith("-1") Then
            ''' restituisce true se RSYNC e in esecuzione
            If InStr(Pagina, ":873") > 1 Then
                ''restituisce True solo se è in esecuzione Rsync.exe
                Return True
            End If
            Return False
        ElseIf StatusCode >= 1 And StatusCode <= 3 Then
            Return False
        Else
            ' Unknown
            If Interattivo = True Then
                MsgBox(QueryResult, MsgBoxStyle.Exclamation, "HTTP ERROR")
            End If
            Return False
        End If

    End Function


    ''' <summary>
    ''' Translates a few WebExceptionStatus values into HTTP_STATUS members. Every other value,
    ''' including real HTTP codes from a successful response, is returned unchanged for
    ''' IsSupportedStatusCode to judge.
    ''' </summary>
    Function MapWebExceptionStatusToHttpException(ByVal WebExceptionStatusValue As Integer) As Integer
        Try
            Select Case WebExceptionStatusValue
                Case CType(Net.WebExceptionStatus.NameResolutionFailure, Integer)
                    Return HTTP_STATUS.NAME_RESOLUTION_FAILURE
                Case CType(Net.WebExceptionStatus.ProtocolError, Integer)
                    Return HTTP_STATUS.BAD_REQUEST
                Case CType(Net.WebExceptionStatus.ConnectionClosed, Integer)
                    Return HTTP_STATUS.CONNECTION_CLOSED
                Case CType(Net.WebExceptionStatus.TrustFailure, Integer)
                    Return HTTP_STATUS.TRUST_FAILURE
                Case CType(Net.WebExceptionStatus.Timeout, Integer)
                    Return HTTP_STATUS.APP_TIMED_OUT
                Case Else
                    Return WebExceptionStatusValue
            End Select
        Catch ex As Exception
            Return WebExceptionStatusValue
        End Try
    End Function
#End Region

#Region "UTIL"

    ''' <summary>
    ''' Maps DayOfWeek numbering (0 = Sunday) to three-letter Italian day names, also accepting 7 as
    ''' Sunday. Example: 3 gives "mer"; values outside 0–7 give "unknow".
    ''' </summary>
    Public Function NumDateToString(ByVal Giorno As Integer) As String
        Dim TempGiorno As String = ""
        Select Case Giorno
            Case 1 'lunedì
                TempGiorno = "lun"
            Case 2
                TempGiorno = "mar"
            Case 3
                TempGiorno = "mer"
            Case 4
                TempGiorno = "gio"
            Case 5
                TempGiorno = "ven"
            Case 6
                TempGiorno = "sab"
            Case 0, 7
                TempGiorno = "dom"
            Case Else
                TempGiorno = "unknow"
        End Select
        Return TempGiorno
    End Function
    ''' <summary>
    ''' Gives a readable English text for each HTTP_STATUS member and "Unknown" for any other value.
    ''' </summary>
    Function MapStatusCodeToString(ByVal StatusCode As Integer) As String
        Try
            Select Case StatusCode
                Case HTTP_STATUS.FORBIDDEN
                    Return "Forbidden"
                Case HTTP_STATUS.INTERNAL_SERVER_ERROR
                    Return "Internal Server Error"
                Case HTTP_STATUS.MOVED
                    Return "Moved"
                Case HTTP_STATUS.PAGE_NOT_FOUND
                    Return "Page Not Found"
                Case HTTP_STATUS.OK
                    Return "OK"
                Case HTTP_STATUS.REDIRECT
                    Return "Redirect"
                Case HTTP_STATUS.BAD_REQUEST
                    Return "Bad Request"
                Case HTTP_STATUS.REQUEST_TIMEOUT
                    Return "Request Timeout"
                Case HTTP_STATUS.NOT_SUPPORTED
                    Return "Not Supported Error"
                Case HTTP_STATUS.FAILED
                    Return "Failed"
                Case HTTP_STATUS.APP_TIMED_OUT
                    Return "Application Timeout"
                Case HTTP_STATUS.NAME_RESOLUTION_FAILURE
                    Return "The Remote Name Could Not Be Resolved"
                Case HTTP_STATUS.TRUST_FAILURE
                    Return "The underlying connection was closed: Could not establish trust relationship for the SSL/TLS secure channel"
                Case HTTP_STATUS.CONNECTION_CLOSED
                    Return "Connection Closed"
                Case Else
                    Return "Unknown"
            End Select
        Catch ex As Exception
            Return "N/A"
        End Try
    End Function
    ''' <summary>
    ''' Compares the argument with each entry of Directory.GetLogicalDrives, whose entries have the
    ''' form "C:\", so callers must include the trailing backslash. Under Option Compare Text the
    ''' comparison ignores case.
    ''' </summary>
    Function DriveExist(ByRef driveLetterTest As String) As Boolean
        Dim DriveExistResult As Boolean = False

        Dim drives As String() = Directory.GetLogicalDrives()
        Dim drive As String

        For Each drive In drives
            If drive = driveLetterTest Then
                'drive letter is present
                DriveExistResult = True
                Exit For
            Else
                'drive letter is NOT present
            End If

        Next

        Return DriveExistResult

    End Function
    ''' <summary>
    ''' Runs Eseguibile with arguments Comandi without a window and blocks until it exits, returning
    ''' everything it wrote to standard output and standard error.
    ''' </summary>
    Sub ExecuteInteractive(ByRef Eseguibile As String, ByRef Comandi As String, ByRef strOutput As Object, ByRef strError As Object)
        Dim myProcess As New Process()
        myProcess.StartInfo.UseShellExecute = False
        myProcess.StartInfo.RedirectStandardOutput = True
        myProcess.StartInfo.CreateNoWindow = True
        myProcess.StartInfo.RedirectStandardError = True
        myProcess.StartInfo.FileName = Eseguibile
        myProcess.StartInfo.Arguments = Comandi
        myProcess.Start()
        ' This code assumes the process you are starting will terminate itself.  
        ' Given that is is started without a window so you cannot terminate it  
        ' on the desktop, it must terminate itself or you can do it programmatically from this application using the Kill method.

        Dim LetturaErrori As Tasks.Task(Of String) = myProcess.StandardError.ReadToEndAsync()
        strOutput = myProcess.StandardOutput.ReadToEnd()
        strError = LetturaErrori.Result
        ' Waits for exit only after both streams have been read to the end.
        myProcess.WaitForExit()

    End Sub
#End Region
End Module
