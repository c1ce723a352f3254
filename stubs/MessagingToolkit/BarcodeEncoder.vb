' Stand-in for the MessagingToolkit barcode library: BarcodeEncoder as EvdaTo's ImageHelper.GenerateBarCode calls it; ZXing.Net does the encoding.
Imports ZXing
Imports ZXing.QrCode

Namespace MessagingToolkit.Barcode

    ''' <summary>
    ''' The values EvdaTo's ImageHelper.BarcodeType passes.
    ''' </summary>
    Public Enum BarcodeFormat
        QRCode = 1
        UPCA = 4
        Code128 = 30
    End Enum

    Public Class BarcodeEncoder
        Public Property CharacterSet As String = "ISO-8859-1"
        Public Property ErrorCorrectionLevel As QRCode.Decoder.ErrorCorrectionLevel = QRCode.Decoder.ErrorCorrectionLevel.L
        Public Property ForeColor As Color = Color.Black
        Public Property BackColor As Color = Color.White
        Public Property Margin As Integer
        Public Property Width As Integer
        Public Property Height As Integer

        ''' <summary>
        ''' Draws Data as a barcode of the given format into a Bitmap of Width x Height. Options is
        ''' not used.
        ''' </summary>
        Public Function Encode(Format As BarcodeFormat, Data As String, Options As Object) As Image
            Dim EncodingOptions As New QrCodeEncodingOptions With {
                .CharacterSet = CharacterSet, .Margin = Margin, .Width = Width, .Height = Height,
                .ErrorCorrection = {ZXing.QrCode.Internal.ErrorCorrectionLevel.L, ZXing.QrCode.Internal.ErrorCorrectionLevel.M, ZXing.QrCode.Internal.ErrorCorrectionLevel.Q, ZXing.QrCode.Internal.ErrorCorrectionLevel.H}(ErrorCorrectionLevel)}
            Dim Writer As New BarcodeWriter With {
                .Format = If(Format = BarcodeFormat.QRCode, ZXing.BarcodeFormat.QR_CODE, If(Format = BarcodeFormat.UPCA, ZXing.BarcodeFormat.UPC_A, ZXing.BarcodeFormat.CODE_128)),
                .Options = EncodingOptions,
                .Renderer = New Rendering.BitmapRenderer With {.Foreground = ForeColor, .Background = BackColor}}
            Return Writer.Write(Data)
        End Function
    End Class

End Namespace

Namespace MessagingToolkit.Barcode.QRCode.Decoder

    Public Enum ErrorCorrectionLevel
        L
        M
        Q
        H
    End Enum

End Namespace
