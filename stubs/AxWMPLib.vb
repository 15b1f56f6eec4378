' Stand-in for the Windows Media Player ActiveX control, which needs COM and wmp.dll.
' It plays nothing: it writes one line to standard output for each call Form1 makes of it.
Namespace AxWMPLib
    Public Class AxWindowsMediaPlayer
        Inherits Control
        Implements System.ComponentModel.ISupportInitialize
        Public OcxState As AxHost.State
        Public ReadOnly settings As New PlayerSettings
        Public ReadOnly Ctlcontrols As New PlayerControls
        Private _url As String

        Public Property URL() As String
            Get
                Return _url
            End Get
            Set(ByVal value As String)
                _url = value
                Console.WriteLine("URL " & value)
            End Set
        End Property

        Public Sub BeginInit() Implements System.ComponentModel.ISupportInitialize.BeginInit
        End Sub
        Public Sub EndInit() Implements System.ComponentModel.ISupportInitialize.EndInit
        End Sub
    End Class

    Public Class PlayerSettings
        Private _volume As Integer = 50
        Public Property volume() As Integer
            Get
                Return _volume
            End Get
            Set(ByVal value As Integer)
                _volume = value
                Console.WriteLine("volume " & value)
            End Set
        End Property
    End Class

    Public Class PlayerControls
        Public Sub play()
            Console.WriteLine("play")
        End Sub
        Public Sub [stop]()
            Console.WriteLine("stop")
        End Sub
    End Class
End Namespace
