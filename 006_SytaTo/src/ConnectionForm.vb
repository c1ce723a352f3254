' Lets the user pick an ODBC data source and enter credentials for the connection settings kept in
' Globals. On load, the combo box is filled with the data source names read from the registry, and
' all three fields are pre-filled from the globals. OK copies the fields back to the globals and
' closes the dialog.
Imports Microsoft.Win32

Public Class ConnectionForm

    Private Sub ConnectionForm_Load(sender As Object, e As System.EventArgs) Handles Me.Load

        OdbcComboBox.Items.Clear()
        OdbcComboBox.Items.AddRange(GetODBC.ToArray)
        OdbcComboBox.Text = Odbc
        txtUser.Text = UserName
        txtPW.Text = Password

    End Sub

    Public Shared Function GetODBC() As List(Of String)
        Dim list As List(Of String) = New List(Of String)
        Dim Data_Source As String
        Dim registeredKey As RegistryKey = Nothing

        ' Only machine-wide data sources under HKEY_LOCAL_MACHINE are read. If any key along the
        ' path is missing, the error is swallowed and an empty or partial list is returned.
        Try

            ' Open a subkey for Software...
            registeredKey = Registry.LocalMachine.OpenSubKey("Software")
            ' Each Using disposes the parent key once its child is opened, so only the innermost
            ' key stays open until Finally closes it.
            Using parentKey As RegistryKey = registeredKey
                registeredKey = parentKey.OpenSubKey("ODBC")
            End Using
            Using parentKey As RegistryKey = registeredKey
                registeredKey = parentKey.OpenSubKey("ODBC.INI")
            End Using
            Using parentKey As RegistryKey = registeredKey
                registeredKey = parentKey.OpenSubKey("ODBC Data Sources")
            End Using


            ' Look at all the names of all the data sources...
            For Each Data_Source In registeredKey.GetValueNames()

                ' Add the name of each data source to the list...
                list.Add(Data_Source)

            Next

        Catch
        Finally
            If registeredKey IsNot Nothing Then registeredKey.Close()
        End Try

        Return list
    End Function

    Private Sub OKButton_Click(sender As System.Object, e As System.EventArgs) Handles OKButton.Click

        Odbc = OdbcComboBox.Text
        UserName = txtUser.Text
        Password = txtPW.Text
        Me.Close()

    End Sub

End Class
