Imports System.Windows.Forms
Imports EvdaTo

''' <summary>
''' The work-in-progress list as Message Manager opens it for a new message, on CymeRio through the DSN BOT_CYMERIO of
''' stubs/ShopDatabase/setup.sh; the open repair order, its customer and vehicle are made here in CymeRio's own tables.
''' </summary>
Public Class WorkOrdersDialogTests
    Implements IDisposable

    Public Sub Dispose() Implements IDisposable.Dispose
        ShopManagement.DisposeInstance()
        File.Delete(Utilities.AppPath & "config.ini")
    End Sub

    Private Shared Sub Run(Database As DatabaseConnectionManager, Sql As String, ParamArray Values As Object())
        Database.Execute(NewCommand(Sql, Values))
    End Sub

    <Fact>
    Public Sub EachOrderIsListedWithItsCustomer()
        INIHelper.WriteConfig("CymeRio Manage", "BOT_CYMERIO")
        Dim Settings As DatabaseConnectionSettings = ShopManagement.Instance.GetDatabaseConnectionSettings
        Settings.DSN = "BOT_CYMERIO"
        Dim Database As New DatabaseConnectionManager(Settings)
        CymeRioTables.Create(Database)
        Run(Database, "DELETE FROM dbo.ERC WHERE ERCID = ?", 5001)
        Run(Database, "DELETE FROM dbo.Vehicle WHERE VehicleID = ?", 5001)
        Run(Database, "DELETE FROM dbo.Customer WHERE NameLast = ?", "DRUM")
        Run(Database, "INSERT INTO dbo.Customer (NameFirst, NameLast) VALUES (?, ?)", "DORA", "DRUM")
        Run(Database, "INSERT INTO dbo.Vehicle (VehicleID, [Year], Make, Model) VALUES (?, ?, ?, ?)", 5001, "2010", "FORD", "FOCUS")
        Run(Database, "INSERT INTO dbo.ERC (ERCID, RONumber, CustomerID, VehicleID, ERCType, ERCStatus) SELECT ?, ?, CustomerID, ?, ?, ? FROM dbo.Customer WHERE NameLast = ?", 5001, "5001", 5001, 86, "Open", "DRUM")
        Dim Listed As New List(Of String)
        AnswerNext(Of WorkOrdersDialog)(Sub(Dialog)
                                            Dim List As ListBox = Find(Of ListBox)(Dialog, "WorkOrdersListBox")
                                            Listed.AddRange(List.Items.Cast(Of Object).Select(Function(Item) List.GetItemText(Item)))
                                            Click(Dialog, "CancelDialogButton")
                                        End Sub)

        Assert.Null(Dialogs.ShowOrdersDialog())
        Assert.Contains("RO #5001 - DRUM, DORA", Listed)
    End Sub
End Class
