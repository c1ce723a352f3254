''' <summary>
''' Describes one cloud print request, with PrintTypes numbering the kinds of output from 1 to 8, so
''' an unset PrintType holds 0. The constructor stores 0 into string fields, which gives the text
''' "0", and stamps the creation time as culture-formatted text.
''' </summary>
Public Class CloudPrintItem

   Public Enum PrintTypes
        LubeSticker = 1
        KeyTag = 2
        QuickInvoice = 3
        LubeStickerPrecalculated = 4
        KeyTagPreCalculated = 5
        LubeStickerByRoNum = 6
        PrintVehicle = 7
        InsertQueue = 8
   End Enum

    Public Sub New()
        VehicleID = 0
        CurrentMiles = 0
        SelectedInterval = 0
        ComputerName = 0
        DateTimeStamp = Date.Now
        StickerData = String.Empty
    End Sub

    Public Property PrintType() As PrintTypes
    Public Property VehicleID() As String
    Public Property CurrentMiles() As Integer
    Public Property SelectedInterval() As Integer
    Public Property ComputerName() As String
    Public Property DateTimeStamp() As String
    Public Property StickerData() As String

End Class
