''' <summary>
''' Makes the form's tabs blink: on the UI thread, at a blink's pace, flips blink_state and
''' refreshes the tabs.
''' </summary>
Public Class My_Timer

    Private WithEvents timer As New Windows.Forms.Timer With {.Interval = 500}
    Private f As Manager_Main_Form

    Public Sub New(ByVal f As Manager_Main_Form)
        Me.f = f
        timer.Start()
    End Sub

    Private Sub Blink(ByVal sender As Object, ByVal e As EventArgs) Handles timer.Tick
        f.blink_state = Not f.blink_state
        f.RefreshTabs()
    End Sub

    Public Sub Close()
        timer.Stop()
    End Sub
End Class
