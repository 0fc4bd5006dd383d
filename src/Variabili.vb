''' <summary>
''' Holds the types and module-wide state shared by the terminal routines: connection and user-type
''' enums, structures for a device, a user, a punch and an alarm time, and public lists that R701
''' fills and returns. Because these fields belong to a module, every caller in the program shares
''' one utenti list, one timbrate list and one fnCommHandleIndex.
''' </summary>
Public Module Variabili
    Public Enum eConnessione
        usb = 0
        ''' <summary>
        ''' R701 passes this value unchanged as the first argument of _Device_Connect.
        ''' </summary>
        lan = &H2
    End Enum
    Public Enum eTipoUtente
        Standard = 0
        Amministratore = 1
    End Enum


    Public Structure garvarenDevice
        Public TipoConnessione As eConnessione
        Public NumeroDispositivo As Integer
        Public TipoProtocolloLAN As Byte
        Public IndirizzoIP As String
        Public taRead_OnlyNewRecords As Boolean
        Public Ubicazione As String
        Public Porta As Integer
    End Structure
    Public Structure garvarenUtenti
        Public EnrollNumber As Integer
        Public UserName As String
        Public CardID As String
        Public Password As String
        Public Impronta As String
        Public Disabled As Integer
        Public MachinePrivilege As Integer
        Public parStringa As String
        Public Stringa() As Byte
    End Structure
    Public Structure garvarenTimbrate
        Public EnrollNumber As Integer
        Public Data As Date
        Public ora As String
        Public CardID As Integer
        Public Verifica As Integer
        Public InOut As Integer
        Public Dispositivo As Integer
        Public Nome As String


    End Structure
    Public Structure garvarenAllarmi
        Dim Ora As Byte
        Dim Minuti As Byte
        Dim Attiva As Boolean
    End Structure
    ''' <summary>
    ''' Presenze_Ricevi returns this list after running _ClearRecords and _ReadRecords.
    ''' </summary>
    Public timbrate As New List(Of garvarenTimbrate)
    Public utenti As New List(Of garvarenUtenti)
    Public allarmi As New List(Of garvarenAllarmi)
    Public Dispositivi() As garvarenDevice
    ''' <summary>
    ''' R701 passes this to _Device_Disconnect and _SetDateTime in place of a device number.
    ''' </summary>
    Public fnCommHandleIndex As Integer

End Module
