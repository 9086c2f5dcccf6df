' Stand-in for the Syncfusion PDF library (not served here): only the members that the service calls.
' Save writes a real PDF: one A4 page per Pages.Add, each string drawn at its point (origin top
' left) in Helvetica, a standard font which PDF readers carry, so nothing is embedded.

Namespace Syncfusion.Pdf

    Public Class PdfDocument
        Public ReadOnly Property Pages As New PdfPageCollection

        Public Sub Save(path As String)
            Dim objs As New List(Of String) From {"<< /Type /Catalog /Pages 2 0 R >>", "",
                "<< /Type /Font /Subtype /Type1 /BaseFont /Helvetica /Encoding /WinAnsiEncoding >>"}
            Dim kids As New List(Of String)
            For Each page As PdfPage In Pages.List
                Dim content As String = page.Graphics.Content.ToString()
                objs.Add("<< /Length " & content.Length & " >>" & vbLf & "stream" & vbLf & content & "endstream")
                objs.Add("<< /Type /Page /Parent 2 0 R /MediaBox [0 0 595 842] /Resources << /Font << /F1 3 0 R >> >> /Contents " & objs.Count & " 0 R >>")
                kids.Add(objs.Count & " 0 R")
            Next
            objs(1) = "<< /Type /Pages /Kids [" & String.Join(" ", kids) & "] /Count " & kids.Count & " >>"

            Dim pdf As New StringBuilder("%PDF-1.4" & vbLf)
            Dim offsets As New StringBuilder()
            For i As Integer = 0 To objs.Count - 1
                offsets.Append(pdf.Length.ToString("D10") & " 00000 n " & vbLf)
                pdf.Append((i + 1) & " 0 obj" & vbLf & objs(i) & vbLf & "endobj" & vbLf)
            Next
            Dim xref As Integer = pdf.Length
            pdf.Append("xref" & vbLf & "0 " & (objs.Count + 1) & vbLf & "0000000000 65535 f " & vbLf & offsets.ToString())
            pdf.Append("trailer" & vbLf & "<< /Size " & (objs.Count + 1) & " /Root 1 0 R >>" & vbLf & "startxref" & vbLf & xref & vbLf & "%%EOF" & vbLf)
            File.WriteAllBytes(path, Encoding.GetEncoding(28591).GetBytes(pdf.ToString()))
        End Sub

        Public Sub Close(completely As Boolean)
            Pages.List.Clear()
        End Sub
    End Class

    Public Class PdfPageCollection
        Friend ReadOnly List As New List(Of PdfPage)

        Public Function Add() As PdfPage
            Dim page As New PdfPage With {.Graphics = New Graphics.PdfGraphics}
            List.Add(page)
            Return page
        End Function
    End Class

    Public Class PdfPage
        Public Property Graphics As Graphics.PdfGraphics
    End Class

End Namespace

Namespace Syncfusion.Pdf.Graphics

    Public Enum PdfFontFamily
        Helvetica
    End Enum

    Public MustInherit Class PdfFont
        Friend Size As Single
    End Class

    Public Class PdfStandardFont
        Inherits PdfFont

        Public Sub New(family As PdfFontFamily, size As Single)
            Me.Size = size
        End Sub
    End Class

    Public Class PdfBrush
    End Class

    Public Class PdfBrushes
        Public Shared ReadOnly Property Black As New PdfBrush
    End Class

    Public Class PdfGraphics
        Friend ReadOnly Content As New StringBuilder()

        ''' <summary>The point is the top left of the text; PDF places the baseline, from the bottom.</summary>
        Public Sub DrawString(s As String, font As PdfFont, brush As PdfBrush, point As PointF)
            Dim text As String = s.Replace("\", "\\").Replace("(", "\(").Replace(")", "\)")
            Content.Append(String.Format(CultureInfo.InvariantCulture, "BT /F1 {0} Tf {1} {2} Td ({3}) Tj ET" & vbLf,
                                         font.Size, point.X, 842 - point.Y - font.Size, text))
        End Sub
    End Class

End Namespace

Namespace Syncfusion.Licensing

    ''' <summary>The stand-in has no licensed mode: no key is checked and none changes what it does.</summary>
    Public Class SyncfusionLicenseProvider
        Public Shared Sub RegisterLicense(licenseKey As String)
        End Sub
    End Class

End Namespace
