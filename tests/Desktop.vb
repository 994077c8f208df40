' Shared by the tests: each runs in a working folder of its own, and waits for the window's
' messages to be handled.
Module Desktop
    Public Function NewWorkingFolder() As String
        Dim folder = Path.Combine(Path.GetTempPath(), "tests_" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Environment.CurrentDirectory = folder
        Return folder
    End Function

    Public Function PumpUntil(condition As Func(Of Boolean), Optional seconds As Integer = 30) As Boolean
        Dim deadline = DateTime.Now.AddSeconds(seconds)
        Do Until condition()
            If DateTime.Now > deadline Then Return False
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        Loop
        Return True
    End Function
End Module
