Imports System.Data.Odbc
Imports System.Windows.Forms
Imports EvdaTo

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The shop database as CallerID reaches it: config.ini beside the program names RO Writer (1.x) and the DSN BOT_ROW
''' that stubs/ShopDatabase/setup.sh made. RO Writer's customer look-ups and its BOT_CallerID_Log insert and update are
''' plain SQL that this machine's PostgreSQL answers as written. What the stand-in cannot answer:
''' - ShopManagement.Instance stops on its first access inside CheckDatabaseTables, because GetTables calls
'''   OdbcConnection.GetSchema, which throws under Mono; so the BOT_* tables are not made there, and SettingsManager and
'''   PerformPhoneHome do not run. Instance has already kept the connected backend and returns it from then on: the jobs
'''   go on with it, and BOT_CallerID_Log is made here with the columns CheckDatabaseTables gives it.
''' - The vendor's customer search joins names with "+", which PostgreSQL rejects, so the search dialog finds nothing.
''' The shop's customers (RO Writer's CUSTOMER table) are made here: C1 alone on 555-123-0001, C2 and C3 sharing
''' 555-123-0002, nobody on 555-123-0009.
''' </summary>
Friend Module ShopFixture
    Friend Const Dsn As String = "BOT_ROW"
    Private _Ready As Boolean

    Friend Sub Ready()
        If _Ready Then Return
        IO.File.Delete(Utilities.AppPath & "config.ini")
        INIHelper.WriteConfig("RO Writer (1.x)", Dsn)
        Try
            Dim Unused = ShopManagement.Instance
        Catch ex As ArgumentNullException
            ' OdbcConnection.GetSchema under Mono (see above)
        End Try
        Assert.NotNull(ShopManagement.Instance)
        Run("DROP TABLE IF EXISTS customer")
        Run("CREATE TABLE customer (cust_no varchar(20) PRIMARY KEY, fname varchar(50), lname varchar(50), bname varchar(100), address varchar(100), city varchar(50), state varchar(2), zip varchar(10), email varchar(100)," &
            " ac1 varchar(3), phone1 varchar(8), ac2 varchar(3), phone2 varchar(8), ac3 varchar(3), phone3 varchar(8), ac4 varchar(3), phone4 varchar(8), ac5 varchar(3), phone5 varchar(8), ac6 varchar(3), phone6 varchar(8))")
        Run("INSERT INTO customer (cust_no, fname, lname, address, city, state, zip, email, ac1, phone1, ac2, phone2) VALUES (?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?)",
            "C1", "ADA", "BRAKE", "12 Main St", "Akron", "OH", "44101", "ada@example.com", "555", "123-0001", Nothing, Nothing)
        Run("INSERT INTO customer (cust_no, fname, lname, address, city, state, zip, email, ac1, phone1, ac2, phone2) VALUES (?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?)",
            "C2", "BO", "CLUTCH", "3 Oak Ave", "Akron", "OH", "44102", "", "555", "123-0099", "555", "123-0002")
        Run("INSERT INTO customer (cust_no, fname, lname, address, city, state, zip, email, ac1, phone1, ac2, phone2) VALUES (?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?)",
            "C3", "CY", "CLUTCH", "3 Oak Ave", "Akron", "OH", "44102", "", "555", "123-0002", Nothing, Nothing)
        Run("CREATE TABLE IF NOT EXISTS BOT_CallerID_Log (LogID serial PRIMARY KEY, CallDate timestamp, CallName varchar(150), PhoneNum varchar(50), CustID varchar(50), CallType varchar(10), CallDuration integer, Rings integer, LineNumber integer)")
        Run("DELETE FROM BOT_CallerID_Log")
        _Ready = True
    End Sub

    Private Sub Run(Sql As String, ParamArray Values As Object())
        Using Connection As New OdbcConnection("DSN=" & Dsn), Command As New OdbcCommand(Sql, Connection)
            For Each Value As Object In Values
                Command.Parameters.AddWithValue("?", If(Value, DBNull.Value))
            Next
            Connection.Open()
            Command.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>The customer BOT_CallerID_Log holds for the call ("" when none); fails when the call was not logged.</summary>
    Friend Function LoggedCustomer(Record As CallerID.CallRecord) As String
        Dim PhoneCall As PhoneCallItem = Record.GetPhoneCallItem
        Using Connection As New OdbcConnection("DSN=" & Dsn), Command As New OdbcCommand("SELECT CustID FROM BOT_CallerID_Log WHERE CallDate = ? AND LineNumber = ? AND PhoneNum = ?", Connection)
            Command.Parameters.AddWithValue("?", PhoneCall.CallDate)
            Command.Parameters.AddWithValue("?", PhoneCall.LineNumber)
            Command.Parameters.AddWithValue("?", PhoneCall.PhoneNum)
            Connection.Open()
            Dim Found As Object = Command.ExecuteScalar()
            Assert.NotNull(Found)
            Return If(IsDBNull(Found), "", CStr(Found))
        End Using
    End Function
End Module

''' <summary>Drives the forms as a user would: clicks, modal dialogs, waiting for timers.</summary>
Friend Module FormDriver
    Friend Sub RaiseClick(Target As Control, Optional Twice As Boolean = False)
        GetType(Control).GetMethod(If(Twice, "OnDoubleClick", "OnClick"), Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(Target, {EventArgs.Empty})
    End Sub

    ''' <summary>Runs Answer on the next dialog of type T once it shows (from inside its modal loop).</summary>
    Friend Sub AnswerNext(Of T As Form)(Answer As Action(Of T))
        Dim Ticker As New Timer With {.Interval = 50}
        AddHandler Ticker.Tick, Sub()
                                    Dim Dialog As T = Application.OpenForms.OfType(Of T)().FirstOrDefault()
                                    If Dialog Is Nothing OrElse Not Dialog.Visible Then Return
                                    Ticker.Stop()
                                    Ticker.Dispose()
                                    Answer(Dialog)
                                End Sub
        Ticker.Start()
    End Sub

    Friend Function Find(Of C As Control)(Owner As Control, Name As String) As C
        Return CType(Owner.Controls.Find(Name, True)(0), C)
    End Function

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
