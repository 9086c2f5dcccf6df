''' <summary>
''' The EDOKA database (Connectionstring) and the document-type mapping (Connectionstring_DokTypMapping).
''' A document is due until the IL journal holds a row for it with fehler "0". With Debug "1" an
''' error is appended to Logfile before it is thrown on to the caller.
''' </summary>
Public Class clsdb
    Public Property Connectionstring As String
    Public Property Connectionstring_DokTypMapping As String
    Public Property Debug As String
    Public Property Logfile As String

    ''' <summary>
    ''' The subquery drops a document once the journal has any row for it with fehler '0'. Rows with
    ''' other fehler values do not drop it, so a document whose transfer failed is returned again on
    ''' the next query.
    ''' </summary>
    Private Const NotDone As String = " AND dokumentid NOT IN (SELECT dokumentid FROM il_journal WHERE fehler = '0')"

    Public Function Get_Pendente_BCK() As DataTable
        ' COALESCE turns a NULL barcodenr into an empty string, so callers read text rather than
        ' DBNull.
        Return Get_Table(Connectionstring, "SELECT dokumentid, COALESCE(barcodenr, '') AS barcodenr FROM dokument WHERE bck = 1" & NotDone)
    End Function

    Public Function Get_Archivdokumente() As DataTable
        Return Get_Table(Connectionstring, "SELECT dokumentid FROM dokument WHERE archivieren = 1" & NotDone)
    End Function

    Public Function Get_Dokument(dokumentid As String) As DataTable
        Return Get_Table(Connectionstring, "SELECT dokumentid, dokumentname, dokumenttypnr FROM dokument WHERE dokumentid = @dokumentid", "@dokumentid", dokumentid)
    End Function

    Public Sub Get_From_DB(dokumentid As String, filename As String)
        Dim table As DataTable = Get_Table(Connectionstring, "SELECT dokument FROM dokument WHERE dokumentid = @dokumentid", "@dokumentid", dokumentid)
        ' Only the first row is used. An unknown dokumentid throws before any file is written, and
        ' an existing file at filename is overwritten.
        File.WriteAllBytes(filename, table.Rows(0)("dokument"))
    End Sub

    ''' <summary>Table 0: Dokumenttyp (the OnBase type mapped from dokumenttypnr, "" when none), BPNummer,
    ''' PersonNummer, Dokumentdatum. Table 1: the attributes as fieldname, fieldvalue.</summary>
    Public Function Get_OnBase_Datastream(dokumentid As String) As DataSet
        Dim ds As New DataSet
        Dim header As DataTable = Get_Table(Connectionstring, "SELECT dokumenttypnr, bpnummer AS BPNummer, personnummer AS PersonNummer, dokumentdatum AS Dokumentdatum FROM dokument WHERE dokumentid = @dokumentid", "@dokumentid", dokumentid)
        ' The column is added after the fill, as a String column, and is filled row by row below.
        header.Columns.Add("Dokumenttyp")
        For Each row As DataRow In header.Rows
            ' Each header row gets its own lookup in the mapping database. Of several mappings the
            ' first one returned wins, and none gives an empty string.
            Dim mapping As DataTable = Get_Table(Connectionstring_DokTypMapping, "SELECT onbase_dokumenttyp FROM doktyp_mapping WHERE dokumenttypnr = @dokumenttypnr", "@dokumenttypnr", row("dokumenttypnr"))
            row("Dokumenttyp") = If(mapping.Rows.Count > 0, mapping.Rows(0)(0), "")
        Next
        ds.Tables.Add(header)
        ds.Tables.Add(Get_Table(Connectionstring, "SELECT fieldname, fieldvalue FROM dokument_attribut WHERE dokumentid = @dokumentid", "@dokumentid", dokumentid))
        Return ds
    End Function

    Public Sub Update_EDOKA_IL_Status(dokumentid As String, response As String, fehler As String)
        ' This inserts rather than updates, so the journal keeps every attempt. One row with
        ' fehler '0' is enough for NotDone to drop the document from the pending queries.
        Execute("INSERT INTO il_journal (dokumentid, response, fehler) VALUES (@dokumentid, @response, @fehler)", "@dokumentid", dokumentid, "@response", response, "@fehler", fehler)
    End Sub

    Public Function Get_Status(dokumentid As String) As DataTable
        Return Get_Table(Connectionstring, "SELECT dokument_statusnr, status_bezeichnungnr FROM dokument_status WHERE dokumentid = @dokumentid ORDER BY dokument_statusnr", "@dokumentid", dokumentid)
    End Function

    Public Sub insert_history_status(dokument_statusnr As Integer, dokumentid As String)
        Execute("INSERT INTO dokument_status_historie (dokument_statusnr, dokumentid) VALUES (@dokument_statusnr, @dokumentid)", "@dokument_statusnr", dokument_statusnr, "@dokumentid", dokumentid)
    End Sub

    Public Sub update_dokument(statusnr As Integer, dokumentid As String)
        Execute("UPDATE dokument SET statusnr = @statusnr WHERE dokumentid = @dokumentid", "@statusnr", statusnr, "@dokumentid", dokumentid)
    End Sub

    ''' <summary>Runs a statement on Connectionstring; parameters go as name, value, name, value...</summary>
    Friend Sub Execute(sql As String, ParamArray parameters() As Object)
        ' This always runs on Connectionstring, never on the mapping database. Being Friend, it
        ' lets clsexcel write attributes through the same logging and rethrow path.
        Run(Connectionstring, sql, parameters, Sub(cmd) cmd.ExecuteNonQuery())
    End Sub

    Private Function Get_Table(connection As String, sql As String, ParamArray parameters() As Object) As DataTable
        Dim table As New DataTable
        ' Run has already opened the connection, so Fill uses it as it is, and the Using in Run
        ' closes it afterwards.
        Run(connection, sql, parameters, Sub(cmd) Call New SqlDataAdapter(cmd).Fill(table))
        Return table
    End Function

    Private Sub Run(connection As String, sql As String, parameters() As Object, action As Action(Of SqlCommand))
        Try
            Using conn As New SqlConnection(connection), cmd As New SqlCommand(sql, conn)
                ' Parameters come as name/value pairs: with four items, i takes 0 and 2. An empty
                ' array runs no pass (0 To -2), and a trailing name without a value is skipped.
                For i As Integer = 0 To parameters.Length - 2 Step 2
                    cmd.Parameters.AddWithValue(parameters(i), parameters(i + 1))
                Next
                conn.Open()
                action(cmd)
            End Using
        Catch ex As Exception
            If (Debug = "1") Then
                Try
                    ' A failure to write the log is swallowed, so the exception that reaches the
                    ' caller is the original one.
                    File.AppendAllText(Logfile, Now.ToString("u") & " - clsdb: " & ex.Message & vbCrLf)
                Catch
                End Try
            End If
            ' Throw without an argument rethrows with the original stack trace.
            Throw
        End Try
    End Sub
End Class
