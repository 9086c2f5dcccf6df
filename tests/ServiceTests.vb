''' <summary>
''' Checks the service outside its two runs. It covers get_params reading the config, OnStart
''' turning intervals and switches into timers and flags, and an xml file in the watch folder
''' pausing runs. It also covers PDebug's split between console and log file, send_mail's hand-off
''' to PowerShell, and the Excel timer. Private state is read through TestService.Member, and tests
''' that need live timers pass stopTimers:=False or start a timer themselves.
''' </summary>
Public Class ServiceTests

    <Fact>
    Public Sub GetParamsFillsEveryPropertyFromTheConfig()
        Dim p As New clsParams
        p.get_params()
        Dim database As String = "Data Source=127.0.0.1,14330;Initial Catalog=EDOKA;User ID=edoka;Password=edoka"
        Assert.Equal({database, database, database, "http://127.0.0.1:18080/"}, {p.Connectionstring_EDOKA, p.Connectionstring_Journale, p.Connectionstring_DokTypMapping, p.EntryPoint_IL})
        ' The timer intervals are in seconds here, and OnStart turns them into milliseconds.
        Assert.Equal({20, 30, 2}, {p.BCK_TimerInterval, p.Document_Timerinterval, p.Loglevel})
        Assert.Equal({Data & "watch", Data & "temp", Data & "office", ";5;12;", "0"}, {p.WatchDir, p.TempDir, p.TempDirOffice, p.AsOffice, p.Demo})
        Assert.Equal({"1", Data & "EDKB02DMSIL.log", "1", "1", "7", Data & "ExcelWerte.csv", ""}, {p.Debug, p.LogFilename, p.SendToOnBase, p.updateedoka, p.ExcelDokTyp, p.ExcelCSV, p.KillCmd})
        Assert.True(p.DeleteTempFiles)
    End Sub

    <Fact>
    Public Sub OnStartStartsTimersInMsAndTurnsSwitchesOnOnlyForOne()
        Dim s As New TestService(stopTimers:=False)
        Dim bck As Timers.Timer = s.Member("BCK_Timer")
        Dim dokument As Timers.Timer = s.Member("Dokument_Timer")
        ' Enabled is captured before stopping, so neither timer can fire a run while the
        ' assertions execute.
        Dim started As Boolean() = {bck.Enabled, dokument.Enabled}
        bck.Stop()
        dokument.Stop()
        Assert.Equal({True, True}, started)
        ' The 20 and 30 seconds from the config become 20000 and 30000 ms.
        Assert.Equal({20000.0, 30000.0}, {bck.Interval, dokument.Interval})
        Assert.True(s.Member("debug") AndAlso s.Member("sendtoonbase") AndAlso s.Member("updateedoka"))
        Dim db As clsdb = s.Member("db")
        Assert.Equal({Params.Connectionstring_EDOKA, Params.Connectionstring_DokTypMapping, "1"}, {db.Connectionstring, db.Connectionstring_DokTypMapping, db.Debug})
        ' Only the string 1 turns a switch on, so "true" leaves sendtoonbase False.
        WithSetting("SendToOnBase", "true", Sub() Assert.False(New TestService().Member("sendtoonbase")))
    End Sub

    <Fact>
    Public Sub XmlFileInTheWatchFolderStopsTheRuns()
        Reset()
        AddDokument("W1", "w1.pdf", 1, Nothing, bck:=1)
        Dim s As New TestService()
        ' An xml file appearing here is expected to make the watcher set EventStopped.
        File.WriteAllText(Data & "watch/pause.xml", "")
        Try
            ' The watcher reacts asynchronously, so this polls for up to about ten seconds; once
            ' paused, the BCK handler must journal nothing.
            Assert.True(WaitFor(Function() s.Member("EventStopped")))
            s.BCKTimer_Elapsed(Nothing, Nothing)
            Assert.Empty(Journal("W1"))
        Finally
            ' The file is deleted in Finally, so the pause cannot leak into later tests.
            File.Delete(Data & "watch/pause.xml")
        End Try
    End Sub

    <Fact>
    Public Sub DebugLinesReachTheConsoleAndUpToLogLevelTheLogFile()
        ' A fresh GUID keeps lines from earlier runs in the shared log file from matching.
        Dim mark As String = Guid.NewGuid().ToString()
        Dim console As New StringWriter
        Dim out As TextWriter = System.Console.Out
        System.Console.SetOut(console)
        Try
            Dim s As New TestService()
            ' With Loglevel 2 in the config, level 2 is expected in the log file, and level 3 is
            ' expected on the console but not in the log.
            s.PDebug("Stufe 2 " & mark, 2)
            s.PDebug("Stufe 3 " & mark, 3)
        Finally
            System.Console.SetOut(out)
        End Try
        Assert.Contains("Stufe 3 " & mark, console.ToString())
        Assert.Contains("Stufe 2 " & mark, File.ReadAllText(Params.LogFilename))
        Assert.DoesNotContain("Stufe 3 " & mark, File.ReadAllText(Params.LogFilename))
    End Sub

    <Fact>
    Public Sub SendMailHandsTheFilledTemplateToPowerShell()
        Dim mark As String = Guid.NewGuid().ToString()
        ' Each double quote, dollar sign, backtick and apostrophe becomes a space, so "A" $B turns
        ' into " A   B" in the body.
        Call New TestService().send_mail("Fehler ""A"" $B `C 'D' " & mark)
        Dim mail As String = "-From ""edkb02dmsil@localhost"" -To ""edoka-admin@localhost"" -Subject ""EDKB02DMSIL"" -Body ""Fehler  A   B  C  D  " & mark & """"
        Assert.True(WaitFor(Function() Outbox().Contains(mail)))
    End Sub

    <Fact>
    Public Sub ElapsedExcelTimerRunsItsHandler()
        Dim timer As Timers.Timer = New TestService().Member("ExcelTimer")
        ' The handler is expected to disable the timer, and WaitFor sees that within about ten
        ' seconds.
        timer.Interval = 50
        timer.Enabled = True
        Assert.True(WaitFor(Function() Not timer.Enabled))
    End Sub

End Class
