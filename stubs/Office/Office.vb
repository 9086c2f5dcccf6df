' Stand-in for Microsoft Word and Excel and their interop assemblies (no Office, no COM here):
' only the members that the service and clsexcel call. Exports and cell reads are handed to
' LibreOffice (soffice --headless --convert-to); an export that writes no file throws, as Office does.

''' <summary>Mono has no COM: releasing a stand-in Office object has nothing to free.</summary>
Public Class Marshal
    ''' <summary>
    ''' This always returns 0 and releases nothing, whereas the real Marshal.ReleaseComObject
    ''' returns the object's remaining reference count.
    ''' </summary>
    Public Shared Function ReleaseComObject(o As Object) As Integer
        Return 0
    End Function
End Class

Namespace Microsoft.Office.Interop

    Friend Module Soffice
        ''' <summary>Converts the file with soffice into a new temp folder and returns the written file.</summary>
        Function Convert(file As String, format As String, extension As String) As String
            Dim source As String = file.Replace("\", "/")
            Dim outdir As String = Path.Combine(Path.GetTempPath(), "soffice-" & Guid.NewGuid().ToString("N"))
            Dim info As New ProcessStartInfo("soffice", "--headless --convert-to """ & format & """ --outdir """ & outdir & """ """ & source & """") With {
                .UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True}
            Using p As Process = Process.Start(info)
                p.StandardOutput.ReadToEnd()
                p.StandardError.ReadToEnd()
                p.WaitForExit()
            End Using
            Dim result As String = Path.Combine(outdir, Path.GetFileNameWithoutExtension(source) & "." & extension)
            If Not IO.File.Exists(result) Then
                Throw New Global.System.Runtime.InteropServices.COMException("LibreOffice could not convert " & file)
            End If
            Return result
        End Function

        Function Existing(file As Object) As String
            If Not IO.File.Exists(file.ToString().Replace("\", "/")) Then Throw New FileNotFoundException(file.ToString())
            Return file.ToString()
        End Function

        Sub Export(file As String, outputFile As String)
            Dim target As String = outputFile.Replace("\", "/")
            IO.File.Delete(target)
            IO.File.Move(Convert(file, "pdf", "pdf"), target)
        End Sub
    End Module

End Namespace

Namespace Microsoft.Office.Interop.Word

    Public Enum WdExportFormat
        wdExportFormatPDF = 17
    End Enum

    Public Class Application
        Public ReadOnly Property Documents As New Documents

        Public Sub Quit(Optional SaveChanges As Object = Nothing)
        End Sub
    End Class

    Public Class Documents
        Public Function Open(FileName As Object) As Document
            Return New Document With {.FullName = Soffice.Existing(FileName)}
        End Function
    End Class

    Public Class Document
        Friend FullName As String

        ''' <summary>
        ''' ExportFormat is ignored here and the output is always PDF. Word writes the format that
        ''' is asked for.
        ''' </summary>
        Public Sub ExportAsFixedFormat(OutputFileName As String, ExportFormat As WdExportFormat)
            Soffice.Export(FullName, OutputFileName)
        End Sub

        Public Sub Close(Optional SaveChanges As Object = Nothing)
        End Sub
    End Class

End Namespace

Namespace Microsoft.Office.Interop.Excel

    Public Enum XlFixedFormatType
        xlTypePDF = 0
    End Enum

    Public Enum XlFixedFormatQuality
        xlQualityStandard = 0
    End Enum

    Public Class Application
        Public ReadOnly Property Workbooks As New Workbooks

        Public ReadOnly Property ActiveWorkbook As Workbook
            Get
                Return If(Workbooks.Count > 0, Workbooks(Workbooks.Count), Nothing)
            End Get
        End Property

        Public Sub Quit()
            Workbooks.List.Clear()
        End Sub
    End Class

    Public Class Workbooks
        Friend ReadOnly List As New List(Of Workbook)

        Public ReadOnly Property Count As Integer
            Get
                Return List.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(index As Object) As Workbook
            Get
                Return List(CInt(index) - 1)
            End Get
        End Property

        Public Function Open(Filename As String) As Workbook
            Dim book As New Workbook With {.FullName = Soffice.Existing(Filename), .Owner = Me}
            List.Add(book)
            Return book
        End Function
    End Class

    Public Class Workbook
        Friend FullName As String
        Friend Owner As Workbooks
        Friend Rows As List(Of String())

        ''' <summary>LibreOffice writes only the first worksheet as text, so only Worksheets(1) is read.</summary>
        Public ReadOnly Property Worksheets(index As Object) As Worksheet
            Get
                ' Any index other than 1 throws here, while Excel accepts the index or name of any
                ' existing worksheet.
                If CInt(index) <> 1 Then Throw New ArgumentOutOfRangeException(NameOf(index))
                Return New Worksheet With {.Book = Me}
            End Get
        End Property

        Public Sub ExportAsFixedFormat(Type As XlFixedFormatType, Filename As Object, Optional Quality As Object = Nothing)
            Soffice.Export(FullName, Filename.ToString())
        End Sub

        Public Sub Close(Optional SaveChanges As Object = Nothing)
            Owner.List.Remove(Me)
        End Sub
    End Class

    Public Class Worksheet
        Friend Book As Workbook

        Public ReadOnly Property Range(Cell1 As Object) As Range
            Get
                If Book.Rows Is Nothing Then
                    Book.Rows = New List(Of String())
                    Using parser As New FileIO.TextFieldParser(Soffice.Convert(Book.FullName, "csv:Text - txt - csv (StarCalc):44,34,76", "csv"))
                        parser.SetDelimiters(",")
                        While Not parser.EndOfData
                            Book.Rows.Add(parser.ReadFields())
                        End While
                    End Using
                End If
                Dim m As Global.System.Text.RegularExpressions.Match = Global.System.Text.RegularExpressions.Regex.Match(Cell1.ToString().ToUpper(), "^\$?([A-Z]+)\$?([0-9]+)$")
                Dim column As Integer = 0
                For Each c As Char In m.Groups(1).Value
                    column = column * 26 + (AscW(c) - AscW("A"c) + 1)
                Next
                Dim row As Integer = CInt(m.Groups(2).Value)
                Dim value As Object = Nothing
                ' Every value comes back as CSV text, so a numeric cell gives a String here, where
                ' Excel gives a Double.
                If row <= Book.Rows.Count AndAlso column <= Book.Rows(row - 1).Length Then value = Book.Rows(row - 1)(column - 1)
                Return New Range With {.Value = value}
            End Get
        End Property
    End Class

    Public Class Range
        Public Property Value As Object
    End Class

End Namespace
