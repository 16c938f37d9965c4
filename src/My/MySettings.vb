Namespace My
    ''' <summary>
    ''' The settings class behind My.Settings. The program keeps its own settings in mivoVan.json,
    ''' so it holds none.
    ''' </summary>
    Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Public Shared ReadOnly Property [Default] As MySettings = CType(Synchronized(New MySettings()), MySettings)
    End Class
End Namespace
