''' <summary>
''' For the Excel document type: each line "dokumenttypnr;fieldname;cell" of the CSVPath file whose
''' dokumenttypnr is this one names a cell of the first worksheet of Excelfile, whose value is stored
''' in EDOKA as the document's attribute fieldname.
''' </summary>
Public Class clsexcel
    Public Property Connectionstring As String
    Public Property dokumenttypnr As String
    Public Property CSVPath As String
    Public Property Excelfile As String

    Public Sub New(csvpath As String)
        Me.CSVPath = csvpath
    End Sub

    Public Sub Get_Excel_Values(dokumentid As String)
        Dim db As New clsdb With {.Connectionstring = Connectionstring}
        Dim ExcelApp As New Microsoft.Office.Interop.Excel.Application
        Try
            Dim book As Microsoft.Office.Interop.Excel.Workbook = ExcelApp.Workbooks.Open(Excelfile)
            For Each line As String In File.ReadAllLines(CSVPath)
                Dim field() As String = line.Split(";"c)
                If (field.Length >= 3 AndAlso field(0).Trim() = dokumenttypnr) Then
                    Dim value As String = Convert.ToString(book.Worksheets(1).Range(field(2).Trim()).Value)
                    db.Execute("INSERT INTO dokument_attribut (dokumentid, fieldname, fieldvalue) VALUES (@dokumentid, @fieldname, @fieldvalue)",
                               "@dokumentid", dokumentid, "@fieldname", field(1).Trim(), "@fieldvalue", value)
                End If
            Next
            book.Close(False)
        Finally
            ExcelApp.Quit()
            Marshal.ReleaseComObject(ExcelApp)
        End Try
    End Sub
End Class
