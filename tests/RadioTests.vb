Imports System.IO
Imports System.Windows.Forms
Imports WindowsApplication1
Imports Xunit

Public Class RadioTests
    Implements IDisposable
    Private Declare Function RegisterHotKey Lib "user32" (ByVal hWnd As IntPtr, ByVal id As Integer, ByVal fsModifier As Integer, ByVal vk As Integer) As Integer
    Private Declare Sub UnregisterHotKey Lib "user32" (ByVal hWnd As IntPtr, ByVal id As Integer)

    ' A new temporary folder holding config\settings.ini (three stations) and config\stations.ini.
    Private Shared Function ConfigFolder(ByVal program As String, ByVal watched As String) As String
        Dim folder = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(Path.Combine(folder, "config"))
        File.WriteAllLines(Path.Combine(folder, "config", "settings.ini"), {"3", program, watched})
        File.WriteAllLines(Path.Combine(folder, "config", "stations.ini"), {"http://localhost/1", "http://localhost/2", "http://localhost/3"})
        Return folder
    End Function

    Private form As Form1

    ' Form1 made and shown as the program makes it. Its companion exits at once and the process it watches is
    ' this one, so Timer1 never ends the run.
    Private Sub ShowForm()
        Directory.SetCurrentDirectory(ConfigFolder("true", Process.GetCurrentProcess().ProcessName))
        form = New Form1
        form.Show()
    End Sub

    Private Sub Press(ByVal id As Integer, Optional ByVal times As Integer = 1)
        For i = 1 To times
            ' Each call delivers a WM_HOTKEY message (&H312) with the hotkey id in WParam straight
            ' to the form's window procedure, so no real key press or registration is needed.
            form.WindowTarget.OnMessage(Message.Create(form.Handle, &H312, New IntPtr(id), IntPtr.Zero))
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' xUnit builds a fresh instance per test and disposes it afterwards, so each shown form is
        ' closed before the next test.
        If form IsNot Nothing Then form.Close()
    End Sub

    <Fact>
    Public Sub StartPlaysStationOneWithTheCompanionAndEndsWithIt()
        Dim folder = ConfigFolder("touch", "touch")
        Dim info As New ProcessStartInfo("mono", """" & GetType(Form1).Assembly.Location & """ A.TXT")
        info.WorkingDirectory = folder
        info.UseShellExecute = False
        info.RedirectStandardOutput = True
        Dim radio = Process.Start(info)
        ' Reading starts before WaitForExit so a full output pipe cannot stall the child process.
        Dim output = radio.StandardOutput.ReadToEndAsync()
        ' Thirty seconds is allowed for the program to exit once its companion, touch, has ended.
        Assert.True(radio.WaitForExit(30000), "the program did not end with its companion")
        Assert.Contains("URL http://localhost/1", output.Result)
        Assert.True(File.Exists(Path.Combine(folder, "a.txt")))
    End Sub

    <Fact>
    Public Sub VolumeKeysStepByThreeWithin3And100()
        ShowForm()
        ' The stub volume starts at 50, so one press of id 1 gives 53.
        Press(1)
        Assert.Equal(53, form.AxWindowsMediaPlayer1.settings.volume)
        ' 53 plus 16 steps of 3 would be 101, so 100 must be the ceiling.
        Press(1, 16)
        Assert.Equal(100, form.AxWindowsMediaPlayer1.settings.volume)
        Press(2)
        Assert.Equal(97, form.AxWindowsMediaPlayer1.settings.volume)
        ' 97 minus 40 steps of 3 would go far below zero, so 3 must be the floor.
        Press(2, 40)
        Assert.Equal(3, form.AxWindowsMediaPlayer1.settings.volume)
    End Sub

    <Fact>
    Public Sub StationKeysWrapAroundTheList()
        ShowForm()
        Assert.Equal("http://localhost/1", form.AxWindowsMediaPlayer1.URL)
        ' Id 3 steps back from the first station and wraps to the last of the three.
        Press(3)
        Assert.Equal("http://localhost/3", form.AxWindowsMediaPlayer1.URL)
        Press(3)
        Assert.Equal("http://localhost/2", form.AxWindowsMediaPlayer1.URL)
        ' Id 4 steps forward twice from station 2, giving 3 and then 1.
        Press(4, 2)
        Assert.Equal("http://localhost/1", form.AxWindowsMediaPlayer1.URL)
    End Sub

    <Fact>
    Public Sub PlayKeyStopsThenPlays()
        ShowForm()
        Dim told As New StringWriter
        Dim before = Console.Out
        ' The stub reports stop and play only on standard output, so the output is captured around
        ' the two presses.
        Console.SetOut(told)
        Press(5, 2)
        Console.SetOut(before)
        Assert.Equal("stop" & told.NewLine & "play" & told.NewLine, told.ToString())
    End Sub

    <Fact>
    Public Sub ClosingReleasesTheFiveKeys()
        ShowForm()
        Dim keys = {Windows.Forms.Keys.NumPad8, Windows.Forms.Keys.NumPad2, Windows.Forms.Keys.NumPad4, Windows.Forms.Keys.NumPad6, Windows.Forms.Keys.NumPad5}
        ' A result of 0 is expected because the shown form already holds NumPad8 with no
        ' modifiers.
        Assert.Equal(0, RegisterHotKey(New IntPtr(1), 9, 0, keys(0)))
        form.Close()
        For Each key In keys
            Assert.NotEqual(0, RegisterHotKey(New IntPtr(1), 9, 0, key))
            ' Each key is released again so id 9 is free for the next one.
            UnregisterHotKey(New IntPtr(1), 9)
        Next
    End Sub
End Class
