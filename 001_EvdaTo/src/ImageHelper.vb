Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.IO
Imports MessagingToolkit.Barcode

Imports System.Net

Public Class ImageHelper

    ''' <summary>
    ''' Type is passed straight to the encoder in GenerateBarCode, so these numeric values are what
    ''' the encoder receives.
    ''' </summary>
    Public Enum BarcodeType As Integer
        QRCode = 1
        Code128 = 30
        UPC = 4
    End Enum

    Public Const ImageUrl As String = "http://dorveza.com/images/"

    Public Shared Function GetMobileImageUrl(ImageUnique As String) As String
        ' Input that does not parse as a GUID gets Nothing instead of a URL. The Guid passed to
        ' TryParse is a throwaway, since only the success flag is used.
        If Guid.TryParse(ImageUnique, New Guid) Then
            Return String.Format("https://mediastore.example/images/{0}.png", ImageUnique)
        End If

        Return Nothing
    End Function

    Public Shared Function GetMobileVideoUrl(ImageUnique As String) As String
        If Guid.TryParse(ImageUnique, New Guid) Then
            Return String.Format("https://mediastore.example/videos/{0}.mp4", ImageUnique)
        End If

        Return Nothing
    End Function

    Public Shared Function GetMobileImage(ImageUnique As String) As Bitmap
        Dim Result As Image = Nothing

        ' This local variable hides the class constant ImageUrl inside this method.
        Dim ImageUrl As String = GetMobileImageUrl(ImageUnique)

        ' Non-GUID input skips the download and returns Nothing. Download errors from WebClient
        ' are not caught and reach the caller.
        If ImageUrl IsNot Nothing Then
            Dim w As New WebClient
            Dim Buffer() As Byte = w.DownloadData(ImageUrl)
            Result = New Bitmap(New MemoryStream(Buffer))
        End If

        Return Result
    End Function

    ''' <summary>
    ''' Resizes a given image with a given width and a given height
    ''' </summary>
    ''' <param name="imgPhoto"></param>
    ''' <param name="Width"></param>
    ''' <param name="Height"></param>
    ''' <returns></returns>
    ''' <remarks>Retains ratio</remarks>
    Public Shared Function ResizeImage(imgPhoto As Image, Width As Integer, Height As Integer) As Image

        Dim sourceWidth As Integer = imgPhoto.Width
        Dim sourceHeight As Integer = imgPhoto.Height

        Dim destX As Integer = 0
        Dim destY As Integer = 0
        Dim nWidth As Integer = 0
        Dim nHeight As Integer = 0

        Dim nSoucecePadding As Integer = 0
        Dim nDestinationPadding As Integer = 0

        Dim nRatio As Single = 0

        Dim fWidthRatio As Single = CSng(Width) / CSng(sourceWidth)
        Dim fHeightRatio As Single = CSng(Height) / CSng(sourceHeight)

        ' The smaller of the two ratios is used, so the whole source fits inside the
        ' Width-by-Height box, and the leftover space is split evenly on both sides. Example: a
        ' 100x400 source into 200x100 gives a width ratio of 2 and a height ratio of 0.25. The
        ' code picks 0.25 and draws at 25x100 with nDestinationPadding (200-25)/2=87.5, which
        ' Convert.ToInt16 rounds to 88.
        If fHeightRatio < fWidthRatio Then
            nRatio = fHeightRatio
            nDestinationPadding = Convert.ToInt16((Width - sourceWidth * nRatio) / 2)
        Else
            nRatio = fWidthRatio
            ' Example: a 400x100 source into 200x100 gives ratio 0.5, a drawn size of 200x50, and
            ' nSoucecePadding (100-50)/2=25, so the image sits 25 pixels from the top.
            nSoucecePadding = Convert.ToInt16((Height - sourceHeight * nRatio) / 2)
        End If

        nWidth = Math.Truncate(CDbl(sourceWidth * nRatio))
        nHeight = Math.Truncate(CDbl(sourceHeight * nRatio))

        Dim NewImage As New Bitmap(Width, Height, Imaging.PixelFormat.Format32bppArgb)
        ' Copying the source resolution keeps the drawn rectangle in the same units as the source,
        ' so the new image does not change physical size.
        NewImage.SetResolution(imgPhoto.HorizontalResolution, imgPhoto.VerticalResolution)

        Dim g As Graphics = Graphics.FromImage(NewImage)
        ' Clearing to transparent makes the padding around the fitted image transparent in the
        ' 32-bit ARGB bitmap.
        g.Clear(Color.Transparent)
        g.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic

        g.DrawImage(imgPhoto, New Rectangle(nDestinationPadding, nSoucecePadding, nWidth, nHeight), New Rectangle(destX, destY, sourceWidth, sourceHeight), GraphicsUnit.Pixel)

        g.Dispose()

        Return NewImage
    End Function

    Public Shared Function ResizeImageNoAspectRatio(img As Image, width As Integer, height As Integer) As Image

        ' Draws the whole image stretched to exactly width by height, so a different aspect ratio
        ' distorts it.
        Dim destImage As Bitmap = New Bitmap(width, height)

        Using g As Graphics = Graphics.FromImage(destImage)

            g.DrawImage(img, 0, 0, width, height)
        End Using

        Return destImage
    End Function

    ''' <summary>
    ''' Uploads a given image (path as param) to the server
    ''' </summary>
    ''' <param name="LogoPath"></param>
    ''' <remarks>Does not verify shop ID. Must be called deliberately. Puts into version 3 because it is the logo</remarks>
    Public Shared Sub UploadLogo(ByVal LogoPath As String)
        'Upload only if the file exists
        If File.Exists(LogoPath) Then

            Try
                Dim request As String = "<?xml version=""1.0"" encoding=""utf-8""?><root><shopphone>{0}</shopphone><itemid>0</itemid><type>3</type><image>{1}</image></root>"
                ' The logo is fitted into a 200x100 box with transparent padding. Both Using
                ' images are disposed before the request is sent, once their PNG Base64 text has
                ' been placed in the XML.
                Using loaded As Image = Image.FromFile(LogoPath), resized As Image = ResizeImage(loaded, 200, 100)
                    request = String.Format(request, ShopManagement.Instance.GetShop.Phone, ImageToString(resized))
                End Using

                Dim items As New List(Of KeyValuePair(Of String, String))
                items.Add(New KeyValuePair(Of String, String)("request", "imageupload"))

                Dim wrh As New WebRequestHelper
                wrh.MakeRequest(New WebRequestHelper.RequestParameters With {
                .Url = "https://shopservice.example/api/api.aspx",
                .Data = request,
                .QueryStringParameters = items
            })

                ' Reached only if MakeRequest did not throw. Any exception is caught and ignored,
                ' leaving IsLogoUploaded unchanged.
                ShopManagement.Instance.Settings.SetSettingAndSave(SettingKey.IsLogoUploaded, True)

            Catch ex As Exception

            End Try

        End If
    End Sub


    ''' <summary>
    ''' Uploads an image with the given ID and the given type to the server
    ''' </summary>
    ''' <param name="ImageItem"></param>
    ''' <remarks>Does not verify shop ID. Must be called deliberately.</remarks>
    Public Shared Function UploadImage(ImageItem As ImageItem) As String
        Dim Result As String = String.Empty

        Try

            Dim request As String = "<?xml version=""1.0"" encoding=""utf-8""?><root><shopphone>{0}</shopphone><itemid>{3}</itemid><type>{2}</type><image>{1}</image></root>"
            ' The placeholders are filled out of order: {0} shop phone, {1} PNG Base64 image, {2}
            ' the type's integer value, {3} item ID.
            request = String.Format(request, ShopManagement.Instance.GetShop.Phone, ImageToString(ImageItem.Image), CInt(ImageItem.Type), ImageItem.ItemID)

            Dim items As New List(Of KeyValuePair(Of String, String))
            items.Add(New KeyValuePair(Of String, String)("request", "imageupload"))

            Dim wrh As New WebRequestHelper
            ' Whatever MakeRequest returns becomes the result. If any step throws, the caller gets
            ' an empty string instead.
            Result = wrh.MakeRequest(New WebRequestHelper.RequestParameters With {
                .Url = "https://shopservice.example/api/api.aspx",
                .Data = request,
                .QueryStringParameters = items
            })

        Catch ex As Exception

        End Try

        Return Result
    End Function

    Public Shared Sub DeleteImage(ImageItem As ImageItem)

        ' Unlike the upload methods, this sends no XML body, only query parameters, and it catches
        ' no exceptions.
        Dim items As New List(Of KeyValuePair(Of String, String))
        items.Add(New KeyValuePair(Of String, String)("request", "imagedelete"))
        items.Add(New KeyValuePair(Of String, String)("GUID", ImageItem.ImageUnique))

        Dim wrh As New WebRequestHelper
        wrh.MakeRequest(New WebRequestHelper.RequestParameters With {
            .Url = "https://shopservice.example/api/api.aspx",
            .QueryStringParameters = items
        })

    End Sub

    ''' <summary>
    ''' Converts a given image to a string-compatible format
    ''' </summary>
    ''' <param name="Img"></param>
    ''' <returns></returns>
    ''' <remarks>Used when sending images up to the server, where it has to be turned into a format that would put in the data block</remarks>
    Public Shared Function ImageToString(ByVal Img As Image) As String
        '  Convert image into an array
        Dim rawimg As New MemoryStream 'stream which will hold image's data
        ' PNG is always used, so transparency survives the trip and StringToImage can decode it
        ' with Bitmap.FromStream.
        Img.Save(rawimg, Imaging.ImageFormat.Png) 'save image into MemoryStream, and assign the data to the image format specified
        Dim imgarray() As Byte 'serialize MemoryStream into Byte array
        imgarray = rawimg.ToArray()
        Return Convert.ToBase64String(imgarray)
    End Function

    Public Shared Function StringToImage(ImageText As String, ImageSize As Size) As Image
        ' Decoding happens before the empty check, so a Nothing argument throws here. An empty
        ' string decodes to no bytes and takes the blank-image branch below.
        Dim imgarray() As Byte = Convert.FromBase64String(ImageText)
        Dim rawimg As New MemoryStream(imgarray) 'memorystream used to hold image's data from serialized array
        Dim rimg As Image
        If ImageText = String.Empty Then
            Using src As New Bitmap(16, 16)
                ' An empty string produces a blank 16x16 bitmap scaled to ImageSize, rather than
                ' an error.
                rimg = New Bitmap(src, ImageSize)
            End Using
        Else
            Using src As Image = Bitmap.FromStream(rawimg)
                ' Copying into a new Bitmap lets the stream-backed source be disposed safely,
                ' because the returned image no longer depends on that stream.
                rimg = New Bitmap(src, ImageSize)
            End Using
        End If

        Return rimg
    End Function

    Public Shared Function GenerateBarCode(Type As BarcodeType, Data As String, ImageSize As Size) As Object

        Dim EncoderObject As New BarcodeEncoder()
        ' The encoder is configured with a Latin-1 character set, the lowest error-correction
        ' level, black on white, and the requested pixel size. Encode returns whatever the library
        ' produces, typed as Object.
        EncoderObject.CharacterSet = "ISO-8859-1"
        EncoderObject.ErrorCorrectionLevel = QRCode.Decoder.ErrorCorrectionLevel.L
        EncoderObject.ForeColor = Color.Black
        EncoderObject.BackColor = Color.White
        EncoderObject.Margin = 4 '4 is a very tight invisible margin
        EncoderObject.Width = ImageSize.Width
        EncoderObject.Height = ImageSize.Height

        Return EncoderObject.Encode(Type, Data, Nothing)

    End Function

    Public Shared Function RemoveTransparency(TransparentImage As Image) As Image

        ' The new bitmap is first cleared to white and the source is then drawn over it with
        ' SourceOver blending. Transparent pixels become white and partly transparent ones blend
        ' toward white.
        Dim newImage = New Bitmap(TransparentImage.Size.Width, TransparentImage.Size.Height)
        Using g As Graphics = Graphics.FromImage(newImage)
            g.Clear(Color.White)
            g.CompositingMode = Drawing2D.CompositingMode.SourceOver
            g.DrawImage(TransparentImage, 0, 0)
        End Using

        Return newImage
    End Function

    Public Shared Function RoundCorners(StartImage As Image, CornerRadius As Integer) As Image
        Return RoundCorners(StartImage, CornerRadius, Color.Transparent)
    End Function

    Public Shared Function RoundCorners(StartImage As Image, CornerRadius As Integer, BackgroundColor As Color) As Image
        ' AddArc takes the diameter as the width and height of the arc's box, so the radius is
        ' doubled. For example, a radius of 10 draws each corner as a quarter of a 20x20 circle.
        CornerRadius *= 2
        Dim RoundedImage As Bitmap = New Bitmap(StartImage.Width, StartImage.Height)
        Using g As Graphics = Graphics.FromImage(RoundedImage)
            g.Clear(BackgroundColor)
            g.SmoothingMode = SmoothingMode.HighQuality
            g.CompositingQuality = CompositingQuality.HighQuality
            g.InterpolationMode = InterpolationMode.HighQualityBicubic
            ' A TextureBrush tiles from the origin, so filling the path paints the image
            ' one-to-one. Pixels outside the path stay BackgroundColor, which is transparent by
            ' default.
            Using br As Brush = New TextureBrush(StartImage)
                Using gp As GraphicsPath = New GraphicsPath()
                    ' Starting arcs at -1 pushes the left and top edges one pixel outside the
                    ' bitmap, so edge pixels are fully covered by the fill. FillPath closes the
                    ' path by joining each arc to the next with straight lines.
                    gp.AddArc(0 - 1, 0 - 1, CornerRadius, CornerRadius, 180, 90)
                    gp.AddArc(0 + RoundedImage.Width - CornerRadius, 0 - 1, CornerRadius, CornerRadius, 270, 90)
                    gp.AddArc(0 + RoundedImage.Width - CornerRadius, 0 + RoundedImage.Height - CornerRadius, CornerRadius, CornerRadius, 0, 90)
                    gp.AddArc(0 - 1, 0 + RoundedImage.Height - CornerRadius, CornerRadius, CornerRadius, 90, 90)
                    g.FillPath(br, gp)
                End Using
            End Using
            ' Returning inside the Using block disposes only the Graphics, not the bitmap being
            ' returned.
            Return RoundedImage
        End Using
    End Function

    Public Shared Function SafeImageFromFile(path As String) As Image
        ' The file is copied into memory and then closed, so it is not left locked while the image
        ' is in use. The memory stream is not disposed, because an image created from a stream
        ' needs that stream for its whole lifetime.
        Using fs As New FileStream(path, FileMode.Open, FileAccess.Read)
            Dim ms As New MemoryStream()
            fs.CopyTo(ms)
            ms.Position = 0
            Return Image.FromStream(ms)
        End Using
    End Function

End Class
