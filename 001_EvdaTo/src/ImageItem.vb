''' <summary>
''' Describes one stored image or video that belongs to an item, grouped by ImageType, and builds
''' its retrieval addresses from ImageUnique. IsVideo picks both the media label and the ImageHelper
''' URL builder that GetUrl calls.
''' </summary>
Public Class ImageItem
    Public Enum ImageType
        Vehicle = 0
        LineItem = 1
        MPIDetail = 2
    End Enum
    Public Property ImageID() As String
    Public Property ItemID() As String
    Public Property IsVideo() As Boolean = False
    Public Property Image() As Image
    Private _ImageUnique As String = String.Empty
    Public Property ImageUnique() As String
        Get
            ' Braces are removed when the value is read but kept in storage, so "{ab-12}" is
            ' returned as "ab-12" and every URL built below gets the bare value.
            Return _ImageUnique.Replace("{", "").Replace("}", "")
        End Get
        Set(ByVal value As String)
            _ImageUnique = value
        End Set
    End Property
    Public Property Type() As ImageType
    Public Sub New()
    End Sub
    Public Sub New(ByVal ImageID As String, ByVal ItemID As String, ByVal ImageUnique As String, ByVal Type As ImageType)
        Me.ImageID = ImageID
        Me.ItemID = ItemID
        Me.ImageUnique = ImageUnique
        Me.Type = Type
    End Sub
    Public Sub New(ByVal ImageID As String, ByVal ItemID As String, ByVal ImageUnique As String, ByVal Type As ImageType, ByVal IsVideo As Boolean)
        Me.ImageID = ImageID
        Me.ItemID = ItemID
        Me.ImageUnique = ImageUnique
        Me.Type = Type
        Me.IsVideo = IsVideo
    End Sub

    Public Function toURL() As String
        Return "https://images.example/imageget.aspx?id=" & ImageUnique
    End Function

    Public Function GetMediaTypeName() As String
        Return If(IsVideo, "Video", "Image")
    End Function

    Public Function GetUrl()
        ' Videos and images go through separate ImageHelper builders, and both receive the
        ' ImageUnique value with its braces already removed.
        Return If(IsVideo, ImageHelper.GetMobileVideoUrl(ImageUnique), ImageHelper.GetMobileImageUrl(ImageUnique))
    End Function

End Class
