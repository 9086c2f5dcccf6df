' Runs as a Windows service that periodically moves documents out of the EDOKA database to an
' archive interface endpoint. One timer builds placeholder PDFs for pending barcode documents. The
' other fetches archive documents, turns Word and Excel files into PDF through Office automation
' or copies other files unchanged, and posts each one as Base64 inside a JSON record. Per-document
' state passes through instance fields in a fixed order: file path, Base64 text and file type are
' set before Create_OnBase_Datastream fills JsonString, which Transfer_Onbase then sends. Both
' timers share the EventStopped flag so that only one run works at a time, and failures are
' reported through a generated PowerShell mail script.
Imports System.ServiceProcess
Imports System.Data
Imports System.Data.SqlClient
Imports System.Text
Imports System.IO
Imports System.Drawing

Imports System.Threading
Imports Microsoft.Office.Interop
Imports System.Runtime.InteropServices

Imports Syncfusion.Pdf
Imports Syncfusion.Pdf.Parsing
Imports Syncfusion.Pdf.Interactive
Imports Syncfusion.Pdf.Graphics
Imports Syncfusion.Licensing

Imports System.Net
Imports Newtonsoft.Json


Partial Public Class EDKB02DMSIL
    Inherits System.ServiceProcess.ServiceBase
    Private components As System.ComponentModel.IContainer
    Private StopThread As Boolean = False
    Private WithEvents BCK_Timer As New System.Timers.Timer()
    Private WithEvents Dokument_Timer As New System.Timers.Timer()
    Private Watch_Directory As String
    Private FileWatch As New FileSystemWatcher()
    ''' <summary>
    ''' Shared busy flag. Either timer run sets it while working, and the file watcher sets it for
    ''' .IND or .XML files. While it is True, both timer handlers return without doing anything.
    ''' </summary>
    Private EventStopped As Boolean = False
    Private db As clsdb = New clsdb()
    ''' <summary>
    ''' These hand-off fields, with OutputFile and OnBaseFiletype, are written by one step and read
    ''' by the next. The processing loops must therefore keep the order: convert, encode, build
    ''' JSON, transfer.
    ''' </summary>
    Private Base64_File As String
    Private JsonString As String
    Private fileextension As String
    Private OutputFile As String
    ''' <summary>
    ''' SendRequest sets this to "0" after a completed HTTP exchange and to "1" after any exception.
    ''' Transfer_Onbase reads it right after that call.
    ''' </summary>
    Private SendError As String = ""
    Private debug As Boolean = False
    Private logfile As String = ""
    Private sendtoonbase As Boolean = False
    Private updateedoka As Boolean = False
    Private OnBaseFiletype As String = ""
    ''' <summary>
    ''' Office automation instances are created at the start of each archive run and used by
    ''' Convert_Word and Convert_Excel. They are quit and released at the end of the run.
    ''' </summary>
    Private WordApp As Microsoft.Office.Interop.Word.Application
    Private ExcelApp As Microsoft.Office.Interop.Excel.Application
    Private Parameters As clsParams = New clsParams()


    Public Sub New()
        Me.InitializeComponent()
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If (disposing) Then
            If (Not (Me.components) Is Nothing) Then
                Me.components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub


    ''' <summary>
    ''' Runs the service code as an ordinary process. OnStart is called directly, and the main
    ''' thread sleeps in an endless loop so the timer and watcher callbacks, which run on pool
    ''' threads, keep firing.
    ''' </summary>
    <MTAThread()> _
    Shared Sub Main()
        Dim service As EDKB02DMSIL = New EDKB02DMSIL()
        service.OnStart({""})
        Do
            Thread.Sleep(2000)
        Loop

    End Sub

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(EDKB02DMSIL))
        Me.ServiceName = "EDKB02DMSIL"
    End Sub

    Protected Overrides Sub OnStart(ByVal args() As String)
        Try
            ' Parameters must be loaded first, because every value below, including the timer
            ' intervals, comes from them.
            Parameters.get_params()

            ' Intervals are configured in seconds; for example, a value of 300 becomes 300000 ms.
            BCK_Timer.Interval = Parameters.BCK_TimerInterval * 1000
            Dokument_Timer.Interval = Parameters.Document_Timerinterval * 1000

            BCK_Timer.Enabled = True
            BCK_Timer.Start()

            Dokument_Timer.Enabled = True
            Dokument_Timer.Start()

            ' These string flags count as on only when exactly "1". Any other value, including an
            ' empty one, turns the feature off.
            debug = (Parameters.Debug = "1")
            logfile = Parameters.LogFilename
            sendtoonbase = (Parameters.SendToOnBase = "1")
            updateedoka = (Parameters.updateedoka = "1")

            db.Connectionstring = Parameters.Connectionstring_EDOKA
            db.Connectionstring_DokTypMapping = Parameters.Connectionstring_DokTypMapping
            db.Debug = Parameters.Debug
            db.Logfile = Parameters.LogFilename

            SyncfusionLicenseProvider.RegisterLicense("YOUR_SYNCFUSION_LICENSE_KEY")

            Watch_Directory = Parameters.WatchDir
            ' Watching starts only if the directory could be assigned to the watcher. If that
            ' fails, nothing is reported and the timers still run.
            If (Init_Filewatcher()) Then Start_Watching()

        Catch ex As Exception
            ' Rethrowing makes a startup failure reach the service host rather than leaving a
            ' running service without configuration.
            Throw
        End Try

    End Sub


    Protected Overrides Sub OnStop()


    End Sub
    Public Sub BCKTimer_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles BCK_Timer.Elapsed

        ' The busy flag is checked and set under the lock, so the two timers cannot both enter.
        ' The run itself happens outside the lock, and Finally clears the flag even when
        ' processing throws.
        SyncLock Me
            If (EventStopped) Then
                Exit Sub
            End If
            ' The log level is re-read from settings on every tick, so PDebug's threshold follows
            ' changes to the settings without a restart.
            Parameters.Loglevel = My.Settings.LogLevel
            Parameters.Debug = My.Settings.Debug

            EventStopped = True
        End SyncLock
        Try
            BCK_Verarbeitung()
        Finally
            EventStopped = False
        End Try

    End Sub
    Public Sub DokumentTimer_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles Dokument_Timer.Elapsed
        ' Same gate as BCKTimer_Elapsed: if a barcode run is in progress, this tick is skipped,
        ' not queued.
        SyncLock Me
            If (EventStopped) Then
                Exit Sub
            End If

            Parameters.Loglevel = My.Settings.LogLevel
            Parameters.Debug = My.Settings.Debug
            EventStopped = True
        End SyncLock
        Try
            Archivierung_Verarbeitung()
        Finally
            EventStopped = False
        End Try

    End Sub

    Public Sub send_mail(ErrorText As String)

        Dim sendmail_ps As String
        ' Backtick, dollar sign and both quote characters are replaced by spaces. The text is
        ' pasted into a PowerShell script, where these characters would change quoting or trigger
        ' expansion.
        Dim errtxt As String = ErrorText
        If (errtxt IsNot Nothing) Then
            For Each c As Char In "`$""'"
                errtxt = errtxt.Replace(c, " "c)
            Next
        End If

        ' The script template comes from settings, with the &sender&, &recipient& and &body&
        ' markers filled in. It is written to SendMailPath plus SendMailFile, replacing the
        ' previous script, and then passed to PowerShell with SendMailCmd in front. Process.Start
        ' does not wait for the script to finish.
        sendmail_ps = My.Settings.SendMail_PS
        sendmail_ps = sendmail_ps.Replace("&sender&", My.Settings.Sender)
        sendmail_ps = sendmail_ps.Replace("&recipient&", My.Settings.Recipient)
        sendmail_ps = sendmail_ps.Replace("&body&", errtxt)

        Dim ma As New System.IO.StreamWriter(My.Settings.SendMailPath & My.Settings.SendMailFile)
        ma.Write(sendmail_ps)
        ma.Close()
        sendmail_ps = My.Settings.SendMailCmd
        sendmail_ps = sendmail_ps & My.Settings.SendMailPath & My.Settings.SendMailFile
        PDebug("Mailversand: " & sendmail_ps, 1)
        'Text-Datei übergeben, die das Skript enthält.
        Process.Start("powershell.exe", sendmail_ps)

    End Sub

    Public Sub deleteTempFiles()

        ' Clears only the top-level files of TempDir and TempDirOffice. A failed deletion, such as
        ' a file still locked, is ignored so one file cannot stop the cleanup. Because this runs
        ' at the start of each run, output from the previous run stays on disk until then.
        If (Parameters.DeleteTempFiles = True) Then
            Dim sPath As String = Parameters.TempDir
            For Each foundFile As String In _
                        System.IO.Directory.GetFiles(sPath, "*.*", _
                        System.IO.SearchOption.TopDirectoryOnly)
                Try

                    System.IO.File.Delete(foundFile)
                Catch ex As Exception
                End Try

            Next


            sPath = Parameters.TempDirOffice
            For Each foundFile As String In _
                        System.IO.Directory.GetFiles(sPath, "*.*", _
                        System.IO.SearchOption.TopDirectoryOnly)
                Try

                    System.IO.File.Delete(foundFile)
                Catch ex As Exception
                End Try

            Next
        End If

    End Sub
    ''' <summary>
    ''' Builds a placeholder PDF for each pending barcode document and sends it. One Try wraps the
    ''' whole loop, so an exception on one row ends the run for all remaining rows and sends a
    ''' single mail.
    ''' </summary>
    Public Sub BCK_Verarbeitung()
        Try
            PDebug("BCK verarbeiten", 1)
            deleteTempFiles()

            ' Every placeholder is a PDF, so the type is fixed once for this run. Convert_Doc
            ' changes this field during the archive run.
            OnBaseFiletype = "PDF"
            Dim DokTable As DataTable = db.Get_Pendente_BCK

            For Each row As DataRow In DokTable.Rows

                ' This path must match the one Create_BCK_Dummy saves to, because the Base64 step
                ' reads the file from here.
                OutputFile = Parameters.TempDir + "\" + row("dokumentid") + ".pdf"
                PDebug("Generiertes PDF: " & OutputFile, 1)

                ' A False result, meaning the PDF was not created, skips the row without a mail;
                ' only the debug log records it.
                If (Create_BCK_Dummy(row("dokumentid"), row("barcodenr"))) Then

                    ' Base64Datei erzeugen
                    PDebug("Base-64 Convert", 2)
                    Base64_File = ConvertFileToBase64(OutputFile)
                    ' OnBaseDatensatz erzeugen
                    JsonString = ""
                    PDebug("Create OnBase-Daten", 2)
                    Create_OnBase_Datastream(row("dokumentid"))
                    PDebug(JsonString, 3)
                    If (JsonString <> "") Then
                        ' Übertragung OnBase    
                        If (Transfer_Onbase(row("dokumentid")) = True) Then
                            ' The status history and the document row are updated only when
                            ' updateedoka is on and the transfer returned True. A failed transfer
                            ' sends a mail instead.
                            If (updateedoka) Then
                                ' Status EDOKA aktualisieren            
                                PDebug("Update EDOKA-Datenbank", 2)
                                Dim StatusID As Integer
                                ' update_status returns 0 when no matching status pair exists, and
                                ' that 0 is passed on to update_dokument unchanged.
                                StatusID = update_status(row("dokumentid"))
                                ' Dokumentdaten aktualisieren
                                db.update_dokument(StatusID, row("dokumentid"))
                            End If
                        Else
                            send_mail("Dokument nicht nach OnBase übergeben: " + row("dokumentid"))
                        End If
                    End If
                End If

            Next
            PDebug("BCK verarbeiten ende", 1)


        Catch ex As Exception
            PDebug(ex.Message, 1)
            send_mail(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Processes archive documents using Office instances created for this run only. Each row has
    ''' its own Try, so a failing document sends a mail and the loop moves on to the next one.
    ''' </summary>
    Public Sub Archivierung_Verarbeitung()

        WordApp = New Microsoft.Office.Interop.Word.Application
        ExcelApp = New Microsoft.Office.Interop.Excel.Application
        PDebug("Standard verarbeiten", 1)

        deleteTempFiles()

        Dim Doktmp As DataTable
        Dim DokTable As DataTable = db.Get_Archivdokumente()


        For Each row As System.Data.DataRow In DokTable.Rows
            Try
                ' Dokument lesen
                Doktmp = db.Get_Dokument(row("dokumentid"))
                ' Rows(0) requires Get_Dokument to return at least one row. For Excel documents of
                ' the configured type, cell values are first read through clsexcel from a
                ' downloaded copy. Convert_Doc then downloads the same document again to the same
                ' path before converting it.
                If (Doktmp.Rows(0).Item("dokumenttypnr") = Parameters.ExcelDokTyp) Then
                    Dim excelobj As New clsexcel(Parameters.ExcelCSV)
                    excelobj.Connectionstring = Parameters.Connectionstring_EDOKA
                    excelobj.dokumenttypnr = Parameters.ExcelDokTyp
                    excelobj.CSVPath = Parameters.ExcelCSV

                    fileextension = GetDocType(Doktmp.Rows(0).Item("dokumentname"))
                    PDebug(fileextension, 2)
                    Dim docfile As String
                    docfile = Parameters.TempDirOffice + "\" + row("dokumentid") + "." + fileextension
                    If (System.IO.File.Exists(docfile)) Then
                        System.IO.File.Delete(docfile)
                        Thread.Sleep(500)
                    End If

                    db.Get_From_DB(row("dokumentid"), docfile)
                    excelobj.Excelfile = docfile
                    excelobj.Get_Excel_Values(row("dokumentid"))
                End If

                ' Convert_Doc returns "" on a failed conversion and Nothing after an exception,
                ' and VB treats Nothing as equal to "", so both skip the send.
                Dim SendFile As String = Convert_Doc(row("dokumentid"))

                If (SendFile <> "") Then

                    ' Base64Datei erzeugen
                    PDebug("Base-64 Convert", 2)
                    Base64_File = ConvertFileToBase64(SendFile)
                    ' OnBaseDatensatz erzeugen
                    JsonString = ""
                    PDebug("Create OnBase-Daten", 2)
                    Create_OnBase_Datastream(row("dokumentid"))
                    ' Übertragung OnBase
                    If (JsonString <> "") Then
                        PDebug(JsonString, 3)
                        If (Transfer_Onbase(row("dokumentid")) = True) Then
                            If (updateedoka) Then
                                ' Status EDOKA aktualisieren
                                PDebug("Update EDOKA-Datenbank", 2)
                                Dim StatusID As Integer
                                StatusID = update_status(row("dokumentid"))
                                ' Dokumentdaten aktualisieren
                                db.update_dokument(StatusID, row("dokumentid"))
                            End If
                        Else
                            send_mail("Dokument nicht nach OnBase übergeben: " + row("dokumentid"))
                        End If
                    End If


                End If
            Catch ex As Exception
                send_mail(ex.Message)
            End Try
        Next

        ' Word beenden
        WordApp.Quit(False)
        ' Both Office instances are quit after the loop, and their COM references are released
        ' explicitly before the fields are cleared.
        ExcelApp.Quit()
        Marshal.ReleaseComObject(WordApp)
        Marshal.ReleaseComObject(ExcelApp)
        ExcelApp = Nothing
        WordApp = Nothing

        ' An optional command from the parameters runs after the release; an empty value means no
        ' command is run.
        If (Parameters.KillCmd <> "") Then
            Process.Start(Parameters.KillCmd)
        End If
        PDebug("Standard verarbeiten ende", 1)
    End Sub

    Function Create_BCK_Dummy(Dokumentid As String, barcodenr As String) As Boolean

        Try

            Dim doc As PdfDocument = New PdfDocument()
            'Add a page to the document
            Dim page As PdfPage = doc.Pages.Add()
            'Create PDF graphics for the page
            Dim graphics As PdfGraphics = page.Graphics

            'Set the standard font
            Dim font As PdfFont = New PdfStandardFont(PdfFontFamily.Helvetica, 20)

            'Draw the text
            If (barcodenr = "") Then
                ' An empty barcode number produces the two-line text for a document that was not
                ' scanned. Otherwise a third line shows the barcode label number. The text is
                ' Helvetica 20 at y positions 0, 50 and 75 on one page.
                graphics.DrawString("Bedingt retournierbares-Dokument - nicht eingescannt", font, PdfBrushes.Black, New PointF(0, 0))
                graphics.DrawString("Dokument-ID: " + Dokumentid, font, PdfBrushes.Black, New PointF(0, 50))
            Else
                graphics.DrawString("EDOKA-Barcode-Dokument - noch nicht eingescannt", font, PdfBrushes.Black, New PointF(0, 0))
                graphics.DrawString("Dokument-ID: " + Dokumentid, font, PdfBrushes.Black, New PointF(0, 50))
                graphics.DrawString("Barcode-Kleber: " + barcodenr, font, PdfBrushes.Black, New PointF(0, 75))
            End If

            ' Saved as TempDir\<id>.pdf, replacing any earlier file with that name. Close(True)
            ' frees the document's resources, and any exception in this method becomes False.
            doc.Save(Parameters.TempDir & "\" & Dokumentid & ".pdf")
            doc.Close(True)
            PDebug("Dummy-PDF erfolgreich erstellt: " & Parameters.TempDir & "\" & Dokumentid & ".pdf", 3)

            Return True


        Catch
            PDebug("Dummy-PDF konnte nicht erstellt werden", 1)
            Return False

        End Try

    End Function

    Public Function update_status(ByVal dokumentid As String) As Integer

        ' Walks the document's status rows in table order. A row with status 3 makes the first row
        ' with status 4 or 5 the result; a row with status 11 makes the first row with status 6
        ' the result. The chosen row goes into the history and its dokument_statusnr is returned.
        ' Example with (status, nr) pairs (11,70), (3,71), (6,72), (5,73): the walk stops at the
        ' 11 row and returns 72, even though a 5 row exists. With no match, the result is 0 and no
        ' history is written.
        Dim statusnr As Integer = 0

        Dim tmpstatustable As DataTable = db.Get_Status(dokumentid)

        For i As Integer = 0 To tmpstatustable.Rows.Count - 1
            If tmpstatustable.Rows(i).Item("status_bezeichnungnr") = 3 Then
                For j As Integer = 0 To tmpstatustable.Rows.Count - 1
                    If (tmpstatustable.Rows(j).Item("status_bezeichnungnr") = 4 Or tmpstatustable.Rows(j).Item("status_bezeichnungnr") = 5) Then
                        db.insert_history_status(tmpstatustable.Rows(j).Item("dokument_statusnr"), dokumentid)
                        statusnr = tmpstatustable.Rows(j).Item("dokument_statusnr")
                        Return statusnr
                    End If
                Next
            End If
            If tmpstatustable.Rows(i).Item("status_bezeichnungnr") = 11 Then
                For j As Integer = 0 To tmpstatustable.Rows.Count - 1
                    If (tmpstatustable.Rows(j).Item("status_bezeichnungnr") = 6) Then
                        db.insert_history_status(tmpstatustable.Rows(j).Item("dokument_statusnr"), dokumentid)
                        statusnr = tmpstatustable.Rows(j).Item("dokument_statusnr")
                        Return statusnr
                    End If
                Next
            End If
        Next

        Return statusnr
    End Function
    Private Sub Create_OnBase_Datastream(dokumentid As String)

        ' Table 0 must hold at least one row with the header fields, and each row of table 1
        ' becomes one fieldname/fieldvalue attribute. The caller must set Base64_File and
        ' OnBaseFiletype before this runs. The indented JSON is left in JsonString for
        ' Transfer_Onbase.
        Dim OnBaseDS As DataSet = db.Get_OnBase_Datastream(dokumentid)
        Dim OnBaseDok As New OnBaseDokument
        OnBaseDok.dokumentTyp = OnBaseDS.Tables(0).Rows(0)("Dokumenttyp")
        OnBaseDok.bpNummer = OnBaseDS.Tables(0).Rows(0)("BPNummer")
        OnBaseDok.personNummer = OnBaseDS.Tables(0).Rows(0)("PersonNummer")
        OnBaseDok.dokumentDatei = Base64_File

        OnBaseDok.dokumentDatum = OnBaseDS.Tables(0).Rows(0)("Dokumentdatum")
        ' The type is upper-cased here, so a stored extension such as "pdf" or "docx" is sent as
        ' PDF or DOCX.
        OnBaseDok.dateiTyp = UCase(OnBaseFiletype)

        Dim AttributeList As New List(Of attribute)
        For Each row As DataRow In OnBaseDS.Tables(1).Rows
            AttributeList.Add(New attribute With {
                    .fieldname = row("fieldname"),
                    .fieldvalue = row("fieldvalue")
                })
        Next
        OnBaseDok.attributes = AttributeList
        JsonString = JsonConvert.SerializeObject(OnBaseDok, Formatting.Indented)

    End Sub
    Public Function ConvertFileToBase64(fileName As String) As String
        Dim base64 As String = ""
        ' A missing file yields "" rather than an error, and that empty string still goes into the
        ' JSON record. The whole file is read into memory, and Base64 grows it by a third; for
        ' example, 3000 bytes become 4000 characters.
        If My.Computer.FileSystem.FileExists(fileName) Then
            Using fs As FileStream = New FileStream(fileName, FileMode.Open)
                Dim br As BinaryReader = New BinaryReader(fs)
                Dim imageData As Byte() = br.ReadBytes(fs.Length)
                base64 = Convert.ToBase64String(imageData)
                fs.Close()
            End Using
        End If

        Return base64
    End Function
    Public Function Transfer_Onbase(dokumentid As String) As Boolean
        Dim result As Boolean
        Try
            PDebug("Transfer OnBase", 2)
            ' With sending on, the JSON is posted as UTF-8. The response text, or the exception
            ' message on failure, is stored together with the SendError flag. The result is True
            ' only when SendError is "0".
            If (sendtoonbase) Then
                PDebug("OnBase", 3)
                Dim Entrypoint As New Uri(Parameters.EntryPoint_IL)
                Dim jsonDataBytes As Byte() = System.Text.Encoding.UTF8.GetBytes(JsonString)
                Dim returnString As String = Me.SendRequest(Entrypoint, jsonDataBytes, "application/json", "POST")
                PDebug("IL-Response", 3)
                PDebug(returnString, 1)
                PDebug("JSON-Datei: " & Parameters.TempDir & "\" & dokumentid & ".json", 2)
                ' The JSON record is kept in TempDir as <id>.json in both modes and stays there
                ' until a later temp cleanup.
                System.IO.File.WriteAllText(Parameters.TempDir & "\" & dokumentid & ".json", JsonString)
                ' Update EDOKA-Status
                PDebug("Status in EDOKA-Journal nachführen", 2)
                db.Update_EDOKA_IL_Status(dokumentid, returnString, SendError)
                If (SendError = "1") Then
                    Return False
                Else
                    Return True
                End If
            Else
                PDebug("Kein OnBase-Transfer", 1)
                PDebug("JSON-Datei: " & Parameters.TempDir & "\" & dokumentid & ".json", 1)
                System.IO.File.WriteAllText(Parameters.TempDir & "\" & dokumentid & ".json", JsonString)
                ' Without sending, a DEMO: marker with status "0" is recorded, and the document
                ' counts as transferred.
                db.Update_EDOKA_IL_Status(dokumentid, "DEMO:" & dokumentid, "0")
                result = True
            End If
            PDebug("Ende Transfer OnBase", 1)
        Catch
            ' Any exception here, including a failed file write or status update, makes the
            ' transfer count as failed.
            result = False
        End Try
        Return result
    End Function
    Private Function SendRequest(uri As Uri, jsonDataBytes As Byte(), contentType As String, method As String) As String
        Dim retval As String

        ' ContentLength is set before the request stream is opened, and the response is read while
        ' that stream's Using block is still open. GetResponse raises an exception for HTTP error
        ' statuses, so those also reach the Catch: SendError becomes "1" and the exception message
        ' is returned in place of a body.
        Dim req As WebRequest = WebRequest.Create(uri)
        req.ContentLength = jsonDataBytes.Length
        req.ContentType = contentType
        req.Method = method


        Try
            Using stream = req.GetRequestStream()
                stream.Write(jsonDataBytes, 0, jsonDataBytes.Length)
                stream.Close()

                Using responseStream = req.GetResponse().GetResponseStream()
                    Using reader = New StreamReader(responseStream)
                        retval = reader.ReadToEnd()

                    End Using
                End Using
            End Using
            SendError = "0"
            Return retval


        Catch wx As Exception
            SendError = "1"
            Return wx.Message
        End Try
    End Function
    Private Function Init_Filewatcher() As Boolean
        Try
            ' Assigning a missing or invalid directory throws, which returns False and leaves the
            ' watcher off. Only the top folder is watched, for every file name.
            FileWatch.Path = Watch_Directory
            FileWatch.IncludeSubdirectories = False
            FileWatch.Filter = "*.*"
            Return True
        Catch ex As Exception
            Return False
        End Try

    End Function
    Private Function Start_Watching() As Boolean
        Try
            ' Handlers are attached before EnableRaisingEvents is set, so no event is raised
            ' before they exist.
            AddHandler FileWatch.Created, AddressOf OnFileEvent
            AddHandler FileWatch.Renamed, AddressOf OnFileEventRename

            FileWatch.EnableRaisingEvents = True
            Return True
        Catch ex As Exception
            Return False
        End Try

    End Function
    Private Sub OnFileEvent(ByVal source As Object, ByVal e As FileSystemEventArgs)

        ' Events are ignored while the busy flag is set. For a created file whose last four
        ' characters are .IND or .XML, compared case-insensitively, the handler sets the busy
        ' flag, and both timer handlers skip their runs while it stays set.
        If (EventStopped) Then
            Exit Sub
        End If
        If ((UCase(Microsoft.VisualBasic.Right(e.FullPath, 4)) = ".IND") Or (UCase(Microsoft.VisualBasic.Right(e.FullPath, 4)) = ".XML")) Then
            FileWatch.EnableRaisingEvents = False
            EventStopped = True
            FileWatch.EnableRaisingEvents = True
        End If

    End Sub


    Private Sub OnFileEventRename(ByVal source As Object, ByVal e As RenamedEventArgs)

    End Sub
    Public Function Convert_Doc(dokumentid As String) As String
        Dim docfile As String
        Try

            PDebug("Start Convert Doc", 2)
            Dim Doktmp As DataTable = db.Get_Dokument(dokumentid)
            PDebug("Dok Read OK", 2)

            fileextension = GetDocType(Doktmp.Rows(0).Item("dokumentname"))
            PDebug(fileextension, 2)
            ' The stored file is downloaded to TempDirOffice as <id>.<extension>, with the
            ' extension taken from the document name. Any older copy is deleted first.
            docfile = Parameters.TempDirOffice & "\" & dokumentid + "." + fileextension

            If (System.IO.File.Exists(docfile)) Then
                System.IO.File.Delete(docfile)
                Thread.Sleep(500)
            End If

            db.Get_From_DB(dokumentid, docfile)

            OutputFile = ""

            ' The extension is compared in upper case. The return value is the path of the file to
            ' send, and OnBaseFiletype is set to match it.
            Select Case UCase(fileextension)
                Case "DOC", "DOCX", "DOCM", "DOT", "DOTX", "DOTM"

                    OutputFile = Parameters.TempDir & "\" & dokumentid + ".pdf"
                    ' AsOffice is a semicolon-delimited list of document type numbers, matched
                    ' with a semicolon on each side. With ";12;30;", type 12 matches but 1 or 2 do
                    ' not, and the first and last entries match only if the list starts and ends
                    ' with a semicolon. Matching types are sent in their Office format instead of
                    ' PDF.
                    If (Parameters.AsOffice.IndexOf(";" & Doktmp.Rows(0).Item("dokumenttypnr").ToString & ";") > -1) Then
                        OutputFile = Parameters.TempDir & "\" & dokumentid + "." + fileextension
                        OnBaseFiletype = fileextension
                        FileCopy(docfile, OutputFile)
                        PDebug("Datei kopieren: " & docfile & " nach " & OutputFile, 2)
                        Return OutputFile

                    End If
                    PDebug("Word-Dokument konvertieren: " & docfile & " nach " & OutputFile, 2)
                    OnBaseFiletype = "PDF"
                    ' A failed conversion returns "", which makes the caller skip the send.
                    If (Convert_Word(docfile, OutputFile) = True) Then

                        Return OutputFile

                    Else
                        Return ""
                    End If

                Case "XLS", "XLSX", "XLSM", "XLT", "XLTX", "XLTM"

                    OutputFile = Parameters.TempDir & "\" & dokumentid + ".pdf"
                    If (Parameters.AsOffice.IndexOf(";" & Doktmp.Rows(0).Item("dokumenttypnr").ToString & ";") > -1) Then
                        OutputFile = Parameters.TempDir & "\" & dokumentid + "." + fileextension
                        OnBaseFiletype = fileextension
                        FileCopy(docfile, OutputFile)
                        PDebug("Datei kopieren: " & docfile & " nach " & OutputFile, 2)
                        Return OutputFile

                    End If
                    PDebug("Excel-Dokument konvertieren: " & docfile & " nach " & OutputFile, 2)
                    OnBaseFiletype = "PDF"
                    If (Convert_Excel(docfile, OutputFile) = True) Then

                        Return OutputFile

                    Else
                        Return ""
                    End If
                ' These and all other extensions are copied unchanged to TempDir and sent with
                ' their own extension as the file type.
                Case "PDF", "JPG", "TIF"
                    OutputFile = Parameters.TempDir & "\" & dokumentid + "." + fileextension
                    OnBaseFiletype = fileextension
                    FileCopy(docfile, OutputFile)
                    PDebug("Datei kopieren: " & docfile & " nach " & OutputFile, 2)
                    Return OutputFile

                Case Else
                    OutputFile = Parameters.TempDir & "\" & dokumentid + "." + fileextension
                    OnBaseFiletype = fileextension
                    FileCopy(docfile, OutputFile)
                    PDebug("Datei kopieren: " & docfile & " nach " & OutputFile, 2)
                    Return OutputFile

            End Select

        Catch wx As Exception
            PDebug(wx.Message, 1)
        End Try

    End Function
    ''' <summary>
    ''' Watchdog timers for the Office conversions. Each conversion arms its timer with 40 seconds,
    ''' and a successful conversion disables it. If a timer elapses, it kills every process named
    ''' winword or excel on the machine, not only the instance started here, and then disables
    ''' itself.
    ''' </summary>
    Private WithEvents WordTimer As New System.Timers.Timer()
    Private WithEvents ExcelTimer As New System.Timers.Timer()
    Public Sub WordTimer_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles WordTimer.Elapsed
        Dim allWords() As Process = System.Diagnostics.Process.GetProcessesByName("winword")
        For Each Process As System.Diagnostics.Process In allWords
            Process.Kill()
        Next
        WordTimer.Enabled = False
    End Sub
    Public Sub ExcelTimer_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles ExcelTimer.Elapsed
        Dim allExcels() As Process = System.Diagnostics.Process.GetProcessesByName("excel")
        For Each Process As System.Diagnostics.Process In allExcels
            Process.Kill()
        Next
        ExcelTimer.Enabled = False
    End Sub
    Public Function Convert_Word(filename As String, outputfile As String) As Boolean

        WordTimer.Interval = 40000
        WordTimer.Enabled = True

        Try
            ' Opens the file through the run's shared Word instance, exports it to PDF and closes
            ' the document without saving.
            Dim d As Microsoft.Office.Interop.Word.Document = WordApp.Documents.Open(filename)
            d.ExportAsFixedFormat(outputfile, Microsoft.Office.Interop.Word.WdExportFormat.wdExportFormatPDF)
            d.Close(False)

            WordTimer.Enabled = False
            Return True
        Catch ex As Exception
            PDebug("Fehler::Convert Word: " & ex.Message, 1)
            ' As in Convert_Excel, the next document gets a new Word instance.
            WordApp = New Microsoft.Office.Interop.Word.Application
            Return False
        End Try

    End Function
    Public Function Convert_Excel(filename As String, outputfile As String) As Boolean

        ExcelTimer.Interval = 40000
        ExcelTimer.Enabled = True

        Try
            ' Any workbooks still open are closed before the new file is opened, because the
            ' export works on the active workbook.
            If ExcelApp.Workbooks.Count > 0 Then
                For I = 1 To ExcelApp.Workbooks.Count
                    ExcelApp.Workbooks(I).Close(False)
                Next
            End If

            ExcelApp.Workbooks.Open(filename)
            ExcelApp.ActiveWorkbook.ExportAsFixedFormat(Microsoft.Office.Interop.Excel.XlFixedFormatType.xlTypePDF, outputfile, Microsoft.Office.Interop.Excel.XlFixedFormatQuality.xlQualityStandard)
            ExcelApp.ActiveWorkbook.Close(False)

            ExcelTimer.Enabled = False
            Thread.Sleep(1000)
            Return True
        Catch ex As Exception
            PDebug("Fehler::Convert Excel: " & ex.Message, 1)
            ' On failure, a new Excel instance replaces the old reference. If creating it also
            ' fails, ExcelApp stays Nothing.
            ExcelApp = Nothing
            Try
                ExcelApp = New Microsoft.Office.Interop.Excel.Application
            Catch
            End Try
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Returns the text after the last dot, keeping its case: "Brief.v2.docx" gives "docx", and a
    ''' name without a dot comes back whole.
    ''' </summary>
    Function GetDocType(ByVal Filename As String) As String

        Dim strname() As String
        strname = Split(Filename, ".")
        GetDocType = strname(UBound(strname))

    End Function
    Public Sub PDebug(istring As String, loglevel As Integer)
        ' Every message is prefixed with the current local time in sortable format. When debug is
        ' on, it always goes to the console. It is appended to the log file only if a file name is
        ' set and loglevel is at or below Parameters.Loglevel, so level 1 messages are the ones
        ' logged most often. Write errors are ignored.
        Dim curdate As String = Now.ToString("u")

        istring = curdate & " - " & istring
        If (debug = True) Then
            Console.WriteLine(istring)

            If (logfile <> "") Then
                Try
                    If (loglevel <= Parameters.Loglevel) Then
                        FileOpen(1, logfile, OpenMode.Append)
                        WriteLine(1, istring)
                        FileClose(1)
                    End If

                Catch
                End Try

            End If
        End If


    End Sub

End Class
