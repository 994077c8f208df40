''' <summary>
''' Searches one monitor for a template by scanning candidate top-left positions on a 4-pixel grid.
''' Each position is scored by the mean sum of absolute R, G and B differences over every third
''' template pixel, so a score runs from 0 to 765. A failed search returns (-1, -1).
''' </summary>
Public Class ImageFinder
    Private LogTextBox As TextBox
    ''' <summary>
    ''' SetCursorPos takes virtual-desktop coordinates, so MoveMouse adds the monitor's Bounds
    ''' offset first.
    ''' </summary>
    Private Declare Function SetCursorPos Lib "user32.dll" (x As Integer, y As Integer) As Boolean

    Public Sub New(textBox As TextBox)
        LogTextBox = textBox
        LogToTextBox("ImageFinder initialized and ready to work!")
    End Sub

    ''' <summary>
    ''' When no text box was given, nothing is logged, not even to the file. The file path is
    ''' relative, so it lands in the current working directory.
    ''' </summary>
    Private Sub LogToTextBox(message As String)
        If LogTextBox IsNot Nothing Then
            Dim logMessage As String = $"[{DateTime.Now.ToString("HH:mm:ss.fff")}] {message}"
            If LogTextBox.InvokeRequired Then
                LogTextBox.Invoke(New Action(Of String)(AddressOf AppendTextSafe), logMessage)
            Else
                AppendTextSafe(logMessage)
            End If

            ' Also write to a log file for debugging
            Try
                System.IO.File.AppendAllText("ImageFinder.log", logMessage & Environment.NewLine)
            Catch ex As Exception
                ' Ignore errors writing to log file
            End Try
        End If
    End Sub

    Private Sub AppendTextSafe(message As String)
        LogTextBox.AppendText(message & Environment.NewLine)
        LogTextBox.SelectionStart = LogTextBox.Text.Length
        LogTextBox.ScrollToCaret()
        ' Pumps pending window messages so the text box repaints while a long search runs on the
        ' same thread.
        Application.DoEvents() ' Ensure log is updated immediately
    End Sub

    ' Capture a screenshot of the specified screen
    Public Function CaptureScreen(screenIndex As Integer) As Bitmap
        Try
            Dim screens() As Screen = Screen.AllScreens
            If screenIndex < 0 OrElse screenIndex >= screens.Length Then
                LogToTextBox($"ERROR: Invalid screen index {screenIndex}. Using primary screen instead.")
                screenIndex = Array.IndexOf(screens, Screen.PrimaryScreen)
            End If

            ' From here the bitmap's (0,0) is this monitor's top-left corner, so every later
            ' coordinate is monitor-relative.
            Dim capturedScreen As Screen = screens(screenIndex)
            LogToTextBox($"Capturing screen {screenIndex + 1} of {screens.Length}")
            LogToTextBox($"Screen bounds: {capturedScreen.Bounds.Width}x{capturedScreen.Bounds.Height}, starting at ({capturedScreen.Bounds.X},{capturedScreen.Bounds.Y})")

            ' Create a bitmap to store the screenshot
            Dim screenBitmap As New Bitmap(capturedScreen.Bounds.Width, capturedScreen.Bounds.Height)

            Using g As Graphics = Graphics.FromImage(screenBitmap)
                ' Capture the screen content
                g.CopyFromScreen(capturedScreen.Bounds.X, capturedScreen.Bounds.Y, 0, 0, capturedScreen.Bounds.Size)
            End Using

            LogToTextBox("Screenshot captured successfully!")
            Return screenBitmap
        Catch ex As Exception
            LogToTextBox($"ERROR capturing screenshot: {ex.Message}")
            Return Nothing
        End Try
    End Function

    ' Find the image and return its top-left coordinate
    Public Function FindImageInScreen(template As Bitmap, screenshot As Bitmap) As Point
        LogToTextBox("Starting brute force pixel search...")
        LogToTextBox($"Template size: {template.Width}x{template.Height}, Screenshot size: {screenshot.Width}x{screenshot.Height}")

        ' For performance reasons, we'll use a step size to avoid checking every pixel
        ' A larger step size is faster but might miss the exact match
        Dim stepSize As Integer = 4 ' Check every 4th pixel 

        ' These are the last valid left and top edges, inclusive. For example, a 1920-wide capture
        ' and a 100-wide template give maxX = 1820.
        Dim maxX As Integer = screenshot.Width - template.Width
        Dim maxY As Integer = screenshot.Height - template.Height

        ' Check if template is larger than screenshot
        If maxX < 0 Or maxY < 0 Then
            LogToTextBox("Template is larger than screenshot. Cannot search.")
            Return New Point(-1, -1)
        End If

        Dim startTime As DateTime = DateTime.Now
        Dim lastReportTime As DateTime = startTime
        Dim positionsChecked As Integer = 0
        ' For a 1920x1080 capture and a 100x100 template this is (1820\4+1)*(980\4+1) =
        ' 456*246 = 112176.
        Dim totalPositions As Integer = (maxX \ stepSize + 1) * (maxY \ stepSize + 1)
        Dim lastProgressReport As Integer = -1

        ' Variables for best match (in case we don't find an exact match)
        Dim bestMatchX As Integer = -1
        Dim bestMatchY As Integer = -1
        Dim lowestDifference As Double = Double.MaxValue
        ' The scale is 0–765 per sampled pixel. Below 30 ends the search early, below 100 is
        ' logged, and below 50 is accepted at the end.
        Dim acceptableDifference As Double = 30 ' Threshold for "good enough" match

        ' Brute force search through the screenshot
        For y = 0 To maxY Step stepSize
            ' Only multiples of 4 are tried, so a returned position can sit up to 3 pixels from
            ' the true alignment.
            For x = 0 To maxX Step stepSize
                Dim difference As Double

                ' A position that throws is logged and skipped, but it still counts toward
                ' progress.
                Try
                    ' Compare the template with the region of the screenshot starting at (x,y)
                    difference = CompareRegion(template, screenshot, x, y)

                    ' Check if this position is a better match than what we've found so far
                    If difference < lowestDifference Then
                        lowestDifference = difference
                        bestMatchX = x
                        bestMatchY = y

                        ' If we found a good enough match, report it
                        If difference < 100 Then
                            LogToTextBox($"Found better match at ({x}, {y}) with difference {difference:F2}")
                        End If

                        ' Early termination if we're confident we've found the right match
                        If difference < acceptableDifference Then
                            LogToTextBox($"Found excellent match at ({x}, {y})")
                            Return New Point(x, y)
                        End If
                    End If
                Catch ex As Exception
                    ' Skip positions that cause errors
                    LogToTextBox($"Skipping position ({x}, {y}): {ex.Message}")
                End Try

                positionsChecked += 1

                ' Report progress less frequently but still updating the GUI
                Dim progressPercent = CInt((positionsChecked * 100.0) / totalPositions)

                ' Report progress every 10% or every 5 seconds
                Dim currentTime = DateTime.Now
                ' AndAlso binds tighter than OrElse. A report fires on a new multiple-of-10
                ' percentage, or when 5 seconds have passed since the previous report, because
                ' lastReportTime is reset on each report.
                If progressPercent > lastProgressReport AndAlso progressPercent Mod 10 = 0 OrElse
               (currentTime - lastReportTime).TotalSeconds >= 5 Then

                    ' Calculate progress information
                    Dim elapsedSeconds = (currentTime - startTime).TotalSeconds
                    Dim progressMessage = $"Progress: {progressPercent}% - Elapsed time: {elapsedSeconds:F1} seconds"

                    ' Only attempt to estimate remaining time after at least 5% progress
                    If progressPercent >= 5 Then
                        Try
                            ' Linear extrapolation. For example, 20 s elapsed at 25% gives
                            ' 20/25*75 = 60 s. The 5% floor above also keeps the divisor away from
                            ' zero.
                            Dim estimatedRemainingSeconds = (elapsedSeconds / progressPercent) * (100 - progressPercent)
                            If estimatedRemainingSeconds < 100000 Then
                                progressMessage += $" - Estimated remaining: {estimatedRemainingSeconds:F1} seconds"
                            End If
                        Catch
                            ' Ignore any estimation errors
                        End Try
                    End If

                    ' Send log message 
                    LogToTextBox(progressMessage)

                    ' Update progress markers
                    lastProgressReport = progressPercent
                    lastReportTime = currentTime
                End If
            Next
        Next

        Dim endTime As DateTime = DateTime.Now
        Dim timeTaken As Double = (endTime - startTime).TotalSeconds

        LogToTextBox($"Search completed in {timeTaken:F2} seconds")

        ' Return best match if it's good enough
        If lowestDifference < 50 Then
            LogToTextBox($"Best match found at ({bestMatchX}, {bestMatchY}) with difference {lowestDifference:F2}")
            Return New Point(bestMatchX, bestMatchY)
        Else
            LogToTextBox("No good match found")
            Return New Point(-1, -1)
        End If
    End Function

    ' Compare a region of the screenshot with the template
    Private Function CompareRegion(template As Bitmap, screenshot As Bitmap, x As Integer, y As Integer) As Double
        ' Sample every third pixel in each direction
        Dim step_size As Integer = 3
        ' A 100x100 template yields 34x34 = 1156 samples per position, each read with a GetPixel
        ' call on both bitmaps.
        Dim totalPixels As Integer = 0
        Dim totalDifference As Long = 0

        For templateY = 0 To template.Height - 1 Step step_size
            For templateX = 0 To template.Width - 1 Step step_size
                Dim templatePixel As Color = template.GetPixel(templateX, templateY)
                Dim screenPixel As Color = screenshot.GetPixel(x + templateX, y + templateY)

                ' Calculate color difference (sum of absolute RGB differences)
                Dim rDiff As Integer = Math.Abs(CInt(templatePixel.R) - CInt(screenPixel.R))
                Dim gDiff As Integer = Math.Abs(CInt(templatePixel.G) - CInt(screenPixel.G))
                Dim bDiff As Integer = Math.Abs(CInt(templatePixel.B) - CInt(screenPixel.B))

                totalDifference += rDiff + gDiff + bDiff
                totalPixels += 1
            Next
        Next

        ' Return average difference per pixel
        If totalPixels > 0 Then
            ' With "/", Long by Integer gives a Double, so the mean keeps its fraction.
            Return totalDifference / totalPixels
        Else
            ' A region with no samples gets the worst score, so it can never become the best
            ' match.
            Return Double.MaxValue
        End If
    End Function

    ' Move the mouse cursor to the specified screen and coordinates
    Public Sub MoveMouse(targetScreen As Screen, x As Integer, y As Integer)
        Try
            ' Move mouse to coordinates on specified screen
            Dim globalX As Integer = targetScreen.Bounds.X + x
            Dim globalY As Integer = targetScreen.Bounds.Y + y

            LogToTextBox($"Moving mouse cursor to screen coordinates: X={x}, Y={y}")
            LogToTextBox($"Global coordinates: X={globalX}, Y={globalY}")
            SetCursorPos(globalX, globalY)
            LogToTextBox("Mouse cursor moved successfully!")
        Catch ex As Exception
            LogToTextBox($"ERROR moving mouse: {ex.Message}")
        End Try
    End Sub

    ' Show a popup message box
    Public Sub ShowPopup(message As String)
        LogToTextBox("Displaying popup message: " & message)
        MessageBox.Show(message, "Image Finder", MessageBoxButtons.OK, MessageBoxIcon.Information)
        LogToTextBox("Popup message closed by user")
    End Sub

    ' Main method to find the image and move the mouse
    Public Sub FindAndClick(templatePath As String, screenIndex As Integer)
        LogToTextBox("==================================================")
        LogToTextBox("STARTING NEW IMAGE SEARCH OPERATION")
        LogToTextBox("==================================================")
        LogToTextBox($"Template image path: {templatePath}")
        LogToTextBox($"Target screen index: {screenIndex}")

        ' Check if template file exists
        If Not IO.File.Exists(templatePath) Then
            LogToTextBox("ERROR: Template image file not found!")
            ShowPopup($"Template image not found: {templatePath}")
            Return
        End If

        LogToTextBox("Template image file exists")

        ' Get the target screen
        Dim screens() As Screen = Screen.AllScreens
        ' Correcting the index here means CaptureScreen receives a valid index, so targetScreen
        ' and the captured monitor stay the same one.
        If screenIndex < 0 OrElse screenIndex >= screens.Length Then
            LogToTextBox($"ERROR: Invalid screen index {screenIndex}. Using primary screen.")
            screenIndex = Array.IndexOf(screens, Screen.PrimaryScreen)
        End If

        Dim targetScreen As Screen = screens(screenIndex)
        LogToTextBox($"Capturing screen {screenIndex + 1} of {screens.Length}...")

        ' Capture the specified screen
        Dim screenshot As Bitmap = CaptureScreen(screenIndex)
        If screenshot Is Nothing Then
            LogToTextBox("Screenshot capture failed! Cannot continue.")
            ShowPopup("Failed to capture screenshot.")
            Return
        End If

        ' For verification, save the screenshot to disk
        Dim screenshotPath As String = "screenshot_" & DateTime.Now.ToString("yyyyMMdd_HHmmss") & ".png"
        LogToTextBox($"Saving screenshot as '{screenshotPath}'...")
        Try
            screenshot.Save(screenshotPath, System.Drawing.Imaging.ImageFormat.Png)
        Catch ex As Exception
            LogToTextBox($"Warning: Could not save screenshot: {ex.Message}")
            ' Continue with the search even if saving fails
        End Try

        ' Load the template image
        Dim template As Bitmap = Nothing
        Try
            LogToTextBox("Loading template image...")
            template = New Bitmap(templatePath)
            LogToTextBox("Template image loaded successfully")
            LogToTextBox($"Template dimensions: {template.Width}x{template.Height} pixels")
        Catch ex As Exception
            LogToTextBox($"ERROR loading template image: {ex.Message}")
            ShowPopup($"Error loading template image: {ex.Message}")
            ' Neither bitmap is in a Using block, so each early return must dispose what already
            ' exists.
            If screenshot IsNot Nothing Then screenshot.Dispose()
            Return
        End Try

        ' Find the template in the screenshot
        LogToTextBox("Beginning template matching process...")

        ' Record the start time for performance metrics
        Dim searchStartTime As DateTime = DateTime.Now

        ' Find the image position in the screenshot
        Dim topLeft As Point = FindImageInScreen(template, screenshot)

        ' Record the end time 
        Dim searchEndTime As DateTime = DateTime.Now
        Dim searchDuration As TimeSpan = searchEndTime - searchStartTime
        LogToTextBox($"Search completed in {searchDuration.TotalSeconds:F2} seconds")

        If topLeft.X >= 0 AndAlso topLeft.Y >= 0 Then
            ' Calculate center of the found image
            Dim centerX As Integer = topLeft.X + template.Width \ 2
            Dim centerY As Integer = topLeft.Y + template.Height \ 2

            LogToTextBox($"Image found at position: X={topLeft.X}, Y={topLeft.Y}")
            LogToTextBox($"Image center at: X={centerX}, Y={centerY}")

            ' Move mouse to the center of the found image
            LogToTextBox("Moving mouse to the center of the found image...")
            ' The centre is in screenshot pixels, which are monitor-relative. Passing targetScreen
            ' lets MoveMouse shift it onto the virtual desktop.
            MoveMouse(targetScreen, centerX, centerY)

            LogToTextBox("Operation completed successfully!")
        Else
            LogToTextBox("Image was NOT found in the screenshot!")
            ShowPopup("Image not found in screenshot.")
        End If

        ' Dispose of bitmaps to free resources
        LogToTextBox("Cleaning up resources...")
        If template IsNot Nothing Then template.Dispose()
        If screenshot IsNot Nothing Then screenshot.Dispose()

        LogToTextBox("==================================================")
        LogToTextBox("IMAGE SEARCH OPERATION COMPLETED")
        LogToTextBox("==================================================")
    End Sub
End Class
