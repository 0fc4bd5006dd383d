Imports System.Windows.Forms

''' <summary>
''' One test for each job the library does for its callers.
''' </summary>
Public Class Lavori
    Inherits Ambiente

    <Fact>
    Public Sub ConfigurazioneIniziale_CaricaITerminaliDalleImpostazioni()
        ' Entries come in App.config order. The connection type is 0 for USB, 1 for serial and 2
        ' for network, and the bad entry ends up as number -1 with only its location.
        Assert.Equal({"1 0  0  True", "2 2 127.0.0.1 5005 Ingresso True", "3 1  0  True", "-1 0  0 Ufficio False"},
                     Dispositivi.Select(Function(d) $"{d.NumeroDispositivo} {CInt(d.TipoConnessione)} {d.IndirizzoIP} {d.Porta} {d.Ubicazione} {d.taRead_OnlyNewRecords}"))
        Assert.Equal("Ingresso;;Ufficio;", Ubicazioni)
        ' The new config is read in a separate domain, because this domain has already loaded its
        ' own. "7:2" gives terminal 7 on lan.
        scrivi_Config("127.0.0.1;", "4370;", "7:2", "0", "Sala;")
        Assert.Equal("7 lan 127.0.0.1 4370 Sala False", Dominio.Terminali(Path.GetFullPath("garvarenAttendant.exe.config")))
    End Sub

    <Fact>
    Public Sub cmbDispositivi_Carica_RiempieIlSelettore()
        ' A ComboBox gets plain location names with empty ones skipped, and the first item is
        ' selected.
        Dim Combo As New ComboBox
        cmbDispositivi_Carica(Combo, Ubicazioni)
        Assert.Equal({"TUTTI DISPOSITIVI", "Ingresso", "Ufficio"}, Combo.Items.Cast(Of String))
        Assert.Equal(0, Combo.SelectedIndex)

        ' Any other selector is reached late-bound. Each location is prefixed with its 1-based
        ' field in Ubicazioni, so Ufficio, the third field, becomes 003.
        Dim Altro As New Selettore
        cmbDispositivi_Carica(Altro, Ubicazioni)
        Assert.Equal({"000 - TUTTI DISPOSITIVI", "001 - Ingresso", "003 - Ufficio"}, Altro.edit.Items)
        Assert.Equal("000 - TUTTI DISPOSITIVI", Altro.editvalue)
    End Sub

    <Fact>
    Public Sub presenze_LeggeDaTuttiITerminaliELeNuoveUnaVolta()
        Timbrature()
        ' Terminal 1 is read before terminal 2. EnrollNumber counts 1 to 3 on terminal 1 and
        ' restarts at 1 on terminal 2, while the user id shows in CardID.
        presenze_LeggiNuove(-1, 0, "", "")
        Assert.Equal({"1 30/11/2026 23:59:59 1 1 0 1 Rossi Mario", "2 01/12/2026 9:5:3 1 1 0 1 Rossi Mario",
                      "3 05/12/2026 23:59:59 1 1 1 1 Rossi Mario", "1 06/12/2026 0:0:0 2 15 0 2 Bianchi Anna"}, Lette(timbrate))
        presenze_LeggiNuove(-1, 0, "", "")
        Assert.Empty(timbrate)
        ' The first argument indexes Dispositivi, so 1 is terminal 2, and LeggiTutte also returns
        ' records already read.
        presenze_LeggiTutte(1, 0, "", "")
        Assert.Equal({"1 06/12/2026 0:0:0 2 15 0 2 Bianchi Anna"}, Lette(timbrate))
    End Sub

    <Fact>
    Public Sub presenze_Bat_FiltraConSediciCifre()
        Timbrature()
        ' The 16 digits are two ddMMyyyy dates, here 06/12/2026 to 06/12/2026.
        presenze_LeggiNuoveBat(-1, "0612202606122026")
        Assert.Equal({"1 06/12/2026 0:0:0 2 15 0 2 Bianchi Anna"}, Lette(timbrate))
        ' These records fall outside the previous range and are found by LeggiTutteBat whether or
        ' not they are still new.
        presenze_LeggiTutteBat(-1, "0112202605122026")
        Assert.Equal({"2 01/12/2026 9:5:3 1 1 0 1 Rossi Mario", "3 05/12/2026 23:59:59 1 1 1 1 Rossi Mario"}, Lette(timbrate))
    End Sub

    <Fact>
    Public Sub presenze_Esporta()
        Timbrature()
        ' Index 0 with a single-day filter leaves only the 01/12 09:05:03 record to export.
        presenze_LeggiTutte(0, 1, "01/12/2026", "01/12/2026")
        Assert.True(_presenze_exportTXT("uno.txt"))
        Assert.Equal({"0001,0,0000000001,Rossi Mario,01/12/2026,09:05:03,000001"}, File.ReadAllLines("uno.txt"))
        Assert.True(_presenze_exportTXT2("due.txt"))
        Assert.Equal({"0001 0 0000000001 01/12/2026 09:05 000001"}, File.ReadAllLines("due.txt"))
        ' Each call appends its lines. A missing folder returns False, and an empty list leaves
        ' the file as it was.
        _presenze_exportTXTBat("bat.txt")
        _presenze_exportTXTBat("bat.txt")
        Assert.False(_presenze_exportTXTBat(Path.Combine("manca", "bat.txt")))
        timbrate.Clear()
        _presenze_exportTXTBat("bat.txt")
        Assert.Equal({"0001 0 0000000001 01/12/2026 09:05 000001", "0001 0 0000000001 01/12/2026 09:05 000001"}, File.ReadAllLines("bat.txt"))
    End Sub

    <Fact>
    Public Sub Utenti_Leggi_UnisceGliUtentiDeiTerminali()
        ' Backup 11 carries the card and 10 the password. Fingerprint rows (backup 0) add neither,
        ' and UTENTE's last field is what Disabled shows.
        Terminale(1, "UTENTE;1;Rossi Mario;1;1", "ISCRIZIONE;1;11;1;123;", "ISCRIZIONE;1;10;1;1234;",
                  "UTENTE;2;Bianchi Anna;0;0", "ISCRIZIONE;2;11;0;456;", "ISCRIZIONE;1;0;1;0;0A", "ISCRIZIONE;2;0;0;0;0B")
        Terminale(2, "UTENTE;3;Verdi Luca;0;1", "ISCRIZIONE;3;10;0;77;")
        Utenti_Leggi(-1)
        Assert.Equal({"1 Rossi Mario 1 1 123 1234", "2 Bianchi Anna 0 0 456 ", "3 Verdi Luca 0 1  77"}, Letti(utenti))
        Assert.Equal({10, 11}, utenti.Take(2).Select(Function(u) CInt(u.Stringa(0))))
        ' With key 5 the stored password 77 reads back as 72. Argument 1 limits the read to
        ' terminal 2.
        mPassEncryptKey = 5
        Utenti_Leggi(1)
        Assert.Equal({"3 Verdi Luca 0 1  72"}, Letti(utenti))
    End Sub

    <Fact>
    Public Sub Utenti_Scrivi_LasciaSoloCarteEPasswordDellaLista()
        Terminale(1)
        ' Card 00123 comes back as 123, and the empty password leaves no entry with value 0.
        utenti.AddRange({Utente(1, "Rossi Mario", "00123", "1234"), Utente(2, "Bianchi Anna", "456", "")})
        Utenti_Scrivi(0)
        Utenti_Leggi(0)
        Assert.Equal({"1 Rossi Mario 0 1 123 1234", "2 Bianchi Anna 0 1 456 "}, Letti(utenti))
        Assert.DoesNotContain(File.ReadAllLines("terminale_1.txt"), Function(r) r.EndsWith(";0;"))

        utenti.Clear()
        utenti.Add(Utente(2, "Bianchi A.", "5", "6"))
        ' Writing a list without user 1 drops user 1's card and password entries but keeps its
        ' UTENTE row.
        Utenti_Scrivi(0)
        Utenti_Leggi(0)
        Assert.Equal({"2 Bianchi A. 0 1 5 6"}, Letti(utenti))
        Assert.DoesNotContain(File.ReadAllLines("terminale_1.txt"), Function(r) r.StartsWith("ISCRIZIONE;1;"))
        _Device_Connect(eConnessione.usb, 1, 0, 0, 5000, "", 0, 0, 0)
        ' _User_DeletePassCard removes the remaining entries, and no DISABILITATO row is left
        ' behind.
        _User_DeletePassCard(1)
        _Device_Disconnect(fnCommHandleIndex)
        Assert.Equal({"UTENTE;1;Rossi Mario;0;1", "UTENTE;2;Bianchi A.;0;1"}, File.ReadAllLines("terminale_1.txt"))
    End Sub

    <Fact>
    Public Sub Campanelle_SiRileggonoComeScritte()
        Terminale(1)
        ' Slot 2 and the count 3 survive a round trip through the hex CAMPANELLE row after the
        ' structure is reset.
        mBellInfo.Initialize()
        mBellInfo.mValid(2) = 1
        mBellInfo.mHour(2) = 12
        mBellInfo.mMinute(2) = 30
        mBellCount = 3
        Comando_bellW(0)
        mBellInfo = New BELLINFO
        mBellCount = 0
        Comando_bellR()
        Assert.Equal(3, mBellCount)
        Assert.Equal({1, 12, 30}, {mBellInfo.mValid(2), mBellInfo.mHour(2), mBellInfo.mMinute(2)}.Select(Function(b) CInt(b)))
    End Sub

    <Fact>
    Public Sub Comando_SetDataORa_ImpostaL_Orologio()
        Terminale(2)
        ' Only terminal 2 has a file, so -1 reaches just that one. The file holding no
        ' DISABILITATO row shows the terminal was enabled again.
        Comando_SetDataORa(New Date(2026, 12, 14, 9, 30, 5), -1)
        Assert.Equal({"OROLOGIO;2026-12-14 09:30:05"}, File.ReadAllLines("terminale_2.txt"))
    End Sub

    <Fact>
    Public Sub R701_LavoraSulTerminaleDato()
        ' R701 takes the terminal as an argument, and Dispositivi(1) is terminal 2. The record's
        ' name comes from the user just sent.
        Terminale(2, "TIMBRATA;7;1;0;2026-12-01 08:00:00;0")
        Dim Lettore As New R701
        Assert.True(Lettore.Utenti_Invia(Dispositivi(1), New List(Of garvarenUtenti) From {Utente(7, "Neri Ugo", "70", "71")}))
        Assert.Equal({"7 Neri Ugo 0 1 70 71"}, Letti(Lettore.Utenti_Ricevi(Dispositivi(1))))
        Assert.Equal({"1 01/12/2026 8:0:0 7 1 0 2 Neri Ugo"}, Lette(Lettore.Presenze_Ricevi(Dispositivi(1), True)))
        ' The first call marked the record read, so a second new-only call returns nothing.
        Assert.Empty(Lettore.Presenze_Ricevi(Dispositivi(1), True))
        Lettore.Imposta_DataORa(Dispositivi(1), New Date(2026, 12, 14, 18, 0, 0))
        Assert.Contains("OROLOGIO;2026-12-14 18:00:00", File.ReadAllLines("terminale_2.txt"))
    End Sub

    <Fact>
    Public Sub scrivi_Config_ScriveLeImpostazioniCheMySettingsLegge()
        ' Terminals are separated by ";" in each argument. The connection suffix 0 gives usb and 2
        ' gives lan.
        scrivi_Config("127.0.0.1;127.0.0.1", "4370;4371", "7:2;8:0", "0", "Sala;Cortile")
        Assert.Equal("7 lan 127.0.0.1 4370 Sala False|8 usb 127.0.0.1 4371 Cortile False",
                     Dominio.Terminali(Path.GetFullPath("garvarenAttendant.exe.config")))

        File.Copy("garvarenAttendant.exe.config", "garvaren.exe.configurazione")
        ' Console input is fed one empty line and output is captured, to check what cambia_XML
        ' prints for the copied config.
        Dim Uscita As New StringWriter, Prima As TextWriter = Console.Out
        Console.SetOut(Uscita)
        Console.SetIn(New StringReader(vbLf))
        cambia_XML()
        Console.SetOut(Prima)
        Assert.Contains("<setting name='Device_Connection' serializeAs='String'>" & Environment.NewLine & "<value>" & Environment.NewLine & "7:2;8:0", Uscita.ToString())
    End Sub

    <Fact>
    Public Sub Registry_RileggeIlValoreScritto()
        Registry_Scrivi("Prova", "42")
        Assert.Equal("42", Registry_Leggi("Prova"))
    End Sub

    <Fact>
    Public Sub CercaSeriale_SoloPerISerialiDellaLista()
        Assert.True(CercaSeriale(Seriali(0)))
        ' A value one above the largest listed serial cannot be in the list.
        Assert.False(CercaSeriale(Seriali.Max() + 1))
    End Sub

    <Fact>
    Public Sub Aiuti()
        Assert.Equal("127.0.0.1", FormattaIp("127.000.000.001"))
        ' _utenti_Add returns False when it adds the user and True when the code is already
        ' present, keeping the first entry.
        Assert.False(_utenti_Add(Utente(4, "A", "", "")))
        Assert.True(_utenti_Add(Utente(4, "B", "", "")))
        Assert.Equal({"4 A 0 0  "}, Letti(utenti))
        Assert.Equal(0, Utenti_TrovaCodice(4))
        Assert.Equal(-1, Utenti_TrovaCodice(5))
        Dim Campanelle As New BELLINFO
        Campanelle.Initialize()
        Campanelle.mMinute(0) = 45
        ' Converted into a 72-byte buffer, mMinute(0) lands at byte 48.
        Dim Bytes(71) As Byte
        ConvertStructureToByteArray(Campanelle, Bytes)
        Assert.Equal(45, Bytes(48))
        Test()
    End Sub
End Class
