Imports Bookmap_Pressure_Screenshots

''' <summary>
''' These tests share the application's persisted user settings, so each one sets or resets them
''' before building Form1.
''' </summary>
Public Class BookmapTests
    Private Shared ReadOnly Property Settings As Bookmap_Pressure_Screenshots.My.MySettings
        Get
            Return Bookmap_Pressure_Screenshots.My.MySettings.Default
        End Get
    End Property

    ''' <summary>A saved region of 120x90 at (30, 40), and no folder or interval.</summary>
    Private Shared Sub SaveRegion()
        ' Reset drops any values left by an earlier test before the region is written.
        Settings.Reset()
        Settings.LastX = 30
        Settings.LastY = 40
        Settings.LastW = 120
        Settings.LastH = 90
    End Sub

    ''' <summary>
    ''' The protected mouse handlers are invoked through reflection. Invoke dispatches virtually, so
    ''' the overlay's own overrides run with the left button at the given point.
    ''' </summary>
    Private Shared Sub Drag(overlay As SnippingOverlay, from As Point, [to] As Point)
        For Each handler In {("OnMouseDown", from), ("OnMouseMove", [to]), ("OnMouseUp", [to])}
            GetType(Control).GetMethod(handler.Item1, BindingFlags.NonPublic Or BindingFlags.Instance).
                Invoke(overlay, {New MouseEventArgs(MouseButtons.Left, 1, handler.Item2.X, handler.Item2.Y, 0)})
        Next
    End Sub

    <Fact>
    Public Sub Select_DragBecomesTheRegionThatIsCapturedUntilStop()
        Dim folder = Path.Combine(NewWorkingFolder(), "shots")
        Settings.Reset()
        Using form As New Form1()
            form.Show()
            form.TextBoxPath.Text = folder

            Dim smallDragLeftOverlayOpen As Boolean
            Dim injector As New Timer With {.Interval = 100}
            ' A WinForms timer ticks on the UI thread, so it can drive the overlay while the
            ' ButtonSelect click is still running.
            AddHandler injector.Tick,
                Sub()
                    Dim overlay = Application.OpenForms.OfType(Of SnippingOverlay)().FirstOrDefault()
                    If overlay Is Nothing OrElse Not overlay.Visible Then Return
                    ' The timer is stopped first so the drags run only once.
                    injector.Stop()
                    ' This 10x10 drag is expected to leave the overlay open.
                    Drag(overlay, New Point(300, 200), New Point(290, 190))
                    smallDragLeftOverlayOpen = overlay.Visible
                    ' The drag runs up and to the left. It is expected to give X = 100, Y = 120, W
                    ' = 300 - 100 = 200 and H = 200 - 120 = 80.
                    Drag(overlay, New Point(300, 200), New Point(100, 120))
                End Sub
            injector.Start()
            form.ButtonSelect.PerformClick()
            injector.Dispose()

            Assert.True(smallDragLeftOverlayOpen)
            Assert.Equal({100, 120, 200, 80}, {Settings.LastX, Settings.LastY, Settings.LastW, Settings.LastH})
            Assert.True(form.Timer1.Enabled)
            ' A bot_*.png file of the region's size is expected in the folder from TextBoxPath
            ' before Stop is clicked.
            Dim shot = Directory.GetFiles(folder, "bot_*.png").Single()
            Using image As New Bitmap(shot)
                Assert.Equal(New Size(200, 80), image.Size)
            End Using

            form.ButtonStop.PerformClick()
            Assert.False(form.Timer1.Enabled)
            Assert.True(form.ButtonStart.Enabled)
            Assert.True(form.ButtonSelect.Enabled)
            Assert.False(form.ButtonStop.Enabled)
        End Using
    End Sub

    <Fact>
    Public Sub Start_SavesTheSettingsThatTheNextStartLoads()
        Dim folder = NewWorkingFolder()
        SaveRegion()
        Using form As New Form1()
            form.Show()
            form.TextBoxPath.Text = folder
            form.NumericUpDownTimer.Value = 7
            form.ButtonStart.PerformClick()
            form.ButtonStop.PerformClick()
        End Using

        ' Reload rereads the stored values, so the next form sees only what Start saved.
        Settings.Reload()
        Using form As New Form1()
            form.Show()
            Assert.Equal(folder, form.TextBoxPath.Text)
            Assert.Equal(7D, form.NumericUpDownTimer.Value)
            Assert.Equal(New Size(120, 90), form.PictureBoxPreview.Image.Size)
            Assert.True(form.ButtonStart.Enabled)
        End Using

        ' With no saved region, the form is expected to disable Start and say so in its title.
        Settings.Reset()
        Using form As New Form1()
            form.Show()
            Assert.False(form.ButtonStart.Enabled)
            Assert.StartsWith("No region selected", form.Text)
        End Using
    End Sub

    <Fact>
    Public Sub Start_WithoutAFolder_StopsTheLoopWithAnError()
        NewWorkingFolder()
        SaveRegion()
        Using form As New Form1()
            form.Show()
            ' An empty folder is expected to stop the loop and leave Start usable again.
            form.TextBoxPath.Text = ""
            form.ButtonStart.PerformClick()
            Assert.StartsWith("Error:", form.Text)
            Assert.False(form.Timer1.Enabled)
            Assert.True(form.ButtonStart.Enabled)
        End Using
    End Sub
End Class
