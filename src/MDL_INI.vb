' Reads and writes settings in an INI-format file named set in the application directory through
' the Win32 profile-string API. The server address, user, password and shadow flag are kept in
' module-level variables, which AggiornaINI refreshes from the controls on frmDOSOutput. The
' module also holds small helpers: a file-existence check, an animated window effect that reshapes
' a form with elliptic regions, and a registry check under the current user hive that creates the
' key when it is missing.
Option Compare Text

Imports Microsoft.Win32

Module MDL_INI

    Public LinuxServerIP As String
    Public User As String
    Public Password As String
    Public NoteBook As Integer

    Public Declare Function GetPrivateProfileString Lib "kernel32" Alias "GetPrivateProfileStringA" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As String, ByVal nSize As Integer, ByVal lpFileName As String) As Integer
    Public Declare Function WritePrivateProfileString Lib "kernel32" Alias "WritePrivateProfileStringA" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpString As String, ByVal lpFileName As String) As Integer
    Public Declare Function OSGetPrivateProfileString Lib "Kernel" Alias "GetPrivateProfileString" (ByVal AppName As String, ByVal KeyName As String, ByVal keydefault As String, ByVal ReturnString As String, ByVal NumBytes As Short, ByVal FileName As String) As Short
    Public Declare Function OSWritePrivateProfileString Lib "Kernel" Alias "WritePrivateProfileString" (ByVal AppName As String, ByVal KeyName As String, ByVal keydefault As String, ByVal FileName As String) As Short
    Public Declare Function CreateEllipticRgn Lib "gdi32" (ByVal X1 As Integer, ByVal Y1 As Integer, ByVal X2 As Integer, ByVal Y2 As Integer) As Integer
    Public Declare Function SetWindowRgn Lib "user32" (ByVal hwnd As Integer, ByVal hRgn As Integer, ByVal bRedraw As Boolean) As Integer

    Public UseShadow As Boolean = False

    ''' <summary>
    ''' Preallocates a 255-space buffer for the API to fill; the return value is the number of
    ''' characters copied, so Left cuts off the unused padding. A missing section or key yields
    ''' Predefinito.
    ''' </summary>
    Public Function LeggiINI(ByVal Capitolo As String, ByVal Dato As String, ByVal Predefinito As String) As String
        Dim Risposta As String = New String(" "c, 255)
        Dim Lunghezza As Short

        Lunghezza = GetPrivateProfileString(Capitolo, Dato, Predefinito, Risposta, 255, My.Application.Info.DirectoryPath & "\set")
        LeggiINI = Left(Risposta, Lunghezza)
    End Function

    Public Sub ScriviINI(ByRef Capitolo As Object, ByRef Dato As String, ByRef Valore As String)
        Dim Risultato As Object

        Risultato = WritePrivateProfileString(Capitolo, Dato, Valore, My.Application.Info.DirectoryPath & "\set")
    End Sub

    ''' <summary>
    ''' Saves the IP, user and password text boxes and the shadow checkbox, as 1 or 0, to the MAIN
    ''' section, then copies the same values into the module variables so callers need not reread
    ''' the file; On Error Resume Next lets the later steps run if one fails.
    ''' </summary>
    Public Sub AggiornaINI()
        On Error Resume Next
        Dim Risultato As Object

        Risultato = WritePrivateProfileString("MAIN", "IP", frmDOSOutput.TxtIP.Text, My.Application.Info.DirectoryPath & "\set")
        Risultato = WritePrivateProfileString("MAIN", "USER", frmDOSOutput.TxtUser.Text, My.Application.Info.DirectoryPath & "\set")
        Risultato = WritePrivateProfileString("MAIN", "PASS", frmDOSOutput.TxtPassword.Text, My.Application.Info.DirectoryPath & "\set")

        If frmDOSOutput.ChkShadow.CheckState Then
            Risultato = WritePrivateProfileString("MAIN", "SHADOW", "1", My.Application.Info.DirectoryPath & "\set")
            UseShadow = True
        Else
            Risultato = WritePrivateProfileString("MAIN", "SHADOW", "0", My.Application.Info.DirectoryPath & "\set")
            UseShadow = False
        End If

        LinuxServerIP = frmDOSOutput.TxtIP.Text
        User = frmDOSOutput.TxtUser.Text
        Password = frmDOSOutput.TxtPassword.Text
    End Sub

    Public Function FileExist(ByRef File As String) As Object
        If Dir(File, FileAttribute.Normal) <> "" Then
            FileExist = True
        Else
            FileExist = False
        End If
    End Function

    ''' <summary>
    ''' Moves the form to the screen origin, then on each step grows an elliptic window region by 25
    ''' units and shifts the form 70 pixels right and down, pausing about 10 ms while pumping
    ''' messages. The region limits are Height/15 and Width/15; with a height of 3000 the region
    ''' height goes 25, 50 … 200 in eight steps, and a step that overshoots is pulled back by 24.
    ''' After a one-second pause an empty region is applied.
    ''' </summary>
    Public Sub Bubble(ByRef frm As Form)
        frm.Show()
        frm.SetBounds(0, 0, 0, 0, BoundsSpecified.Location)

        Dim RgnAltezza, RgnLarghezza, Altezza As Short
        Dim Inizio As Double
        Dim Larghezza, PosTop, PosLeft As Short

        RgnAltezza = 0
        RgnLarghezza = 0
        Altezza = frm.Height
        Larghezza = frm.Width
        PosTop = frm.Top
        PosLeft = frm.Left

        Do While RgnAltezza < frm.Height / 15 Or RgnLarghezza < frm.Width / 15
            RgnAltezza = RgnAltezza + 25
            RgnLarghezza = RgnLarghezza + 25
            PosTop = PosTop + 70
            PosLeft = PosLeft + 70
            If RgnAltezza > frm.Height / 15 Then RgnAltezza = RgnAltezza - 24
            If RgnLarghezza > frm.Width / 15 Then RgnLarghezza = RgnLarghezza - 24
            frm.SetBounds(PosLeft, PosTop, Larghezza, Altezza)
            Inizio = Timer
            Do While Timer - Inizio < 0.01
                Application.DoEvents()
            Loop
            SetWindowRgn(frm.Handle.ToInt32(), CreateEllipticRgn(0, 0, RgnLarghezza, RgnAltezza), True)
        Loop

        Inizio = Timer
        Do While Timer - Inizio < 1
            Application.DoEvents()
        Loop
        SetWindowRgn(frm.Handle.ToInt32(), CreateEllipticRgn(0, 0, 0, 0), True)
    End Sub

    ''' <summary>
    ''' Returns True if the key already exists under the current user hive; otherwise it creates the
    ''' key and returns False, so a second call for the same key returns True.
    ''' </summary>
    Public Function RegKeyExists(ByVal Chiave As String) As Object
        Dim ChiaveReg As RegistryKey = Registry.CurrentUser.OpenSubKey(Chiave, True)

        If ChiaveReg Is Nothing Then
            ChiaveReg = Registry.CurrentUser.CreateSubKey(Chiave)
            RegKeyExists = False
        Else
            RegKeyExists = True
        End If
        ChiaveReg.Close()
    End Function

End Module
