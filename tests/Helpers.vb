''' <summary>The service started as Main starts it, its timers stopped unless asked, so that only the test's calls run.</summary>
Public Class TestService
    Inherits EDKB02DMSIL

    Public Sub New(Optional stopTimers As Boolean = True)
        OnStart({""})
        If stopTimers Then
            Member("BCK_Timer").Stop()
            Member("Dokument_Timer").Stop()
        End If
    End Sub

    ''' <summary>A private field or WithEvents member of the service.</summary>
    Public ReadOnly Property Member(name As String) As Object
        Get
            Dim field As FieldInfo = GetType(EDKB02DMSIL).GetField(name, BindingFlags.NonPublic Or BindingFlags.Instance)
            If field IsNot Nothing Then Return field.GetValue(Me)
            Return GetType(EDKB02DMSIL).GetProperty(name, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(Me)
        End Get
    End Property
End Class

Public Module Helpers
    Public Const Data As String = "/var/lib/edkb02dmsil/"
    Public ReadOnly Params As New clsParams
    Public ReadOnly PdfBytes As Byte() = Text.Encoding.ASCII.GetBytes("%PDF-1.4 Testdokument")
    Public ReadOnly RtfBytes As Byte() = Text.Encoding.ASCII.GetBytes("{\rtf1\ansi Testbrief}")

    Sub New()
        Params.get_params()
    End Sub

    ''' <summary>Runs action with a setting of part 001 changed.</summary>
    Public Sub WithSetting(name As String, value As String, action As Action)
        Dim settings As ApplicationSettingsBase = GetType(clsParams).Assembly.GetType("EDOKA_IL_Manuell.My.MySettings").GetProperty("Default").GetValue(Nothing)
        Dim old As Object = settings(name)
        settings(name) = value
        Try
            action()
        Finally
            settings(name) = old
        End Try
    End Sub

    ''' <summary>Runs a statement on the EDOKA database with the values as @p0, @p1, ...</summary>
    Public Function Sql(statement As String, ParamArray values() As Object) As DataTable
        Dim table As New DataTable
        Using conn As New SqlConnection(Params.Connectionstring_EDOKA), cmd As New SqlCommand(statement, conn)
            For i As Integer = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, If(values(i), DBNull.Value))
            Next
            Call New SqlDataAdapter(cmd).Fill(table)
        End Using
        Return table
    End Function

    ''' <summary>Empties the database and maps the types 1, 5 and 7 (not 9) to OnBase types.</summary>
    Public Sub Reset()
        For Each table As String In {"dokument", "dokument_status", "dokument_status_historie", "dokument_attribut", "il_journal", "doktyp_mapping"}
            Sql("DELETE FROM " & table)
        Next
        For Each typ As Integer In {1, 5, 7}
            Sql("INSERT INTO doktyp_mapping VALUES (@p0, @p1)", typ, "Typ" & typ)
        Next
        File.Delete(Params.LogFilename)
    End Sub

    ''' <summary>A BCK document when bck is 1, else one due for archiving.</summary>
    Public Sub AddDokument(id As String, name As String, typ As Integer, content As Byte(), Optional bck As Integer = 0, Optional barcode As String = Nothing)
        Sql("INSERT INTO dokument (dokumentid, dokumentname, dokumenttypnr, bpnummer, personnummer, dokumentdatum, bck, barcodenr, archivieren, dokument) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9)",
            id, name, typ, "BP" & id, "P" & id, "2026-01-15", bck, barcode, 1 - bck, content)
    End Sub

    Public Function Journal(id As String) As String()
        Return Sql("SELECT fehler, response FROM il_journal WHERE dokumentid = @p0", id).AsEnumerable().Select(Function(row) row(0).ToString() & ":" & row(1).ToString()).ToArray()
    End Function

    ''' <summary>The JSON that the OnBase stand-in stored under the number journaled for the document.</summary>
    Public Function Arrived(id As String) As OnBaseDokument
        Return JsonConvert.DeserializeObject(Of OnBaseDokument)(File.ReadAllText(Data & "onbase/" & Journal(id)(0).Substring(2) & ".json"))
    End Function

    Public Function Content(id As String) As String
        Return Text.Encoding.GetEncoding(28591).GetString(Convert.FromBase64String(Arrived(id).dokumentDatei))
    End Function

    ''' <summary>The mails that the PowerShell stand-in has taken.</summary>
    Public Function Outbox() As String
        Return If(File.Exists(Data & "outbox.txt"), File.ReadAllText(Data & "outbox.txt"), "")
    End Function

    Public Function WaitFor(condition As Func(Of Boolean)) As Boolean
        For i As Integer = 1 To 100
            If condition() Then Return True
            Thread.Sleep(100)
        Next
        Return False
    End Function
End Module
