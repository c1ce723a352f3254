''' <summary>
''' Holds one image or video reference tied to an item, with its kind and an identifier that is
''' stored as given but read back without braces, so that toURL can put a braced Guid-style value
''' into a query string.
''' </summary>
Public Class ImageItem
    Public Enum ImageType As Integer
        Vehicle = 0
        LineItem = 1
        MPIDetail = 2
    End Enum

    Public Property ImageID As String
    Public Property ItemID As String
    Public Property IsVideo As Boolean = False

    Private _ImageUnique As String = String.Empty
    ''' <summary>
    ''' The getter strips every { and } on each read, so a value set as {ab-12} reads back as ab-12,
    ''' while the backing field keeps the braces.
    ''' </summary>
    Public Property ImageUnique As String
        Get
            Return _ImageUnique.Replace("{", "").Replace("}", "")
        End Get
        Set(value As String)
            _ImageUnique = value
        End Set
    End Property
    Public Property Type As ImageType

    Public Sub New()
    End Sub

    Public Sub New(ImageID As String, ItemID As String, ImageUnique As String, Type As ImageType)
        Me.ImageID = ImageID
        Me.ItemID = ItemID
        Me.ImageUnique = ImageUnique
        Me.Type = Type
    End Sub

    Public Sub New(ImageID As String, ItemID As String, ImageUnique As String, Type As ImageType, IsVideo As Boolean)
        Me.ImageID = ImageID
        Me.ItemID = ItemID
        Me.ImageUnique = ImageUnique
        Me.Type = Type
        Me.IsVideo = IsVideo
    End Sub

    ''' <summary>
    ''' Appends the brace-free ImageUnique, unencoded, to a fixed media address as the id query
    ''' value.
    ''' </summary>
    Public Function toURL() As String
        Return "https://media.example/imageget.aspx?id=" & ImageUnique
    End Function
End Class
