Imports EvdaTo

''' <summary>
''' Needs stubs/ShopDatabase/setup.sh: the SQL Server stand-in (SqlServerProxy) on 127.0.0.1:14330 behind the
''' BOT_CYMERIO DSN.
''' </summary>
Public Class SqlServerStandInTests

    Private Shared Function StartCymeRio() As ShopManagement
        IO.File.Delete(Utilities.AppPath & "config.ini")
        INIHelper.WriteConfig("CymeRio Manage", "BOT_CYMERIO")
        ShopManagement.DisposeInstance()
        Return ShopManagement.Instance
    End Function

    <Fact>
    Public Sub InstanceChecksTablesLoadsSettingsAndPhonesHomeWithoutReseeding()
        Dim shop As ShopManagement = StartCymeRio()
        Assert.IsType(Of ShopManagementCymeRio)(shop)
        Assert.Equal(Date.Now.ToString("yyyy-MM-dd"), shop.Settings("BOT.General.DailyLastDate"))
        Dim templates As Integer = shop.GetTextMessageTemplates().Count
        Assert.True(templates >= 12)

        shop = StartCymeRio()
        Assert.Equal(templates, shop.GetTextMessageTemplates().Count)
        Assert.Equal(Date.Now.ToString("yyyy-MM-dd"), shop.Settings("BOT.General.WeeklyLastDate"))
    End Sub

    <Fact>
    Public Sub GetCustomersFromPhoneFindsTheCustomerWithThatNumber()
        Dim shop As ShopManagement = StartCymeRio()
        ' The vendor's own Customer table, as the shop program would hold it.
        Dim settings As DatabaseConnectionSettings = shop.GetDatabaseConnectionSettings
        settings.DSN = "BOT_CYMERIO"
        Dim connection As New DatabaseConnectionManager(settings)
        connection.Execute("CREATE TABLE dbo.Customer ([CustomerID] [int] IDENTITY(1,1) NOT NULL, NameFirst nvarchar(50), NameLast nvarchar(50), BusName nvarchar(50), Address1 nvarchar(50), City nvarchar(50), [State] nvarchar(2), Zip nvarchar(10), Email nvarchar(50), Phone nvarchar(20), BusPhone nvarchar(20), Cell nvarchar(20), Pager nvarchar(20))")
        Dim digits As String = "555" & New Random().Next(1000000, 9999999).ToString()
        Dim stored As String = "(" & digits.Substring(0, 3) & ") " & digits.Substring(3, 3) & "-" & digits.Substring(6)
        connection.Execute("INSERT INTO dbo.Customer (NameFirst, NameLast, Zip, Cell) VALUES ('Ada', 'Brake', '12345', '" & stored & "')")

        Dim customers As List(Of CustomerItem) = shop.GetCustomersFromPhone(New PhoneNumberItem(digits), False)

        Assert.Equal("Ada", Assert.Single(customers).FirstName)
        Assert.Equal("  12345", customers(0).Zip)
    End Sub

End Class
