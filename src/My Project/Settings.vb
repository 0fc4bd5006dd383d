Namespace My
    Partial Friend NotInheritable Class MySettings
        ' Mono 6.8's settings provider hands back the default of every user-scoped setting even when
        ' the program's config holds a value, so the values in the program's config are set again here.
        Private Sub MySettings_SettingsLoaded(sender As Object, e As Configuration.SettingsLoadedEventArgs) Handles Me.SettingsLoaded
            Dim sezione = TryCast(Configuration.ConfigurationManager.GetSection("userSettings/pelvoVex.My.MySettings"), Configuration.ClientSettingsSection)
            If sezione Is Nothing Then Return
            For Each voce As Configuration.SettingElement In sezione.Settings
                PropertyValues(voce.Name).SerializedValue = voce.Value.ValueXml.InnerText
                PropertyValues(voce.Name).Deserialized = False
            Next
        End Sub
    End Class
End Namespace
