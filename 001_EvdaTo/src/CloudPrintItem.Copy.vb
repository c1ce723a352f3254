''' <summary>
''' Describes one cloud print request by print type and vehicle details. Property initializers set
''' the defaults: VehicleID and ComputerName start as the text "0", and DateTimeStamp starts as the
''' creation time formatted in the current culture.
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

    Property PrintType As PrintTypes
    Property VehicleID As String = 0
    Property CurrentMiles As Integer = 0
    Property SelectedInterval As Integer = 0
    Property ComputerName As String = 0
    Property DateTimeStamp As String = CStr(Date.Now)
    Property StickerData As String = String.Empty

End Class
