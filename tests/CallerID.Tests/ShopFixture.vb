Imports System.Data
Imports System.Windows.Forms
Imports EvdaTo

''' <summary>
''' The shop database as CallerID reaches it: config.ini beside the program names CymeRio Manage and the DSN BOT_CYMERIO,
''' which stubs/ShopDatabase/setup.sh points at its SQL Server host stand-in; ShopManagement.Instance makes the BOT_*
''' tables (BOT_CallerID_Log among them) there. The shop's own tables are made here: dbo.Customer (the columns CymeRio
''' reads) with ADA BRAKE alone on (555) 010-0001, BO and CY CLUTCH sharing (555) 010-0002 and nobody on (555) 010-0009,
''' and dbo.SHOP with the shop's name.
''' </summary>
Friend Module ShopFixture
    Private _Ready As Boolean

    Friend Sub Ready()
        If _Ready Then Return
        IO.File.Delete(Utilities.AppPath & "config.ini")
        INIHelper.WriteConfig("CymeRio Manage", "BOT_CYMERIO")
        Assert.NotNull(ShopManagement.Instance)
        CymeRioTables.Create(Database)
        Run("DELETE FROM dbo.Customer WHERE Phone IN (?, ?) OR Cell IN (?, ?)", "(555) 010-0001", "(555) 010-0002", "(555) 010-0001", "(555) 010-0002")
        AddCustomer("ADA", "BRAKE", "12 Main St", "(555) 010-0001", Nothing)
        AddCustomer("BO", "CLUTCH", "3 Oak Ave", "(555) 010-0002", Nothing)
        AddCustomer("CY", "CLUTCH", "3 Oak Ave", Nothing, "(555) 010-0002")
        _Ready = True
    End Sub

    Private ReadOnly Property Database As DatabaseConnectionManager
        Get
            Dim Settings As DatabaseConnectionSettings = ShopManagement.Instance.GetDatabaseConnectionSettings
            Settings.DSN = "BOT_CYMERIO"
            Return New DatabaseConnectionManager(Settings)
        End Get
    End Property

    Private Sub AddCustomer(First As String, Last As String, Address As String, Phone As String, Cell As String)
        Run("INSERT INTO dbo.Customer (NameFirst, NameLast, Address1, City, [State], Zip, Email, Phone, Cell) VALUES (?, ?, ?, ?, ?, ?, ?, ?, ?)",
            First, Last, Address, "Akron", "OH", "44101", "", Phone, Cell)
    End Sub

    Private Sub Run(Sql As String, ParamArray Values As Object())
        Database.Execute(NewCommand(Sql, Values))
    End Sub

    ''' <summary>The customer ID BOT_CallerID_Log holds for the call ("" when none); fails unless the call was logged once.</summary>
    Friend Function LoggedCustomer(Record As CallerID.CallRecord) As String
        Dim PhoneCall As PhoneCallItem = Record.GetPhoneCallItem
        Dim Logged As DataTable = Database.FillDataTable(NewCommand("SELECT CustID FROM BOT_CallerID_Log WHERE CallDate = ? AND LineNumber = ? AND PhoneNum = ?", PhoneCall.CallDate, PhoneCall.LineNumber, PhoneCall.PhoneNum))
        Assert.Equal(1, Logged.Rows.Count)
        Return If(IsDBNull(Logged.Rows(0)(0)), "", CStr(Logged.Rows(0)(0)))
    End Function

    ''' <summary>The ID the shop database gave the test customer of that first name.</summary>
    Friend Function CustomerID(First As String) As String
        Return CStr(Database.FillDataTable(NewCommand("SELECT CustomerID FROM dbo.Customer WHERE NameFirst = ? AND (Phone LIKE '(555) 010-%' OR Cell LIKE '(555) 010-%')", First)).Rows(0)(0))
    End Function
End Module

''' <summary>Drives the forms as a user would, with DialogDriver (shared with EvdaTo.Dialogs.Tests) for the modal dialogs.</summary>
Friend Module FormDriver
    Friend Sub RaiseClick(Target As Control, Optional Twice As Boolean = False)
        GetType(Control).GetMethod(If(Twice, "OnDoubleClick", "OnClick"), Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(Target, {EventArgs.Empty})
    End Sub

    Friend Sub WaitFor(Condition As Func(Of Boolean), Optional Seconds As Integer = 15)
        Dim Deadline As Date = Date.Now.AddSeconds(Seconds)
        Do Until Condition() OrElse Date.Now > Deadline
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        Loop
        Assert.True(Condition())
    End Sub

    ''' <summary>The text of the open form with this title, which is then closed.</summary>
    Friend Function TakeForm(Title As String) As String
        Dim Shown As Form = Application.OpenForms.Cast(Of Form).Single(Function(Open) Open.Text = Title)
        Dim Text As String = Shown.Controls(0).Text
        Shown.Close()
        Return Text
    End Function
End Module
