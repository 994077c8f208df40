Imports AgentZero

''' <summary>
''' Each test gives ImageFinder a TextBox for its log. Some tests use the real desktop, so screen
''' capture and the cursor position must be available.
''' </summary>
Public Class ImageFinderTests
    ''' <summary>Quarters of four colours, unlike anything else on the screen.</summary>
    Private Shared Function Pattern(width As Integer, height As Integer) As Bitmap
        Dim bmp As New Bitmap(width, height)
        Using g = Graphics.FromImage(bmp)
            ' The right and bottom parts take whatever integer division leaves over. For example,
            ' a width of 31 splits into 15 and 16, so odd sizes are fully covered.
            g.FillRectangle(Brushes.Red, 0, 0, width \ 2, height \ 2)
            g.FillRectangle(Brushes.Lime, width \ 2, 0, width - width \ 2, height \ 2)
            g.FillRectangle(Brushes.Blue, 0, height \ 2, width \ 2, height - height \ 2)
            g.FillRectangle(Brushes.Yellow, width \ 2, height \ 2, width - width \ 2, height - height \ 2)
        End Using
        Return bmp
    End Function

    ''' <summary>
    ''' A plain white image has no region that looks like the four-colour pattern.
    ''' </summary>
    Private Shared Function WhiteBitmap(width As Integer, height As Integer) As Bitmap
        Dim bmp As New Bitmap(width, height)
        Using g = Graphics.FromImage(bmp)
            g.Clear(Color.White)
        End Using
        Return bmp
    End Function

    <Fact>
    Public Sub FindImageInScreen_FindsTemplateAtItsGridPosition()
        NewWorkingFolder()
        Dim finder As New ImageFinder(New TextBox())
        Using template = Pattern(30, 20), screenshot = WhiteBitmap(200, 150)
            Using g = Graphics.FromImage(screenshot)
                ' The pattern drawn at (40, 24) is expected back as exactly that top-left point.
                g.DrawImage(template, 40, 24)
            End Using
            Assert.Equal(New Point(40, 24), finder.FindImageInScreen(template, screenshot))
        End Using
    End Sub

    <Fact>
    Public Sub FindImageInScreen_MissingTemplateGivesMinusOne()
        NewWorkingFolder()
        Dim logBox As New TextBox()
        Dim finder As New ImageFinder(logBox)
        Using template = Pattern(30, 20), screenshot = WhiteBitmap(200, 150)
            ' With no match, the finder is expected to return (-1, -1) and to log the miss.
            Assert.Equal(New Point(-1, -1), finder.FindImageInScreen(template, screenshot))
        End Using
        Assert.Contains("No good match found", logBox.Text)
    End Sub

    <Fact>
    Public Sub FindImageInScreen_TemplateLargerThanScreenshotGivesMinusOne()
        NewWorkingFolder()
        Dim finder As New ImageFinder(New TextBox())
        ' The template is 60 wide and the screenshot only 50. The finder is expected to return
        ' (-1, -1) here rather than throw.
        Using template = Pattern(60, 20), screenshot = WhiteBitmap(50, 150)
            Assert.Equal(New Point(-1, -1), finder.FindImageInScreen(template, screenshot))
        End Using
    End Sub

    <Fact>
    Public Sub CaptureScreen_HasTheMonitorsSizeAndFallsBackToThePrimary()
        NewWorkingFolder()
        Dim finder As New ImageFinder(New TextBox())
        Using capture = finder.CaptureScreen(0)
            Assert.Equal(Screen.AllScreens(0).Bounds.Size, capture.Size)
        End Using
        ' Screen.AllScreens.Length is one past the last monitor, so this checks the fallback to
        ' the primary screen.
        Using capture = finder.CaptureScreen(Screen.AllScreens.Length)
            Assert.NotNull(capture)
            Assert.Equal(Screen.PrimaryScreen.Bounds.Size, capture.Size)
        End Using
    End Sub

    <Fact>
    Public Sub MoveMouse_MovesThePointerToTheMonitorRelativePoint()
        NewWorkingFolder()
        Dim finder As New ImageFinder(New TextBox())
        Dim target = Screen.PrimaryScreen
        ' The coordinates are relative to the monitor, so the expected position adds the monitor's
        ' Bounds origin.
        finder.MoveMouse(target, 123, 77)
        Assert.Equal(New Point(target.Bounds.X + 123, target.Bounds.Y + 77), Cursor.Position)
    End Sub

    <Fact>
    Public Sub FindAndClick_PointsAtTheTemplateOnTheScreen()
        Dim folder = NewWorkingFolder()
        Dim templatePath = Path.Combine(folder, "template.png")
        Using template = Pattern(40, 24)
            template.Save(templatePath, Imaging.ImageFormat.Png)
        End Using

        ' A borderless window at the top-left corner shows the pattern at (40, 40) of the screen.
        Using window As New Form With {
            .FormBorderStyle = FormBorderStyle.None,
            .StartPosition = FormStartPosition.Manual,
            .Location = Point.Empty,
            .Size = New Size(200, 160),
            .BackColor = Color.White
        }
            Dim picture As New PictureBox With {.Image = New Bitmap(templatePath), .Location = New Point(40, 40), .Size = New Size(40, 24)}
            window.Controls.Add(picture)
            window.Show()
            ' One second of pumping lets the window paint before the screen is captured.
            PumpUntil(Function() False, 1)
            ' This confirms that the pattern really sits at (40, 40) on screen, so a later failure
            ' points at the finder.
            Assert.Equal(New Point(40, 40), picture.PointToScreen(Point.Empty))

            Dim logBox As New TextBox()
            Dim finder As New ImageFinder(logBox)
            finder.FindAndClick(templatePath, 0)

            ' The cursor is expected at the template's centre: 40 + 40 / 2 = 60 and 40 + 24 / 2 =
            ' 52.
            Assert.Equal(New Point(60, 52), Cursor.Position)
            Assert.Single(Directory.GetFiles(folder, "screenshot_*.png"))
            Assert.Contains("Image found at position: X=40, Y=40", logBox.Text)
            Assert.Contains("Mouse cursor moved successfully!", logBox.Text)
            ' ImageFinder.log is read from the working folder set by NewWorkingFolder.
            Assert.Contains("Image found at position", File.ReadAllText("ImageFinder.log"))
        End Using
    End Sub
End Class
