' Stand-in for the OnBase IL entry point, which cannot be had here. An HttpListener on the prefix
' given (http://127.0.0.1:<port>/) takes each posted OnBaseDokument JSON: one without dokumentTyp,
' dateiTyp or a Base64 dokumentDatei is answered 400; otherwise the decoded file and the JSON are
' stored in the folder as <number>.<dateiTyp> and <number>.json and the number is the answer.
' Usage: OnBase.exe <prefix> <folder>
Module Program
    Sub Main(args() As String)
        Dim folder As String = args(1)
        Directory.CreateDirectory(folder)
        Dim number As Integer = Directory.GetFiles(folder, "*.json").Length
        Dim listener As New HttpListener
        listener.Prefixes.Add(args(0))
        listener.Start()
        Console.WriteLine("OnBase IL stand-in on " & args(0) & ", folder " & folder)
        Do
            Dim context As HttpListenerContext = listener.GetContext()
            Dim answer As String
            Try
                Dim json As String = New StreamReader(context.Request.InputStream).ReadToEnd()
                Dim dokument As OnBaseDokument = JsonConvert.DeserializeObject(Of OnBaseDokument)(json)
                If String.IsNullOrEmpty(dokument.dokumentTyp) OrElse String.IsNullOrEmpty(dokument.dateiTyp) OrElse String.IsNullOrEmpty(dokument.dokumentDatei) Then
                    Throw New FormatException("dokumentTyp, dateiTyp and dokumentDatei are required")
                End If
                Dim file As Byte() = Convert.FromBase64String(dokument.dokumentDatei)
                number += 1
                IO.File.WriteAllBytes(Path.Combine(folder, number & "." & dokument.dateiTyp.ToLower()), file)
                IO.File.WriteAllText(Path.Combine(folder, number & ".json"), json)
                answer = number.ToString()
            Catch ex As Exception
                context.Response.StatusCode = 400
                answer = ex.Message
            End Try
            Using writer As New StreamWriter(context.Response.OutputStream)
                writer.Write(answer)
            End Using
        Loop
    End Sub
End Module
