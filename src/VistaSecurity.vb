' Handles administrator elevation on Windows 6.0 and later by checking the OS major version and
' whether the current user is in the built-in Administrators role. When the user agrees, it
' relaunches the executable with the runas verb and closes this instance.
Imports System.Security.Principal

Module VistaSecurity

    Private Const BCM_FIRST As Integer = &H1600
    Private Const BCM_SETSHIELD As Integer = BCM_FIRST + &HC

    Private Declare Function SendMessage Lib "user32.dll" Alias "SendMessageA" (ByVal hwnd As Integer, ByVal wMsg As Integer, ByVal wParam As Integer, ByVal lParam As String) As Integer

    ''' <summary>
    ''' Every path returns True; when the user is not an administrator and accepts the prompt,
    ''' RestartElevated runs, and it ends the application if the new process starts.
    ''' </summary>
    Public Function RequireAdmin() As Boolean
        If IsVistaOrHigher() Then
            If Not IsAdmin() Then
                If InDebug Then MsgBox("CURRENT USER NOT ADMIN")
                If MsgBox("Sono Richiesti privilegi di amministratore, Eseguire come Amministratore ?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                    RestartElevated()
                End If
            Else
                If InDebug Then MsgBox("CURRENT USER IS ADMIN")
                Return True
            End If
        End If
        Return True
    End Function

    Public Function IsVistaOrHigher() As Boolean
        Return Environment.OSVersion.Version.Major >= 6
    End Function

    Public Function IsAdmin() As Boolean
        Dim Identita As WindowsIdentity = WindowsIdentity.GetCurrent()
        Dim Utente As New WindowsPrincipal(Identita)
        Return Utente.IsInRole(WindowsBuiltInRole.Administrator)
    End Function

    Public Sub AddShieldToButton(ByRef b As Button)
        b.FlatStyle = FlatStyle.System
        ' BCM_SETSHIELD asks a system-drawn button to show the elevation shield, which is why
        ' FlatStyle is set to System first.
        SendMessage(CInt(b.Handle), BCM_SETSHIELD, 0, &HFFFFFFFF)
    End Sub

    Public Sub RestartElevated()
        Dim Info As New ProcessStartInfo
        Info.UseShellExecute = True
        Info.WorkingDirectory = Environment.CurrentDirectory
        Info.FileName = Application.ExecutablePath
        Info.Verb = "runas"
        Try
            Dim Processo As Process = Process.Start(Info)
        Catch ex As Exception
            Exit Sub
        End Try
        Application.Exit()
    End Sub

End Module
