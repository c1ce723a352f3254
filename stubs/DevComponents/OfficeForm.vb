' Stands in for the DevComponents DotNetBar library (not served by any registry): OfficeForm on WinForms' Form.
Namespace DevComponents.DotNetBar

    Public Class OfficeForm
        Inherits Form

        Public Property BottomLeftCornerSize As Integer
        Public Property BottomRightCornerSize As Integer
        Public Property TopLeftCornerSize As Integer
        Public Property TopRightCornerSize As Integer
        Public Property EnableGlass As Boolean
    End Class

End Namespace
