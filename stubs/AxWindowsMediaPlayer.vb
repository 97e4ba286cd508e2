' Stand-in for Windows Media Player's ActiveX control (AxWMPLib.AxWindowsMediaPlayer), which needs COM
' and cannot be had here. It plays nothing: it keeps the file and whether to loop, and writes one
' console line when it plays or stops. Only the members that mainFrm uses.
Namespace Global.AxWMPLib
    Public Class AxWindowsMediaPlayer
        Inherits System.Windows.Forms.Control
        Implements System.ComponentModel.ISupportInitialize

        Public Property OcxState As System.Windows.Forms.AxHost.State
        Public Property URL As String
        Public ReadOnly Property settings As New PlayerSettings
        Public ReadOnly Property Ctlcontrols As New PlayerControls(Me)

        Public Sub BeginInit() Implements System.ComponentModel.ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements System.ComponentModel.ISupportInitialize.EndInit
        End Sub

        Public Class PlayerSettings
            Public Property LoopMode As Boolean

            Public Sub setMode(mode As String, value As Boolean)
                If mode = "Loop" Then LoopMode = value
            End Sub
        End Class

        Public Class PlayerControls
            Private ReadOnly player As AxWindowsMediaPlayer

            Public Sub New(player As AxWindowsMediaPlayer)
                Me.player = player
            End Sub

            Public Sub play()
                Console.WriteLine("music: play " & player.URL & If(player.settings.LoopMode, " (loop)", ""))
            End Sub

            Public Sub [stop]()
                Console.WriteLine("music: stop")
            End Sub
        End Class
    End Class
End Namespace
