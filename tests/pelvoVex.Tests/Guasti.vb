''' <summary>
''' The rules and error paths the jobs rest on.
''' </summary>
Public Class Guasti
    Inherits Ambiente

    <Fact>
    Public Sub IlFiltroDateComprendeEntrambiIGiorni()
        ' Terminal 1's records 2 and 3 pass the 01/12 to 05/12 filter, so 05/12 23:59:59 is inside
        ' while 30/11 23:59:59 and 06/12 00:00:00 are out.
        Timbrature()
        presenze_LeggiTutte(-1, 1, "01/12/2026", "05/12/2026")
        Assert.Equal({"2 01/12/2026 9:5:3 1 1 0 1 Rossi Mario", "3 05/12/2026 23:59:59 1 1 1 1 Rossi Mario"}, Lette(timbrate))
    End Sub

    <Fact>
    Public Sub UnTerminaleCheNonRispondeVieneSaltato()
        Timbrature()
        File.Delete("terminale_1.txt")
        presenze_LeggiTutte(-1, 0, "", "")
        Assert.Equal({"1 06/12/2026 0:0:0 2 15 0 2 Bianchi Anna"}, Lette(timbrate))
        Assert.False(New R701().Utenti_Invia(Dispositivi(0), New List(Of garvarenUtenti) From {Utente(1, "A", "1", "1")}))
        Assert.False(File.Exists("terminale_1.txt"))
    End Sub

    <Fact>
    Public Sub UnCodiceRipetuto()
        Terminale(1)
        utenti.AddRange({Utente(1, "Primo", "1", "11"), Utente(1, "Secondo", "2", "22")})
        Utenti_Scrivi(0)
        Utenti_Leggi(0)
        Assert.Equal({"1 Secondo 0 1 2 22"}, Letti(utenti))

        ' User 1 on terminal 2 merges into the same row: the name stays from terminal 1, and the
        ' card becomes terminal 2's value 9.
        Terminale(2, "UTENTE;1;Altro;0;1", "ISCRIZIONE;1;11;0;9;")
        Utenti_Leggi(-1)
        Assert.Equal("1 Secondo 0 1 9 22", Letti(utenti).Single())
    End Sub
End Class
