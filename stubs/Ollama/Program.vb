' Stand-in for an Ollama server, which cannot be had here (nor any vision model).
' Answers POST /api/generate on http://localhost:11434/ with {model, created_at, response, done};
' the response is computed from the request: the model, each PNG's pixel size and the prompt.
Imports Newtonsoft.Json.Linq

Module Program
    Sub Main(args As String())
        Dim prefix As String = If(args.Length > 0, args(0), "http://localhost:11434/")
        Dim listener As New HttpListener()
        listener.Prefixes.Add(prefix)
        listener.Start()
        Console.WriteLine($"Ollama stand-in listening on {prefix}")

        Do
            Dim context = listener.GetContext()
            If context.Request.HttpMethod <> "POST" OrElse context.Request.Url.AbsolutePath <> "/api/generate" Then
                context.Response.StatusCode = 404
                context.Response.Close()
                Continue Do
            End If

            Dim request As JObject
            Using reader As New StreamReader(context.Request.InputStream, Encoding.UTF8)
                request = JObject.Parse(reader.ReadToEnd())
            End Using

            Dim model = CStr(request("model"))
            Dim sizes As New List(Of String)
            For Each image In If(request("images"), New JArray())
                ' A PNG's IHDR chunk holds its width and height, big-endian, at bytes 16 and 20.
                Dim png = Convert.FromBase64String(CStr(image))
                sizes.Add($"{ReadBigEndian(png, 16)}x{ReadBigEndian(png, 20)}")
            Next

            Dim answer As New JObject From {
                {"model", model},
                {"created_at", DateTime.UtcNow.ToString("o")},
                {"response", $"{model} received {sizes.Count} image(s) of {String.Join(", ", sizes)} pixels for the prompt: {request("prompt")}"},
                {"done", True}
            }
            Dim body = Encoding.UTF8.GetBytes(answer.ToString())
            context.Response.ContentType = "application/json"
            context.Response.OutputStream.Write(body, 0, body.Length)
            context.Response.Close()
            Console.WriteLine($"Answered {model} for {String.Join(", ", sizes)}")
        Loop
    End Sub

    Private Function ReadBigEndian(data As Byte(), offset As Integer) As Integer
        Return (CInt(data(offset)) << 24) Or (CInt(data(offset + 1)) << 16) Or (CInt(data(offset + 2)) << 8) Or data(offset + 3)
    End Function
End Module
