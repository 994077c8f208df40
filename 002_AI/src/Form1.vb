Imports System.IO
Imports System.Net.Http
Imports System.Text
Imports Newtonsoft.Json
Imports OpenCvSharp
Imports Point = System.Drawing.Point
Imports Size = System.Drawing.Size

Partial Public Class Form1
    Inherits Form

    Private WithEvents captureTimer As New Timer()
    Private httpClient As New HttpClient()
    Private isCapturing As Boolean = False
    Private isAnalyzing As Boolean = False
    Private selectedScreen As Screen

    ' UI Elements
    Private screenComboBox As ComboBox
    Private intervalNumeric As NumericUpDown
    Private startButton As Button
    Private stopButton As Button
    Private statusLabel As Label
    Private ollamaUrlTextBox As TextBox
    Private modelTextBox As TextBox
    Private logTextBox As TextBox
    Private segmentationCheckBox As CheckBox
    Private uiAnalysisCheckBox As CheckBox
    Private minButtonSizeNumeric As NumericUpDown
    Private confidenceThresholdNumeric As NumericUpDown

    ' UI Element Detection Structures
    Public Class UIElement
        Public Property Type As String ' "Button", "TextArea", "Frame"
        Public Property Bounds As Rectangle
        Public Property Confidence As Double
    End Class

    Public Class OllamaResponse
        Public Property model As String
        Public Property created_at As String
        Public Property response As String
        Public Property done As Boolean
    End Class

    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        InitializeControls()
        SetupDirectories()
        PopulateScreens()
        selectedScreen = Screen.PrimaryScreen
    End Sub

    Private Sub InitializeControls()
        Me.Text = "Screenshot Monitor with UI Segmentation + Ollama"
        Me.Size = New Size(750, 700)
        Me.StartPosition = FormStartPosition.CenterScreen

        ' Prevent shrinking below the initial size
        Me.MinimumSize = New Size(750, 700)

        ' Clear existing controls
        Me.Controls.Clear()

        ' Screen selection
        Dim screenLabel As New Label With {
            .Text = "Select Screen:",
            .Location = New Point(10, 20),
            .Size = New Size(100, 23)
        }
        Me.Controls.Add(screenLabel)

        screenComboBox = New ComboBox With {
            .Location = New Point(120, 20),
            .Size = New Size(200, 23),
            .DropDownStyle = ComboBoxStyle.DropDownList
        }
        AddHandler screenComboBox.SelectedIndexChanged, AddressOf ScreenComboBox_SelectedIndexChanged
        Me.Controls.Add(screenComboBox)

        ' Interval setting
        Dim intervalLabel As New Label With {
            .Text = "Interval (seconds):",
            .Location = New Point(10, 60),
            .Size = New Size(100, 23)
        }
        Me.Controls.Add(intervalLabel)

        intervalNumeric = New NumericUpDown With {
            .Location = New Point(120, 60),
            .Size = New Size(80, 23),
            .Minimum = 1,
            .Maximum = 3600,
            .Value = 10
        }
        Me.Controls.Add(intervalNumeric)

        ' Segmentation options
        segmentationCheckBox = New CheckBox With {
            .Text = "Enable UI Segmentation",
            .Location = New Point(220, 60),
            .Size = New Size(160, 23),
            .Checked = True
        }
        Me.Controls.Add(segmentationCheckBox)

        uiAnalysisCheckBox = New CheckBox With {
            .Text = "Advanced UI Analysis",
            .Location = New Point(400, 60),
            .Size = New Size(150, 23),
            .Checked = True
        }
        Me.Controls.Add(uiAnalysisCheckBox)

        ' Detection parameters
        Dim sizeLabel As New Label With {
            .Text = "Min Button Size:",
            .Location = New Point(10, 100),
            .Size = New Size(100, 23)
        }
        Me.Controls.Add(sizeLabel)

        minButtonSizeNumeric = New NumericUpDown With {
            .Location = New Point(120, 100),
            .Size = New Size(80, 23),
            .Minimum = 10,
            .Maximum = 200,
            .Value = 50
        }
        Me.Controls.Add(minButtonSizeNumeric)

        Dim confidenceLabel As New Label With {
            .Text = "Confidence:",
            .Location = New Point(220, 100),
            .Size = New Size(80, 23)
        }
        Me.Controls.Add(confidenceLabel)

        confidenceThresholdNumeric = New NumericUpDown With {
            .Location = New Point(300, 100),
            .Size = New Size(80, 23),
            .Minimum = 0.1D,
            .Maximum = 1D,
            .DecimalPlaces = 2,
            .Increment = 0.05D,
            .Value = 0.7D
        }
        Me.Controls.Add(confidenceThresholdNumeric)

        ' Ollama settings
        Dim ollamaLabel As New Label With {
            .Text = "Ollama URL:",
            .Location = New Point(10, 140),
            .Size = New Size(100, 23)
        }
        Me.Controls.Add(ollamaLabel)

        ollamaUrlTextBox = New TextBox With {
            .Location = New Point(120, 140),
            .Size = New Size(200, 23),
            .Text = "http://localhost:11434"
        }
        Me.Controls.Add(ollamaUrlTextBox)

        Dim modelLabel As New Label With {
            .Text = "Model:",
            .Location = New Point(340, 140),
            .Size = New Size(50, 23)
        }
        Me.Controls.Add(modelLabel)

        modelTextBox = New TextBox With {
            .Location = New Point(400, 140),
            .Size = New Size(150, 23),
            .Text = "llava"
        }
        Me.Controls.Add(modelTextBox)

        ' Control buttons
        startButton = New Button With {
            .Text = "Start Capturing",
            .Location = New Point(10, 180),
            .Size = New Size(120, 30)
        }
        AddHandler startButton.Click, AddressOf StartButton_Click
        Me.Controls.Add(startButton)

        stopButton = New Button With {
            .Text = "Stop Capturing",
            .Location = New Point(140, 180),
            .Size = New Size(120, 30),
            .Enabled = False
        }
        AddHandler stopButton.Click, AddressOf StopButton_Click
        Me.Controls.Add(stopButton)

        ' Status
        statusLabel = New Label With {
            .Text = "Ready - Advanced UI Analysis + Ollama Integration",
            .Location = New Point(10, 220),
            .Size = New Size(700, 23),
            .ForeColor = Color.Green,
            .BackColor = Color.LightGray,
            .BorderStyle = BorderStyle.FixedSingle
        }
        Me.Controls.Add(statusLabel)

        ' Log
        Dim logLabel As New Label With {
            .Text = "Activity Log:",
            .Location = New Point(10, 250),
            .Size = New Size(100, 23)
        }
        Me.Controls.Add(logLabel)

        logTextBox = New TextBox With {
            .Location = New Point(10, 280),
            .Size = New Size(700, 350),
            .Multiline = True,
            .ScrollBars = ScrollBars.Vertical,
            .ReadOnly = True,
            .BackColor = Color.White,
            .Font = New Font("Consolas", 9)
        }
        Me.Controls.Add(logTextBox)

        ' Initialize timer
        AddHandler captureTimer.Tick, AddressOf CaptureTimer_Tick

        LogMessage("🚀 Advanced Screenshot Monitor with UI Segmentation + Ollama initialized!")
        LogMessage("📋 Features enabled: OpenCV UI Detection, Ollama AI Analysis")
        LogMessage("📁 Folders: ss/, segmented/, ui_elements/, done/")
    End Sub

    Private Sub SetupDirectories()
        Try
            Dim directories = {"ss", "done", "segmented", "ui_elements"}
            For Each dir As String In directories
                If Not Directory.Exists(dir) Then
                    Directory.CreateDirectory(dir)
                End If
            Next
            LogMessage("📁 All directories created/verified successfully")
        Catch ex As Exception
            LogMessage($"❌ Error creating directories: {ex.Message}")
        End Try
    End Sub

    Private Sub PopulateScreens()
        Try
            screenComboBox.Items.Clear()

            For i = 0 To Screen.AllScreens.Length - 1
                Dim currentScreen As Screen = Screen.AllScreens(i)
                Dim screenName = $"Screen {i + 1}"

                If currentScreen.Primary Then
                    screenName &= " (Primary)"
                End If

                screenName &= $" - {currentScreen.Bounds.Width}x{currentScreen.Bounds.Height}"
                screenComboBox.Items.Add(screenName)
            Next

            If screenComboBox.Items.Count > 0 Then
                screenComboBox.SelectedIndex = Array.FindIndex(Screen.AllScreens, Function(s) s.Primary)
            End If

            LogMessage($"🖥️ Detected {Screen.AllScreens.Length} screen(s)")
        Catch ex As Exception
            LogMessage($"❌ Error detecting screens: {ex.Message}")
        End Try
    End Sub

    Private Sub ScreenComboBox_SelectedIndexChanged(sender As Object, e As EventArgs)
        If screenComboBox.SelectedIndex >= 0 Then
            selectedScreen = Screen.AllScreens(screenComboBox.SelectedIndex)
            LogMessage($"🖥️ Selected: {screenComboBox.SelectedItem}")
        End If
    End Sub

    Private Sub StartButton_Click(sender As Object, e As EventArgs)
        ' Validate settings before starting
        If String.IsNullOrWhiteSpace(ollamaUrlTextBox.Text) Then
            MessageBox.Show("Please enter a valid Ollama URL", "Configuration Required", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        If String.IsNullOrWhiteSpace(modelTextBox.Text) Then
            MessageBox.Show("Please enter a model name (e.g., llava)", "Configuration Required", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        isCapturing = True
        captureTimer.Interval = Convert.ToInt32(intervalNumeric.Value * 1000)
        captureTimer.Start()

        startButton.Enabled = False
        stopButton.Enabled = True
        statusLabel.Text = "🔄 Capturing with AI analysis..."
        statusLabel.ForeColor = Color.Blue

        LogMessage($"🚀 Started advanced capturing every {intervalNumeric.Value} seconds")
        LogMessage($"🔍 UI Segmentation: {segmentationCheckBox.Checked} | Advanced Analysis: {uiAnalysisCheckBox.Checked}")
        LogMessage($"🤖 Ollama: {ollamaUrlTextBox.Text} | Model: {modelTextBox.Text}")
    End Sub

    Private Sub StopButton_Click(sender As Object, e As EventArgs)
        isCapturing = False
        captureTimer.Stop()

        startButton.Enabled = True
        stopButton.Enabled = False
        statusLabel.Text = "⏹️ Stopped"
        statusLabel.ForeColor = Color.Red

        LogMessage("⏹️ Advanced capturing stopped")
    End Sub

    Private Async Sub CaptureTimer_Tick(sender As Object, e As EventArgs)
        If Not isCapturing OrElse isAnalyzing Then Return
        isAnalyzing = True

        Try
            Dim timestamp = DateTime.Now.ToString("yyyyMMdd_HHmmss")
            Dim fileName = Path.Combine("ss", $"screenshot_{timestamp}.png")

            ' Take screenshot
            Using screenshot As New Bitmap(selectedScreen.Bounds.Width, selectedScreen.Bounds.Height)
                Using screenGraphics As Graphics = Graphics.FromImage(screenshot)
                    screenGraphics.CopyFromScreen(selectedScreen.Bounds.X, selectedScreen.Bounds.Y, 0, 0, selectedScreen.Bounds.Size)
                End Using
                screenshot.Save(fileName, Imaging.ImageFormat.Png)
            End Using

            LogMessage($"📸 Screenshot captured: {Path.GetFileName(fileName)}")

            ' Perform UI segmentation if enabled
            Dim detectedElements As List(Of UIElement) = Nothing
            Dim segmentedImagePath As String = ""

            If segmentationCheckBox.Checked Then
                LogMessage("🔍 Analyzing UI elements...")
                Dim segmentationResult = Await PerformUISegmentation(fileName, timestamp)
                detectedElements = segmentationResult.Item1
                segmentedImagePath = segmentationResult.Item2
                LogMessage($"✅ Detected {detectedElements.Count} UI elements (buttons, frames, text areas)")
            End If

            ' Generate description with Ollama
            LogMessage("🤖 Sending to Ollama for AI analysis...")
            Dim prompt = "Describe this screenshot in detail. What applications, windows, or content do you see?"

            If detectedElements IsNot Nothing AndAlso detectedElements.Count > 0 Then
                prompt += $" I detected {detectedElements.Count} UI elements including buttons, text fields, and frames."
            End If

            Dim ollamaDescription = Await GetImageDescription(fileName, prompt)

            If Not String.IsNullOrEmpty(ollamaDescription) Then
                ' Create comprehensive analysis file
                Dim analysisBuilder As New StringBuilder()
                analysisBuilder.AppendLine("=== ADVANCED SCREENSHOT ANALYSIS ===")
                analysisBuilder.AppendLine($"Timestamp: {DateTime.Now:yyyy-MM-dd HH:mm:ss}")
                analysisBuilder.AppendLine($"Screen Resolution: {selectedScreen.Bounds.Width}x{selectedScreen.Bounds.Height}")
                analysisBuilder.AppendLine($"UI Segmentation: {segmentationCheckBox.Checked}")
                analysisBuilder.AppendLine($"Advanced Analysis: {uiAnalysisCheckBox.Checked}")
                analysisBuilder.AppendLine()

                ' Add Ollama AI description
                analysisBuilder.AppendLine("=== AI DESCRIPTION (OLLAMA) ===")
                analysisBuilder.AppendLine(ollamaDescription)
                analysisBuilder.AppendLine()

                ' Add detected UI elements analysis (lightweight for Ollama)
                If detectedElements IsNot Nothing AndAlso detectedElements.Count > 0 Then
                    analysisBuilder.AppendLine("=== UI ELEMENT ANALYSIS (OPENCV) ===")
                    analysisBuilder.AppendLine($"Total Elements Detected: {detectedElements.Count}")
                    analysisBuilder.AppendLine()

                    ' Group elements by type
                    Dim buttonCount = detectedElements.Where(Function(elem) elem.Type = "Button").Count()
                    Dim textAreaCount = detectedElements.Where(Function(elem) elem.Type = "TextArea").Count()
                    Dim frameCount = detectedElements.Where(Function(elem) elem.Type = "Frame").Count()

                    analysisBuilder.AppendLine($"🔘 Buttons: {buttonCount}")
                    analysisBuilder.AppendLine($"📝 Text Areas: {textAreaCount}")
                    analysisBuilder.AppendLine($"🖼️ Frames: {frameCount}")
                    analysisBuilder.AppendLine()

                    analysisBuilder.AppendLine("DETAILED ELEMENT LIST:")
                    For Each element In detectedElements
                        analysisBuilder.AppendLine($"- {element.Type}: {element.Bounds.Width}x{element.Bounds.Height} at ({element.Bounds.X}, {element.Bounds.Y}) [Confidence: {element.Confidence:P1}]")
                    Next

                    ' Save JSON data for programmatic access
                    Dim jsonPath As String = Path.Combine("ui_elements", $"elements_{timestamp}.json")
                    Dim jsonContent As String = JsonConvert.SerializeObject(detectedElements, Formatting.Indented)
                    File.WriteAllText(jsonPath, jsonContent)
                    LogMessage($"💾 UI elements JSON saved: {Path.GetFileName(jsonPath)}")
                End If

                ' Save comprehensive analysis
                Dim analysisPath As String = Path.Combine("done", $"analysis_{timestamp}.txt")
                File.WriteAllText(analysisPath, analysisBuilder.ToString())

                ' Move original screenshot to done folder
                Dim finalScreenshotPath As String = Path.Combine("done", $"screenshot_{timestamp}.png")
                File.Move(fileName, finalScreenshotPath)

                ' Move segmented image to done folder if it exists
                If Not String.IsNullOrEmpty(segmentedImagePath) AndAlso File.Exists(segmentedImagePath) Then
                    Dim finalSegmentedPath As String = Path.Combine("done", $"segmented_{timestamp}.png")
                    File.Move(segmentedImagePath, finalSegmentedPath)
                    LogMessage($"🎨 Segmented image saved: {Path.GetFileName(finalSegmentedPath)}")
                End If

                LogMessage($"📊 Complete analysis saved: {Path.GetFileName(analysisPath)}")
                LogMessage("✅ All files moved to 'done' folder")
            Else
                LogMessage("❌ Failed to get AI description from Ollama")
            End If

        Catch ex As Exception
            LogMessage($"❌ Error during advanced capture: {ex.Message}")
        Finally
            isAnalyzing = False
        End Try
    End Sub

    Private Async Function PerformUISegmentation(imagePath As String, timestamp As String) As Task(Of (List(Of UIElement), String))
        Dim minButtonSize = minButtonSizeNumeric.Value
        Dim confidenceThreshold = confidenceThresholdNumeric.Value
        Dim advancedAnalysis = uiAnalysisCheckBox.Checked
        Return Await Task.Run(Function()
            Dim detectedElements As New List(Of UIElement)
            Dim segmentedImagePath As String = Path.Combine("segmented", $"segmented_{timestamp}.png")

            Try
                Using src As Mat = Cv2.ImRead(imagePath, ImreadModes.Color)
                    Using gray As New Mat()
                        Using edges As New Mat()
                            ' Preprocess image for better detection
                            Cv2.CvtColor(src, gray, ColorConversionCodes.BGR2GRAY)
                            Cv2.GaussianBlur(gray, gray, New OpenCvSharp.Size(3, 3), 0)
                            Cv2.Canny(gray, edges, 50, 150)

                            ' Detect rectangular contours
                            Dim contours As Mat() = Nothing
                            Dim hierarchy As New Mat()
                            Cv2.FindContours(edges, contours, hierarchy, RetrievalModes.External, ContourApproximationModes.ApproxSimple)

                            ' Clone source for drawing
                            Dim segmentedImage As Mat = src.Clone()

                            If contours IsNot Nothing Then
                                ' Analyze each contour
                                For i = 0 To contours.Length - 1
                                    Using contour As Mat = contours(i)
                                        Dim rect As OpenCvSharp.Rect = Cv2.BoundingRect(contour)

                                        ' Filter by minimum size
                                        If rect.Width >= minButtonSize AndAlso rect.Height >= 20 Then
                                            Dim element As New UIElement()
                                            element.Bounds = New Rectangle(rect.X, rect.Y, rect.Width, rect.Height)

                                            ' Basic confidence calculation
                                            element.Confidence = AnalyzeElementConfidence(gray, rect)

                                            ' Filter by confidence threshold
                                            If element.Confidence >= confidenceThreshold Then
                                                element.Type = ClassifyUIElement(gray, rect)
                                                detectedElements.Add(element)

                                                ' Draw detected elements with different colors
                                                Dim elementColor = GetColorForElementType(element.Type)
                                                Cv2.Rectangle(segmentedImage, rect, elementColor, 2)

                                                ' Add text label
                                                Dim labelText = $"{element.Type} ({element.Confidence:P0})"
                                                Cv2.PutText(segmentedImage, labelText, New OpenCvSharp.Point(rect.X, rect.Y - 10),
                                                           HersheyFonts.HersheySimplex, 0.5, elementColor, 1)
                                            End If
                                        End If
                                    End Using
                                Next

                                For Each contourMat In contours
                                    contourMat.Dispose()
                                Next
                            End If

                            ' Additional detection methods
                            If advancedAnalysis Then
                                detectedElements.AddRange(DetectTextAreas(gray))
                                detectedElements.AddRange(DetectFrames(gray))
                            End If

                            ' Save segmented image
                            Cv2.ImWrite(segmentedImagePath, segmentedImage)
                            segmentedImage.Dispose()
                            hierarchy.Dispose()
                        End Using
                    End Using
                End Using
            Catch ex As Exception
                LogMessage($"❌ Error in UI segmentation: {ex.Message}")
            End Try

            Return (detectedElements, segmentedImagePath)
        End Function)
    End Function

    Private Function AnalyzeElementConfidence(grayImage As Mat, rect As OpenCvSharp.Rect) As Double
        Try
            Using elementROI As Mat = grayImage(rect)
                ' Calculate mean and standard deviation
                Dim mean = Cv2.Mean(elementROI)
                Dim stdDev = New Scalar()
                Cv2.MeanStdDev(elementROI, mean, stdDev)

                ' Aspect ratio confidence
                Dim aspectRatio As Double = rect.Width / rect.Height
                Dim aspectConfidence As Double = If(aspectRatio >= 0.3 AndAlso aspectRatio <= 5.0, 0.3, 0.1)

                ' Contrast confidence
                Dim contrastConfidence As Double = Math.Max(0, 0.5 - (stdDev.Val0 / 255.0))

                ' Size confidence
                Dim sizeConfidence As Double = Math.Min(0.3, (rect.Width * rect.Height) / 10000.0)

                ' Combine features
                Return aspectConfidence + contrastConfidence + sizeConfidence
            End Using
        Catch
            Return 0.1
        End Try
    End Function

    Private Function ClassifyUIElement(grayImage As Mat, rect As OpenCvSharp.Rect) As String
        Try
            Dim aspectRatio As Double = rect.Width / rect.Height

            ' Simple classification based on size and aspect ratio
            If aspectRatio > 2.5 AndAlso rect.Height >= 20 AndAlso rect.Height <= 50 Then
                Return "Button"
            ElseIf aspectRatio > 1.5 AndAlso rect.Height >= 100 Then
                Return "TextArea"
            ElseIf rect.Width >= 200 AndAlso rect.Height >= 150 Then
                Return "Frame"
            Else
                Return "UIElement"
            End If
        Catch
            Return "Unknown"
        End Try
    End Function

    Private Function DetectTextAreas(grayImage As Mat) As List(Of UIElement)
        Dim textAreas As New List(Of UIElement)

        Try
            ' Look for rectangular text regions using morphological operations
            Using elem As Mat = Cv2.GetStructuringElement(MorphShapes.Rect, New OpenCvSharp.Size(20, 5))
                Using morphology As New Mat()
                    Cv2.MorphologyEx(grayImage, morphology, MorphTypes.Close, elem)

                    Dim contours As Mat() = Nothing
                    Dim hierarchy As New Mat()
                    Cv2.FindContours(morphology, contours, hierarchy, RetrievalModes.External, ContourApproximationModes.ApproxSimple)

                    If contours IsNot Nothing Then
                        For Each contour In contours
                            Using contour
                                Dim rect As OpenCvSharp.Rect = Cv2.BoundingRect(contour)

                                ' Text areas are typically wider than they are tall
                                If rect.Width >= 100 AndAlso rect.Height >= 50 AndAlso rect.Width / rect.Height > 2.0 Then
                                    Dim element As New UIElement()
                                    element.Type = "TextArea"
                                    element.Bounds = New Rectangle(rect.X, rect.Y, rect.Width, rect.Height)
                                    element.Confidence = 0.8
                                    textAreas.Add(element)
                                End If
                            End Using
                        Next
                    End If
                    hierarchy.Dispose()
                End Using
            End Using
        Catch ex As Exception
            LogMessage($"❌ Error detecting text areas: {ex.Message}")
        End Try

        Return textAreas
    End Function

    Private Function DetectFrames(grayImage As Mat) As List(Of UIElement)
        Dim frames As New List(Of UIElement)

        Try
            ' Detect frame-like structures (large rectangles with borders)
            Using edges As New Mat()
                Cv2.Canny(grayImage, edges, 30, 100)

                Dim contours As Mat() = Nothing
                Dim hierarchy As New Mat()
                Cv2.FindContours(edges, contours, hierarchy, RetrievalModes.External, ContourApproximationModes.ApproxSimple)

                If contours IsNot Nothing Then
                    For Each contour In contours
                        Using contour
                            Dim rect As OpenCvSharp.Rect = Cv2.BoundingRect(contour)

                            ' Frames are typically large rectangles
                            If rect.Width >= 300 AndAlso rect.Height >= 200 Then
                                Dim element As New UIElement()
                                element.Type = "Frame"
                                element.Bounds = New Rectangle(rect.X, rect.Y, rect.Width, rect.Height)
                                element.Confidence = 0.7
                                frames.Add(element)
                            End If
                        End Using
                    Next
                End If
                hierarchy.Dispose()
            End Using
        Catch ex As Exception
            LogMessage($"❌ Error detecting frames: {ex.Message}")
        End Try

        Return frames
    End Function

    Private Function GetColorForElementType(elementType As String) As Scalar
        Select Case elementType
            Case "Button"
                Return New Scalar(0, 255, 0) ' Green for buttons
            Case "TextArea"
                Return New Scalar(255, 0, 0) ' Blue for text areas
            Case "Frame"
                Return New Scalar(0, 0, 255) ' Red for frames
            Case Else
                Return New Scalar(255, 255, 0) ' Cyan for other elements
        End Select
    End Function

    Private Async Function GetImageDescription(imagePath As String, prompt As String) As Task(Of String)
        Try
            ' Convert image to base64 for Ollama API
            Dim imageBytes = File.ReadAllBytes(imagePath)
            Dim imageBase64 = Convert.ToBase64String(imageBytes)

            ' Simplified prompt that deemphasizes detailed UI element data
            ' Let Ollama handle the visual analysis, we'll add UI details separately
            Dim requestData = New With {
                .model = modelTextBox.Text.Trim(),
                .prompt = prompt,
                .images = {imageBase64},
                .stream = False
            }

            Dim jsonContent = JsonConvert.SerializeObject(requestData)
            Dim content = New StringContent(jsonContent, Encoding.UTF8, "application/json")

            ' Call Ollama API
            Dim ollamaApiUrl = ollamaUrlTextBox.Text.Trim()
            If Not ollamaApiUrl.EndsWith("/") Then
                ollamaApiUrl &= "/"
            End If
            ollamaApiUrl &= "api/generate"

            Dim response = Await httpClient.PostAsync(ollamaApiUrl, content)

            If response.IsSuccessStatusCode Then
                Dim responseJson = Await response.Content.ReadAsStringAsync()
                Dim parsedResponse = JsonConvert.DeserializeObject(Of OllamaResponse)(responseJson)

                If parsedResponse IsNot Nothing AndAlso Not String.IsNullOrEmpty(parsedResponse.response) Then
                    LogMessage($"🤖 AI Analysis complete: {parsedResponse.response.Substring(0, Math.Min(100, parsedResponse.response.Length))}...")
                    Return parsedResponse.response
                End If
            Else
                LogMessage($"❌ Ollama API error: {response.StatusCode} - {response.ReasonPhrase}")
            End If

        Catch ex As Exception
            LogMessage($"❌ Error communicating with Ollama: {ex.Message}")
        End Try

        Return String.Empty
    End Function

    Private Sub LogMessage(message As String)
        Dim logEntry = $"[{DateTime.Now:HH:mm:ss}] {message}"

        If logTextBox.InvokeRequired Then
            logTextBox.Invoke(New Action(Sub()
                                             logTextBox.AppendText(logEntry & Environment.NewLine)
                                             logTextBox.ScrollToCaret()
                                         End Sub))
        Else
            logTextBox.AppendText(logEntry & Environment.NewLine)
            logTextBox.ScrollToCaret()
        End If
    End Sub

    Private Sub Form1_FormClosing(sender As Object, e As FormClosingEventArgs) Handles MyBase.FormClosing
        isCapturing = False
        captureTimer.Stop()
        httpClient.Dispose()
    End Sub
End Class
