''' <summary>
''' The connection chosen for this computer, read from AppPath\config.ini ([Config] ShopManage
''' holds the management name, ODBC the DSN, Location the location ID) as INIHelper.WriteConfig
''' writes it.
''' </summary>
Public Class ConnectionConfig

    Private Shared ReadOnly _ConfigPath As String = Utilities.AppPath & "config.ini"

    Public Property ShopManagementType As ShopManagement.ManagementType
    Public Property DSN As String

    Private _Location As String
    ''' <summary>
    ''' Setting it also writes it to the file, so the location is asked for only once.
    ''' </summary>
    Public Property Location As String
        Get
            Return _Location
        End Get
        Set(value As String)
            _Location = value
            INIHelper.Write(_ConfigPath, "Config", "Location", value)
        End Set
    End Property

    Public Sub New()
        ShopManagementType = ShopManagement.ManagementNameToManagementType(INIHelper.Read(_ConfigPath, "Config", "ShopManage"))
        DSN = INIHelper.Read(_ConfigPath, "Config", "ODBC")
        _Location = INIHelper.Read(_ConfigPath, "Config", "Location")
    End Sub
End Class
