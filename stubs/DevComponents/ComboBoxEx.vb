' Stands in for the DevComponents DotNetBar library (not served by any registry): Controls.ComboBoxEx on WinForms' ComboBox.
Namespace DevComponents.DotNetBar.Controls

    Public Class ComboBoxEx
        Inherits ComboBox
    End Class

End Namespace
