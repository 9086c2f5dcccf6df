Namespace My

    Partial Friend NotInheritable Class MySettings
        Inherits ApplicationSettingsBase

        Private Shared defaultInstance As MySettings = CType(Synchronized(New MySettings()), MySettings)

        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                Return defaultInstance
            End Get
        End Property

        <ApplicationScopedSetting> Public ReadOnly Property Debug As String
            Get
                Return CType(Me("Debug"), String)
            End Get
        End Property
        <ApplicationScopedSetting> Public ReadOnly Property SendMail_PS As String
            Get
                Return CType(Me("SendMail_PS"), String)
            End Get
        End Property
        <ApplicationScopedSetting> Public ReadOnly Property Sender As String
            Get
                Return CType(Me("Sender"), String)
            End Get
        End Property
        <ApplicationScopedSetting> Public ReadOnly Property Recipient As String
            Get
                Return CType(Me("Recipient"), String)
            End Get
        End Property
        <ApplicationScopedSetting> Public ReadOnly Property SendMailPath As String
            Get
                Return CType(Me("SendMailPath"), String)
            End Get
        End Property
        <ApplicationScopedSetting> Public ReadOnly Property SendMailFile As String
            Get
                Return CType(Me("SendMailFile"), String)
            End Get
        End Property
        <ApplicationScopedSetting, SettingsSerializeAs(SettingsSerializeAs.Xml)> Public ReadOnly Property SendMailCmd As String
            Get
                Return CType(Me("SendMailCmd"), String)
            End Get
        End Property
        <ApplicationScopedSetting> Public ReadOnly Property LogLevel As Integer
            Get
                Return CType(Me("LogLevel"), Integer)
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
