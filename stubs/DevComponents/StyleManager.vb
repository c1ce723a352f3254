' Stands in for the DevComponents DotNetBar library (not served by any registry): StyleManager, which sets the
' colour style of the application's open windows.
Namespace DevComponents.DotNetBar

    Public Class StyleManager
        Inherits System.ComponentModel.Component

        Private _ManagerStyle As eStyle = eStyle.Office2010Silver
        Public Property ManagerStyle As eStyle
            Get
                Return _ManagerStyle
            End Get
            Set(value As eStyle)
                _ManagerStyle = value
                For Each OpenForm As Form In Application.OpenForms
                    OpenForm.BackColor = If(value = eStyle.Office2010Black, Color.FromArgb(68, 68, 68), SystemColors.Control)
                Next
            End Set
        End Property
    End Class

End Namespace
