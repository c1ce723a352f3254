' Searches active customers by whatever fields are filled, and lists the employees assigned to a
' line item or to every labor line of a work order. Both functions build an ODBC query, fill a
' table through _DatabaseConnection.FillDataTable, and then hand each returned ID to a single-item
' loader: GetCustomer for customers, and the line-item overload of GetLineItemEmployees for labor
' lines.
Partial Public Class ShopManagementMaxxTraxx
    Inherits ShopManagement

    ''' <summary>
    ''' Every filled field narrows the search; names, company and e-mail are prefix matches and the
    ''' phone is compared as digits only, as in GetCustomersFromPhone. With no field filled the list
    ''' is empty. Each match is loaded through GetCustomer.
    ''' </summary>
    Public Overrides Function GetCustomers(Parameters As CustomerSearchParameters) As List(Of CustomerItem)
        Dim Customers As New List(Of CustomerItem)
        Dim Command As New Odbc.OdbcCommand()
        ' Each condition begins with " AND " so it can follow the IsActive filter. Its parameter
        ' must be added in the same order, because ODBC binds "?" placeholders by position, not by
        ' the "@" names.
        Dim Conditions As String = String.Empty

        ' IsNumeric also accepts values like "12.7", which CLng rounds to 13 before binding.
        If IsNumeric(Parameters.CustomerId) Then
            Conditions &= " AND Customers.ID = ?"
            Command.Parameters.AddWithValue("@CustomerID", CLng(Parameters.CustomerId))
        End If
        If Not String.IsNullOrEmpty(Parameters.FirstName) Then
            Conditions &= " AND Customers.FirstName LIKE ?"
            Command.Parameters.AddWithValue("@FirstName", Parameters.FirstName & "%")
        End If
        If Not String.IsNullOrEmpty(Parameters.LastName) Then
            Conditions &= " AND Customers.LastName LIKE ?"
            Command.Parameters.AddWithValue("@LastName", Parameters.LastName & "%")
        End If
        If Not String.IsNullOrEmpty(Parameters.Company) Then
            Conditions &= " AND Customers.CompanyName LIKE ?"
            Command.Parameters.AddWithValue("@Company", Parameters.Company & "%")
        End If
        If Not String.IsNullOrEmpty(Parameters.Email) Then
            Conditions &= " AND Customers.Email LIKE ?"
            Command.Parameters.AddWithValue("@Email", Parameters.Email & "%")
        End If
        ' The stored phone has dashes, parentheses, spaces and dots removed in SQL, and the input
        ' is reduced to digits. So "(555) 123-4567" and "555.123.4567" both compare as
        ' "5551234567". Only phone rows with OwnerType 1 are matched.
        If RemoveNonNumeric(Parameters.PhoneNumber) <> String.Empty Then
            Conditions &= " AND Customers.ID IN (SELECT Phones.OwnerID FROM Phones WHERE Phones.OwnerType = 1"
            Conditions &= "     AND REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(Phones.Phone, '-', ''), '(', ''), ')', ''), ' ', ''), '.', '') = ?)"
            Command.Parameters.AddWithValue("@Phone", RemoveNonNumeric(Parameters.PhoneNumber))
        End If

        If Conditions <> String.Empty Then
            ' The query returns only IDs, so every matched row costs a separate GetCustomer call
            ' to load the full item.
            Command.CommandText = " SELECT Customers.ID FROM Customers WHERE Customers.IsActive = 1 " & Conditions & " ORDER BY Customers.LastName, Customers.FirstName"
            For Each Row As DataRow In _DatabaseConnection.FillDataTable(Command).Rows
                Customers.Add(GetCustomer(New CustomerItem(Row.Item("ID"))))
            Next
        End If

        Return Customers
    End Function

    ''' <summary>
    ''' A line item gives its own assignments (GetLineItemEmployees); a work order gives those of
    ''' every labor line on the invoice.
    ''' </summary>
    Public Overrides Function GetLineItemEmployees(Parameters As LineItemEmployeeSearchParameters) As List(Of LineItemEmployeeItem)
        Dim LineItemEmployees As New List(Of LineItemEmployeeItem)
        ' A line item with an ID takes precedence, and the work order is used only when no line
        ' item ID is present.
        If Parameters.LineItem IsNot Nothing AndAlso Parameters.LineItem.LineItemID <> String.Empty Then
            LineItemEmployees.AddRange(GetLineItemEmployees(Parameters.LineItem))
        ElseIf Parameters.WorkOrder IsNot Nothing AndAlso IsNumeric(Parameters.WorkOrder.WorkOrderID) Then
            Dim SQL As String = "
                SELECT 'L-' + CAST(LaborSolds.ID AS nvarchar(20)) AS LineItemID
                FROM            InvoiceHeader INNER JOIN
                                JobSolds ON InvoiceHeader.ItemID = JobSolds.ItemID INNER JOIN
                                LaborSolds ON JobSolds.ID = LaborSolds.JbsID
                WHERE InvoiceHeader.ID = ?
            "
            Dim Command As New Odbc.OdbcCommand(SQL)
            ' The work order ID is bound to the single placeholder, so it is matched against
            ' InvoiceHeader.ID.
            Command.Parameters.AddWithValue("@RepairOrderID", CLng(Parameters.WorkOrder.WorkOrderID))
            For Each DR As DataRow In _DatabaseConnection.FillDataTable(Command).Rows
                Dim LineItem As New LineItemItem With {.LineItemID = CType(DR("LineItemID"), String), .LineType = LineItemItem.LineItemType.Labor}
                LineItemEmployees.AddRange(GetLineItemEmployees(LineItem))
            Next
        End If
        ' The list is empty when there is neither a line item ID nor a numeric work order ID.
        Return LineItemEmployees
    End Function

End Class 'ShopManagementMaxxTraxx
