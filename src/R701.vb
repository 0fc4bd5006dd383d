''' <summary>
''' Exchanges users, attendance punches and the clock with a terminal described by a garvarenDevice.
''' Each public method formats the address with FormattaIp and opens a link with _Device_Connect,
''' using the device's connection type, number and port. It acts only if that call returns 0, then
''' calls _Device_Disconnect with the shared fnCommHandleIndex whether or not the link opened. Data
''' moves through the module lists utenti and timbrate rather than through the device calls' return
''' values. The read methods call _User_ClearList or _ClearRecords first, then return those shared
''' lists.
''' </summary>
Public Class R701

    ''' <summary>
    ''' Returns True only when _Device_Connect reports 0; any exception while connecting or writing
    ''' yields False. The terminal is disconnected in either case.
    ''' </summary>
    Public Function Utenti_Invia(ByVal Dispositivo As garvarenDevice, ByVal Listautenti As List(Of garvarenUtenti)) As Boolean
        Utenti_Invia = True
        Dim strIpLeft As String = ""
        strIpLeft = FormattaIp(Dispositivo.IndirizzoIP)
        ' Listautenti reaches the device write only through the shared utenti field, because
        ' _User_WriteRecords is given just the device number.
        utenti = Listautenti
        Try

            Utenti_Invia = (_Device_Connect(Dispositivo.TipoConnessione, Dispositivo.NumeroDispositivo, 0, 0, 5000, strIpLeft, Dispositivo.Porta, 0, 0) = 0)

            If Utenti_Invia Then

                _User_WriteRecords(Dispositivo.NumeroDispositivo)
            End If


        Catch ex As Exception
            Utenti_Invia = False

        Finally
            _Device_Disconnect(fnCommHandleIndex)
        End Try

    End Function


    Public Function Utenti_Ricevi(ByVal Dispositivo As garvarenDevice) As List(Of garvarenUtenti)


        _User_ClearList()
        Dim strIpLeft As String = ""
        strIpLeft = FormattaIp(Dispositivo.IndirizzoIP)
        If (_Device_Connect(Dispositivo.TipoConnessione, Dispositivo.NumeroDispositivo, 0, 0, 5000, strIpLeft, Dispositivo.Porta, 0, 0) = 0) Then
            _User_ReadRecords(Dispositivo.NumeroDispositivo, True)

        End If

        _Device_Disconnect(fnCommHandleIndex)


        ' This is returned even when the connection fails, so a failed link is not reported
        ' separately from the list contents.
        Utenti_Ricevi = utenti

    End Function
    Public Function Presenze_Ricevi(ByVal Dispositivo As garvarenDevice, ByVal SoloNuove As Boolean) As List(Of garvarenTimbrate)

        _ClearRecords()
        Dim strIpLeft As String = ""
        strIpLeft = FormattaIp(Dispositivo.IndirizzoIP)
        If (_Device_Connect(Dispositivo.TipoConnessione, Dispositivo.NumeroDispositivo, 0, 0, 5000, strIpLeft, Dispositivo.Porta, 0, 0) = 0) Then
            _ReadRecords(SoloNuove, False, Dispositivo.NumeroDispositivo, 0, "", "")

        End If
        _Device_Disconnect(fnCommHandleIndex)

        Presenze_Ricevi = timbrate

    End Function
    Public Sub Imposta_DataORa(ByVal Dispositivo As garvarenDevice, ByVal DataOra As DateTime)

        Dim strIpLeft As String = ""
        strIpLeft = FormattaIp(Dispositivo.IndirizzoIP)

        If (_Device_Connect(Dispositivo.TipoConnessione, Dispositivo.NumeroDispositivo, 0, 0, 5000, strIpLeft, Dispositivo.Porta, 0, 0) = 0) Then

            ' Unlike the other device calls in this class, this one takes the shared handle index
            ' instead of the device number.
            _SetDateTime(fnCommHandleIndex, DataOra)
        End If

        _Device_Disconnect(fnCommHandleIndex)


    End Sub
End Class
