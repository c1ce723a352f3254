' Stands in for the DevComponents DotNetBar library (not served by any registry): ApplicationButton (the main-menu
' button of a window) on WinForms' Button, opening its ContextMenuStrip on click.
Namespace DevComponents.DotNetBar

    Public Class ApplicationButton
        Inherits Button

        ''' <summary>Size the button's image is drawn at.</summary>
        Public Property ImageFixedSize As Size
            Get
                Return _ImageFixedSize
            End Get
            Set(value As Size)
                _ImageFixedSize = value
                If Image IsNot Nothing AndAlso Not value.IsEmpty Then Image = New Bitmap(Image, value)
            End Set
        End Property
        Private _ImageFixedSize As Size = Size.Empty

        Protected Overrides Sub OnClick(e As EventArgs)
            MyBase.OnClick(e)
            If ContextMenuStrip IsNot Nothing Then ContextMenuStrip.Show(Me, New Point(0, Height))
        End Sub
    End Class

End Namespace
