''' <summary>
''' Assigns myADcontroller a new ADController built from the master preferences' Exchange domain,
''' user, password and server.
''' </summary>
Public Class SettingsHelper

    Public Shared Sub CheckSettings()
        Dim pref As DB.Master.PreferencesData = MasterDB.Preferences.Instance
        myADcontroller = New ADController(pref.ExchangeDomain, pref.ExchangeUser, pref.ExchangePassword, pref.ExchangeServer, "")
        pref = Nothing
    End Sub

End Class
