''' <summary>
''' CymeRio's own tables, with the columns CymeRio reads, as every test project makes them in the shop database stand-in:
''' one shape whichever project runs first. An existing table stays (Execute drops the error). dbo.SHOP holds the one
''' shop GetShop reads, whose phone the vendor API calls send. NewCommand is the command the tests write rows with.
''' </summary>
Friend Module CymeRioTables
    Friend Sub Create(Database As EvdaTo.DatabaseConnectionManager)
        Database.Execute("CREATE TABLE dbo.Customer ([CustomerID] [int] IDENTITY(1,1) NOT NULL, NameFirst nvarchar(50), NameLast nvarchar(50), BusName nvarchar(50), Address1 nvarchar(50), City nvarchar(50), [State] nvarchar(2), Zip nvarchar(10), Email nvarchar(50), Phone nvarchar(20), BusPhone nvarchar(20), Cell nvarchar(20), Pager nvarchar(20))")
        Database.Execute("CREATE TABLE dbo.Vehicle (VehicleID int, [Year] nvarchar(4), Make nvarchar(20), Model nvarchar(20))")
        Database.Execute("CREATE TABLE dbo.ERC (ERCID int, EstimateNumber nvarchar(10), RONumber nvarchar(10), CustomerID int, VehicleID int, MileageIn int, MileageOut int, ERCType int, CreateDate datetime, [timestamp] datetime, timepromised datetime, ERCStatus nvarchar(10))")
        Database.Execute("CREATE TABLE dbo.Appointment (AppointmentID int, CustomerID int, VehicleID int, JobName nvarchar(50), AppointmentDate datetime, StartTime datetime, EndTime datetime, ServiceCategory nvarchar(20), TimeOfDay nvarchar(10), Deleted bit)")
        Database.Execute("CREATE TABLE dbo.SHOP (NameShop nvarchar(50), Address1 nvarchar(50), City nvarchar(50), [State] nvarchar(2), Zip nvarchar(10), Phone nvarchar(20))")
        Database.Execute("DELETE FROM dbo.SHOP")
        Database.Execute(NewCommand("INSERT INTO dbo.SHOP (NameShop, Address1, City, [State], Zip, Phone) VALUES (?, ?, ?, ?, ?, ?)",
                                    "AKRON AUTO CARE", "1 Shop Rd", "Akron", "OH", "44101", "(555) 010-0100"))
    End Sub

    ''' <summary>The command for Sql with one "?" parameter per value (Nothing as NULL).</summary>
    Friend Function NewCommand(Sql As String, ParamArray Values As Object()) As Data.Odbc.OdbcCommand
        Dim Command As New Data.Odbc.OdbcCommand(Sql)
        For Each Value As Object In Values
            Command.Parameters.AddWithValue("?", If(Value, DBNull.Value))
        Next
        Return Command
    End Function
End Module
