' Stands in for the DevComponents DotNetBar library (not served by any registry): Controls.TextBoxX on WinForms' TextBox.
Namespace DevComponents.DotNetBar.Controls

    Public Class TextBoxX
        Inherits TextBox
    End Class

End Namespace
