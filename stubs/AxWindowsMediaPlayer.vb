' Stand-in for Windows Media Player's ActiveX control (AxWMPLib.AxWindowsMediaPlayer), a device that
' is not to be had here. It keeps the members that MineVia's designer and Sound_Notifier call, and
' prints each play and stop request to the console instead of playing it.
Namespace Global.AxWMPLib

    Public Class AxWindowsMediaPlayer
        Inherits Control
        Implements ComponentModel.ISupportInitialize

        Public Property OcxState As AxHost.State
        Public Property URL As String
        Public ReadOnly Property settings As New Player_Settings
        Public ReadOnly Property Ctlcontrols As Player_Controls

        Public Sub New()
            Ctlcontrols = New Player_Controls(Me)
        End Sub

        Public Sub BeginInit() Implements ComponentModel.ISupportInitialize.BeginInit
        End Sub
        Public Sub EndInit() Implements ComponentModel.ISupportInitialize.EndInit
        End Sub

        Public Class Player_Settings
            Public playCount As Integer = 1
        End Class

        Public Class Player_Controls
            Private player As AxWindowsMediaPlayer
            Sub New(ByVal player As AxWindowsMediaPlayer)
                Me.player = player
            End Sub
            Public Sub play()
                Console.WriteLine("media player: play " & player.URL & " x" & player.settings.playCount)
            End Sub
            Public Sub [stop]()
                Console.WriteLine("media player: stop")
            End Sub
        End Class
    End Class
End Namespace
