' Captures a fixed screen rectangle to PNG files on a timer, and a borderless overlay form lets
' the user drag out that rectangle across all monitors. The rectangle, output folder and interval
' are kept in My.Settings: Load restores them, and SaveSettings writes them back before each
' start. Selecting a region hides the main form, shows the overlay modally, stores its
' SelectedRegion and starts the loop at once. Every capture, whether from a tick, a start or the
' load-time preview, goes through ExecuteCapture, which disposes the previous preview image before
' showing a copy of the new bitmap.
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices

Public Class Form1
    ' --- Win32 API for DPI Awareness ---
    <DllImport("user32.dll", SetLastError:=True, CharSet:=CharSet.Auto)>
    Private Shared Function SetProcessDPIAware() As Boolean
    End Function

    ' --- State Variables ---
    Private targetArea As Rectangle
    ''' <summary>
    ''' First five characters of a GUID string, used in the title and in every file name, so copies
    ''' of the program writing to the same folder produce different names.
    ''' </summary>
    Private instanceID As String

    Public Sub New()
        ' Ensure this is called FIRST to tell Windows we are aware of scaling
        SetProcessDPIAware()

        InitializeComponent()

        ' Generate a short unique ID for this instance
        instanceID = Guid.NewGuid().ToString().Substring(0, 5)
        ' Form1_Load replaces this title in both of its branches, so it only shows until loading
        ' finishes.
        Me.Text = $"BookBot - [{instanceID}]"
    End Sub

    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' 1. Load Settings into UI
        TextBoxPath.Text = If(String.IsNullOrEmpty(My.Settings.LastPath), "\\wsl.localhost\Ubuntu-24.04\home\user\bookbot\ready", My.Settings.LastPath)
        ' A stored interval of zero or less falls back to 10 seconds.
        NumericUpDownTimer.Value = If(My.Settings.LastInterval <= 0, 10, My.Settings.LastInterval)

        ' 2. Load Region
        targetArea = New Rectangle(My.Settings.LastX, My.Settings.LastY, My.Settings.LastW, My.Settings.LastH)

        ' 3. Check if region is valid
        If targetArea.Width > 0 And targetArea.Height > 0 Then
            Me.Text = "Loaded previous region. Click Start."
            Me.ForeColor = Color.Black
            ' Run one preview immediately so the user sees the picture
            ExecuteCapture(isPreviewOnly:=True)
        Else
            ' Start stays disabled because a zero-sized area would make the Bitmap constructor in
            ' ExecuteCapture throw.
            Me.Text = "No region selected. Click Select Region."
            ButtonStart.Enabled = False
        End If

        ' Stop is enabled only by StartCaptureLoop.
        ButtonStop.Enabled = False
    End Sub

    Private Sub ButtonSelect_Click(sender As Object, e As EventArgs) Handles ButtonSelect.Click
        Me.Hide()
        ' The short pause gives the hidden window time to leave the screen before the overlay
        ' covers it and the user picks pixels.
        System.Threading.Thread.Sleep(300)

        Using overlay As New SnippingOverlay()
            ' Use ShowDialog on the overlay
            If overlay.ShowDialog() = DialogResult.OK Then
                ' The region is in screen coordinates, the same space CopyFromScreen reads from.
                targetArea = overlay.SelectedRegion
                SaveSettings()
                ButtonStart.Enabled = True
                ' The loop starts right after a selection, so the first file is saved without
                ' pressing Start.
                StartCaptureLoop()
            Else
                Me.Text = "Selection cancelled."
            End If
        End Using

        ' The form is shown again whether the selection succeeded or was cancelled.
        Me.Show()
    End Sub

    Private Sub ButtonStart_Click(sender As Object, e As EventArgs) Handles ButtonStart.Click
        SaveSettings()
        StartCaptureLoop()
    End Sub

    Private Sub StartCaptureLoop()
        If NumericUpDownTimer.Value <= 0 Then NumericUpDownTimer.Value = 10
        ' The value is in seconds and the timer wants milliseconds, so 10 becomes 10000.
        Timer1.Interval = NumericUpDownTimer.Value * 1000
        Timer1.Start()
        ButtonStop.Enabled = True
        ButtonStart.Enabled = False
        ButtonSelect.Enabled = False
        Me.Text = "Starting capture loop..."
        ' One capture runs immediately so the first file does not wait a full interval.
        ExecuteCapture(False)
    End Sub

    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick
        ExecuteCapture(False)
    End Sub

    ''' <summary>
    ''' isPreviewOnly is True only from Form1_Load, where nothing is written and a failure leaves
    ''' the timer alone because it is not running yet.
    ''' </summary>
    Private Sub ExecuteCapture(isPreviewOnly As Boolean)
        ' 1. CRITICAL: Release old image from memory
        If PictureBoxPreview.Image IsNot Nothing Then
            PictureBoxPreview.Image.Dispose()
            PictureBoxPreview.Image = Nothing
            PictureBoxPreview.Refresh()
        End If

        Try
            ' 2. Capture
            Using bmp As New Bitmap(targetArea.Width, targetArea.Height)
                Using g As Graphics = Graphics.FromImage(bmp)
                    g.CopyFromScreen(targetArea.X, targetArea.Y, 0, 0, targetArea.Size, CopyPixelOperation.SourceCopy)
                End Using

                ' 3. Handle Save vs Preview
                If Not isPreviewOnly Then
                    ' The folder is read from the text box on every capture, so an edit takes
                    ' effect on the next tick even while the loop runs.
                    Dim basePath As String = TextBoxPath.Text.Trim
                    If Not IO.Directory.Exists(basePath) Then
                        IO.Directory.CreateDirectory(basePath)
                    End If

                    ' Include Instance ID in filename to prevent collisions
                    Dim fileName As String = $"bot_{instanceID}_{DateTime.Now:yyyyMMdd_HHmmss_fff}.png"
                    Dim fullPath As String = IO.Path.Combine(basePath, fileName)

                    bmp.Save(fullPath, ImageFormat.Png)
                    Me.Text = $"Saved: {fileName} at {DateTime.Now:HH:mm:ss}"
                    Me.ForeColor = Color.Green
                Else
                    Me.Text = "Preview updated (Not saved to disk)."
                    Me.ForeColor = Color.Blue
                End If

                ' 4. Update Preview with Clone
                ' This allows the 'bmp' in the Using block to be disposed safely
                PictureBoxPreview.Image = New Bitmap(bmp)
            End Using
        Catch ex As Exception
            If Not isPreviewOnly Then
                Timer1.Stop()
                ' ButtonStop_Click resets the buttons and writes its own title. The error text
                ' below is set afterwards so it is not overwritten. It is called directly, as
                ' PerformClick does nothing while the form is hidden for a selection.
                ButtonStop_Click(ButtonStop, EventArgs.Empty) ' Stop the loop on real error
            End If
            Me.Text = "Error: " & ex.Message
            Me.ForeColor = Color.Red
        Finally
            ' Helps reduce memory spikes
            GC.Collect()
        End Try
    End Sub

    ''' <summary>
    ''' Runs before each loop start, so the next launch restores the last area, folder and interval.
    ''' </summary>
    Private Sub SaveSettings()
        My.Settings.LastX = targetArea.X
        My.Settings.LastY = targetArea.Y
        My.Settings.LastW = targetArea.Width
        My.Settings.LastH = targetArea.Height
        My.Settings.LastPath = TextBoxPath.Text
        My.Settings.LastInterval = NumericUpDownTimer.Value
        My.Settings.Save()
    End Sub

    Private Sub ButtonBrowse_Click(sender As Object, e As EventArgs) Handles ButtonBrowse.Click
        Using dialog As New FolderBrowserDialog()
            dialog.SelectedPath = TextBoxPath.Text
            If dialog.ShowDialog() = DialogResult.OK Then
                TextBoxPath.Text = dialog.SelectedPath
            End If
        End Using
    End Sub

    Private Sub ButtonStop_Click(sender As Object, e As EventArgs) Handles ButtonStop.Click
        Timer1.Stop()
        ButtonStop.Enabled = False
        ButtonStart.Enabled = True
        ButtonSelect.Enabled = True
        Me.Text = "Capture Stopped."
        Me.ForeColor = Color.Black
    End Sub
End Class

''' <summary>
''' Modal full-desktop overlay that records a dragged rectangle in screen coordinates and closes
''' with OK once the rectangle is large enough, or with Cancel on Escape.
''' </summary>
Public Class SnippingOverlay
    Inherits Form

    Public Property SelectedRegion As Rectangle

    Private startPos As Point
    Private isSelecting As Boolean = False

    Public Sub New()
        ' Standard overlay settings
        Me.FormBorderStyle = FormBorderStyle.None
        Me.BackColor = Color.Black
        Me.Opacity = 0.4
        Me.TopMost = True
        Me.ShowInTaskbar = False
        Me.DoubleBuffered = True
        Me.Cursor = Cursors.Cross

        ' Span all screens
        Dim minX As Integer = Screen.AllScreens.Min(Function(s) s.Bounds.Left)
        Dim minY As Integer = Screen.AllScreens.Min(Function(s) s.Bounds.Top)
        Dim maxX As Integer = Screen.AllScreens.Max(Function(s) s.Bounds.Right)
        Dim maxY As Integer = Screen.AllScreens.Max(Function(s) s.Bounds.Bottom)

        Me.StartPosition = FormStartPosition.Manual
        Me.Location = New Point(minX, minY)
        Me.Size = New Size(maxX - minX, maxY - minY)
    End Sub

    Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
        isSelecting = True
        ' PointToScreen ensures we get the actual pixel coordinate on the raw screen
        startPos = PointToScreen(e.Location)
        ' A zero-size region clears any earlier drag, so OnPaint draws nothing until the mouse
        ' moves.
        SelectedRegion = New Rectangle(startPos, New Size(0, 0))
    End Sub

    Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
        If isSelecting Then
            Dim currentPos As Point = PointToScreen(e.Location)
            ' Min and Abs let the drag go in any direction, e.g. start (300,200) and current
            ' (100,250) give X 100, Y 200, width 200, height 50.
            SelectedRegion = New Rectangle(
                Math.Min(startPos.X, currentPos.X),
                Math.Min(startPos.Y, currentPos.Y),
                Math.Abs(startPos.X - currentPos.X),
                Math.Abs(startPos.Y - currentPos.Y)
            )
            Me.Invalidate()
        End If
    End Sub

    Protected Overrides Sub OnMouseUp(e As MouseEventArgs)
        isSelecting = False
        ' A drag of 10 pixels or less in either dimension keeps the overlay open, so the user can
        ' drag again or press Escape.
        If SelectedRegion.Width > 10 And SelectedRegion.Height > 10 Then
            Me.DialogResult = DialogResult.OK
            Me.Close()
        End If
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        If SelectedRegion.Width > 0 Then
            ' Translate back to client coordinates for drawing
            Dim clientRect As New Rectangle(PointToClient(SelectedRegion.Location), SelectedRegion.Size)
            Using p As New Pen(Color.Red, 2)
                e.Graphics.DrawRectangle(p, clientRect)
            End Using
        End If
    End Sub

    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, keyData As Keys) As Boolean
        ' Escape is caught in ProcessCmdKey, and returning True marks the key as handled.
        If keyData = Keys.Escape Then
            Me.DialogResult = DialogResult.Cancel
            Me.Close()
            Return True
        End If
        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function
End Class
