' Usage: Example.exe templatePath [screenIndex]
' Shows a log window, then finds the template on that monitor and points the mouse at it.
Module Program
    Sub Main(args As String())
        Dim logForm As New Form With {.Text = "ImageFinder", .Size = New Size(700, 400)}
        Dim logTextBox As New TextBox With {
            .Multiline = True,
            .ScrollBars = ScrollBars.Vertical,
            .Dock = DockStyle.Fill
        }
        logForm.Controls.Add(logTextBox)

        Dim finder As New ImageFinder(logTextBox)
        Dim screenIndex As Integer = If(args.Length > 1, CInt(args(1)), 0)
        AddHandler logForm.Shown, Sub() finder.FindAndClick(args(0), screenIndex)
        Application.Run(logForm)
    End Sub
End Module
