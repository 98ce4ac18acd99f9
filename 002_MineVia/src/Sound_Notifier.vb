''' <summary>
''' Plays the operator's notification for an event through the form's media player, as many times
''' as the count box beside the event's check box says.
''' </summary>
Public Class Sound_Notifier

    Public Enum Type
        NewConnection
        RxClick
        RxMessage
    End Enum

    Private f As Manager_Main_Form

    Public Sub New(ByVal f As Manager_Main_Form)
        Me.f = f
    End Sub

    Public Sub Play(ByVal sound As Type)
        Dim count_box As TextBox = IIf(sound = Type.NewConnection, f.NotifyConSndTimesCountTextBox, f.NotifyMsgSndTimesCountTextBox)
        With f.AxWindowsMediaPlayer1
            .settings.playCount = Val(count_box.Text)
            .URL = "sounds\" & sound.ToString() & ".wav"
            .Ctlcontrols.play()
        End With
    End Sub
End Class
