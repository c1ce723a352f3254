''' <summary>
''' Holds connection settings for a mobile client: address, port, instance name and two requirement
''' flags, all defaulting to empty or False.
''' </summary>
Public Class MobileConfigItem
    Public Property IPAddress As String = String.Empty
    Public Property Port As String = String.Empty
    Public Property Instance As String = String.Empty
    Public Property IsConnectRequired As Boolean = False
    Public Property IsConfigOnDatabaseHostRequired As Boolean = False

End Class
