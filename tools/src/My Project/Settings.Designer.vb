Namespace My
    ''' <summary>
    ''' The settings of the tools library (Settings.settings); it holds no setting of its own.
    ''' </summary>
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings()), MySettings)

        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                Return defaultInstance
            End Get
        End Property
    End Class

    Friend Module MySettingsProperty
        Friend ReadOnly Property Settings() As Global.tools.My.MySettings
            Get
                Return Global.tools.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
