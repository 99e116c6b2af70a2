''' <summary>
''' Checks the "set" file: form values saved by AggiornaINI return on the next load, and
''' LeggiINI/ScriviINI match sections and keys in any case.
''' </summary>
Public Class ImpostazioniTest

    Private ReadOnly FileSet As String = Path.Combine(My.Application.Info.DirectoryPath, "set")

    <Fact>
    Public Sub LeImpostazioniSalvateTornanoNellaFinestra()
        AttendiSchermo()
        ' Deleting the file first makes every value read back come from this save.
        File.Delete(FileSet)
        frmDOSOutput.TxtIP.Text = "127.0.0.1"
        frmDOSOutput.TxtUser.Text = "backup"
        frmDOSOutput.TxtPassword.Text = "segreta"
        frmDOSOutput.ChkShadow.Checked = True
        AggiornaINI()
        ' Disposing drops the default form, so Show below builds a new one whose Load rereads the
        ' file.
        frmDOSOutput.Dispose()
        ' Clearing these globals proves that Load itself sets them again.
        LinuxServerIP = ""
        UseShadow = False

        frmDOSOutput.Show()
        Assert.Equal("127.0.0.1", frmDOSOutput.TxtIP.Text)
        Assert.Equal("backup", frmDOSOutput.TxtUser.Text)
        Assert.Equal("segreta", frmDOSOutput.TxtPassword.Text)
        Assert.True(frmDOSOutput.ChkShadow.Checked)
        Assert.Equal("127.0.0.1", LinuxServerIP)
        Assert.True(UseShadow)
        frmDOSOutput.Dispose()
    End Sub

    <Fact>
    Public Sub IlFileSetSiLeggeComeSuWindows()
        ' Lines end in CRLF; the IP in [altro] and the spaces around ip and its value must not
        ' change what [Main] IP reads.
        Scrivi(FileSet, "[altro]", "IP=10.0.0.9", "", "[Main]", " ip = 127.0.0.2 ", "USER=backup")
        Assert.Equal("127.0.0.2", LeggiINI("MAIN", "IP", ""))
        Assert.Equal("predefinito", LeggiINI("MAIN", "PASS", "predefinito"))
        Assert.Equal("predefinito", LeggiINI("NESSUNA", "IP", "predefinito"))

        ' Writes replace existing keys, add missing ones and create a new section without touching
        ' the rest.
        ScriviINI("MAIN", "PASS", "nuova")
        ScriviINI("MAIN", "IP", "127.0.0.3")
        ScriviINI("NUOVA", "CHIAVE", "valore")
        Assert.Equal("nuova", LeggiINI("MAIN", "PASS", ""))
        Assert.Equal("127.0.0.3", LeggiINI("MAIN", "IP", ""))
        Assert.Equal("backup", LeggiINI("MAIN", "USER", ""))
        Assert.Equal("10.0.0.9", LeggiINI("ALTRO", "IP", ""))
        Assert.Equal("valore", LeggiINI("NUOVA", "CHIAVE", ""))
    End Sub

End Class
