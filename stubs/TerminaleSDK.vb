' Stand-in for the attendance terminal and its maker's SDK (a Windows DLL that cannot be had here),
' and for kernel32's ZeroMemory. It is no device: it keeps each terminal's memory in a plain text
' file, terminale_N.txt in the working directory (N is the machine number), one row a line, fields
' separated by ";", that a person can also write by hand:
'   UTENTE;id;name;privilege;enabled
'   ISCRIZIONE;id;backup;privilege;value;bytes in hex (backup 0 fingerprint, 10 password, 11 card)
'   TIMBRATA;id;verify mode;in/out mode;yyyy-MM-dd HH:mm:ss;read (0 or 1)
'   OROLOGIO;yyyy-MM-dd HH:mm:ss
'   CAMPANELLE;count;buffer in hex
'   DISABILITATO (while the terminal is disabled)
' Return codes: 1 done, 0 failed, -6 no such data, -7 after the last record.
Public Module SDK
    Private Const FORMATO As String = "yyyy-MM-dd HH:mm:ss"

    Private Class Terminale
        Public NomeFile As String
        Public Righe As List(Of String())
        Public Timbrate As New Queue(Of String())
        Public Iscrizioni As New Queue(Of String())
    End Class

    Private Aperti As New Dictionary(Of Integer, Terminale)
    Private UltimoHandle As Integer

    ''' <summary>
    ''' Loads the terminal's file and returns a new handle, or -1 when the machine number has no file.
    ''' </summary>
    Private Function Connetti(ByVal Numero As Integer) As Integer
        Dim NomeFile As String = "terminale_" & Numero & ".txt"
        If Not IO.File.Exists(NomeFile) Then Return -1
        UltimoHandle += 1
        Aperti(UltimoHandle) = New Terminale With {.NomeFile = NomeFile, .Righe = Leggi(NomeFile).ToList()}
        Return UltimoHandle
    End Function

    Private Function Leggi(ByVal NomeFile As String) As IEnumerable(Of String())
        Return IO.File.ReadAllLines(NomeFile).Where(Function(r) r <> "").Select(Function(r) r.Split(";"c))
    End Function

    ''' <summary>
    ''' The first row of that type whose next fields are Chiave, or Nothing.
    ''' </summary>
    Private Function Cerca(ByVal Handle As Integer, ByVal Tipo As String, ParamArray Chiave() As String) As String()
        Return Aperti(Handle).Righe.FirstOrDefault(Function(r) r(0) = Tipo AndAlso r.Skip(1).Take(Chiave.Length).SequenceEqual(Chiave))
    End Function

    ''' <summary>
    ''' Puts Riga in place of the rows of its type whose first Chiavi fields after the type match it.
    ''' </summary>
    Private Sub Sostituisci(ByVal Handle As Integer, ByVal Chiavi As Integer, ParamArray Riga() As String)
        Aperti(Handle).Righe.RemoveAll(Function(r) r(0) = Riga(0) AndAlso r.Skip(1).Take(Chiavi).SequenceEqual(Riga.Skip(1).Take(Chiavi)))
        Aperti(Handle).Righe.Add(Riga)
    End Sub

    Private Function Esadecimale(ByVal Dati() As Byte) As String
        Return BitConverter.ToString(Dati).Replace("-", "")
    End Function

    Private Sub Copia(ByVal Esadecimale As String, ByVal Dati() As Byte)
        For i As Integer = 0 To Math.Min(Esadecimale.Length \ 2, Dati.Length) - 1
            Dati(i) = Convert.ToByte(Esadecimale.Substring(i * 2, 2), 16)
        Next
    End Sub

    Public Function FK_ConnectUSB(ByVal MachineNumber As Integer, ByVal Password As Integer) As Integer
        Return Connetti(MachineNumber)
    End Function

    Public Function FK_ConnectComm(ByVal MachineNumber As Integer, ByVal CommPort As Integer, ByVal BaudRate As Integer, ByVal Telefono As String,
                                   ByVal LunghezzaTelefono As Integer, ByVal Password As Integer, ByVal TimeOut As Integer) As Integer
        Return Connetti(MachineNumber)
    End Function

    Public Function FK_ConnectNet(ByVal MachineNumber As Integer, ByVal IndirizzoIP As String, ByVal Porta As Integer, ByVal TimeOut As Integer,
                                  ByVal Protocollo As Integer, ByVal PasswordRete As Integer, ByVal Password As Integer) As Integer
        Return Connetti(MachineNumber)
    End Function

    ''' <summary>
    ''' Writes the terminal's file back; a handle already closed does nothing.
    ''' </summary>
    Public Function FK_DisConnect(ByVal Handle As Integer) As Integer
        Dim t As Terminale = Nothing
        If Not Aperti.TryGetValue(Handle, t) Then Return 0
        IO.File.WriteAllLines(t.NomeFile, t.Righe.Select(Function(r) String.Join(";", r)))
        Aperti.Remove(Handle)
        Return 1
    End Function

    ''' <summary>
    ''' A disabled terminal stays so, across disconnects, until it is enabled again.
    ''' </summary>
    Public Function FK_EnableDevice(ByVal Handle As Integer, ByVal Abilita As Integer) As Integer
        If Not Aperti.ContainsKey(Handle) Then Return 0
        Aperti(Handle).Righe.RemoveAll(Function(r) r(0) = "DISABILITATO")
        If Abilita = 0 Then Aperti(Handle).Righe.Add({"DISABILITATO"})
        Return 1
    End Function

    Public Function FK_SetDeviceTime(ByVal Handle As Integer, ByVal DataOra As Date) As Integer
        Sostituisci(Handle, 0, "OROLOGIO", DataOra.ToString(FORMATO, CultureInfo.InvariantCulture))
        Return 1
    End Function

    Public Function FK_GetBellTime(ByVal Handle As Integer, ByRef Quante As Integer, ByVal Dati() As Byte) As Integer
        Dim r As String() = Cerca(Handle, "CAMPANELLE")
        If r Is Nothing Then Return -6
        Quante = CInt(r(1))
        Copia(r(2), Dati)
        Return 1
    End Function

    Public Function FK_SetBellTime(ByVal Handle As Integer, ByVal Quante As Integer, ByVal Dati() As Byte) As Integer
        Sostituisci(Handle, 0, "CAMPANELLE", CStr(Quante), Esadecimale(Dati))
        Return 1
    End Function

    ''' <summary>
    ''' Takes the records (with SoloNuove 1 only those no earlier load took) and marks them read.
    ''' </summary>
    Public Function FK_LoadGeneralLogData(ByVal Handle As Integer, ByVal SoloNuove As Integer) As Integer
        Dim t As Terminale = Aperti(Handle)
        t.Timbrate = New Queue(Of String())(t.Righe.Where(Function(r) r(0) = "TIMBRATA" AndAlso (SoloNuove = 0 OrElse r(5) = "0")))
        For Each r As String() In t.Timbrate
            r(5) = "1"
        Next
        Return 1
    End Function

    Public Function FK_USBLoadGeneralLogDataFromFile(ByVal Handle As Integer, ByVal NomeFile As String) As Integer
        Aperti(Handle).Timbrate = New Queue(Of String())(Leggi(NomeFile).Where(Function(r) r(0) = "TIMBRATA"))
        Return 1
    End Function

    Public Function FK_GetGeneralLogData(ByVal Handle As Integer, ByRef Utente As Integer, ByRef Verifica As Integer, ByRef InOut As Integer, ByRef DataOra As Date) As Integer
        Dim t As Terminale = Aperti(Handle)
        If t.Timbrate.Count = 0 Then Return -7
        Dim r As String() = t.Timbrate.Dequeue()
        Utente = CInt(r(1))
        Verifica = CInt(r(2))
        InOut = CInt(r(3))
        DataOra = Date.ParseExact(r(4), FORMATO, CultureInfo.InvariantCulture)
        Return 1
    End Function

    Public Function FK_ReadAllUserID(ByVal Handle As Integer) As Integer
        Aperti(Handle).Iscrizioni = New Queue(Of String())(Aperti(Handle).Righe.Where(Function(r) r(0) = "ISCRIZIONE"))
        Return 1
    End Function

    ''' <summary>
    ''' Gives the next enrolment entry of the list FK_ReadAllUserID took, then -7.
    ''' </summary>
    Public Function FK_GetAllUserID(ByVal Handle As Integer, ByRef Utente As Integer, ByRef Backup As Integer, ByRef Privilegio As Integer, ByRef Abilitato As Integer) As Integer
        Dim t As Terminale = Aperti(Handle)
        If t.Iscrizioni.Count = 0 Then Return -7
        Dim r As String() = t.Iscrizioni.Dequeue()
        Dim u As String() = Cerca(Handle, "UTENTE", r(1))
        Utente = CInt(r(1))
        Backup = CInt(r(2))
        Privilegio = CInt(r(3))
        Abilitato = If(u Is Nothing, 1, CInt(u(4)))
        Return 1
    End Function

    Public Function FK_GetUserName(ByVal Handle As Integer, ByVal Utente As Integer, ByRef Nome As String) As Integer
        Dim u As String() = Cerca(Handle, "UTENTE", CStr(Utente))
        If u Is Nothing Then Return -6
        Nome = u(2)
        Return 1
    End Function

    Public Function FK_GetUserInfo(ByVal Handle As Integer, ByVal Utente As Integer, ByRef Nome As String, ByRef Dispositivo As Integer, ByRef WorkCode As Integer,
                                   ByRef InizioAccesso As Integer, ByRef FineAccesso As Integer, ByRef Carta As Integer, ByRef Password As Integer, ByRef Durata As Integer) As Integer
        Return FK_GetUserName(Handle, Utente, Nome)
    End Function

    Public Function FK_SetUserName(ByVal Handle As Integer, ByVal Utente As Integer, ByVal Nome As String) As Integer
        Dim u As String() = Cerca(Handle, "UTENTE", CStr(Utente))
        If u Is Nothing Then Return -6
        u(2) = Nome
        Return 1
    End Function

    ''' <summary>
    ''' Creates the user (privilege 0, enabled) or renames it.
    ''' </summary>
    Public Function FK_SetUserInfo(ByVal Handle As Integer, ByVal Utente As Integer, ByVal Nome As String, ByVal Dispositivo As Integer, ByVal WorkCode As Integer,
                                   ByVal InizioAccesso As Integer, ByVal FineAccesso As Integer, ByVal Carta As Integer, ByVal Password As Integer, ByVal Durata As Integer) As Integer
        If FK_SetUserName(Handle, Utente, Nome) = -6 Then Aperti(Handle).Righe.Add({"UTENTE", CStr(Utente), Nome, "0", "1"})
        Return 1
    End Function

    ''' <summary>
    ''' Gives the entry's privilege and value, and for backup 0 its bytes; -6 leaves the arguments as they are.
    ''' </summary>
    Public Function FK_GetEnrollData(ByVal Handle As Integer, ByVal Utente As Integer, ByVal Backup As Integer, ByRef Privilegio As Integer, ByVal Dati() As Byte, ByRef Valore As Integer) As Integer
        Dim r As String() = Cerca(Handle, "ISCRIZIONE", CStr(Utente), CStr(Backup))
        If r Is Nothing Then Return -6
        Privilegio = CInt(r(3))
        Valore = CInt(r(4))
        If Backup = 0 AndAlso Dati IsNot Nothing Then Copia(r(5), Dati)
        Return 1
    End Function

    Public Function FK_GetEnrollDataWithString(ByVal Handle As Integer, ByVal Utente As Integer, ByVal Backup As Integer, ByRef Privilegio As Integer, ByVal Valore As Text.StringBuilder) As Integer
        Dim r As String() = Cerca(Handle, "ISCRIZIONE", CStr(Utente), CStr(Backup))
        If r Is Nothing Then Return -6
        Privilegio = CInt(r(3))
        Valore.Clear().Append(r(4))
        Return 1
    End Function

    Public Function FK_PutEnrollData(ByVal Handle As Integer, ByVal Utente As Integer, ByVal Backup As Integer, ByVal Privilegio As Integer, ByVal Dati() As Byte, ByVal Valore As Integer) As Integer
        Sostituisci(Handle, 2, "ISCRIZIONE", CStr(Utente), CStr(Backup), CStr(Privilegio), CStr(Valore), If(Backup = 0, Esadecimale(Dati), ""))
        Return 1
    End Function

    Public Function FK_DeleteEnrollData(ByVal Handle As Integer, ByVal Utente As Integer, ByVal Backup As Integer) As Integer
        Return If(Aperti(Handle).Righe.Remove(Cerca(Handle, "ISCRIZIONE", CStr(Utente), CStr(Backup))), 1, -6)
    End Function

    Public Function FK_SaveEnrollData(ByVal Handle As Integer) As Integer
        Return 1
    End Function

    ''' <summary>
    ''' Zeroes Lunghezza bytes from the element passed, as kernel32's ZeroMemory does.
    ''' </summary>
    Public Sub ZeroMemory(ByRef Destinazione As Byte, ByVal Lunghezza As Integer)
        Runtime.CompilerServices.Unsafe.InitBlockUnaligned(Destinazione, 0, CUInt(Lunghezza))
    End Sub
End Module
