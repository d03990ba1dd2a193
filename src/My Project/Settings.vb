Namespace My

    ''' <summary>
    ''' The program's settings, read from the applicationSettings section of its config.
    ''' </summary>
    Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Public Shared ReadOnly Property [Default] As MySettings = CType(Synchronized(New MySettings()), MySettings)

        ''' <summary>
        ''' How many worker threads run activities, at most one per processor.
        ''' </summary>
        <Global.System.Configuration.ApplicationScopedSetting(), Global.System.Configuration.DefaultSettingValue("2")>
        Public ReadOnly Property WorkerThreads() As Integer
            Get
                Return CType(Me("WorkerThreads"), Integer)
            End Get
        End Property

    End Class

    Friend Module MySettingsProperty

        Friend ReadOnly Property Settings() As MySettings
            Get
                Return MySettings.Default
            End Get
        End Property

    End Module

End Namespace
