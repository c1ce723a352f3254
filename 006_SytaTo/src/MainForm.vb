' Hosts tabbed SQL editors beside a list of tables from the chosen ODBC source. On load it opens
' one tab, shows the connection dialog modally, then rebuilds the table list from the globals that
' dialog set. Clicking a table appends a SELECT for it to the selected tab's editor.
Imports System.Data.Odbc

Public Class MainForm

    Private Sub AddTabButton_Click(sender As System.Object, e As System.EventArgs) Handles AddTabButton.Click
        AddTab()
    End Sub

    Private Sub AddTab()
        ' The tab title is its position, so with two tabs open the new tab is titled "3".
        Dim tabPage = New TabPage(MainTabControl.TabPages.Count + 1)
        Dim SqlControl As SqlControl = New SqlControl
        SqlControl.Dock = DockStyle.Fill
        tabPage.Controls.Add(SqlControl)
        MainTabControl.TabPages.Add(tabPage)
        MainTabControl.SelectedTab = tabPage
    End Sub

    Private Sub MainForm_Load(sender As Object, e As System.EventArgs) Handles MyBase.Load
        AddTab()
        ' ShowDialog blocks until the dialog closes, so GetTables reads the globals afterwards. If
        ' the dialog is closed without OK, the previous values are reused.
        ConnectionForm.ShowDialog()
        GetTables()
    End Sub

    Private Sub ConnectionButton_Click(sender As System.Object, e As System.EventArgs) Handles ConnectionButton.Click
        ConnectionForm.ShowDialog()
        GetTables()
    End Sub

    Private Sub GetTables()
        ' For example, DSN "Sales", user "bob" and an empty password give "DSN=Sales;UID=bob;".
        Dim conString As String = "DSN=" & Odbc & ";"

        If Not UserName = String.Empty Then
            conString = conString & "UID=" & UserName & ";"
        End If
        If Not Password = String.Empty Then
            conString = conString & "Pwd=" & Password & ";"
        End If

        Dim con As OdbcConnection = New OdbcConnection(conString)
        ' If opening or reading fails, only a message box appears; the list keeps its old items
        ' because Clear runs after a successful read.
        Try
            con.Open()
            Dim dt As DataTable
            Try
                dt = con.GetSchema("Tables")
            Catch ex As ArgumentNullException
                ' Mono's System.Data lacks the ODBC metadata file GetSchema reads, so the standard
                ' INFORMATION_SCHEMA view gives the same columns instead.
                dt = New DataTable
                ' The aliases reproduce the GetSchema column names and the 'TABLE' type, so the
                ' loop below handles both sources the same way.
                Call New OdbcDataAdapter("SELECT TABLE_SCHEMA AS TABLE_SCHEM, TABLE_NAME, 'TABLE' AS TABLE_TYPE FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_TYPE = 'BASE TABLE' AND TABLE_SCHEMA NOT IN ('pg_catalog', 'information_schema')", con).Fill(dt)
            End Try
            con.Close()

            TablesListBox.Items.Clear()

            For Each row As DataRow In dt.Rows
                ' Only rows of type TABLE are listed, which skips views and other object types.
                If row("TABLE_TYPE") = "TABLE" Then
                    Dim TableName As String = row("TABLE_NAME")
                    ' A non-empty schema is prefixed, giving names such as "public.orders".
                    If Not IsDBNull(row("TABLE_SCHEM")) AndAlso row("TABLE_SCHEM") <> String.Empty Then
                        TableName = row("TABLE_SCHEM") & "." & TableName
                    End If
                    TablesListBox.Items.Add(TableName)
                End If
            Next

        Catch ex As Exception
            MessageBox.Show(ex.Message)
        Finally
            con.Dispose()
        End Try
    End Sub

    Private Sub AddTextToSelectedQueryWindow(ByVal Text As String)
        Dim SelectedTab As TabPage = MainTabControl.SelectedTab
        If Not SelectedTab Is Nothing Then
            ' Only the first SqlControl in the tab receives the text. It is added on a new line,
            ' so an empty editor gains a leading blank line.
            For Each uc In SelectedTab.Controls
                If TypeOf uc Is SqlControl Then
                    With DirectCast(uc, SqlControl).txtSQL
                        .Text = .Text & Environment.NewLine & Text
                    End With
                    Exit For
                End If
            Next
        End If
    End Sub

    Private Sub TablesListBox_SelectedIndexChanged(sender As System.Object, e As System.EventArgs) Handles TablesListBox.SelectedIndexChanged
        ' Skips changes that leave no item selected.
        If Not TablesListBox.SelectedItem Is Nothing Then
            AddTextToSelectedQueryWindow("SELECT * FROM " & TablesListBox.SelectedItem)
        End If
    End Sub

End Class
