''' <summary>
''' StrCercaS and StrCerca must find "id=" inside "iid=", returning 42.
''' </summary>
Public Class RicercaTest

    <Fact>
    Public Sub LaChiaveSiTrovaDopoUnInizioRipetuto()
        Assert.Equal("42", StrCercaS("id=", ";", "x iid=42;y"))
        Assert.Equal("42", StrCerca("id=", "x iid=42"))
    End Sub

End Class
