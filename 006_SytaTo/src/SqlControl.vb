' Runs SQL typed into a text box against an ODBC data source, shows the rows in a grid and exports
' them as CSV. F5 sends the selection, or the whole text if nothing is selected, to Execute, which
' fills the shared dt through SQLFill and binds it to the grid. Export writes dt, so it reflects
' the latest query. Query errors go to a label that shows them in a message box when clicked.
Imports System
Imports System.IO
Imports System.ComponentModel
Imports System.Data.Odbc
Imports System.Drawing.Color
Imports System.Text

Public Class SqlControl

    ''' <summary>
    ''' Last query result, shared between Execute and the export button.
    ''' </summary>
    Dim dt As DataTable

    Public Sub AddQueryText(Text As String)

    End Sub

    Private Sub txtSQL_KeyDown(sender As Object, e As System.Windows.Forms.KeyEventArgs) Handles txtSQL.KeyDown
        If e.KeyCode = Keys.F5 Then
            If txtSQL.SelectedText <> String.Empty Then
                Execute(txtSQL.SelectedText)
            Else
                Execute(txtSQL.Text)
            End If
        End If
    End Sub

    Private Sub Execute(SQL As String)
        dt = SQLFill(SQL)

        Dim bs As New BindingSource
        bs.DataSource = dt
        gridQuery.DataSource = bs
        gridQuery.Refresh

    End Sub

    Public Function SQLFill(selSQL As String) As DataTable

        Dim cn As String
        Dim da As System.Data.Odbc.OdbcDataAdapter
        Dim ds As DataSet
        Dim tb As DataTable
        Dim cnODBC As OdbcConnection

        ' Builds the connection string from the DSN, adding UID and Pwd only when those globals
        ' are non-empty, e.g. DSN=X;UID=u; when no password is set.
        cn = "DSN=" + Globals.Odbc + ";"
        If Globals.UserName <> String.Empty Then cn += "UID=" + Globals.UserName + ";"
        If Globals.Password <> String.Empty Then cn += "Pwd=" + Globals.Password + ";"

        tb = New DataTable

        cnODBC = New OdbcConnection(cn)

        Using cnODBC
            da = New OdbcDataAdapter(New OdbcCommand(selSQL, cnODBC))
            ds = New DataSet
            Try
                da.Fill(ds)
            Catch
                ' Newlines are flattened so a multi-line error fits the single-line label; if no
                ' table was filled, the method then returns an empty table.
                ErrorLabel.Text = Err.Description.Replace(Environment.NewLine, "  ")
            End Try

            If ds.Tables.Count > 0 Then
                tb = ds.Tables(0)
            End If

            cnODBC.Close()
        End Using

        Return tb
    End Function

    Private Sub gridQuery_DataError(sender As System.Object, e As System.Windows.Forms.DataGridViewDataErrorEventArgs) Handles gridQuery.DataError
        ' Cancelling suppresses the grid's default error dialog for values it cannot display.
        e.Cancel = True
    End Sub

    Function DatatableToCSV(Table As DataTable) As String
        Dim Builder As New StringBuilder

        For i As Integer = 0 To Table.Columns.Count - 1
            Builder.Append(Table.Columns(i).ColumnName)
            ' The separator is a comma, except after the last column, which ends the line.
            Builder.Append(If(i = Table.Columns.Count - 1, Environment.NewLine, ","))
        Next

        For Each Row As DataRow In Table.Rows
            For i As Integer = 0 To Table.Columns.Count - 1
                Dim Value As String = Row(i).ToString
                ' Fields containing a comma, quote or line break are wrapped in quotes with inner
                ' quotes doubled, so a"b becomes "a""b".
                If Value.IndexOfAny({","c, """"c, ControlChars.Cr, ControlChars.Lf}) >= 0 Then
                    Value = """" & Value.Replace("""", """""") & """"
                End If
                Builder.Append(Value)
                Builder.Append(If(i = Table.Columns.Count - 1, Environment.NewLine, ","))
            Next
        Next

        Return Builder.ToString
    End Function

    Private Sub ErrorLabel_Click(sender As Object, e As System.EventArgs) Handles ErrorLabel.Click
        MsgBox(ErrorLabel.Text)
        ' Clearing after showing marks the error as seen.
        ErrorLabel.Text = String.Empty
    End Sub

    Private Sub ExportButton_Click(sender As System.Object, e As System.EventArgs) Handles ExportButton.Click
        Try
            Dim sfd As New SaveFileDialog
            ' The default name is DATA_ followed by today's date as year, month and day digits.
            sfd.FileName = "DATA_" & Format(DateTime.Now, "yyyyMMdd")
            sfd.DefaultExt = "csv"
            sfd.Filter = "CSV files (*.csv)|*.csv"
            sfd.AddExtension = True
            sfd.InitialDirectory = Environment.GetFolderPath(Environment.SpecialFolder.Personal)
            Dim result As DialogResult = sfd.ShowDialog()

            If result = DialogResult.OK Then
                Using file As New StreamWriter(sfd.FileName)
                    file.Write(DatatableToCSV(dt))
                End Using
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub
End Class
