Imports System.Data.Odbc

Partial Public Class ShopManagementMitchellSE
    Inherits ShopManagement

    ''' <summary>
    ''' Every filled field narrows the search over customers that are not deleted; names, company
    ''' and e-mail are prefix matches, and the phone is compared as digits, as in
    ''' GetCustomersFromPhone. Each match is loaded through GetCustomer. With no field filled the
    ''' list is empty.
    ''' </summary>
    Public Overrides Function GetCustomers(Parameters As CustomerSearchParameters) As List(Of CustomerItem)
        Dim CustList As New List(Of CustomerItem)
        Dim odbc As New OdbcCommand()
        Dim Conditions As String = String.Empty

        If IsNumeric(Parameters.CustomerId) Then
            Conditions &= " AND SM.Customers.CustId = ?"
            odbc.Parameters.AddWithValue("@CustId", CLng(Parameters.CustomerId))
        End If
        If Not String.IsNullOrEmpty(Parameters.FirstName) Then
            Conditions &= " AND SM.Customers.FirstName LIKE ?"
            odbc.Parameters.AddWithValue("@FirstName", Parameters.FirstName & "%")
        End If
        If Not String.IsNullOrEmpty(Parameters.LastName) Then
            Conditions &= " AND SM.Customers.LastName LIKE ?"
            odbc.Parameters.AddWithValue("@LastName", Parameters.LastName & "%")
        End If
        If Not String.IsNullOrEmpty(Parameters.Email) Then
            Conditions &= " AND SM.Customers.EmailAddress LIKE ?"
            odbc.Parameters.AddWithValue("@Email", Parameters.Email & "%")
        End If
        If Not String.IsNullOrEmpty(Parameters.Company) Then
            Conditions &= " AND SM.Customers.CustId IN (SELECT SM.CustomerAddresses.CustID FROM SM.CustomerAddresses INNER JOIN"
            Conditions &= "     SM.Addresses ON SM.CustomerAddresses.AddressId = SM.Addresses.AddressId WHERE SM.Addresses.Company LIKE ?)"
            odbc.Parameters.AddWithValue("@Company", Parameters.Company & "%")
        End If
        If Utilities.RemoveNonNumeric(Parameters.PhoneNumber) <> String.Empty Then
            Conditions &= " AND SM.Customers.CustId IN (SELECT SM.CustomerPhones.CustId FROM SM.CustomerPhones INNER JOIN"
            Conditions &= "     SM.PhoneNum ON SM.PhoneNum.PhoneId = SM.CustomerPhones.PhoneId"
            Conditions &= "     WHERE REPLACE(REPLACE(REPLACE(REPLACE(SM.PhoneNum.PhoneNum, '-', ''), '(', ''), ')', ''), ' ', '') = ?)"
            odbc.Parameters.AddWithValue("@PhoneNum", Utilities.RemoveNonNumeric(Parameters.PhoneNumber))
        End If

        If Conditions <> String.Empty Then
            odbc.CommandText = " SELECT SM.Customers.CustId FROM SM.Customers WHERE SM.Customers.IsDeleted <> 1 " & Conditions & " ORDER BY SM.Customers.LastName, SM.Customers.FirstName"
            For Each dbr As DataRow In _DatabaseConnection.FillDataTable(odbc).Rows
                CustList.Add(GetCustomer(New CustomerItem(CStr(dbr("CustId")))))
            Next
        End If
        Return CustList
    End Function

End Class
