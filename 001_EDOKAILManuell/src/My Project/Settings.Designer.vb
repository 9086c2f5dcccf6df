Namespace My

    Partial Friend NotInheritable Class MySettings
        Inherits ApplicationSettingsBase

        Private Shared defaultInstance As MySettings = CType(Synchronized(New MySettings()), MySettings)

        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                Return defaultInstance
            End Get
        End Property

        <ApplicationScopedSetting> Public ReadOnly Property Connectionstring_EDOKA As String
            Get
                Return CType(Me("Connectionstring_EDOKA"), String)
            End Get
        End Property
        <ApplicationScopedSetting> Public ReadOnly Property Connectionstring_Journale As String
            Get
                Return CType(Me("Connectionstring_Journale"), String)
            End Get
        End Property
        <ApplicationScopedSetting> Public ReadOnly Property Connectionstring_DokTypMapping As String
            Get
                Return CType(Me("Connectionstring_DokTypMapping"), String)
            End Get
        End Property
        <ApplicationScopedSetting> Public ReadOnly Property Entrypoint_IL As String
            Get
                Return CType(Me("Entrypoint_IL"), String)
            End Get
        End Property
        <ApplicationScopedSetting> Public ReadOnly Property BCK_Intervall As String
            Get
                Return CType(Me("BCK_Intervall"), String)
            End Get
        End Property
        <ApplicationScopedSetting> Public ReadOnly Property Dokument_Intervall As String
            Get
                Return CType(Me("Dokument_Intervall"), String)
            End Get
        End Property
        <ApplicationScopedSetting> Public ReadOnly Property Watch_Dir As String
            Get
                Return CType(Me("Watch_Dir"), String)
            End Get
        End Property
        <ApplicationScopedSetting> Public ReadOnly Property TempDir As String
            Get
                Return CType(Me("TempDir"), String)
            End Get
        End Property
        <ApplicationScopedSetting> Public ReadOnly Property TempDirOffice As String
            Get
                Return CType(Me("TempDirOffice"), String)
            End Get
        End Property
        <ApplicationScopedSetting> Public ReadOnly Property OfficeFormat As String
            Get
                Return CType(Me("OfficeFormat"), String)
            End Get
        End Property
        <ApplicationScopedSetting> Public ReadOnly Property Demo As String
            Get
                Return CType(Me("Demo"), String)
            End Get
        End Property
        <ApplicationScopedSetting> Public ReadOnly Property Debug As String
            Get
                Return CType(Me("Debug"), String)
            End Get
        End Property
        <ApplicationScopedSetting> Public ReadOnly Property LogFilename As String
            Get
                Return CType(Me("LogFilename"), String)
            End Get
        End Property
        <ApplicationScopedSetting> Public ReadOnly Property SendToOnBase As String
            Get
                Return CType(Me("SendToOnBase"), String)
            End Get
        End Property
        <ApplicationScopedSetting> Public ReadOnly Property UpdateEDOKA As String
            Get
                Return CType(Me("UpdateEDOKA"), String)
            End Get
        End Property
        <ApplicationScopedSetting> Public ReadOnly Property ExcelDokTyp As String
            Get
                Return CType(Me("ExcelDokTyp"), String)
            End Get
        End Property
        <ApplicationScopedSetting> Public ReadOnly Property ExcelCSV As String
            Get
                Return CType(Me("ExcelCSV"), String)
            End Get
        End Property
        <ApplicationScopedSetting> Public ReadOnly Property KillCmd As String
            Get
                Return CType(Me("KillCmd"), String)
            End Get
        End Property
        <ApplicationScopedSetting> Public ReadOnly Property LogLevel As Integer
            Get
                Return CType(Me("LogLevel"), Integer)
            End Get
        End Property
        <ApplicationScopedSetting> Public ReadOnly Property DeleteTempFiles As Boolean
            Get
                Return CType(Me("DeleteTempFiles"), Boolean)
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
