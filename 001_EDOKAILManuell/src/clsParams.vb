''' <summary>
''' Plain holder for the tool's settings. The setters do no checks, so any value, including Nothing
''' or an empty string, is stored as given.
''' </summary>
Public Class clsParams
    ''' <summary>
    ''' Before get_params runs, besides the Nothing strings and 0 intervals, Loglevel is also 0 and
    ''' DeleteTempFiles is False, since these are the language defaults for Integer and Boolean
    ''' fields.
    ''' </summary>
    Private mConnectionstring_EDOKA As String
    Private mconnectionstring_Journale As String
    Private mEntryPoint_IL As String
    ''' <summary>
    ''' Both interval fields are Integer and are filled only through CInt in get_params. A stored
    ''' setting of 2.5 therefore ends up here as 2.
    ''' </summary>
    Private mBCK_TimerInterval As Integer
    Private mDocument_TimerInterval As Integer
    Private mWatchDir As String
    Private mTempDir As String
    Private mTempDirOffice As String
    Private mAsOffice As String
    ''' <summary>
    ''' Demo, Debug, SendToOnBase and updateedoka are kept as strings, not Booleans. Any on/off test
    ''' is left to the caller's string comparison, so casing and spacing in the setting matter
    ''' there.
    ''' </summary>
    Private mdemo As String
    Private mDebug As String
    Private mLogFilename As String
    Private mSendToOnBase As String
    Private mupdateedoka As String
    Private mConnectionstring_DokTypMapping As String
    Private mLoglevel As Integer
    Private mDeleteTempFiles As Boolean
    Private mExcelDokTyp As String
    Private mExcelCSV As String
    Private mKillCmd As String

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
            Return mEntryPoint_IL
        End Get
        Set(value As String)
            mEntryPoint_IL = value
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
    ''' <summary>
    ''' The property spells Timerinterval differently from the field. Visual Basic identifiers are
    ''' case-insensitive, so callers may use either casing and reach the same member.
    ''' </summary>
    Public Property Document_Timerinterval As Integer
        Get
            Return mDocument_TimerInterval
        End Get
        Set(value As Integer)
            mDocument_TimerInterval = value
        End Set
    End Property
    Public Property WatchDir As String
        Get
            Return mWatchDir
        End Get
        Set(value As String)
            mWatchDir = value
        End Set
    End Property
    Public Property TempDir As String
        Get
            Return mTempDir
        End Get
        Set(ByVal Value As String)
            ' Value here and value in the other setters are the same kind of parameter. ByVal is
            ' the default, so the two styles behave identically.
            mTempDir = Value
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
    Public Property Debug As String
        Get
            Return mDebug
        End Get
        Set(value As String)
            mDebug = value
        End Set
    End Property
    Public Property LogFilename As String
        Get
            Return mLogFilename
        End Get
        Set(value As String)
            mLogFilename = value
        End Set
    End Property
    Public Property SendToOnBase As String
        Get
            Return mSendToOnBase
        End Get
        Set(value As String)
            mSendToOnBase = value
        End Set
    End Property
    Public Property updateedoka As String
        Get
            Return mupdateedoka
        End Get
        Set(value As String)
            mupdateedoka = value
        End Set
    End Property
    Public Property Connectionstring_DokTypMapping As String
        Get
            Return mConnectionstring_DokTypMapping
        End Get
        Set(value As String)
            mConnectionstring_DokTypMapping = value
        End Set
    End Property
    ''' <summary>
    ''' Loglevel has no range check, so negative or very large levels are accepted and stored
    ''' unchanged.
    ''' </summary>
    Public Property Loglevel As Integer
        Get
            Return mLoglevel
        End Get
        Set(value As Integer)
            mLoglevel = value
        End Set
    End Property
    Public Property DeleteTempFiles As Boolean
        Get
            Return mDeleteTempFiles
        End Get
        Set(value As Boolean)
            mDeleteTempFiles = value
        End Set
    End Property
    ''' <summary>
    ''' ExcelDokTyp and ExcelCSV are plain text. Nothing here opens, parses or validates the files
    ''' or values they name.
    ''' </summary>
    Public Property ExcelDokTyp As String
        Get
            Return mExcelDokTyp
        End Get
        Set(value As String)
            mExcelDokTyp = value
        End Set
    End Property
    Public Property ExcelCSV As String
        Get
            Return mExcelCSV
        End Get
        Set(value As String)
            mExcelCSV = value
        End Set
    End Property
    ''' <summary>
    ''' KillCmd is only stored as a string. This class never runs the command.
    ''' </summary>
    Public Property KillCmd As String
        Get
            Return mKillCmd
        End Get
        Set(value As String)
            mKillCmd = value
        End Set
    End Property

    ''' <summary>
    ''' Copies every setting into this instance. Call it before reading any property, because until
    ''' then the strings are Nothing and both intervals are 0.
    ''' </summary>
    Public Sub get_params()

        ' Every value goes through the public setter rather than the private field. Any logic
        ' added to a setter later will therefore also run while loading.
        Connectionstring_EDOKA = My.Settings.Connectionstring_EDOKA
        Connectionstring_Journale = My.Settings.Connectionstring_Journale
        EntryPoint_IL = My.Settings.Entrypoint_IL
        ' CInt rounds a fractional value to the nearest even integer (2.5 becomes 2) and throws if
        ' the setting cannot be converted, so a bad interval setting fails here.
        BCK_TimerInterval = CInt(My.Settings.BCK_Intervall)
        ' This line runs only if the previous CInt succeeded. If that conversion throws, the first
        ' three properties are already set and every later one keeps its default. A caller that
        ' catches the error is left with a partly loaded object.
        Document_Timerinterval = CInt(My.Settings.Dokument_Intervall)
        ' Directory settings are copied verbatim. No trailing separator is added, and nothing
        ' checks that the folders exist.
        WatchDir = My.Settings.Watch_Dir
        TempDir = My.Settings.TempDir
        TempDirOffice = My.Settings.TempDirOffice
        AsOffice = My.Settings.OfficeFormat
        ' Demo keeps the raw setting string; nothing here turns it into a Boolean.
        Demo = My.Settings.Demo
        Debug = My.Settings.Debug
        LogFilename = My.Settings.LogFilename
        SendToOnBase = My.Settings.SendToOnBase
        updateedoka = My.Settings.UpdateEDOKA
        Connectionstring_DokTypMapping = My.Settings.Connectionstring_DokTypMapping
        ' Loglevel and DeleteTempFiles are assigned without CInt or CBool. They rely on the
        ' settings already having, or implicitly converting to, Integer and Boolean.
        Loglevel = My.Settings.LogLevel
        DeleteTempFiles = My.Settings.DeleteTempFiles
        ExcelDokTyp = My.Settings.ExcelDokTyp
        ExcelCSV = My.Settings.ExcelCSV
        ' KillCmd is the last value copied. A failure in any earlier conversion therefore leaves
        ' it Nothing.
        KillCmd = My.Settings.KillCmd


    End Sub
End Class
