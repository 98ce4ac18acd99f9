' Stand-in for flashing a window's taskbar button (FlashWindowEx in Windows' user32), which is not to
' be had here: it keeps the members MineVia calls and does nothing.
Public Class Flash_Window

    Public Enum enuFlashOptions
        FLASHW_STOP = 0
        FLASHW_ALL = 3
    End Enum

    Public Sub Flash(ByVal form As Form, ByVal options As enuFlashOptions, ByVal count As Integer)
    End Sub
End Class
