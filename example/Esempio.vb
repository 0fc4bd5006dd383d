' The host program's part: loads the terminals from its config, writes two users to them, reads the
' users and the attendance records back and exports the records to presenze.txt.
Module Esempio
    Sub Main()
        ConfigurazioneIniziale()
        For Each d As garvarenDevice In Dispositivi
            Console.WriteLine("Terminale {0} ({1}) {2}:{3} {4}", d.NumeroDispositivo, d.TipoConnessione, d.IndirizzoIP, d.Porta, d.Ubicazione)
        Next

        utenti.Clear()
        utenti.Add(New garvarenUtenti With {.EnrollNumber = 1, .UserName = "Rossi Mario", .CardID = "00123", .Password = "1234"})
        utenti.Add(New garvarenUtenti With {.EnrollNumber = 2, .UserName = "Bianchi Anna", .CardID = "456", .Password = "9876"})
        Utenti_Scrivi(-1)

        Utenti_Leggi(-1)
        For Each u As garvarenUtenti In utenti
            Console.WriteLine("Utente {0} {1} carta {2} password {3}", u.EnrollNumber, u.UserName, u.CardID, u.Password)
        Next

        presenze_LeggiTutte(-1, 0, "", "")
        For Each t As garvarenTimbrate In timbrate
            Console.WriteLine("Timbrata {0} {1:dd/MM/yyyy} {2} utente {3} {4} verifica {5} entrata/uscita {6} terminale {7}", t.EnrollNumber, t.Data, t.ora, t.CardID, t.Nome, t.Verifica, t.InOut, t.Dispositivo)
        Next
        _presenze_exportTXT("presenze.txt")
        Console.WriteLine("Esportate {0} timbrate in presenze.txt", timbrate.Count)
    End Sub
End Module
