Imports System.Data
Imports System.Windows.Forms
Imports SytaTo

''' <summary>
''' Runs against the SytaToSample DSN that stubs/ShopDatabase/setup.sh creates (PostgreSQL database sytato_sample,
''' login sytato/sytato, tables customers and orders). The password form's check is left in force: its tests use
''' a wrong password only, and MainForm is opened the way Login opens it.
''' </summary>
Public Class SytaToTests

    Private Shared Sub UseDsn(dsn As String, user As String, password As String)
        Globals.Odbc = dsn
        Globals.UserName = user
        Globals.Password = password
    End Sub

    Private Shared Function Fill(sql As String) As (Table As DataTable, ErrorText As String)
        Using control As New SqlControl
            Dim table As DataTable = control.SQLFill(sql)
            Return (table, control.ErrorLabel.Text)
        End Using
    End Function

    ''' <summary>
    ''' Shows MainForm as Login does; its Load opens the connection dialog, which a timer fills in and confirms.
    ''' Returns the DSN names the dialog listed.
    ''' </summary>
    Private Shared Function OpenMainForm(form As MainForm) As List(Of String)
        Dim listed As New List(Of String)
        Dim timer As New Timer With {.Interval = 100}
        AddHandler timer.Tick, Sub()
                                   Dim dialog = Application.OpenForms.OfType(Of ConnectionForm).FirstOrDefault
                                   If dialog Is Nothing OrElse Not dialog.Visible Then Return
                                   timer.Stop()
                                   listed.AddRange(dialog.OdbcComboBox.Items.Cast(Of String))
                                   dialog.OdbcComboBox.Text = "SytaToSample"
                                   dialog.txtUser.Text = "sytato"
                                   dialog.txtPW.Text = "sytato"
                                   dialog.OKButton.PerformClick()
                               End Sub
        timer.Start()
        form.Show()
        timer.Dispose()
        Return listed
    End Function

    <Fact>
    Public Sub WrongPasswordLeavesTheFormOpen()
        Using form As New PasswordEntryForm
            form.Show()
            form.txtPW.Text = "not the password"
            form.Button1.PerformClick()
            Assert.True(form.Visible)
            Assert.False(form.IsDisposed)
            Assert.Empty(Application.OpenForms.OfType(Of MainForm))
        End Using
    End Sub

    <Fact>
    Public Sub ConnectionDialogListsTheDsnsAndMainFormListsTheTables()
        UseDsn(String.Empty, String.Empty, String.Empty)
        Using form As New MainForm
            Dim listed As List(Of String) = OpenMainForm(form)
            Assert.Contains("SytaToSample", listed)
            Assert.Equal("sytato", Globals.UserName)
            Dim tables As List(Of String) = form.TablesListBox.Items.Cast(Of String).ToList
            Assert.Contains("public.customers", tables)
            Assert.Contains("public.orders", tables)
        End Using
    End Sub

    <Fact>
    Public Sub PickingATableAppendsItsSelect()
        Using form As New MainForm
            OpenMainForm(form)
            Dim query As RichTextBox = form.MainTabControl.SelectedTab.Controls.OfType(Of SqlControl).First.txtSQL
            query.Text = "SELECT 1"
            form.TablesListBox.SelectedItem = "public.orders"
            Assert.Equal("SELECT 1" & Environment.NewLine & "SELECT * FROM public.orders", query.Text)
        End Using
    End Sub

    <Fact>
    Public Sub F5RunsTheSelectionOnlyIntoTheGrid()
        UseDsn("SytaToSample", "sytato", "sytato")
        Using form As New Form, control As New SqlControl
            form.Controls.Add(control)
            form.Show()
            control.txtSQL.Text = "SELECT name FROM customers ORDER BY id" & vbLf & "SELECT id, total FROM orders ORDER BY id"
            control.txtSQL.Select(control.txtSQL.Text.IndexOf("SELECT id"), "SELECT id, total FROM orders ORDER BY id".Length)
            GetType(Control).GetMethod("OnKeyDown", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(control.txtSQL, {New KeyEventArgs(Keys.F5)})
            Assert.Equal({"id", "total"}, control.gridQuery.Columns.Cast(Of DataGridViewColumn).Select(Function(c) c.DataPropertyName))
            Assert.Equal(3, DirectCast(DirectCast(control.gridQuery.DataSource, BindingSource).DataSource, DataTable).Rows.Count)
        End Using
    End Sub

    ''' <summary>The login the connection string gave, read back by SQLFill.</summary>
    Private Shared Function LoggedInAs() As String
        Dim result = Fill("SELECT current_user AS who")
        Assert.Equal(String.Empty, result.ErrorText)
        Return result.Table.Rows(0)("who")
    End Function

    <Fact>
    Public Sub SQLFillLogsInWithUserAndPassword()
        UseDsn("SytaToSample", "sytato", "sytato")
        Assert.Equal("sytato", LoggedInAs())
    End Sub

    <Fact>
    Public Sub SQLFillWithoutUserAndPasswordUsesTheDsnLogin()
        ' The BOT_ROW DSN carries its own login, which applies only when UID and Pwd are left out.
        UseDsn("BOT_ROW", String.Empty, String.Empty)
        Assert.Equal("rowriter", LoggedInAs())
    End Sub

    <Fact>
    Public Sub SQLFillPutsTheErrorInTheLabelAndReturnsAnEmptyTable()
        UseDsn("SytaToSample", "sytato", "sytato")
        Dim result = Fill("SELECT * FROM nosuch")
        Assert.Contains("nosuch", result.ErrorText)
        Assert.DoesNotContain(Environment.NewLine, result.ErrorText)
        Assert.Equal(0, result.Table.Columns.Count)
    End Sub

    <Fact>
    Public Sub DatatableToCSVWritesTheHeaderThenOneLinePerRow()
        Dim table As New DataTable
        table.Columns.Add("Id", GetType(Integer))
        table.Columns.Add("Code")
        table.Rows.Add(1, "abc")
        table.Rows.Add(2, DBNull.Value)
        table.Rows.Add(3, "Smith, ""Jr""")
        Using control As New SqlControl
            Dim nl As String = Environment.NewLine
            Assert.Equal("Id,Code" & nl & "1,abc" & nl & "2," & nl & "3,""Smith, """"Jr""""""" & nl, control.DatatableToCSV(table))
        End Using
    End Sub

End Class
