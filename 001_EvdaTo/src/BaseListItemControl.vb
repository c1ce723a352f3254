''' <summary>
''' One row of a list: an optional image loaded from a URL, a title, a description and a date.
''' </summary>
Public Class BaseListItemControl
    Private _ImageVisible As Boolean = True
    Private _DateValue As Date

    Public Property Title As String
        Get
            Return TitleLabel.Text
        End Get
        Set(value As String)
            TitleLabel.Text = value
        End Set
    End Property

    Public Property Description As String
        Get
            Return DescriptionLabel.Text
        End Get
        Set(value As String)
            DescriptionLabel.Text = value
        End Set
    End Property

    Public Property ImageVisible As Boolean
        Get
            Return _ImageVisible
        End Get
        Set(value As Boolean)
            _ImageVisible = value
            ItemPictureBox.Visible = value
        End Set
    End Property

    Public Property ImageUrl As String
        Get
            Return ItemPictureBox.ImageLocation
        End Get
        Set(value As String)
            ItemPictureBox.ImageLocation = value
        End Set
    End Property

    Public Property DateValue As Date
        Get
            Return _DateValue
        End Get
        Set(value As Date)
            _DateValue = value
            DateLabel.Text = value.ToString("g")
        End Set
    End Property
End Class
