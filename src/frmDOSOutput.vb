Public Class frmDOSOutput

    Private WithEvents Comando As DOSOutputs

    ''' <summary>
    ''' Carica le impostazioni dal file "set"; avviato con -JOB esegue il job senza utente.
    ''' </summary>
    Private Sub frmDOSOutput_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        InDebug = (LeggiINI("MAIN", "DEBUG", "0") = "1")
        If InDebug Then FrmDebug.Show()
        RequireAdmin()
        SoftwareVER = My.Application.Info.Version.ToString
        LinuxServerIP = LeggiINI("MAIN", "IP", "")
        User = LeggiINI("MAIN", "USER", "")
        Password = LeggiINI("MAIN", "PASS", "")
        UseShadow = (LeggiINI("MAIN", "SHADOW", "0") = "1")
        TxtIP.Text = LinuxServerIP
        TxtUser.Text = User
        TxtPassword.Text = Password
        ChkShadow.Checked = UseShadow
        If Interattivo = False Then
            DoJob(Mid(Command(), 2))
            ' SendLog chiude il programma alla fine del job; se il job si ferma prima, si chiude qui.
            End
        End If
    End Sub

    Private Sub BtnSalva_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnSalva.Click
        AggiornaINI()
    End Sub

    Private Sub BtnEsegui_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnEsegui.Click
        Dim Job As String = TxtJob.Text
        DoJob(Job)
    End Sub

    ''' <summary>
    ''' Esegue il comando in txtcmd e ne accoda l'output a txtOutputs man mano che arriva.
    ''' </summary>
    Public Sub ExecCommand()
        Comando = New DOSOutputs
        Comando.ExecuteCommand(txtcmd)
    End Sub

    Private Sub Comando_ReceiveOutputs(ByRef CommandOutputs As String) Handles Comando.ReceiveOutputs
        txtOutputs.AppendText(CommandOutputs)
        txtOutputs.Refresh()
    End Sub

    ''' <summary>
    ''' Copia shadow (VSS) di un volume, creata e cancellata attraverso WMI (Win32_ShadowCopy).
    ''' </summary>
    Public Class Snapshot
        Private ShadowID As String
        Public ReadOnly DeviceName As String

        Public Sub New(ByVal Volume As String)
            Dim Classe As New System.Management.ManagementClass("Win32_ShadowCopy")
            Dim Parametri As System.Management.ManagementBaseObject = Classe.GetMethodParameters("Create")
            Parametri("Volume") = Volume
            Parametri("Context") = "ClientAccessible"
            ShadowID = Classe.InvokeMethod("Create", Parametri, Nothing)("ShadowID")
            DeviceName = Copia()("DeviceObject")
        End Sub

        Private Function Copia() As System.Management.ManagementObject
            Return New System.Management.ManagementObject("Win32_ShadowCopy.ID='" & ShadowID & "'")
        End Function

        Public Sub Delete()
            Copia().Delete()
        End Sub
    End Class

End Class
