''' <summary>
''' Plain holder for the tool's settings. The setters do no checks, so any value, including Nothing
''' or an empty string, is stored as given.
''' </summary>
Public Class clsParams
    Private mConnectionstring_EDOKA As String
    Private mconnectionstring_Journale As String
    Private mEntrypPoint_IL As String
    Private mBCK_TimerInterval As Integer
    Private mDocument_TimerInterval As Integer
    Private mWachDir As String
    Private mmTempDir As String
    Private mTempDirOffice As String
    Private mAsOffice As String
    Private mdemo As String

    Public Property Connectionstring_EDOKA As String
        Get
            Return mConnectionstring_EDOKA
        End Get
        Set(value As String)
            mConnectionstring_EDOKA = value
        End Set
    End Property
    Public Property Connectionstring_Journale As String
        Get
            Return mconnectionstring_Journale
        End Get
        Set(value As String)
            mconnectionstring_Journale = value
        End Set
    End Property
    Public Property EntryPoint_IL As String
        Get
            Return mEntrypPoint_IL
        End Get
        Set(value As String)
            mEntrypPoint_IL = value
        End Set
    End Property

    Public Property BCK_TimerInterval As Integer
        Get
            Return mBCK_TimerInterval
        End Get
        Set(value As Integer)
            mBCK_TimerInterval = value
        End Set
    End Property
    Public Property Document_Timerinterval As Integer
        Get
            Return mDocument_TimerInterval
        End Get
        Set(value As Integer)
            mDocument_TimerInterval = value
        End Set
    End Property
    Public Property WachDir As String
        Get
            Return mWachDir
        End Get
        Set(value As String)
            mWachDir = value
        End Set
    End Property
    Public Property TempDir As String
        Get
            Return mmTempDir
        End Get
        Set(ByVal Value As String)
            mmTempDir = Value
        End Set
    End Property


    Public Property TempDirOffice As String
        Get
            Return mTempDirOffice
        End Get
        Set(ByVal Value As String)
            mTempDirOffice = Value
        End Set
    End Property

    Public Property AsOffice As String
        Get
            Return mAsOffice
        End Get
        Set(ByVal Value As String)
            mAsOffice = Value
        End Set
    End Property


    Public Property Demo As String
        Get
            Return mdemo
        End Get
        Set(value As String)
            mdemo = value
        End Set
    End Property

    ''' <summary>
    ''' Copies every setting into this instance. Call it before reading any property, because until
    ''' then the strings are Nothing and both intervals are 0.
    ''' </summary>
    Public Sub get_params()

        Connectionstring_EDOKA = My.Settings.Connectionstring_EDOKA
        Connectionstring_Journale = My.Settings.Connectionstring_Journale
        EntryPoint_IL = My.Settings.Entrypoint_IL
        ' CInt rounds a fractional value to the nearest even integer (2.5 becomes 2) and throws if
        ' the setting cannot be converted, so a bad interval setting fails here.
        BCK_TimerInterval = CInt(My.Settings.BCK_Intervall)
        Document_Timerinterval = CInt(My.Settings.Dokument_Intervall)
        WachDir = My.Settings.Watch_Dir
        TempDir = My.Settings.TempDir
        TempDirOffice = My.Settings.TempDirOffice
        AsOffice = My.Settings.OfficeFormat
        ' Demo keeps the raw setting string; nothing here turns it into a Boolean.
        Demo = My.Settings.Demo


    End Sub
End Class
