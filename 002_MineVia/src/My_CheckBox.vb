''' <summary>The check boxes of the main window.</summary>
Public Class My_CheckBox
    Inherits CheckBox
End Class
