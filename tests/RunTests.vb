''' <summary>
''' Runs the service's BCK and archive runs end to end against the EDOKA database. Each test empties
''' it with Reset, inserts documents, builds a TestService with its timers stopped and calls
''' BCK_Verarbeitung, DokumentTimer_Elapsed or update_status directly. Documents added with bck:=1
''' are due for the BCK run, and the others have archivieren set for the archive run. Results are
''' read back from il_journal, whose response column Arrived uses to find the JSON stored for each
''' transfer, and from the log file and the outbox.
''' </summary>
Public Class RunTests

    <Fact>
    Public Sub BckRunSendsAPlaceholderPdfForEachPendingDocumentOnce()
        Reset()
        AddDokument("B1", "b1.pdf", 1, Nothing, bck:=1)
        AddDokument("B2", "b2.pdf", 5, Nothing, bck:=1, barcode:="4711")
        Sql("INSERT INTO dokument_attribut VALUES (@p0, @p1, @p2)", "B2", "Filiale", "Bern")
        Dim s As New TestService()
        s.BCK_Verarbeitung()
        For Each id As String In {"B1", "B2"}
            Assert.StartsWith("%PDF", Content(id))
            Assert.Contains("(Dokument-ID: " & id & ") Tj", Content(id))
            ' Only B2 was given a barcode, so the Barcode-Kleber line is expected in its
            ' placeholder alone.
            Assert.Equal(id = "B2", Content(id).Contains("(Barcode-Kleber: 4711) Tj"))
            Assert.Equal({"PDF", "BP" & id, "P" & id}, {Arrived(id).dateiTyp, Arrived(id).bpNummer, Arrived(id).personNummer})
            Assert.Contains("2026", Arrived(id).dokumentDatum)
        Next
        ' Reset maps type n to "Typ" & n, so types 1 and 5 arrive as Typ1 and Typ5.
        Assert.Equal({"Typ1", "Typ5"}, {Arrived("B1").dokumentTyp, Arrived("B2").dokumentTyp})
        Assert.Equal("Filiale", Arrived("B2").attributes.Single().fieldname)
        ' A second run must not resend, so each document still has exactly one journal row
        ' afterwards.
        s.BCK_Verarbeitung()
        Assert.Equal({1, 1}, {Journal("B1").Length, Journal("B2").Length})
    End Sub

    <Fact>
    Public Sub ArchiveRunConvertsOfficeTypesSkipsAFailedOneAndSendsTheOthersAsTheyAre()
        Reset()
        Dim workbook As String = "<?xml version=""1.0""?><?mso-application progid=""Excel.Sheet""?><Workbook xmlns=""urn:schemas-microsoft-com:office:spreadsheet"" xmlns:ss=""urn:schemas-microsoft-com:office:spreadsheet"">" &
            "<Worksheet ss:Name=""S""><Table><Row ss:Index=""2""><Cell ss:Index=""2""><Data ss:Type=""Number"">4711</Data></Cell></Row></Table></Worksheet></Workbook>"
        ' F1's bytes are expected to fail Word conversion. The run must log it, write no journal
        ' row for F1 and still send the other documents.
        AddDokument("F1", "kaputt.docx", 1, {&H50, &H4B, 3, 4, 1, 2})
        AddDokument("A1", "brief.doc", 1, RtfBytes)
        AddDokument("A2", "kunden.xls", 7, Text.Encoding.UTF8.GetBytes(workbook))
        ' These are the same RTF bytes as A1 but with type 5, and they are expected to arrive
        ' unconverted as DOC, so the type decides and not the .doc name.
        AddDokument("A3", "vertrag.doc", 5, RtfBytes)
        AddDokument("A4", "scan.pdf", 1, PdfBytes)
        Dim s As New TestService()
        s.DokumentTimer_Elapsed(Nothing, Nothing)
        Assert.Empty(Journal("F1"))
        Assert.Contains("Fehler::Convert Word", File.ReadAllText(Params.LogFilename))
        Assert.Equal({"PDF", "PDF", "DOC", "PDF"}, {Arrived("A1").dateiTyp, Arrived("A2").dateiTyp, Arrived("A3").dateiTyp, Arrived("A4").dateiTyp})
        Assert.StartsWith("%PDF", Content("A1"))
        Assert.StartsWith("%PDF", Content("A2"))
        Assert.Equal(RtfBytes, Convert.FromBase64String(Arrived("A3").dokumentDatei))
        Assert.Equal(PdfBytes, Convert.FromBase64String(Arrived("A4").dokumentDatei))
        ' The Number cell at row 2, column 2 of the workbook, 4711, is expected as the single
        ' attribute Kundennummer.
        Dim value = Arrived("A2").attributes.Single()
        Assert.Equal({"Kundennummer", "4711"}, {value.fieldname, value.fieldvalue})
        ' With the db connection string cleared, the next run must throw out of the handler, and
        ' EventStopped must stay False.
        CType(s.Member("db"), clsdb).Connectionstring = ""
        Assert.ThrowsAny(Of Exception)(Sub() s.DokumentTimer_Elapsed(Nothing, Nothing))
        Assert.False(s.Member("EventStopped"))
    End Sub

    <Fact>
    Public Sub RefusedAndUnreachableTransfersStayDueAndDemoOnlyWritesTheJson()
        Reset()
        ' Type 9 has no doktyp_mapping row, so the transfer is expected to fail with a fehler
        ' value starting with 1, and a mail is expected.
        AddDokument("T1", "t1.pdf", 9, Nothing, bck:=1)
        Dim s As New TestService()
        s.BCK_Verarbeitung()
        Assert.Equal("1", Journal("T1")(0).Substring(0, 1))
        ' The mail arrives asynchronously, so WaitFor polls the outbox 100 times at 100 ms, about
        ' ten seconds.
        Assert.True(WaitFor(Function() Outbox().Contains("Dokument nicht nach OnBase übergeben: T1")))

        Sql("UPDATE dokument SET dokumenttypnr = 1")
        ' The type is mapped now, but with the entry point changed the retry must also journal
        ' fehler 1, which shows the document stayed due.
        CType(s.Member("Parameters"), clsParams).EntryPoint_IL = "http://127.0.0.1:9/"
        s.BCK_Verarbeitung()
        Assert.Equal("1", Journal("T1")(1).Substring(0, 1))

        ' The setting is read in OnStart, so the service built inside the lambda keeps
        ' SendToOnBase 0 after WithSetting restores the old value.
        WithSetting("SendToOnBase", "0", Sub() s = New TestService())
        s.BCK_Verarbeitung()
        ' In demo mode the run journals fehler 0 with DEMO and the ID and writes the JSON only to
        ' the temp folder.
        Assert.Equal("0:DEMO:T1", Journal("T1")(2))
        Assert.Contains("""dokumentTyp"": ""Typ1""", File.ReadAllText(Data & "temp/T1.json"))
    End Sub

    <Fact>
    Public Sub UpdateStatusTakesTheElevenSixPairIntoHistoryAndDocument()
        Reset()
        AddDokument("S1", "s1.pdf", 1, Nothing, bck:=1)
        ' The third value is the status. S1 has 11 followed by 6, and S2 has 6 but no 11.
        For Each row As Object() In New Object()() {New Object() {1, "S1", 11}, New Object() {2, "S1", 6}, New Object() {3, "S1", 3}, New Object() {4, "S1", 4}, New Object() {5, "S2", 3}, New Object() {6, "S2", 6}}
            Sql("INSERT INTO dokument_status VALUES (@p0, @p1, @p2)", row)
        Next
        Dim s As New TestService()
        s.BCK_Verarbeitung()
        ' The expected 2 is the first value of the row with status 6 that follows S1's 11, and it
        ' is read back as a Long.
        Assert.Equal(2L, Sql("SELECT statusnr FROM dokument WHERE dokumentid = @p0", "S1").Rows(0)(0))
        Dim history As String = "SELECT dokument_statusnr FROM dokument_status_historie WHERE dokumentid = @p0"
        Assert.Equal({2L}, Sql(history, "S1").AsEnumerable().Select(Function(row) CLng(row(0))))
        ' S2 lacks the 11 and 6 pair, so update_status returns 0 and writes no history.
        Assert.Equal(0, s.update_status("S2"))
        Assert.Empty(Sql(history, "S2").Rows)
    End Sub

End Class
