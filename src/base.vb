' Manages a list of terminals reached through the FK_ library functions. It loads their connection
' data from the application settings, connects to one or all of them, reads the record log into
' timbrate and the users into utenti, writes users, clock time and bell schedules back, and
' exports the collected lists to text files. ConfigurazioneIniziale must fill Dispositivi before
' any command routine runs, because those routines index it by position, and the ones that take a
' selezione treat -1 as every terminal. Each command runs FormattaIp, then _Device_Connect, which
' stores the handle in fnCommHandleIndex and sets DeviceAttivo, then one worker routine, then
' _Device_Disconnect. The worker routines use that shared module state instead of taking the
' handle as an argument, and apart from the USB file path of _ReadRecords they switch the terminal
' off with FK_EnableDevice(…, 0) before their work and on again after it.
Imports System.Text
Imports System.Runtime.InteropServices
Imports System.IO
Imports Microsoft.Win32
Imports System.Xml
Imports System.Windows.Forms


Public Module base
    ''' <summary>
    ''' Semicolon-terminated list of device locations, rebuilt by ConfigurazioneIniziale on each
    ''' call.
    ''' </summary>
    Public Ubicazioni As String
    ''' <summary>
    ''' Number of bell slots per day. It sizes each BELLINFO array both for marshalling (SizeConst)
    ''' and in Initialize, so the marshalled structure is 3 × 24 = 72 bytes.
    ''' </summary>
    Public Const MAX_BELLCOUNT_DAY As Short = 24
    Private lic As Integer = 1263

    ''' <summary>
    ''' Returns the text after the first "=" of a key=value line, or an empty string when there is
    ''' no "=". For "key=12:30" the result is "12:30".
    ''' </summary>
    Private Function Trova_Filtro_DataOra(ByVal xStringa As String) As String
        '12:30
        Dim ricerca As Integer
        Dim Testo As String
        If xStringa.Contains("=") Then
            ricerca = xStringa.IndexOf("=")
            Testo = xStringa.Substring(ricerca + 1)
        Else
            Testo = ""
        End If
        Return Testo
    End Function
    ''' <summary>
    ''' Uses the same split as Trova_Filtro_DataOra; the value after "=" comes back as text, with no
    ''' check that it really is a time.
    ''' </summary>
    Private Function Trova_DataOra(ByVal xStringa As String) As String
        '12:30:00
        Dim ricerca As Integer
        Dim Testo As String
        If xStringa.Contains("=") Then
            ricerca = xStringa.IndexOf("=")
            Testo = xStringa.Substring(ricerca + 1)
        Else
            Testo = ""
        End If
        Return Testo
    End Function
    ''' <summary>
    ''' Maps the number after "=" to a position in the Device_Connection list, which is the index
    ''' ConfigurazioneIniziale gives that terminal in Dispositivi. With "key=4" and
    ''' Device_Connection "3:2;4:0" the second entry matches and "1" is returned. Text without "="
    ''' gives -1. An entry whose number part cannot be converted sets -1, but the loop goes on, so a
    ''' later matching entry still wins. When several entries share the number, the last one is
    ''' returned.
    ''' </summary>
    Private Function numLettore(ByVal xStringa As String) As String
        Dim Testo As Integer
        Dim nLettore As Integer
        Dim lettori() As String
        Dim dati() As String
        Dim ricerca As Integer
        If xStringa.Contains("=") Then
            ricerca = xStringa.IndexOf("=")
            Testo = xStringa.Substring(ricerca + 1)

            lettori = Split(My.Settings.Device_Connection, ";")
            If lettori.Length > 0 Then
                For ind As Integer = 0 To lettori.Length - 1
                    Try
                        dati = Split(lettori(ind), ":")
                        If Len(dati(0)) > 0 Then
                            ' Testo is an Integer, so the text after "=" was already turned into a
                            ' number on assignment and leading zeros do not matter: "key=04"
                            ' matches the entry "4:0".
                            If Testo = Convert.ToInt16(dati(0)) Then
                                nLettore = ind
                            End If
                        End If
                    Catch ex As Exception
                        nLettore = -1
                    End Try
                Next
            End If
        Else
            nLettore = -1
        End If
        Return nLettore
    End Function
    ''' <summary>
    ''' Also splits at the first "=" only, so a value that itself contains "=" comes back whole:
    ''' "key=a=b" gives "a=b".
    ''' </summary>
    Private Function Trova_NomeFile(ByVal xStringa As String) As String
        Dim ricerca As Integer
        Dim Testo As String
        If xStringa.Contains("=") Then
            ricerca = xStringa.IndexOf("=")
            Testo = xStringa.Substring(ricerca + 1)
        Else
            Testo = ""
        End If
        Return Testo
    End Function
    ''' <summary>
    ''' Loads the terminals from settings. Device_Connection, Device_IP, Device_Port and
    ''' Device_Location are semicolon lists read by position, so entry i of each describes
    ''' Dispositivi(i). Each Device_Connection entry is "number:type", for example "3:2;4:0". A
    ''' missing entry gives an empty IP or location and port 0; an entry past the last device is
    ''' left out.
    ''' </summary>
    Public Sub ConfigurazioneIniziale()
        Dim Lettori() As String
        Dim DatiLettore() As String
        Dim nLettori As Integer = 0
        ' Reset first so that a repeated call rebuilds the location list rather than appending to
        ' the previous one.
        Ubicazioni = ""
        Lettori = Split(My.Settings.Device_Connection, ";")
        nLettori = Lettori.Length
        If nLettori > 0 Then
            ' The device count comes from the Device_Connection list alone. The IP, port and
            ' location lists are later read into these slots by position, so their lengths never
            ' change how many devices exist.
            ReDim Dispositivi(nLettori - 1)
            For ind As Integer = 0 To Lettori.Length - 1
                Try
                    ' An entry without ":" or with non-numeric parts throws here and falls into
                    ' the Catch. The Catch keeps the slot with device number -1 and type 0 instead
                    ' of dropping it, so positions in the other lists stay aligned.
                    DatiLettore = Split(Lettori(ind), ":")
                    Dispositivi(ind).NumeroDispositivo = Convert.ToInt16(DatiLettore(0))
                    Dispositivi(ind).TipoConnessione = Convert.ToInt16(DatiLettore(1))
                    ' The single taRead_OnlyNewRecords setting is copied to every device. A slot
                    ' whose entry failed to parse keeps the default False, because the exception
                    ' is raised before this line.
                    If My.Settings.taRead_OnlyNewRecords = 0 Then
                        Dispositivi(ind).taRead_OnlyNewRecords = False
                    Else
                        Dispositivi(ind).taRead_OnlyNewRecords = True
                    End If
                Catch ex As Exception
                    Dispositivi(ind).NumeroDispositivo = -1
                    Dispositivi(ind).TipoConnessione = 0
                End Try
            Next
        End If

        If nLettori > 0 Then
            Lettori = Split(My.Settings.Device_IP, ";")
            For ind As Integer = 0 To nLettori - 1
                Try
                    Dispositivi(ind).IndirizzoIP = Lettori(ind)
                Catch ex As Exception
                    Dispositivi(ind).IndirizzoIP = ""
                End Try
            Next
        End If
        If nLettori > 0 Then
            Lettori = Split(My.Settings.Device_Port, ";")
            For ind As Integer = 0 To nLettori - 1
                Try
                    Dispositivi(ind).Porta = Lettori(ind)
                Catch ex As Exception
                    Dispositivi(ind).Porta = "0"
                End Try
            Next
        End If
        If nLettori > 0 Then
            Lettori = Split(My.Settings.Device_Location, ";")
            For ind As Integer = 0 To nLettori - 1
                Try
                    Dispositivi(ind).Ubicazione = Lettori(ind)
                    ' Empty locations before the first non-empty one are skipped, and later empty
                    ' ones are kept as empty entries. Locations "", "A", "", "B" give Ubicazioni
                    ' "A;;B;".
                    If Ubicazioni = "" Then
                        If Lettori(ind) <> "" Then
                            Ubicazioni = Lettori(ind) + ";"
                        End If
                    Else
                        Ubicazioni += Lettori(ind) + ";"
                    End If
                Catch ex As Exception
                    Dispositivi(ind).Ubicazione = ""
                End Try
            Next
        End If

    End Sub
    ''' <summary>
    ''' Reads the whole record log of one terminal, where selezione is its index in Dispositivi, or
    ''' of every terminal for -1, into timbrate. An index past the end of Dispositivi throws. filtro
    ''' = 1 turns on the day filter of _ReadRecords, with da and a as the first and last day in a
    ''' form CDate accepts; any other value keeps every record. A terminal that fails to connect is
    ''' skipped silently.
    ''' </summary>
    Public Sub presenze_LeggiTutte(ByVal selezione As Object, ByVal filtro As Object, ByVal da As Object, ByVal a As Object)
        Dim tmpLettore As garvarenDevice
        Dim tmpIndirizzoIP As String
        ' timbrate is cleared once per call, so the records of every terminal visited in this call
        ' accumulate there and nothing from an earlier call survives.
        Call _ClearRecords()
        If selezione = -1 Then
            For i As Integer = 0 To Dispositivi.Count - 1
                tmpLettore = Dispositivi(i)
                tmpIndirizzoIP = ""
                tmpIndirizzoIP = FormattaIp(tmpLettore.IndirizzoIP)
                ' COM port 0, baud rate 0, a 5000 timeout and protocol 0 are fixed here. Only the
                ' connection type, device number, IP and network port come from the device entry,
                ' and 0 is the success value of _Device_Connect.
                If _Device_Connect(tmpLettore.TipoConnessione, tmpLettore.NumeroDispositivo, 0, 0, 5000, tmpIndirizzoIP, tmpLettore.Porta, 0, 0) = 0 Then
                    Call _ReadRecords(False, False, tmpLettore.NumeroDispositivo, filtro, da, a)
                End If
                ' Called even when the connection failed: a failed connect leaves DeviceAttivo
                ' False, and _Device_Disconnect does nothing in that state.
                Call _Device_Disconnect(fnCommHandleIndex)
            Next

        Else
            tmpLettore = Dispositivi(selezione)
            tmpIndirizzoIP = ""
            tmpIndirizzoIP = FormattaIp(tmpLettore.IndirizzoIP)
            If _Device_Connect(tmpLettore.TipoConnessione, tmpLettore.NumeroDispositivo, 0, 0, 5000, tmpIndirizzoIP, tmpLettore.Porta, 0, 0) = 0 Then
                Call _ReadRecords(False, False, tmpLettore.NumeroDispositivo, filtro, da, a)
            End If
            Call _Device_Disconnect(fnCommHandleIndex)
        End If
    End Sub
    ''' <summary>
    ''' Same flow as presenze_LeggiTutte, except that _ReadRecords is asked only for the records the
    ''' terminal reports as new (flagOnlyNewRecords True).
    ''' </summary>
    Public Sub presenze_LeggiNuove(ByVal selezione As Object, ByVal filtro As Object, ByVal da As Object, ByVal a As Object)
        Dim tmpLettore As garvarenDevice
        Dim tmpIndirizzoIP As String
        Call _ClearRecords()
        If selezione = -1 Then
            For i As Integer = 0 To Dispositivi.Count - 1
                tmpLettore = Dispositivi(i)
                tmpIndirizzoIP = ""
                tmpIndirizzoIP = FormattaIp(tmpLettore.IndirizzoIP)
                If _Device_Connect(tmpLettore.TipoConnessione, tmpLettore.NumeroDispositivo, 0, 0, 5000, tmpIndirizzoIP, tmpLettore.Porta, 0, 0) = 0 Then
                    Call _ReadRecords(True, False, tmpLettore.NumeroDispositivo, filtro, da, a)
                End If
                Call _Device_Disconnect(fnCommHandleIndex)
            Next

        Else
            tmpLettore = Dispositivi(selezione)
            tmpIndirizzoIP = ""
            tmpIndirizzoIP = FormattaIp(tmpLettore.IndirizzoIP)
            If _Device_Connect(tmpLettore.TipoConnessione, tmpLettore.NumeroDispositivo, 0, 0, 5000, tmpIndirizzoIP, tmpLettore.Porta, 0, 0) = 0 Then
                Call _ReadRecords(True, False, tmpLettore.NumeroDispositivo, filtro, da, a)
            End If
            Call _Device_Disconnect(fnCommHandleIndex)
        End If
    End Sub
    ''' <summary>
    ''' Variant of presenze_LeggiTutte that takes the day range as one packed text. Characters 1–2,
    ''' 3–4 and 5–8 are the day, month and year of the first day, and characters 9–16 hold the last
    ''' day in the same layout. Both are rebuilt as dd/MM/yyyy strings, and an empty tFiltro turns
    ''' the filter off.
    ''' </summary>
    Public Sub presenze_LeggiTutteBat(ByVal selezione As Object, ByVal tFiltro As Object)
        Dim tmpLettore As garvarenDevice
        Dim tmpIndirizzoIP As String
        Dim n_Filtro As Integer
        Dim tda, taa As String
        If Len(tFiltro) > 0 Then
            n_Filtro = 1
            ' Mid returns fewer characters or none for a short tFiltro instead of throwing, so the
            ' length of the packed text is not checked here.
            tda = Mid(CStr(tFiltro), 1, 2) + "/" + Mid(CStr(tFiltro), 3, 2) + "/" + Mid(CStr(tFiltro), 5, 4)
            taa = Mid(CStr(tFiltro), 9, 2) + "/" + Mid(CStr(tFiltro), 11, 2) + "/" + Mid(CStr(tFiltro), 13, 4)
        Else
            n_Filtro = 0
            tda = ""
            taa = ""
        End If

        Call _ClearRecords()
        If selezione = -1 Then
            For i As Integer = 0 To Dispositivi.Count - 1
                tmpLettore = Dispositivi(i)
                tmpIndirizzoIP = ""
                tmpIndirizzoIP = FormattaIp(tmpLettore.IndirizzoIP)
                If _Device_Connect(tmpLettore.TipoConnessione, tmpLettore.NumeroDispositivo, 0, 0, 5000, tmpIndirizzoIP, tmpLettore.Porta, 0, 0) = 0 Then
                    Call _ReadRecords(False, False, tmpLettore.NumeroDispositivo, n_Filtro, tda, taa)
                End If
                Call _Device_Disconnect(fnCommHandleIndex)
            Next
        Else
            tmpLettore = Dispositivi(selezione)
            tmpIndirizzoIP = ""
            tmpIndirizzoIP = FormattaIp(tmpLettore.IndirizzoIP)
            If _Device_Connect(tmpLettore.TipoConnessione, tmpLettore.NumeroDispositivo, 0, 0, 5000, tmpIndirizzoIP, tmpLettore.Porta, 0, 0) = 0 Then
                Call _ReadRecords(False, False, tmpLettore.NumeroDispositivo, n_Filtro, tda, taa)
            End If
            Call _Device_Disconnect(fnCommHandleIndex)
        End If
    End Sub
    ''' <summary>
    ''' Packed-filter variant that reads only new records. The filter text is unpacked exactly as in
    ''' presenze_LeggiTutteBat.
    ''' </summary>
    Public Sub presenze_LeggiNuoveBat(ByVal selezione As Object, ByVal tFiltro As Object)
        Dim tmpLettore As garvarenDevice
        Dim tmpIndirizzoIP As String
        Dim n_Filtro As Integer
        Dim tda, taa As String
        If Len(tFiltro) > 0 Then
            n_Filtro = 1
            tda = Mid(CStr(tFiltro), 1, 2) + "/" + Mid(CStr(tFiltro), 3, 2) + "/" + Mid(CStr(tFiltro), 5, 4)
            taa = Mid(CStr(tFiltro), 9, 2) + "/" + Mid(CStr(tFiltro), 11, 2) + "/" + Mid(CStr(tFiltro), 13, 4)
        Else
            n_Filtro = 0
            tda = ""
            taa = ""
        End If
        Call _ClearRecords()
        If selezione = -1 Then
            For i As Integer = 0 To Dispositivi.Count - 1
                tmpLettore = Dispositivi(i)
                tmpIndirizzoIP = ""
                tmpIndirizzoIP = FormattaIp(tmpLettore.IndirizzoIP)
                If _Device_Connect(tmpLettore.TipoConnessione, tmpLettore.NumeroDispositivo, 0, 0, 5000, tmpIndirizzoIP, tmpLettore.Porta, 0, 0) = 0 Then
                    Call _ReadRecords(True, False, tmpLettore.NumeroDispositivo, n_Filtro, tda, taa)
                End If
                Call _Device_Disconnect(fnCommHandleIndex)
            Next
        Else
            tmpLettore = Dispositivi(selezione)
            tmpIndirizzoIP = ""
            tmpIndirizzoIP = FormattaIp(tmpLettore.IndirizzoIP)
            If _Device_Connect(tmpLettore.TipoConnessione, tmpLettore.NumeroDispositivo, 0, 0, 5000, tmpIndirizzoIP, tmpLettore.Porta, 0, 0) = 0 Then
                Call _ReadRecords(True, False, tmpLettore.NumeroDispositivo, n_Filtro, tda, taa)
            End If
            Call _Device_Disconnect(fnCommHandleIndex)
        End If
    End Sub
    ''' <summary>
    ''' Rebuilds utenti from one terminal or from all of them. _User_ReadRecords adds users through
    ''' _utenti_Add, so a user number read from an earlier terminal is not added again. With -1,
    ''' that user's name and status come from the first terminal that has the number, while the
    ''' second pass on later terminals can still overwrite its privilege, card, password and
    ''' fingerprint fields.
    ''' </summary>
    Public Sub Utenti_Leggi(ByVal selezione As Object)
        Dim tmpLettore As garvarenDevice
        Dim tmpIP As String
        Dim ind As Integer
        ' The list is emptied once per call, so with -1 it ends up holding the users of all
        ' terminals read in this call.
        Call _User_ClearList()
        If selezione = -1 Then
            For ind = 0 To Dispositivi.Count - 1
                tmpIP = ""
                tmpLettore = Dispositivi(ind)
                tmpIP = FormattaIp(tmpLettore.IndirizzoIP)
                If _Device_Connect(tmpLettore.TipoConnessione, tmpLettore.NumeroDispositivo, 0, 0, 5000, tmpIP, tmpLettore.Porta, 0, 0) = 0 Then
                    ' True is passed only for the first terminal in Dispositivi order.
                    If ind = 0 Then
                        Call _User_ReadRecords(tmpLettore.NumeroDispositivo, True)
                    Else
                        Call _User_ReadRecords(tmpLettore.NumeroDispositivo, False)
                    End If
                End If
                Call _Device_Disconnect(fnCommHandleIndex)
            Next
        Else
            tmpLettore = Dispositivi(selezione)
            tmpIP = ""
            tmpIP = FormattaIp(tmpLettore.IndirizzoIP)
            If _Device_Connect(tmpLettore.TipoConnessione, tmpLettore.NumeroDispositivo, 0, 0, 5000, tmpIP, tmpLettore.Porta, 0, 0) = 0 Then
                ' ind is never assigned in this branch, so it is still 0 and True is passed.
                If ind = 0 Then
                    Call _User_ReadRecords(tmpLettore.NumeroDispositivo, True)
                Else
                    Call _User_ReadRecords(tmpLettore.NumeroDispositivo, False)
                End If
            End If
            Call _Device_Disconnect(fnCommHandleIndex)
        End If

    End Sub
    ''' <summary>
    ''' Writes the current utenti list to one terminal or to all. The list is neither cleared nor
    ''' reloaded here, so it must already hold the users to write, for example after Utenti_Leggi or
    ''' _utenti_importTXT.
    ''' </summary>
    Public Sub Utenti_Scrivi(ByVal selezione As Object)
        Dim tmpLettore As garvarenDevice
        Dim tmpIP As String
        If selezione = -1 Then
            For ind As Integer = 0 To Dispositivi.Count - 1
                tmpIP = ""
                tmpLettore = Dispositivi(ind)
                tmpIP = FormattaIp(tmpLettore.IndirizzoIP)
                If _Device_Connect(tmpLettore.TipoConnessione, tmpLettore.NumeroDispositivo, 0, 0, 5000, tmpIP, tmpLettore.Porta, 0, 0) = 0 Then
                    Call _User_WriteRecords(tmpLettore.NumeroDispositivo)
                End If
                ' If _User_WriteRecords got past its disable step, it has already closed the
                ' connection and cleared DeviceAttivo, so this call does nothing; otherwise this
                ' call closes the connection.
                Call _Device_Disconnect(fnCommHandleIndex)
            Next
        Else
            tmpLettore = Dispositivi(selezione)
            tmpIP = ""
            tmpIP = FormattaIp(tmpLettore.IndirizzoIP)
            If _Device_Connect(tmpLettore.TipoConnessione, tmpLettore.NumeroDispositivo, 0, 0, 5000, tmpIP, tmpLettore.Porta, 0, 0) = 0 Then
                Call _User_WriteRecords(tmpLettore.NumeroDispositivo)
            End If
            Call _Device_Disconnect(fnCommHandleIndex)
        End If

    End Sub

    ''' <summary>
    ''' Reads the bell schedule from every terminal in turn; there is no single-terminal choice.
    ''' Each successful read replaces mBellInfo, so after the loop it holds the schedule of the last
    ''' terminal that answered.
    ''' </summary>
    Public Sub Comando_bellR()
        Dim tmpLettore As garvarenDevice
        Dim tmpIndirizzoIP As String
        For i As Integer = 0 To Dispositivi.Count - 1
            tmpLettore = Dispositivi(i)
            tmpIndirizzoIP = ""
            tmpIndirizzoIP = FormattaIp(tmpLettore.IndirizzoIP)
            If _Device_Connect(tmpLettore.TipoConnessione, tmpLettore.NumeroDispositivo, 0, 0, 5000, tmpIndirizzoIP, tmpLettore.Porta, 0, 0) = 0 Then
                Call _leggiCampanelle()
            End If
            Call _Device_Disconnect(fnCommHandleIndex)
        Next
    End Sub
    ''' <summary>
    ''' Sends the schedule held in mBellInfo and mBellCount to one terminal or to all, with the same
    ''' data going to each. Nothing here fills those fields, so Comando_bellR or the caller must set
    ''' them first.
    ''' </summary>
    Public Sub Comando_bellW(ByVal selezione2 As Object)
        Dim tmpLettore As garvarenDevice
        Dim tmpIndirizzoIP As String
        Dim selezione As Integer
        If selezione2 = -1 Then
            For selezione = 0 To Dispositivi.Count - 1
                tmpLettore = Dispositivi(selezione)
                tmpIndirizzoIP = ""
                tmpIndirizzoIP = FormattaIp(tmpLettore.IndirizzoIP)
                If _Device_Connect(tmpLettore.TipoConnessione, tmpLettore.NumeroDispositivo, 0, 0, 5000, tmpIndirizzoIP, tmpLettore.Porta, 0, 0) = 0 Then
                    _scriviCampanelle()
                End If
                Call _Device_Disconnect(fnCommHandleIndex)
            Next
        Else
            tmpLettore = Dispositivi(selezione2)
            tmpIndirizzoIP = ""
            tmpIndirizzoIP = FormattaIp(tmpLettore.IndirizzoIP)
            If _Device_Connect(tmpLettore.TipoConnessione, tmpLettore.NumeroDispositivo, 0, 0, 5000, tmpIndirizzoIP, tmpLettore.Porta, 0, 0) = 0 Then
                _scriviCampanelle()
            End If
            Call _Device_Disconnect(fnCommHandleIndex)
        End If
    End Sub

    ''' <summary>
    ''' Sets the terminal clock from a 14-digit yyyyMMddHHmmss text; colons are removed first, so
    ''' they may appear anywhere in it. An empty Testo uses the current local time instead. Any
    ''' failure is swallowed by the empty Catch and no terminal is contacted. That includes a text
    ''' that is not 14 characters long once the colons are gone, because Campi then keeps its zeros
    ''' and New Date rejects year, month and day 0.
    ''' </summary>
    Private Sub ImpostaDataOra(ByVal Testo As String, Optional ByVal selezione As Integer = -1)
        Dim Campi(6) As Int64
        Dim tmpData As String
        Dim tmpOra As String
        Dim tmpAnno As String
        Dim tmpMese As String
        Dim tmpGiorno As String

        tmpAnno = CStr(Now.Year)
        tmpMese = CStr(Now.Month)
        tmpGiorno = CStr(Now.Day)
        ' The short time pattern follows the current culture. AM/PM markers and colons are
        ' stripped to leave only digits, then "00" is appended for the seconds: with a 24-hour
        ' pattern "14:30" becomes "143000".
        tmpOra = FormatDateTime(Now, DateFormat.ShortTime)
        tmpOra = Replace(tmpOra, " PM", "")
        tmpOra = Replace(tmpOra, " AM", "")
        tmpOra = Replace(tmpOra, ":", "")
        If tmpMese < 10 Then tmpMese = "0" + tmpMese
        ' The day is padded with a space, not a zero, so day 5 becomes " 5". This keeps the day
        ' two characters wide, and CLng still reads " 5" as 5 below.
        If tmpGiorno < 10 Then tmpGiorno = " " + tmpGiorno
        tmpOra = tmpOra + "00"

        If Len(Testo) > 0 Then
            ' esiste una data
            tmpData = Replace(Testo, ":", "")
        Else
            tmpData = tmpAnno + tmpMese + tmpGiorno + tmpOra
        End If
        Try
            ' Fixed positions: characters 0–3 are the year, 4–5 the month, 6–7 the day, 8–9 the
            ' hour, 10–11 the minute and 12–13 the second.
            If tmpData.Length = 14 Then
                Campi(0) = CLng(tmpData.Substring(0, 4))
                Campi(1) = CLng(tmpData.Substring(4, 2))
                Campi(2) = CLng(tmpData.Substring(6, 2))
                Campi(3) = CLng(tmpData.Substring(8, 2))
                Campi(4) = CLng(tmpData.Substring(10, 2))
                Campi(5) = CLng(tmpData.Substring(12, 2))
            End If
            Call Comando_SetDataORa(New Date(Campi(0), Campi(1), Campi(2), Campi(3), Campi(4), Campi(5)), selezione)
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Pushes one DataOra value to one terminal or to all. With -1 every terminal receives the same
    ''' value, which is not advanced for the time spent connecting to the earlier terminals.
    ''' </summary>
    Public Sub Comando_SetDataORa(ByVal DataOra As Date, ByVal selezione As Short)
        Dim tmpLettore As garvarenDevice
        Dim tmpIndirizzoIP As String
        Dim currentIndex As Integer
        If selezione = -1 Then
            For currentIndex = 0 To Dispositivi.Count - 1
                tmpLettore = Dispositivi(currentIndex)
                tmpIndirizzoIP = ""
                tmpIndirizzoIP = FormattaIp(tmpLettore.IndirizzoIP)
                If _Device_Connect(tmpLettore.TipoConnessione, tmpLettore.NumeroDispositivo, 0, 0, 5000, tmpIndirizzoIP, tmpLettore.Porta, 0, 0) = 0 Then
                    Call _SetDateTime(fnCommHandleIndex, DataOra)
                End If
                Call _Device_Disconnect(fnCommHandleIndex)
            Next
        Else
            tmpLettore = Dispositivi(selezione)
            tmpIndirizzoIP = ""
            tmpIndirizzoIP = FormattaIp(tmpLettore.IndirizzoIP)
            If _Device_Connect(tmpLettore.TipoConnessione, tmpLettore.NumeroDispositivo, 0, 0, 5000, tmpIndirizzoIP, tmpLettore.Porta, 0, 0) = 0 Then
                Call _SetDateTime(fnCommHandleIndex, DataOra)
            End If
            Call _Device_Disconnect(fnCommHandleIndex)
        End If
    End Sub
    ''' <summary>
    ''' Fills a list control with a fixed first entry, followed by each non-empty entry of the
    ''' semicolon list Valori. Oggetto is late bound, so it may be a standard ComboBox or any other
    ''' control exposing edit.Items and editvalue. Any other object fails at run time on those
    ''' member calls.
    ''' </summary>
    Public Sub cmbDispositivi_Carica(ByVal Oggetto As Object, ByVal Valori As String)
        Dim TestoDaIntercettare() As String
        Dim ds As String

        TestoDaIntercettare = Split(Valori, ";")
        ds = Oggetto.GetType.ToString
        ' The check compares the exact type name, so a class derived from ComboBox takes the other
        ' branch and must provide the edit members.
        If ds = "System.Windows.Forms.ComboBox" Then
            Oggetto.Items.Clear()
            Oggetto.Items.Add("TUTTI DISPOSITIVI")
            For y As Integer = 0 To TestoDaIntercettare.Length - 1
                If TestoDaIntercettare(y).ToString <> "" Then
                    Oggetto.Items.Add(TestoDaIntercettare(y).ToString)
                End If
            Next
            ' Index 0 is the fixed entry, and item k (k ≥ 1) is the k-th non-empty entry of
            ' Valori. Empty entries therefore shift later items down compared with their position
            ' in Valori.
            Oggetto.selectedindex = 0
        Else
            Oggetto.edit.Items.Clear()
            Oggetto.edit.Items.Add("000 - TUTTI DISPOSITIVI")
            For y As Integer = 0 To TestoDaIntercettare.Length - 1
                If TestoDaIntercettare(y).ToString <> "" Then
                    ' Here each item keeps its position in Valori as a three-digit prefix, empty
                    ' entries included. Valori "A;;B;" gives "001 - A" and "003 - B" after the
                    ' "000" entry.
                    Oggetto.edit.Items.Add((y + 1).ToString("000") + " - " + TestoDaIntercettare(y).ToString)
                End If
            Next
            Oggetto.editvalue = "000 - TUTTI DISPOSITIVI"
        End If
    End Sub

    ''' <summary>
    ''' Closes the connection given by tnCommHandleIndex only while DeviceAttivo is True; an
    ''' exception from the close just ends the routine. DeviceAttivo is not cleared here. It stays
    ''' True until the next _Device_Connect or _User_WriteRecords sets it.
    ''' </summary>
    Public Sub _Device_Disconnect(ByVal tnCommHandleIndex As Integer)
        ' per prima cosa chiudo la connessione
        If DeviceAttivo = True Then
            Try
                FK_DisConnect(tnCommHandleIndex)
            Catch ex As Exception
                Exit Sub
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Connects to one terminal and stores the handle in fnCommHandleIndex. DeviceType 0 is USB, 1
    ''' is serial and 2 is network. Callers treat a return of 0 as success. That happens when the
    ''' handle is positive, because retVal then keeps its default. On failure the negative handle
    ''' is returned, or -1 for a zero handle or an exception.
    ''' </summary>
    Public Function _Device_Connect(ByVal DeviceType As Byte, ByVal vnMachineNumber As Integer, ByVal vnCommPort As Integer, ByVal vnCommBaudrate As Integer, ByVal vnTimeOut As Long, _
                 ByVal vpszIPAddress As String, ByVal vpszNetPort As Integer, ByVal vpszNetPassword As Integer, ByVal vnProtocolType As Long) As Long
        Dim vpszIPAddress2 As String
        ' This fixed value is handed to every FK connect call, whichever connection type is
        ' chosen.
        Dim vnPassword As Long = 1263
        Dim retVal As Long
        Try
            Select Case DeviceType
                Case eConnessione.usb
                    fnCommHandleIndex = FK_ConnectUSB(vnMachineNumber, vnPassword)
                ' Serial connection: an empty string and a length of 0 are passed. The port and
                ' baud rate come from the arguments, which every caller in this module sets to 0.
                Case 1  'comm
                    vpszIPAddress2 = ""
                    Dim stringLen As Long = 0
                    fnCommHandleIndex = FK_ConnectComm(vnMachineNumber, vnCommPort, vnCommBaudrate, vpszIPAddress2, stringLen, vnPassword, vnTimeOut)
                Case eConnessione.lan
                    fnCommHandleIndex = FK_ConnectNet(vnMachineNumber, vpszIPAddress, vpszNetPort, vnTimeOut, vnProtocolType, vpszNetPassword, vnPassword)
            End Select
            If fnCommHandleIndex > 0 Then
                ' qui controllo che la connessione avvenga ok
                DeviceAttivo = True
            Else
                ' non si collega encesso'
                retVal = Math.Min(fnCommHandleIndex, -1)
                DeviceAttivo = False
            End If
        Catch ex As Exception
            ' MsgBox shows a modal box, so the routine waits for the user before returning -1.
            MsgBox("Collegamento al dispositivo non riuscito.")
            retVal = -1
            DeviceAttivo = False
        End Try
        Return retVal
    End Function
    Public Sub _ClearRecords()
        timbrate.Clear()
    End Sub
    ''' <summary>
    ''' The terminal is disabled before its clock is set and enabled again after. A return of 0 from
    ''' the disable call skips the update. DeviceNumber is not used; the module handle is.
    ''' </summary>
    Public Sub _SetDateTime(ByVal DeviceNumber As Integer, ByVal DataOra As Date)
        Dim iRet As Long
        If DeviceAttivo = True Then
            ' Disable the device
            Application.DoEvents()
            iRet = FK_EnableDevice(fnCommHandleIndex, 0)
            If iRet <> 0 Then
                iRet = FK_SetDeviceTime(fnCommHandleIndex, DataOra)
                Call FK_EnableDevice(fnCommHandleIndex, 1)
                If iRet <> 1 Then
                    Exit Sub
                Else
                    Application.DoEvents()
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Reads the general log of the connected terminal and appends one garvarenTimbrate per record
    ''' to timbrate. It needs DeviceAttivo from a prior _Device_Connect and does nothing otherwise.
    ''' With abUSBFlag True the log comes from FK_USBLoadGeneralLogDataFromFile, and the terminal is
    ''' neither disabled nor re-enabled; every caller in this module passes False. tFiltroData = 1
    ''' keeps only the records whose day lies between tDadata and tAdata.
    ''' </summary>
    Public Sub _ReadRecords(ByVal flagOnlyNewRecords As Boolean, ByVal abUSBFlag As Boolean, ByVal DeviceNumber As Integer, _
                   ByVal tFiltroData As Integer, Optional ByVal tDadata As String = "", Optional ByVal tAdata As String = "")
        Dim VnEnrollnumber As Integer
        Dim VerifyMode As Integer
        Dim InOutMode As Integer
        Dim tname As String = ""
        Dim tMese As String = ""
        Dim tGiorno As String = ""
        Dim anCount As Integer
        Dim valid As Integer = 0
        Dim Admin As Integer = 0
        Dim Backup As Integer = 0
        Dim devicedate As DateTime
        Dim iRet As Long
        Dim iTmp As Long
        Dim logText As String
        ' to read Log Data, You need disable the device && after read LogData, enable the device
        ' disable the device

        If DeviceAttivo = True Then
            logText = ""
            Application.DoEvents()
            ' A disable result of 0 returns at once: nothing is loaded and the enable call at the
            ' end is not reached.
            If Not abUSBFlag Then
                iRet = FK_EnableDevice(fnCommHandleIndex, 0)
                If iRet = 0 Then
                    Exit Sub
                End If
            End If

            Application.DoEvents()

            If abUSBFlag Then
                iRet = FK_USBLoadGeneralLogDataFromFile(fnCommHandleIndex, logText)
            Else
                Dim vnNewLogOnlyFlag As Integer
                ' 1 asks the terminal for new records only, 0 for the whole log.
                If flagOnlyNewRecords Then
                    vnNewLogOnlyFlag = 1
                Else
                    vnNewLogOnlyFlag = 0
                End If
                iRet = FK_LoadGeneralLogData(fnCommHandleIndex, vnNewLogOnlyFlag)
            End If
            ' Only a load result of 1 starts the record loop. Any other value skips straight to
            ' re-enabling the terminal.
            If iRet = 1 Then
                Application.DoEvents()
                ' anCount numbers the records of this read from 1 and becomes their EnrollNumber.
                ' The numbering restarts at 1 for every terminal, so after a read of all terminals
                ' the same number can appear several times in timbrate.
                anCount = 1
                iRet = FK_ReadAllUserID(fnCommHandleIndex)
                Do
                    iRet = FK_GetGeneralLogData(fnCommHandleIndex, VnEnrollnumber, VerifyMode, InOutMode, devicedate)
                    If iRet = 1 Then
                        Call _funcMakeGeneralLogFileData(anCount, VnEnrollnumber, VerifyMode, InOutMode, devicedate)
                        ' The log's id is saved and put back after FK_GetAllUserID, so the name
                        ' lookup and CardID use the id from the log record.
                        Dim s As Integer = VnEnrollnumber
                        ' get the User Privilege from User ID
                        iTmp = FK_GetAllUserID(fnCommHandleIndex, VnEnrollnumber, Backup, Admin, valid)
                        VnEnrollnumber = s
                        ' get the User Name from User ID
                        Try
                            ' The name is read into a 256-space buffer, and the padding is trimmed
                            ' when the record is built. A throw from FK_GetUserName leaves the
                            ' name empty.
                            tname = Space(256)
                            iTmp = FK_GetUserName(fnCommHandleIndex, VnEnrollnumber, tname)
                        Catch ex As Exception
                            tname = ""
                        End Try
                        Dim TempTimbrata As garvarenTimbrate
                        TempTimbrata = New garvarenTimbrate
                        TempTimbrata.EnrollNumber = anCount
                        TempTimbrata.Data = devicedate
                        ' ora is built without zero padding, so 9:05:03 is stored as "9:5:3".
                        ' Ora_Formatta can turn such text into "09:05:03".
                        TempTimbrata.ora = devicedate.Hour & ":" & devicedate.Minute & ":" & devicedate.Second
                        TempTimbrata.CardID = VnEnrollnumber
                        TempTimbrata.Verifica = VerifyMode
                        TempTimbrata.InOut = InOutMode
                        TempTimbrata.Dispositivo = DeviceNumber
                        TempTimbrata.Nome = tname.Trim()
                        '' *************************************************************************
                        ' Qui ci va il filtro sulla data !!! Se lo ha scelto
                        If tFiltroData = 1 Then
                            ' With the filter on and either bound empty, no record is added at
                            ' all; the filter does not fall back to keeping everything.
                            If tDadata <> "" And tAdata <> "" Then
                                tGiorno = devicedate.Day
                                If Len(tGiorno) < 2 Then tGiorno = "0" & tGiorno
                                tMese = devicedate.Month
                                If Len(tMese) < 2 Then tMese = "0" & tMese
                                ' The record's day is rebuilt as dd/MM/yyyy text and parsed with
                                ' CDate, just like the two bounds. All three are therefore read
                                ' with the current culture's date order, and the time of day drops
                                ' out.
                                Dim dataStr As String = tGiorno & "/" & tMese & "/" & devicedate.Year()
                                Dim i1 As Integer = Date.Compare(CDate(dataStr), CDate(tDadata))
                                Dim i2 As Integer = Date.Compare(CDate(dataStr), CDate(tAdata))
                                ' Both ends are inclusive and whole days are compared. When tAdata
                                ' holds only a date, a record taken late on the last day still
                                ' passes, because its rebuilt date equals tAdata at midnight.
                                If i1 >= 0 And i2 <= 0 Then
                                    timbrate.Add(TempTimbrata)
                                End If
                            End If
                        Else
                            timbrate.Add(TempTimbrata)
                        End If
                        '' *************************************************************************
                        tname = ""
                    Else
                        ' Any result other than 1, -7 included, ends the loop.
                        If iRet = -7 Then
                            iRet = 1
                        End If
                        Exit Do
                    End If
                    If iRet = 0 Then
                        Exit Do
                    End If
                    anCount = anCount + 1
                Loop
            End If
            ' Re-enabling happens whether or not any record was read, but only on the non-USB
            ' path, which is the one that disabled the terminal.
            If Not abUSBFlag Then
                iTmp = FK_EnableDevice(fnCommHandleIndex, 1)
            End If
        End If
    End Sub
    Public Sub _User_ClearList()
        utenti.Clear()
    End Sub
    ''' <summary>
    ''' Fills utenti from the connected terminal in two passes. The first probes user numbers 1 to
    ''' 100 and adds each one whose name could be read, with its name, status and privilege; a -7
    ''' from the name lookup ends it early, and numbers above 100 are never added. The second pass
    ''' walks the enrollment entries and updates only users already in utenti with fingerprint data,
    ''' password or card number.
    ''' </summary>
    Public Sub _User_ReadRecords(ByVal DeviceNumber As Integer, ByVal Primo As Boolean)
        Dim idwErrorCode As Integer
        Dim vnEnrollNumber As Integer
        Dim vnEMachineNumber As Integer
        Dim vdwWorkcode As Integer
        Dim strEnrollName As String = ""
        Dim Admin As Integer
        Dim Pass As Integer
        Dim Backup As Integer
        Dim AccessTimeStart As Integer
        Dim AccessTimeEnd As Integer
        Dim Duration As Integer
        Dim valid As Integer
        Dim vnCardNumber As Integer = 0
        Dim nIndice As Integer = 0
        ' A 20080-byte buffer that receives one enrollment entry. A fingerprint entry is copied
        ' out of it with Clone, so later reads into the buffer do not change the stored copy.
        Dim bTmpData(20079) As Byte
        Dim userIndex As Long = 0
        Dim nCardNumber As StringBuilder = New System.Text.StringBuilder(255)
        If DeviceAttivo = True Then
            Application.DoEvents()
            Dim garvarenUtente As garvarenUtenti
            garvarenUtente = New garvarenUtenti
            ' Disable the device
            idwErrorCode = FK_EnableDevice(fnCommHandleIndex, 0)
            ' Any nonzero disable result lets the method go on, but the first pass runs only for
            ' exactly 1. For another nonzero value no users are added, and the second pass can
            ' only update users already in the list.
            If idwErrorCode Then    'If disable success then read data...
                Application.DoEvents()
                If idwErrorCode = 1 Then    ' If disable success then read data...
                    ' read all the user ID's or Enrollment Numbers
                    idwErrorCode = FK_ReadAllUserID(fnCommHandleIndex)
                    nIndice = 1
                    Do
                        ' The user number is set from the counter before each lookup, so this pass
                        ' visits the fixed numbers 1 to 100 whatever the previous call returned.
                        vnEnrollNumber = nIndice
                        ' get all the user ID's or Enrollment Numbers
                        idwErrorCode = FK_GetAllUserID(fnCommHandleIndex, vnEnrollNumber, Backup, Admin, valid)
                        strEnrollName = Space(256)
                        idwErrorCode = FK_GetUserName(fnCommHandleIndex, vnEnrollNumber, strEnrollName)
                        If idwErrorCode = -7 Then
                            ' The last record
                            Exit Do
                        ElseIf idwErrorCode = -6 Then
                            'The records void
                        ElseIf idwErrorCode = 1 Then
                            ' table the Item
                            garvarenUtente.EnrollNumber = vnEnrollNumber
                            garvarenUtente.UserName = strEnrollName.Trim()
                            garvarenUtente.Disabled = valid
                            garvarenUtente.MachinePrivilege = Admin
                            _utenti_Add(garvarenUtente)
                        End If
                        ' get the user info from User ID
                        idwErrorCode = FK_GetUserInfo(fnCommHandleIndex, vnEnrollNumber, strEnrollName, vnEMachineNumber, vdwWorkcode, AccessTimeStart, AccessTimeEnd, vnCardNumber, Pass, Duration)
                        nIndice = nIndice + 1
                    Loop While nIndice <= 100
                    ' enable the device
                    idwErrorCode = FK_EnableDevice(fnCommHandleIndex, 1)
                End If

                ' read all the user ID's or Enrollment Numbers
                'choose the user
                idwErrorCode = FK_ReadAllUserID(fnCommHandleIndex)
                ' In the second pass the counter restarts at 1. The loop runs while the last
                ' device call of an iteration returned 1, because the three-part condition reduces
                ' to idwErrorCode = 1.
                nIndice = 0
                Do
                    nIndice = nIndice + 1
                    vnEnrollNumber = nIndice
                    '   get all the user ID's or Enrollment Numbers
                    idwErrorCode = FK_GetAllUserID(fnCommHandleIndex, vnEnrollNumber, Backup, Admin, valid)
                    '   get the user download info
                    If idwErrorCode = 1 Then
                        idwErrorCode = FK_GetEnrollData(fnCommHandleIndex, vnEnrollNumber, Backup, Admin, bTmpData, vnCardNumber)
                        ' Only users found by the first pass are updated, and userIndex here is
                        ' their index in utenti. Backup code 0 stores the fingerprint data, 10 the
                        ' password and 11 the card number, the same codes used when writing.
                        userIndex = Utenti_TrovaCodice(vnEnrollNumber)
                        If userIndex >= 0 Then
                            Select Case Backup
                                Case 0
                                    ' Read-modify-write through a local copy: the element is
                                    ' copied out, changed and stored back. The change is kept
                                    ' whether utenti holds a structure type or a class type.
                                    garvarenUtente = utenti(userIndex)
                                    garvarenUtente.Impronta = vnCardNumber.ToString()
                                    garvarenUtente.MachinePrivilege = Admin
                                    garvarenUtente.Stringa = bTmpData.Clone()
                                    utenti(userIndex) = garvarenUtente
                                Case 10
                                    garvarenUtente = utenti(userIndex)
                                    If vnCardNumber > 0 Then
                                        ' A password value of 0 or below leaves the stored
                                        ' password unchanged. Otherwise the value is XORed back
                                        ' with mPassEncryptKey, which undoes CreatePassEnrollData.
                                        garvarenUtente.Password = PassDecrypt(vnCardNumber)
                                    End If
                                    garvarenUtente.MachinePrivilege = Admin
                                    utenti(userIndex) = garvarenUtente
                                Case 11
                                    garvarenUtente = utenti(userIndex)
                                    idwErrorCode = FK_GetEnrollDataWithString(fnCommHandleIndex, vnEnrollNumber, Backup, Admin, nCardNumber)
                                    If vnCardNumber > 0 Then
                                        ' CardID is taken from vnCardNumber as returned by
                                        ' FK_GetEnrollData above. A value of 0 keeps the existing
                                        ' CardID.
                                        garvarenUtente.CardID = vnCardNumber.ToString()
                                    End If
                                    garvarenUtente.MachinePrivilege = Admin
                                    utenti(userIndex) = garvarenUtente
                                Case 20
                                Case 12
                            End Select
                        End If
                    End If
                Loop While idwErrorCode <> -7 AndAlso idwErrorCode <> -6 AndAlso idwErrorCode = 1
            End If
        End If
    End Sub
    ''' <summary>
    ''' Adds utente only when no entry with the same EnrollNumber exists, using a linear search over
    ''' the whole list. It returns True when a duplicate was found and nothing was added, and False
    ''' when the user was added.
    ''' </summary>
    Public Function _utenti_Add(ByVal utente As garvarenUtenti) As Boolean
        Dim ind As Long
        Dim trovato As Boolean = False
        For ind = 0 To utenti.Count - 1
            If utenti(ind).EnrollNumber = utente.EnrollNumber Then
                trovato = True
                Exit For
            End If
        Next
        If trovato = False Then
            utenti.Add(utente)
        End If
        Return (trovato)
    End Function
    ''' <summary>
    ''' Walks the enrollment entries of the connected terminal and deletes every password (backup
    ''' 10) and card (backup 11) entry, leaving the other kinds alone. The terminal is disabled for
    ''' the walk and re-enabled after it. A disable result of 0 skips everything.
    ''' </summary>
    Public Sub _User_DeletePassCard(ByVal DeviceNumber As Integer)
        Dim nEnroll As Integer
        Dim iRet As Integer
        Dim nIndice As Integer = 0
        Dim vnCardNumber As Integer
        Dim nBackup As Integer
        Dim nAdmin As Integer
        Dim nValid As Integer
        Dim bTmpData(20079) As Byte

        Application.DoEvents()
        If DeviceAttivo = True Then
            ' Disable the device
            iRet = FK_EnableDevice(fnCommHandleIndex, 0)
            If iRet <> 0 Then
                Application.DoEvents()
                ' read all the user ID's or Enrollment Numbers
                iRet = FK_ReadAllUserID(fnCommHandleIndex)
                nIndice = 0
                Do
                    nIndice = nIndice + 1
                    ' get all the user ID's or Enrollment Numbers
                    nEnroll = nIndice
                    iRet = FK_GetAllUserID(fnCommHandleIndex, nEnroll, nBackup, nAdmin, nValid)
                    If iRet = 1 Then
                        ' get the user info from User ID 
                        iRet = FK_GetEnrollData(fnCommHandleIndex, nEnroll, nBackup, nAdmin, bTmpData, vnCardNumber)
                        ' Backup codes 0, 20 and 12 are listed with no action, so only codes 10
                        ' and 11 are deleted.
                        Select Case nBackup
                            Case 0
                            Case 10
                                iRet = FK_DeleteEnrollData(fnCommHandleIndex, nEnroll, 10)
                            Case 11
                                iRet = FK_DeleteEnrollData(fnCommHandleIndex, nEnroll, 11)
                            Case 20
                            Case 12
                        End Select
                    End If
                Loop While iRet <> -7 AndAlso iRet <> -6 AndAlso iRet = 1
                iRet = FK_EnableDevice(fnCommHandleIndex, 1)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Returns the position in utenti of the first user whose number is tCodice, or -1 when there
    ''' is none. _User_ReadRecords relies on this to update only users it has already listed.
    ''' </summary>
    Public Function Utenti_TrovaCodice(ByVal tCodice As Int64) As Int64
        Dim ind As Long
        Dim Ricerca As Long
        Ricerca = -1
        For ind = 0 To utenti.Count - 1
            If utenti(ind).EnrollNumber = tCodice Then
                Ricerca = ind
                Exit For
            End If
        Next
        Return (Ricerca)
    End Function

    Public Sub Test()
        Dim tCrea As Long
        tCrea = CreatePassEnrollData(10, "1234", 4)

    End Sub
    ''' <summary>
    ''' Writes timbrate to FileName, replacing any existing file, as one comma-separated line per
    ''' record. The fields are device (4 digits), in/out mode, card number (10 digits), name, date,
    ''' time with seconds and verify mode (6 digits). A record from device 3 with mode 1, card 1234
    ''' and verify mode 1 starts "0003,1,0000001234," and ends ",000001".
    ''' </summary>
    Public Function _presenze_exportTXT(ByVal FileName As String) As Boolean
        Dim objWriter As New System.IO.StreamWriter(FileName)
        Dim iRec As Integer
        Dim Riga As String = ""
        For iRec = 0 To timbrate.Count - 1
            Dim tmpTimbrata As garvarenTimbrate
            tmpTimbrata = timbrate(iRec)
            Riga = tmpTimbrata.Dispositivo.ToString("0000") + ","
            Riga += tmpTimbrata.InOut.ToString("0") + ","
            Riga += tmpTimbrata.CardID.ToString("0000000000") + ","
            Riga += timbrate(iRec).Nome + ","
            ' In a custom format, "/" and ":" stand for the current culture's date and time
            ' separators, so on some systems the date is not written with slashes. Data_Formatta
            ' uses literal slashes instead.
            Riga += tmpTimbrata.Data.ToString("dd/MM/yyyy") + ","
            Riga += tmpTimbrata.Data.ToString("HH:mm:ss") + ","
            Riga += tmpTimbrata.Verifica.ToString("000000")
            objWriter.WriteLine(Riga)
        Next
        objWriter.Close()
        Return True
    End Function
    ''' <summary>
    ''' Space-separated variant that also replaces the file. The name is left out and the time has
    ''' no seconds, as in "0003 1 0000001234 &lt;date&gt; 08:05 000001".
    ''' </summary>
    Public Function _presenze_exportTXT2(ByVal FileName As String) As Boolean
        Dim objWriter As New System.IO.StreamWriter(FileName)
        Dim iRec As Integer
        Dim Riga As String = ""
        For iRec = 0 To timbrate.Count - 1
            Dim tmpTimbrata As garvarenTimbrate
            tmpTimbrata = timbrate(iRec)
            Riga = tmpTimbrata.Dispositivo.ToString("0000") + " "
            Riga += tmpTimbrata.InOut.ToString("0") + " "
            Riga += tmpTimbrata.CardID.ToString("0000000000") + " "
            Riga += tmpTimbrata.Data.ToString("dd/MM/yyyy") + " "
            Riga += tmpTimbrata.Data.ToString("HH:mm") + " "
            Riga += tmpTimbrata.Verifica.ToString("000000")
            objWriter.WriteLine(Riga)
        Next
        objWriter.Close()
        Return True
    End Function
    ''' <summary>
    ''' Appends in the _presenze_exportTXT2 layout and creates the file if needed. Nothing is
    ''' written when there are no records. A file that cannot be written gives False.
    ''' </summary>
    Public Function _presenze_exportTXTBat(ByVal FileName As String) As Boolean
        Dim iRec As Integer
        Dim Riga As String = ""
        If timbrate.Count > 0 Then
            Try
                ' File.AppendText opens an existing file for appending or creates it, so repeated
                ' runs add to the same file.
                Using sw As StreamWriter = File.AppendText(FileName)
                    For iRec = 0 To timbrate.Count - 1
                        Dim tmpTimbrata As garvarenTimbrate
                        tmpTimbrata = timbrate(iRec)
                        Riga = tmpTimbrata.Dispositivo.ToString("0000") + " "
                        Riga += tmpTimbrata.InOut.ToString("0") + " "
                        Riga += tmpTimbrata.CardID.ToString("0000000000") + " "
                        Riga += tmpTimbrata.Data.ToString("dd/MM/yyyy") + " "
                        Riga += tmpTimbrata.Data.ToString("HH:mm") + " "
                        Riga += tmpTimbrata.Verifica.ToString("000000")
                        sw.WriteLine(Riga)
                    Next
                End Using
            Catch
                ' Any exception returns False, including one raised after some lines were written.
                ' The Using block has already closed the writer by then, so those earlier lines
                ' stay in the file.
                Return False
            End Try
        End If
        Return True
    End Function
    ''' <summary>
    ''' Formats a date as dd/MM/yyyy with literal slashes and zero padding: day 5 of month 3 gives
    ''' "05/03/" followed by the four-digit year, whatever the culture.
    ''' </summary>
    Private Function Data_Formatta(ByVal tData As Date) As String
        Dim tGiorno As String
        Dim tMese As String
        Dim ris As String
        tGiorno = tData.Day.ToString("00")
        tMese = tData.Month.ToString("00")

        ris = tGiorno + "/" + tMese + "/" + tData.Year.ToString("0000")
        Return ris
    End Function

    ''' <summary>
    ''' Normalises an h:m:s text to hh:mm:ss. For "9:5:3" the colons are at 1 and 3, and the hour
    ''' "9" becomes "09". The minute is read from "5:", because the substring runs up to and
    ''' including the second colon, which Val ignores, and becomes "05". The seconds "3" become
    ''' "03", giving "09:05:03".
    ''' </summary>
    Private Function Ora_Formatta(ByVal tOra As String) As String
        Dim countOr As String
        Dim countMin As String
        Dim countSec As String
        Dim tPos1 As Int16
        Dim tPos2 As Int16

        tPos1 = tOra.IndexOf(":")
        If tPos1 >= 0 Then
            countOr = CInt(Val(tOra.Substring(0, tPos1))).ToString("00")
        End If

        tPos2 = tOra.IndexOf(":", tPos1 + 1)
        If tPos2 >= 0 Then
            countMin = CInt(Val(tOra.Substring(tPos1 + 1, tPos2 - tPos1))).ToString("00")
        End If

        ' Parts that are never set stay Nothing and add nothing to the result. Text without a
        ' colon gives "::", and "9:30" gives "09::", because minutes and seconds are read only
        ' when a second colon exists.
        If tPos2 > 0 Then
            countSec = CInt(Val(tOra.Substring(tPos2 + 1))).ToString("00")
        End If

        Dim tmp_data As String
        tmp_data = countOr + ":" + countMin + ":" + countSec
        Return tmp_data
    End Function
    ''' <summary>
    ''' Writes utenti to the connected terminal. It first deletes every stored card and password on
    ''' the terminal, then writes the name, card and password of each user in list order. It closes
    ''' the connection itself with FK_DisConnect and clears DeviceAttivo, so the caller does not
    ''' close it again.
    ''' </summary>
    Public Sub _User_WriteRecords(ByVal DeviceNumber As Integer)
        Dim vnEnrollNumber As Integer
        Dim iErr As Integer
        Dim iret As Integer
        Dim Index As Integer = 0
        Dim bTmpData(20079) As Byte
        Dim vnCardNumber As Long = 0
        Dim Name As String = ""
        Dim nFace As Integer
        Dim nFaceLen As Integer

        Application.DoEvents()
        If DeviceAttivo = True Then
            ' Runs before this method disables the terminal, because _User_DeletePassCard disables
            ' and re-enables the terminal on its own.
            _User_DeletePassCard(fnCommHandleIndex)  ' delete all of have Card Number && Password in machine
            iret = FK_EnableDevice(fnCommHandleIndex, 0)  ' Disable the device
            If iret <> 0 Then
                If iret = 1 Then
                    ' write all the user ID
                    For Index = 1 To utenti.Count
                        vnEnrollNumber = utenti(Index - 1).EnrollNumber
                        Name = utenti(Index - 1).UserName
                        iret = FK_SetUserName(fnCommHandleIndex, vnEnrollNumber, Name)
                        ' -7 from FK_SetUserName stops writing the remaining users. -6 creates the
                        ' user's info with FK_SetUserInfo before the card and password are stored.
                        If iret = -7 Then Exit For
                        If iret = -6 Then
                            iret = FK_SetUserInfo(fnCommHandleIndex, vnEnrollNumber, Name, 0, 0, 0, 0, 0, 0, 0)
                        End If

                        Dim strCardID As String
                        ' Card and password are written as numbers through Val, so "00123" becomes
                        ' "123". Empty or non-numeric text becomes "0", and then nothing is stored.
                        strCardID = Val(utenti(Index - 1).CardID).ToString
                        vnCardNumber = CreatePassEnrollData(11, strCardID, Len(strCardID))
                        Try
                            ZeroMemory(bTmpData(0), 64)
                        Catch ex As Exception
                            ZeroMemory(bTmpData(0), 64)
                        End Try
                        ' Each card and password entry is written with the user's own
                        ' MachinePrivilege.
                        If strCardID <> "0" Then iErr = FK_PutEnrollData(fnCommHandleIndex, vnEnrollNumber, 11, utenti(Index - 1).MachinePrivilege, bTmpData, vnCardNumber)

                        Dim strPassWord As String
                        strPassWord = Val(utenti(Index - 1).Password).ToString
                        vnCardNumber = CreatePassEnrollData(10, strPassWord, Len(strPassWord))
                        If strPassWord <> "0" Then iErr = FK_PutEnrollData(fnCommHandleIndex, vnEnrollNumber, 10, utenti(Index - 1).MachinePrivilege, bTmpData, vnCardNumber)
                        iErr = FK_GetEnrollData(fnCommHandleIndex, vnEnrollNumber, nFace, utenti(Index - 1).MachinePrivilege, utenti(Index - 1).Stringa, nFaceLen)
                        ' Save vnEnrollNumber ed
                        iErr = FK_SaveEnrollData(fnCommHandleIndex)
                    Next

                    'enable the device
                    iret = FK_EnableDevice(fnCommHandleIndex, 1)
                End If
                ' Closing and clearing happen only when the disable call returned nonzero. After a
                ' 0 the connection stays open, and the caller's _Device_Disconnect closes it.
                FK_DisConnect(fnCommHandleIndex)
                DeviceAttivo = False
            End If
        End If
    End Sub
    Private Sub _CancellaCard_DalDispostito(ByVal tmpCardID As Object)

    End Sub


    ''' <summary>
    ''' Writes one TableRow element with eight child elements in a fixed order: Numero, Dispositivo,
    ''' Data, Ora, Card_ID, Nome, Tipo_Rilevazione and Ingresso_Uscita. The writer must already be
    ''' inside a parent element. Values are written as text, so XmlTextWriter escapes characters
    ''' such as &lt; and &amp;.
    ''' </summary>
    Private Sub createNodeBat(ByVal tNum As String, ByVal tDevice As String, ByVal tData As String, ByVal tOra As String, ByVal tCard As String, ByVal tNome As String, ByVal tGiust As String, ByVal tInOut As String, ByVal writer As XmlTextWriter)
        writer.WriteStartElement("TableRow")

        writer.WriteStartElement("Numero")
        writer.WriteString(tNum)
        writer.WriteEndElement()

        writer.WriteStartElement("Dispositivo")
        writer.WriteString(tDevice)
        writer.WriteEndElement()

        writer.WriteStartElement("Data")
        writer.WriteString(tData)
        writer.WriteEndElement()

        writer.WriteStartElement("Ora")
        writer.WriteString(tOra)
        writer.WriteEndElement()

        writer.WriteStartElement("Card_ID")
        writer.WriteString(tCard)
        writer.WriteEndElement()

        writer.WriteStartElement("Nome")
        writer.WriteString(tNome)
        writer.WriteEndElement()

        writer.WriteStartElement("Tipo_Rilevazione")
        writer.WriteString(tGiust)
        writer.WriteEndElement()

        writer.WriteStartElement("Ingresso_Uscita")
        writer.WriteString(tInOut)
        writer.WriteEndElement()

        writer.WriteEndElement()
    End Sub

    ''' <summary>
    ''' Replaces utenti with the users in a comma-separated file in the layout _utenti_exportTXT
    ''' writes: EnrollNumber, UserName, CardID, Password, Impronta, Disabled, MachinePrivilege. The
    ''' numeric fields go through Convert, so "000012" is read as 12. A line with fewer than seven
    ''' fields, or a non-numeric number field, throws out of the method and leaves utenti holding
    ''' only the lines read so far. For a repeated EnrollNumber the first line is kept.
    ''' </summary>
    Private Function _utenti_importTXT(ByVal FileName As String) As Boolean
        Dim Testo As String
        Dim Dati() As String
        Dim Riga As Int32
        utenti.Clear()
        Riga = 0
        Using objWriter As StreamReader = New System.IO.StreamReader(FileName)
            Do While Not objWriter.EndOfStream
                Testo = objWriter.ReadLine()
                Riga = Riga + 1
                Dim TempUtente As garvarenUtenti = New garvarenUtenti
                Dati = Split(Testo, ",")
                TempUtente.EnrollNumber = Convert.ToInt64(Dati(0))
                TempUtente.UserName = Dati(1)
                TempUtente.CardID = Dati(2)
                TempUtente.Password = Dati(3)
                TempUtente.Impronta = Dati(4)
                TempUtente.Disabled = Convert.ToInt16(Dati(5))
                TempUtente.MachinePrivilege = Convert.ToInt16(Dati(6))
                _utenti_Add(TempUtente)
            Loop
            objWriter.Close()
        End Using
        Return True
    End Function

    ''' <summary>
    ''' Writes utenti to FileName, replacing the file, as seven comma-separated fields per line in
    ''' the order _utenti_importTXT reads them. The number is padded to six digits, so 12 becomes
    ''' "000012", and the text fields are written unchanged.
    ''' </summary>
    Private Function _utenti_exportTXT(ByVal FileName As String) As Boolean
        Dim objWriter As New System.IO.StreamWriter(FileName)
        Dim iRec As Integer
        Dim Riga As String = ""
        For iRec = 0 To utenti.Count - 1
            Dim tmpUtenti As garvarenUtenti
            tmpUtenti = utenti(iRec)
            Riga = tmpUtenti.EnrollNumber.ToString("000000") + ","
            Riga += utenti(iRec).UserName + ","
            Riga += utenti(iRec).CardID + ","
            Riga += utenti(iRec).Password + ","
            Riga += utenti(iRec).Impronta + ","
            Riga += utenti(iRec).Disabled & ","
            tmpUtenti = utenti(iRec)
            Riga += tmpUtenti.MachinePrivilege.ToString
            objWriter.WriteLine(Riga)
        Next
        objWriter.Close()
        Return True
    End Function

    ''' <summary>
    ''' Builds one tab-separated log line: sequence number, user number, verify mode, in/out mode,
    ''' then the date and time as yyyy/MM/dd HH:mm:ss, ending in CR LF. Str puts a leading space
    ''' before a positive year, which Trim removes, and "0#" pads the month, day and time parts to
    ''' two digits.
    ''' </summary>
    Private Function _funcMakeGeneralLogFileData(ByVal anCount As Long, ByVal aSEnrollNumber As Long, ByVal aVerifyMode As Long, ByVal aInOutMode As Long, ByVal adwDate As Date) As String
        Dim lRet As String
        Dim lDateTime As String
        lRet = CStr(anCount) + vbTab + CStr(aSEnrollNumber) + vbTab + CStr(aVerifyMode) + vbTab + CStr(aInOutMode) + vbTab
        lDateTime = Trim(Str(Year(adwDate))) & "/" & Format(Month(adwDate), "0#") & "/" & _
        Format(DateAndTime.Day(adwDate), "0#") & " " & _
        Format(Hour(adwDate), "0#") & ":" & _
        Format(Minute(adwDate), "0#") & ":" & _
        Format(Second(adwDate), "0#")
        lRet += lDateTime + vbCr + vbLf
        Return lRet
    End Function

    ''' <summary>
    ''' Copies the first SizeOf(aType) bytes of the array into unmanaged memory and marshals them
    ''' into a new aType instance. A shorter array, or any exception, gives Nothing. For BELLINFO
    ''' the size is 72 bytes, so only that much of the 1025-byte bell buffer is used.
    ''' </summary>
    Private Function _ConvertByteArrayToStructure(aByteArray As Byte(), aType As Type) As Object
        Try
            Dim size As Integer = Marshal.SizeOf(aType)
            If aByteArray.Length < size Then
                Return Nothing
            End If
            Dim aIntPtr As IntPtr = Marshal.AllocHGlobal(size)
            Marshal.Copy(aByteArray, 0, aIntPtr, size)
            Dim aStruct As Object = Marshal.PtrToStructure(aIntPtr, aType)
            Marshal.FreeHGlobal(aIntPtr)
            Return aStruct
        Catch ex As Exception
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Reverse of _ConvertByteArrayToStructure: marshals aStruct into the start of aByteArray and
    ''' leaves the rest of the array as it was. A too-short array returns before anything is copied,
    ''' and exceptions are swallowed.
    ''' </summary>
    Public Sub ConvertStructureToByteArray(aStruct As Object, ByRef aByteArray As Byte())
        Try
            Dim aIntPtr As IntPtr = IntPtr.Zero
            Dim size As Integer = Marshal.SizeOf(aStruct)
            If aByteArray.Length < size Then
                Return
            End If
            aIntPtr = Marshal.AllocHGlobal(size)

            Marshal.StructureToPtr(aStruct, aIntPtr, False)
            Marshal.Copy(aIntPtr, aByteArray, 0, size)
            Marshal.FreeHGlobal(aIntPtr)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Reads the bell schedule of the connected terminal into mBellCount and mBellInfo. The
    ''' terminal is disabled first, and only a result of exactly 1 lets the read go ahead; after
    ''' that the terminal is re-enabled whether or not the read succeeded. A failed read leaves
    ''' mBellInfo as it was, and every exception is swallowed.
    ''' </summary>
    Public Sub _leggiCampanelle()
        Dim ar(1024) As Byte
        Dim Result As Long
        Application.DoEvents()
        Try
            ' Disable the device
            Result = FK_EnableDevice(fnCommHandleIndex, 0)
            If Result <> 1 Then
                Exit Sub
            Else
                Result = FK_GetBellTime(fnCommHandleIndex, mBellCount, ar)
                If Result = 1 Then
                    Dim x As Object = _ConvertByteArrayToStructure(ar, GetType(BELLINFO))
                    If x Is Nothing Then
                        ' A buffer that cannot be converted yields a default BELLINFO whose three
                        ' arrays are Nothing, since Initialize is not called.
                        mBellInfo = New BELLINFO
                    Else
                        mBellInfo = CType(x, BELLINFO)
                    End If
                End If
                Result = FK_EnableDevice(fnCommHandleIndex, 1)
            End If
        Catch
        End Try
    End Sub
    ''' <summary>
    ''' Bell count passed to FK_GetBellTime and FK_SetBellTime together with the schedule buffer,
    ''' and shared by _leggiCampanelle and _scriviCampanelle.
    ''' </summary>
    Public mBellCount As Integer
    ''' <summary>
    ''' Schedule last read from a terminal or set by the caller. _scriviCampanelle sends it to every
    ''' terminal chosen in Comando_bellW.
    ''' </summary>
    Public mBellInfo As BELLINFO

    ''' <summary>
    ''' Converts mBellInfo into a 1025-byte buffer, then disables the terminal, writes the buffer
    ''' with mBellCount and re-enables the terminal. The write is skipped when the disable result is
    ''' not 1.
    ''' </summary>
    Public Sub _scriviCampanelle()
        Dim ar(1024) As Byte
        Dim Result As Long
        ConvertStructureToByteArray(mBellInfo, ar)
        Result = FK_EnableDevice(fnCommHandleIndex, 0)
        If Result = 1 Then
            Result = FK_SetBellTime(fnCommHandleIndex, mBellCount, ar)
            Result = FK_EnableDevice(fnCommHandleIndex, 1)
        End If
    End Sub

    ''' <summary>
    ''' Key XORed into password values by CreatePassEnrollData and out of them by PassDecrypt. It
    ''' starts at 0, and XOR with 0 changes nothing.
    ''' </summary>
    Public mPassEncryptKey As Long
    ''' <summary>
    ''' Turns a card (backup 11) or password (backup 10) text into the number the terminal stores.
    ''' Only passwords are mixed with mPassEncryptKey; with the key at its default the number is the text.
    ''' </summary>
    Public Function CreatePassEnrollData(ByVal BackupNumber As Integer, ByVal Testo As String, ByVal Lunghezza As Integer) As Long
        ' Only the first Lunghezza characters count, and Val stops at the first non-numeric
        ' character: "0123" gives 123, "12ab" gives 12 and "" gives 0, so leading zeros are lost.
        CreatePassEnrollData = CLng(Val(Left(Testo, Lunghezza)))
        If BackupNumber = 10 Then CreatePassEnrollData = CreatePassEnrollData Xor mPassEncryptKey
    End Function
    ''' <summary>
    ''' XOR is its own inverse, so PassDecrypt(CreatePassEnrollData(10, "0123", 4)) gives "123" for
    ''' any key; the leading zero was already dropped by Val.
    ''' </summary>
    Public Function PassDecrypt(ByVal Valore As Long) As String
        Return CStr(Valore Xor mPassEncryptKey)
    End Function
    Public regAzienda As String = ""
    Public regSeriale As String = ""
    ''' <summary>
    ''' Set True by a successful _Device_Connect. The record, user and clock routines check it
    ''' before they use fnCommHandleIndex. A failed connect and _User_WriteRecords clear it;
    ''' _Device_Disconnect does not.
    ''' </summary>
    Public DeviceAttivo As Boolean = False
    Public RegistrazioneAnnulla As Boolean = False
    Public mbytEnrollData(64) As Byte

    ''' <summary>
    ''' Linear search of Seriali that returns True only when tnumero equals one of its entries.
    ''' </summary>
    Public Function CercaSeriale(ByVal tnumero As Int64) As Boolean
        Dim ind As Integer
        Dim trovato As Boolean = False
        For ind = 0 To Seriali.Length - 1
            If tnumero = Seriali(ind) Then
                trovato = True
                Exit For
            End If
        Next
        Return trovato
    End Function

    ''' <summary>
    ''' Values accepted by CercaSeriale. The search compares exact Int64 values, so their order does
    ''' not matter.
    ''' </summary>
    Public Seriali() As Int64 = {1603131963,
1603131964,
1603131965,
1603131966,
1603131967,
1603131968,
1603131969,
1603131970,
1603131971,
1603131972,
1603131973,
1603131974,
1603131975,
1603131976,
1603131977,
1603131978,
1603131979,
1603131980,
1603131981,
1603131982,
1603131983,
1603131984,
1603131985,
1603131986,
1603131987,
1603131988,
1603131989,
1603131990,
1603131991,
1603131992,
1603131993,
1603131994,
1603131995,
1603131996,
1603131997,
1603131998,
1603131999,
1603132000,
1603132001,
1603132002,
1603132003,
1603132004,
1603132005,
1603132006,
1603132007,
1603132008,
1603132009,
1603132010,
1603132011,
1603132012,
1603132013,
1603132014,
1603132015,
1603132016,
1603132017,
1603132018,
1603132019,
1603132020,
1603132021,
1603132022,
1603132023,
1603132024,
1603132025,
1603132026,
1603132027,
1603132028,
1603132029,
1603132030,
1603132031,
1603132032,
1603132033,
1603132034,
1603132035,
1603132036,
1603132037,
1603132038,
1603132039,
1603132040,
1603132041,
1603132042,
1603132043,
1603132044,
1603132045,
1603132046,
1603132047,
1603132048,
1603132049,
1603132050,
1603132051,
1603132052,
1603132053,
1603132054,
1603132055,
1603132056,
1603132057,
1603132058,
1603132059,
1603132060,
1603132061,
1603132163,
1703257192,
1703257193,
1703257194,
1703257195,
1703257196,
1703257197,
1703257198,
1703257199,
1703257200,
1703257201,
1703257202,
1703257203,
1703257204,
1703257205,
1703257206,
1703257207,
1703257208,
1703257209,
1703257210,
1703257211,
1703257212,
1703257213,
1703257214,
1703257215,
1703257216,
1703257217,
1703257218,
1703257219,
1703257220,
1703257221,
1703257222,
1703257223,
1703257224,
1703257225,
1703257226,
1703257227,
1703257228,
1703257229,
1703257230,
1703257231,
1703257232,
1703257233,
1703257234,
1703257235,
1703257236,
1703257237,
1703257238,
1703257239,
1703257240,
1703257241,
1703257242,
1703257243,
1703257244,
1703257245,
1703257246,
1703257247,
1703257248,
1703257249,
1703257250,
1703257251,
1703257252,
1703257253,
1703257254,
1703257255,
1703257256,
1703257257,
1703257258,
1703257259,
1703257260,
1703257261,
1703257262,
1703257263,
1703257264,
1703257265,
1703257266,
1703257267,
1703257268,
1703257269,
1703257270,
1703257271,
1703257272,
1703257273,
1703257274,
1703257275,
1703257276,
1703257277,
1703257278,
1703257279,
1703257280,
1703257281,
1703257282,
1703257283,
1703257284,
1703257285,
1703257286,
1703257287,
1703257288,
1703257289,
1703257290,
1703257291,
1703257292,
1703257293,
1703257294,
1703257295,
1703257296,
1703257297,
1703257298,
1703257299,
1703257300,
1703257301,
1703257302,
1703257303,
1703257304,
1703257305,
1703257306,
1703257307,
1703257308,
1703257309,
1703257310,
1703257311,
1703257312,
1703257313,
1703257314,
1703257315,
1703257316,
1703257317,
1703257318,
1703257319,
1703257320,
1703257321,
1703257322,
1703257323,
1703257324,
1703257325,
1703257326,
1703257327,
1703257328,
1703257329,
1703257330,
1703257331,
1703257332,
1703257333,
1703257334,
1703257335,
1703257336,
1703257337,
1703257338,
1703257339,
1703257340,
1703257341,
1703257342,
1703257343,
1703257344,
1703257345,
1703257346,
1703257347,
1703257348,
1703257349,
1703257350,
1703257351,
1703257352,
1703257353,
1703257354,
1703257355,
1703257356,
1703257357,
1703257358,
1703257359,
1703257360,
1703257361,
1703257362,
1703257363,
1703257364,
1703257365,
1703257366,
1703257367,
1703257368,
1703257369,
1703257370,
1703257371,
1703257372,
1703257373,
1703257374,
1703257375,
1703257376,
1703257377,
1703257378,
1703257379,
1703257380,
1703257381,
1703257382,
1703257383,
1703257384,
1703257385,
1703257386,
1703257387,
1703257388,
1703257389,
1703257390,
1703257391,
1703257392,
1703257393,
1703257394,
1703257395}

    ''' <summary>
    ''' Bell schedule exchanged with the terminal as raw bytes: three arrays of MAX_BELLCOUNT_DAY
    ''' bytes each, marshalled back to back in declaration order as one 72-byte block.
    ''' </summary>
    Public Structure BELLINFO
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=MAX_BELLCOUNT_DAY)> Public mValid() As Byte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=MAX_BELLCOUNT_DAY)> Public mHour() As Byte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=MAX_BELLCOUNT_DAY)> Public mMinute() As Byte

        ''' <summary>
        ''' A New BELLINFO has Nothing arrays. Initialize gives each array the 24 elements the
        ''' marshalling size expects.
        ''' </summary>
        Public Sub Initialize()
            ReDim mValid(MAX_BELLCOUNT_DAY - 1)
            ReDim mHour(MAX_BELLCOUNT_DAY - 1)
            ReDim mMinute(MAX_BELLCOUNT_DAY - 1)
        End Sub
    End Structure
    ''' <summary>
    ''' Reads a string value by name from a fixed HKEY_LOCAL_MACHINE key. Any exception, such as a
    ''' denied read, returns an empty string.
    ''' </summary>
    Public Function Registry_Leggi(ByVal Campo As String) As String
        Dim regKey As VariantType
        Dim valore As String = ""
        Try
            valore = Registry.GetValue("HKEY_LOCAL_MACHINE\Software\GARVAREN Informatica srl\garvarenAttendand", Campo, regKey)
        Catch ex As Exception
            valore = ""
        End Try
        Return valore
    End Function
    ''' <summary>
    ''' Writes a string value under the same fixed key. Failures, such as lacking the rights to
    ''' write under HKEY_LOCAL_MACHINE, are swallowed, so the caller cannot tell whether the value
    ''' was stored.
    ''' </summary>
    Public Sub Registry_Scrivi(ByVal Campo As String, ByVal Valore As String)
        Try
            Registry.SetValue("HKEY_LOCAL_MACHINE\Software\GARVAREN Informatica srl\garvarenAttendand", Campo, Valore)
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Removes leading zeros from each dot-separated part by converting it to an integer and back:
    ''' "010" becomes "10" and "001" becomes "1". Empty input gives an empty result. A part that is
    ''' not a number makes CInt throw, and the exception reaches the calling command routine.
    ''' </summary>
    Public Function FormattaIp(ByVal IndirizzoIP As String) As String
        Dim indirizzoFormattato As String = ""
        Dim datiIP() As String
        If Len(IndirizzoIP) > 0 Then
            datiIP = Split(IndirizzoIP, ".")
            For i As Integer = 0 To datiIP.Length - 1
                If i = 0 Then
                    indirizzoFormattato = CStr(CInt(datiIP(i)))
                Else
                    indirizzoFormattato += "." + CStr(CInt(datiIP(i)))
                End If
            Next
        End If
        Return indirizzoFormattato
    End Function
    ''' <summary>
    ''' Echoes an XML file with a fixed name from the current directory to the console. It prints
    ''' start tags with their attributes, text and end tags, skips every other node type, and then
    ''' waits for a line of console input before returning.
    ''' </summary>
    Public Sub cambia_XML()
        Dim reader As XmlTextReader = New XmlTextReader("garvaren.exe.configurazione")
        ' With no resolver the reader does not fetch external DTDs or entities.
        reader.XmlResolver = Nothing
        Do While (reader.Read())
            Select Case reader.NodeType
                Case XmlNodeType.Element
                    Console.Write("<" + reader.Name)
                    If (reader.HasAttributes) Then
                        Do While (reader.MoveToNextAttribute())
                            Console.Write(" {0}='{1}'", reader.Name, reader.Value)
                        Loop
                    End If
                    Console.WriteLine(">")
                Case XmlNodeType.Text
                    Console.WriteLine(reader.Value)
                Case XmlNodeType.EndElement
                    Console.Write("</" + reader.Name)
                    Console.WriteLine(">")
            End Select
        Loop
        reader.Close()
        Console.ReadLine()

    End Sub
    ''' <summary>
    ''' Rewrites an application configuration file in the current directory from scratch. The five
    ''' values are stored verbatim under the user setting names that ConfigurazioneIniziale reads
    ''' through My.Settings. IP, port, connection and location must therefore already be semicolon
    ''' lists in that method's layout, for example tConnection "3:2;4:0".
    ''' </summary>
    Public Sub scrivi_Config(ByVal tIP As String, ByVal tPort As String, ByVal tConnection As String, _
                                  ByVal tRead As String, ByVal tLocation As String)
        ' garvaren.exe.configurazione
        Dim objWriter As XmlTextWriter = New XmlTextWriter("garvarenAttendant.exe.config", System.Text.Encoding.UTF8)
        objWriter.Formatting = Formatting.Indented
        ' WriteStartDocument(False) writes an XML declaration with standalone="no".
        objWriter.WriteStartDocument(False)
        ' Write the Root Element.
        objWriter.WriteStartElement("configuration")
        ' sezione
        objWriter.WriteStartElement("configSections")
        ' gruppo
        objWriter.WriteStartElement("sectionGroup")
        objWriter.WriteAttributeString("name", "userSettings")
        objWriter.WriteAttributeString("type", "System.Configuration.UserSettingsGroup, System, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b77a5c561934e089")
        ' sezione
        objWriter.WriteStartElement("section")
        ' This section name must match the element name written under userSettings below, because
        ' the configuration system finds the settings block by its section name.
        objWriter.WriteAttributeString("name", "pelvoVex.My.MySettings")
        objWriter.WriteAttributeString("type", "System.Configuration.ClientSettingsSection, System, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b77a5c561934e089")
        objWriter.WriteAttributeString("allowExeDefinition", "MachineToLocalUser")
        objWriter.WriteAttributeString("requirePermission", "false")
        objWriter.WriteEndElement()
        objWriter.WriteEndElement()
        objWriter.WriteEndElement()
        objWriter.WriteStartElement("startup")
        ' fine configurazione
        objWriter.WriteStartElement("supportedRuntime")
        objWriter.WriteAttributeString("version", "v4.0")
        objWriter.WriteAttributeString("sku", ".NETFramework,Version=v4.6")
        objWriter.WriteEndElement()
        objWriter.WriteEndElement()
        ' Parametri TABLE 
        objWriter.WriteStartElement("userSettings")
        objWriter.WriteStartElement("pelvoVex.My.MySettings")
        ' indirizzo IP
        objWriter.WriteStartElement("setting")
        objWriter.WriteAttributeString("name", "Device_IP")
        objWriter.WriteAttributeString("serializeAs", "String")
        objWriter.WriteElementString("value", tIP)
        objWriter.WriteEndElement()
        ' porta 
        objWriter.WriteStartElement("setting")
        objWriter.WriteAttributeString("name", "Device_Port")
        objWriter.WriteAttributeString("serializeAs", "String")
        objWriter.WriteElementString("value", tPort)
        objWriter.WriteEndElement()
        ' tipologia di collegamento al lettore
        objWriter.WriteStartElement("setting")
        objWriter.WriteAttributeString("name", "Device_Connection")
        objWriter.WriteAttributeString("serializeAs", "String")
        objWriter.WriteElementString("value", tConnection)
        objWriter.WriteEndElement()
        ' lettura solo delle nuove timbrate
        objWriter.WriteStartElement("setting")
        objWriter.WriteAttributeString("name", "taRead_OnlyNewRecords")
        objWriter.WriteAttributeString("serializeAs", "String")
        objWriter.WriteElementString("value", tRead)
        objWriter.WriteEndElement()

        ' ubicazione
        objWriter.WriteStartElement("setting")
        objWriter.WriteAttributeString("name", "Device_Location")
        objWriter.WriteAttributeString("serializeAs", "String")
        objWriter.WriteElementString("value", tLocation)
        objWriter.WriteEndElement()
        'fine Table
        objWriter.WriteEndElement()
        objWriter.WriteEndElement()
        objWriter.WriteEndElement()

        objWriter.Flush()
        objWriter.Close()
    End Sub

End Module
