''' <summary>
''' Runs a hotkey-controlled internet radio on top of a Windows Media Player control and ties its
''' lifetime to a separate service process. On load it reads settings.ini, starts the service
''' program with this program's own arguments, and then plays station 1 from stations.ini. Five
''' numpad hotkeys are registered globally, and WndProc maps their ids to volume up and down,
''' previous and next station, and play or stop. A timer ends the program once no process with the
''' configured service name is running.
''' </summary>
Public Class Form1

    ''' <summary>
    ''' Registration is system-wide, so these keys reach WndProc as WM_HOTKEY with the hotkey id in
    ''' WParam even while another window has focus.
    ''' </summary>
    Private Declare Function RegisterHotKey Lib "user32" (ByVal hWnd As IntPtr, ByVal id As Integer, ByVal fsModifier As Integer, ByVal vk As Integer) As Integer
    Private Declare Sub UnregisterHotKey Lib "user32" (ByVal hWnd As IntPtr, ByVal id As Integer)
    'Declare value for no modifier key
    Const Key_NONE As Integer = &H0
    Const WM_HOTKEY As Integer = &H312
    Private url As String
    ''' <summary>
    ''' Kept between 3 and 100 by the hotkey handlers and sent to the player's 0 to 100 volume
    ''' setting.
    ''' </summary>
    Private volume As Integer
    Private sendermax As Integer
    ''' <summary>
    ''' A 1-based station number from 1 to sendermax, matching the line numbers of stations.ini.
    ''' </summary>
    Private sendernow As Integer
    ''' <summary>
    ''' 1 while playing and 0 after a stop, read by the play/stop toggle.
    ''' </summary>
    Private anaus As Integer
    Private servicefile As String
    Private servicename As String


    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
        If m.Msg = WM_HOTKEY Then
            Select Case m.WParam
                Case 1
                    volume = volume + 3
                    ' For example, 99 + 3 = 102 is capped to 100.
                    If volume > 100 Then volume = 100
                    AxWindowsMediaPlayer1.settings.volume = volume
                Case 2
                    volume = volume - 3
                    ' The floor is 3, not 0, so 4 - 3 = 1 becomes 3 and the volume hotkeys never
                    ' fully mute the player.
                    If volume < 3 Then volume = 3
                    AxWindowsMediaPlayer1.settings.volume = volume
                Case 3
                    sendernow = sendernow - 1
                    ' Wraps around, so going back from station 1 lands on station sendermax.
                    If sendernow = 0 Then sendernow = sendermax
                    LadeStation(sendernow)
                Case 4
                    sendernow = sendernow + 1
                    If sendernow > sendermax Then sendernow = 1
                    LadeStation(sendernow)
                Case 5
                    If anaus = 1 Then
                        anaus = 0
                        AxWindowsMediaPlayer1.Ctlcontrols.stop()
                    Else
                        anaus = 1
                        AxWindowsMediaPlayer1.Ctlcontrols.play()
                    End If
            End Select
        End If
        ' Every message, hotkeys included, still goes to the base handler so normal window
        ' behaviour keeps working.
        MyBase.WndProc(m)
    End Sub
    Private Sub Form1_FormClosing(ByVal sender As Object, _
       ByVal e As System.Windows.Forms.FormClosingEventArgs) _
       Handles MyBase.FormClosing
        ' The ids 1 to 5 released here must match those registered in Form1_Load.
        UnregisterHotKey(Me.Handle, 1)
        UnregisterHotKey(Me.Handle, 2)
        UnregisterHotKey(Me.Handle, 3)
        UnregisterHotKey(Me.Handle, 4)
        UnregisterHotKey(Me.Handle, 5)
    End Sub
    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Kept off until servicename is read and the service is started, because every tick ends
        ' the program when that process is absent.
        Me.Timer1.Enabled = False

        RegisterHotKey(Me.Handle, 1, Key_NONE, Keys.NumPad8)
        RegisterHotKey(Me.Handle, 2, Key_NONE, Keys.NumPad2)
        RegisterHotKey(Me.Handle, 3, Key_NONE, Keys.NumPad4)
        RegisterHotKey(Me.Handle, 4, Key_NONE, Keys.NumPad6)
        RegisterHotKey(Me.Handle, 5, Key_NONE, Keys.NumPad5)
        volume = 50
        anaus = 1
        If My.Computer.FileSystem.FileExists(".\config\settings.ini") Then
            Dim Zeile() As String
            Zeile = IO.File.ReadAllLines(".\config\settings.ini")
            '---------------------------------------------------------------------------------------------------
            sendermax = CInt(Zeile(0))
            servicefile = Zeile(1)
            servicename = Zeile(2)


            sendernow = 1
            ExecuteParams()
            Me.Timer1.Enabled = True

            If My.Computer.FileSystem.FileExists(".\config\stations.ini") Then
                LadeStation(sendernow)
            Else
                MessageBox.Show("File not Found: config/stations.ini", "ERROR !!!", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End
            End If
        Else
            MessageBox.Show("File not Found: config/settings.ini ", "ERROR !!!", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End
        End If
    End Sub
    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        PrüfeProzess()
    End Sub
    Public Sub PrüfeProzess()
        ' End terminates the whole application immediately.
        If Process.GetProcessesByName(servicename).Length() < 1 Then End

    End Sub
    Public Sub ExecuteParams()
        ' Any runtime error in this method, including a failure to start servicefile, shows the
        ' message and ends the program.
        On Error GoTo FehlerAufgetreten
        Dim arguments As String
        Dim proc As Process
        Dim params() As String
        Dim indexExp As Integer
        params = Environment.GetCommandLineArgs()
        ' Index 0 is this program's own path, so only later arguments are forwarded, each
        ' quoted (escaping its quotes and the backslashes before them), lowercased and joined by
        ' single spaces.
        For indexExp = 1 To params.Length - 1
            ' For example, C:\x\ becomes "c:\x\\": the trailing backslash is doubled before
            ' quoting, and the text is lowercased afterwards.
            params(indexExp) = """" & System.Text.RegularExpressions.Regex.Replace(params(indexExp), "(\\+)(?=""|$)", "$1$1").Replace("""", "\""") & """"
            If arguments = "" Then
                arguments = params(indexExp).ToLower()
            Else
                arguments = arguments & " " & params(indexExp).ToLower()
            End If
        Next indexExp
        proc = New Process()
        proc.StartInfo.FileName = servicefile
        proc.StartInfo.Arguments = arguments
        proc.Start()
        Exit Sub

FehlerAufgetreten:
        MessageBox.Show("Something in the settings.ini is wrong !" & vbCrLf & "Please check the syntax and the filenames !", "ERROR !!!", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End
    End Sub
    Public Sub LadeStation(ByVal n As Integer)
        ' Station n stands on line n of stations.ini.
        url = IO.File.ReadAllLines(".\config\stations.ini")(n - 1)
        AxWindowsMediaPlayer1.URL = url
    End Sub
End Class
