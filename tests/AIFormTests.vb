Imports Newtonsoft.Json.Linq

''' <summary>
''' Each test drives AI.Form1 through its controls and points the form at an OllamaListener on
''' localhost. Each test first calls NewWorkingFolder, so the form's relative folders such as ss and
''' done are created inside a fresh temporary folder.
''' </summary>
Public Class AIFormTests
    ''' <summary>Plays Ollama on a free local port: records each request, answers with the given status after the given delay.</summary>
    Private Class OllamaListener
        Implements IDisposable

        ''' <summary>
        ''' Url has no trailing slash: the Capture test adds one itself, so the form is tried with
        ''' both forms of the address.
        ''' </summary>
        Public ReadOnly Url As String
        ''' <summary>
        ''' Each entry pairs the request path with its parsed JSON body. The serving thread adds
        ''' entries under a lock on this list.
        ''' </summary>
        Public ReadOnly Requests As New List(Of (Path As String, Body As JObject))
        Private ReadOnly listener As New HttpListener()

        Public Sub New(status As Integer, Optional delay As Integer = 0)
            ' Binding to port 0 lets the system choose a free port. The probe is stopped so that
            ' HttpListener can take the same port.
            Dim probe As New Sockets.TcpListener(IPAddress.Loopback, 0)
            probe.Start()
            Url = $"http://localhost:{CType(probe.LocalEndpoint, IPEndPoint).Port}"
            probe.Stop()
            ' HttpListener prefixes must end with a slash.
            listener.Prefixes.Add(Url & "/")
            listener.Start()
            ' The thread answers one request at a time, so a long delay also holds back any later
            ' request. As a background thread, it does not keep the test process alive.
            Dim serve As New Threading.Thread(
                Sub()
                    ' Dispose closes the listener, which makes the blocked GetContext throw one of
                    ' the two caught exceptions and ends the loop quietly.
                    Try
                        Do
                            Dim context = listener.GetContext()
                            Using reader As New StreamReader(context.Request.InputStream)
                                SyncLock Requests
                                    Requests.Add((context.Request.Url.AbsolutePath, JObject.Parse(reader.ReadToEnd())))
                                End SyncLock
                            End Using
                            ' A delay of 0 answers at once. Tests pass a delay to stand in for a
                            ' slow model.
                            Threading.Thread.Sleep(delay)
                            ' The reply text is what the Capture test later looks for in each
                            ' analysis file.
                            Dim answer = Text.Encoding.UTF8.GetBytes("{""model"":""llava"",""response"":""A desktop seen by the test listener."",""done"":true}")
                            ' The status must be set before the body is written, because writing
                            ' the output stream sends the headers.
                            context.Response.StatusCode = status
                            context.Response.OutputStream.Write(answer, 0, answer.Length)
                            context.Response.Close()
                        Loop
                    Catch ex As HttpListenerException
                    Catch ex As ObjectDisposedException
                    End Try
                End Sub) With {.IsBackground = True}
            serve.Start()
        End Sub

        ''' <summary>
        ''' Count reads under the same lock as the serving thread's Add, so tests can poll it while
        ''' requests arrive.
        ''' </summary>
        Public ReadOnly Property Count As Integer
            Get
                SyncLock Requests
                    Return Requests.Count
                End SyncLock
            End Get
        End Property

        Public Sub Dispose() Implements IDisposable.Dispose
            listener.Close()
        End Sub
    End Class

    ''' <summary>
    ''' Only controls placed directly on the form are searched. First throws
    ''' InvalidOperationException when nothing matches, which fails the test.
    ''' </summary>
    Private Shared Function Find(Of T As Control)(form As Form, match As Func(Of T, Boolean)) As T
        Return form.Controls.OfType(Of T)().First(match)
    End Function

    ''' <summary>
    ''' Counts the matching lines in the form's multiline text box, which serves as a count of
    ''' logged events.
    ''' </summary>
    Private Shared Function LogLines(form As Form, text As String) As Integer
        Return Find(Of TextBox)(form, Function(box) box.Multiline).Lines.Count(Function(line) line.Contains(text))
    End Function

    ''' <summary>Starts capturing; once the listener has had a request and the hold is over, stops and waits for every capture begun to end.</summary>
    Private Shared Sub CaptureOnce(form As AI.Form1, ollama As OllamaListener, url As String, finished As String, Optional holdSeconds As Integer = 0)
        ' The form's controls are told apart by their location, so moving them on AI.Form1 breaks
        ' these lookups.
        Find(Of TextBox)(form, Function(box) box.Location = New Point(120, 140)).Text = url
        Find(Of NumericUpDown)(form, Function(box) box.Location = New Point(120, 60)).Value = 1
        ' The count is taken before the click so that the wait below needs a new request from this
        ' capture, not one left over from an earlier call.
        Dim before = ollama.Count
        Find(Of Button)(form, Function(button) button.Text = "Start Capturing").PerformClick()
        Assert.True(PumpUntil(Function() ollama.Count > before, 60))
        ' The condition is never true, so this just pumps messages for holdSeconds. With 0 it
        ' returns almost at once.
        PumpUntil(Function() False, holdSeconds)
        Find(Of Button)(form, Function(button) button.Text = "Stop Capturing").PerformClick()
        ' The log counts are cumulative. After the second CaptureOnce in a test, two finish lines
        ' must match two "Screenshot captured" lines.
        Assert.True(PumpUntil(Function() LogLines(form, finished) = LogLines(form, "Screenshot captured"), 60))
    End Sub

    <Fact>
    Public Sub Start_MakesTheFoldersAndListsTheScreens()
        Dim folder = NewWorkingFolder()
        Using form As New AI.Form1()
            form.Show()
            For Each name In {"ss", "done", "segmented", "ui_elements"}
                Assert.True(Directory.Exists(Path.Combine(folder, name)), name)
            Next
            ' The condition accepts any box, so this takes the first ComboBox on the form.
            Dim screens = Find(Of ComboBox)(form, Function(box) True)
            Assert.Equal(Screen.AllScreens.Length, screens.Items.Count)
            Assert.Equal(0, screens.SelectedIndex)
        End Using
    End Sub

    <Fact>
    Public Sub Capture_WritesTheAnalysisAndMovesTheImagesToDone()
        Dim folder = NewWorkingFolder()
        Using ollama As New OllamaListener(200), form As New AI.Form1()
            form.Show()
            ' The first capture uses the bare URL and the second adds a trailing slash. Both
            ' requests must still reach /api/generate.
            CaptureOnce(form, ollama, ollama.Url, "All files moved")
            CaptureOnce(form, ollama, ollama.Url & "/", "All files moved")

            For Each request In ollama.Requests
                Assert.Equal("/api/generate", request.Path)
                Assert.Equal("llava", CStr(request.Body("model")))
                Assert.StartsWith("Describe this screenshot in detail.", CStr(request.Body("prompt")))
                Assert.False(CBool(request.Body("stream")))
                ' Each request's image is matched to a file in done by comparing base64 contents.
                ' Single fails when no file matches, or when more than one does.
                Dim screenshot = Directory.GetFiles(Path.Combine(folder, "done"), "screenshot_*.png").
                    Single(Function(file) Convert.ToBase64String(IO.File.ReadAllBytes(file)) = CStr(request.Body("images")(0)))
                ' The timestamp in the screenshot's name also names its analysis, segmented and
                ' elements files.
                Dim timestamp = Path.GetFileNameWithoutExtension(screenshot).Substring("screenshot_".Length)

                Dim analysis = IO.File.ReadAllText(Path.Combine(folder, "done", $"analysis_{timestamp}.txt"))
                Assert.Contains("A desktop seen by the test listener.", analysis)
                Assert.Contains("Total Elements Detected:", analysis)
                Assert.Contains("Buttons:", analysis)
                Assert.True(IO.File.Exists(Path.Combine(folder, "done", $"segmented_{timestamp}.png")))
                Assert.True(IO.File.Exists(Path.Combine(folder, "ui_elements", $"elements_{timestamp}.json")))
            Next
            ' An empty ss folder means every screenshot taken was moved out.
            Assert.Empty(Directory.GetFiles(Path.Combine(folder, "ss")))
        End Using
    End Sub

    <Fact>
    Public Sub Capture_WhileOllamaAnswersSlowly_BeginsNoOtherCapture()
        NewWorkingFolder()
        Using ollama As New OllamaListener(200, 4000), form As New AI.Form1()
            form.Show()
            ' The listener answers after 4 s, and the 3 s hold ends before that answer. A capture
            ' begun during the hold would add a second "Screenshot captured" line.
            CaptureOnce(form, ollama, ollama.Url, "All files moved", 3)
            Assert.Equal(1, LogLines(form, "Screenshot captured"))
        End Using
    End Sub

    <Fact>
    Public Sub Capture_WhenOllamaFails_MovesNothing()
        Dim folder = NewWorkingFolder()
        Using ollama As New OllamaListener(500), form As New AI.Form1()
            form.Show()
            ' With status 500, each capture is expected to end with the failure line instead of
            ' the move line.
            CaptureOnce(form, ollama, ollama.Url, "Failed to get AI description")
            Assert.NotEqual(0, LogLines(form, "Ollama API error"))
            Assert.Empty(Directory.GetFiles(Path.Combine(folder, "done")))
            ' The screenshot is expected to stay in ss when the analysis fails.
            Assert.NotEmpty(Directory.GetFiles(Path.Combine(folder, "ss"), "screenshot_*.png"))
        End Using
    End Sub

    <Fact>
    Public Sub Segmentation_FindsAButtonAndAFrame()
        Dim folder = NewWorkingFolder()
        Dim imagePath = Path.Combine(folder, "boxes.png")
        Using image As New Bitmap(800, 600)
            Using g = Graphics.FromImage(image)
                g.Clear(Color.White)
                ' The 200x30 strip is expected back as a Button and the 400x300 block as a Frame,
                ' each with its exact bounds.
                g.FillRectangle(Brushes.DimGray, 40, 40, 200, 30)
                g.FillRectangle(Brushes.DimGray, 300, 200, 400, 300)
            End Using
            image.Save(imagePath, Imaging.ImageFormat.Png)
        End Using

        Using form As New AI.Form1()
            form.Show()
            ' PerformUISegmentation is private, so it is reached by reflection.
            Dim segmentation = GetType(AI.Form1).GetMethod("PerformUISegmentation", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
            ' Invoke returns Object, so IsCompleted and Result below are late-bound. Result is a
            ' tuple of the element list and a file path.
            Dim task = segmentation.Invoke(form, {imagePath, "boxes"})
            ' Messages are pumped instead of blocking on Result, so continuations posted to the UI
            ' thread can still run.
            Assert.True(PumpUntil(Function() task.IsCompleted))
            Dim elements As List(Of AI.Form1.UIElement) = task.Result.Item1

            Assert.Contains(elements, Function(e) e.Type = "Button" AndAlso e.Bounds = New Rectangle(40, 40, 200, 30))
            Assert.Contains(elements, Function(e) e.Type = "Frame" AndAlso e.Bounds = New Rectangle(300, 200, 400, 300))
            Assert.True(IO.File.Exists(task.Result.Item2))
        End Using
    End Sub
End Class
