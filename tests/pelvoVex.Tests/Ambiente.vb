<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Each test runs in a new working directory, where the stand-in terminals keep their files, with
''' the terminals of App.config loaded: 1 (USB), 2 (network), 3 (serial, no file unless a test
''' writes one) and a bad entry.
''' </summary>
Public MustInherit Class Ambiente
    Implements IDisposable
    Private ReadOnly Iniziale As String = Environment.CurrentDirectory
    Private ReadOnly Cartella As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())

    Protected Sub New()
        Directory.CreateDirectory(Cartella)
        Environment.CurrentDirectory = Cartella
        ConfigurazioneIniziale()
        mPassEncryptKey = 0
        utenti.Clear()
        timbrate.Clear()
    End Sub

    Protected Shared Sub Terminale(ByVal Numero As Integer, ParamArray Righe() As String)
        File.WriteAllLines("terminale_" & Numero & ".txt", Righe)
    End Sub

    ''' <summary>
    ''' Terminal 1 holds three records of user 1 around the first days of December, terminal 2 one
    ''' record of user 2.
    ''' </summary>
    Protected Shared Sub Timbrature()
        Terminale(1, "UTENTE;1;Rossi Mario;0;1", "TIMBRATA;1;1;0;2026-11-30 23:59:59;0",
                  "TIMBRATA;1;1;0;2026-12-01 09:05:03;0", "TIMBRATA;1;1;1;2026-12-05 23:59:59;0")
        Terminale(2, "UTENTE;2;Bianchi Anna;0;1", "TIMBRATA;2;15;0;2026-12-06 00:00:00;0")
    End Sub

    Protected Shared Function Utente(ByVal Codice As Integer, ByVal Nome As String, ByVal Carta As String, ByVal Password As String) As garvarenUtenti
        Return New garvarenUtenti With {.EnrollNumber = Codice, .UserName = Nome, .CardID = Carta, .Password = Password}
    End Function

    Protected Shared Function Letti(ByVal Lista As List(Of garvarenUtenti)) As String()
        Return Lista.Select(Function(u) $"{u.EnrollNumber} {u.UserName} {u.MachinePrivilege} {u.Disabled} {u.CardID} {u.Password}").ToArray()
    End Function

    Protected Shared Function Lette(ByVal Lista As List(Of garvarenTimbrate)) As String()
        Return Lista.Select(Function(t) $"{t.EnrollNumber} {t.Data:dd/MM/yyyy} {t.ora} {t.CardID} {t.Verifica} {t.InOut} {t.Dispositivo} {t.Nome}").ToArray()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Environment.CurrentDirectory = Iniziale
        Directory.Delete(Cartella, True)
    End Sub
End Class

''' <summary>
''' Runs ConfigurazioneIniziale in a domain whose program config is the file given.
''' </summary>
Public Class Dominio
    Inherits MarshalByRefObject

    Public Shared Function Terminali(ByVal FileConfig As String) As String
        Dim Setup As New AppDomainSetup With {.ApplicationBase = AppDomain.CurrentDomain.BaseDirectory, .ConfigurationFile = FileConfig}
        Dim Altro As AppDomain = AppDomain.CreateDomain("config", Nothing, Setup)
        Try
            Return CType(Altro.CreateInstanceAndUnwrap(GetType(Dominio).Assembly.FullName, GetType(Dominio).FullName), Dominio).Carica()
        Finally
            AppDomain.Unload(Altro)
        End Try
    End Function

    Public Function Carica() As String
        ConfigurazioneIniziale()
        Return String.Join("|", Dispositivi.Select(Function(d) $"{d.NumeroDispositivo} {d.TipoConnessione} {d.IndirizzoIP} {d.Porta} {d.Ubicazione} {d.taRead_OnlyNewRecords}"))
    End Function
End Class

''' <summary>
''' A selector that is no ComboBox, used late-bound through edit.Items and editvalue.
''' </summary>
Public Class Selettore
    Public Class Editor
        Public Items As New List(Of String)
    End Class
    Public edit As New Editor
    Public editvalue As String
End Class
