''' <summary>
''' Checks that ExecCommand appends to txtOutputs what a command writes on both standard output and
''' standard error.
''' </summary>
Public Class ComandiTest

    <Fact>
    Public Sub LOutputDelComandoArrivaNellaFinestra()
        AttendiSchermo()
        ' With stubs first in PATH, a cmd found there is used before any other.
        Environment.SetEnvironmentVariable("PATH", Path.Combine(Radice, "stubs") & ":" & Environment.GetEnvironmentVariable("PATH"))
        frmDOSOutput.txtOutputs.Text = ""
        txtcmd = " cmd /C echo prima riga; echo seconda riga >&2"
        frmDOSOutput.ExecCommand()
        Assert.Contains("prima riga", frmDOSOutput.txtOutputs.Text)
        Assert.Contains("seconda riga", frmDOSOutput.txtOutputs.Text)
    End Sub

End Class
