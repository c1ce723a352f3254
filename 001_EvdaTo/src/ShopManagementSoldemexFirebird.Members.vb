Imports System.Data.Odbc
Imports Microsoft.Win32

Partial Public Class ShopManagementSoldemexFirebird

    ''' <summary>
    ''' The DSN's Dbname is "host:path" for a remote server and a plain path for a local one; a
    ''' local database gives this computer's name.
    ''' </summary>
    Public Overrides Function GetDatabaseHostComputer() As String
        Dim HostComputerName As String = Environment.MachineName
        Try
            Using Key As RegistryKey = Registry.LocalMachine.OpenSubKey("Software\ODBC\ODBC.INI\" & _DatabaseConnection.ConnectionSettings.DSN)
                Dim DatabaseName As String = CStr(Key.GetValue("Dbname", String.Empty))
                ' "C:\x.fdb" has its colon at index 1 (a drive letter), "server:C:\x.fdb" further on.
                If DatabaseName.IndexOf(":"c) > 1 Then HostComputerName = DatabaseName.Substring(0, DatabaseName.IndexOf(":"c))
            End Using
        Catch ex As Exception
            'do nothing
        End Try
        Return HostComputerName
    End Function

    ''' <summary>
    ''' Every filled field narrows the search; with none filled the list is empty.
    ''' </summary>
    Public Overrides Function GetVehicles(Parameters As VehicleSearchParameters) As List(Of VehicleItem)
        Dim Output As New List(Of VehicleItem)
        Dim Command As New OdbcCommand
        Dim Where As String = String.Empty
        Dim Id As Long

        If TryParseId(Parameters.CustomerId, Id) Then
            Where &= " AND VEH.CUSTID = ?"
            Command.Parameters.AddWithValue("@CustID", Id)
        End If
        If TryParseId(Parameters.VehicleId, Id) Then
            Where &= " AND VEH.VEHID = ?"
            Command.Parameters.AddWithValue("@VehID", Id)
        End If
        If Not String.IsNullOrEmpty(Parameters.License) Then
            Where &= " AND UPPER(VEH.LICENSENUM) = UPPER(?)"
            Command.Parameters.AddWithValue("@License", Parameters.License)
        End If
        If Not String.IsNullOrEmpty(Parameters.VIN) Then
            Where &= " AND UPPER(VEH.VIN) = UPPER(?)"
            Command.Parameters.AddWithValue("@VIN", Parameters.VIN)
        End If
        If Where = String.Empty Then Return Output

        Command.CommandText = "
            SELECT VEH.VEHID AS VehicleID, VEH.MODELYEAR AS VehicleYear,
                CASE VEH.VEHID WHEN 0 THEN coalesce(VEH.VEHICLE,'') ELSE coalesce(VEH.MAKE,'') END as VehicleMake,
                coalesce(VEH.MODEL,'') AS VehicleModel, coalesce(VEH.VIN,'') AS VIN,
                coalesce(VEH.LICENSENUM,'') AS License, coalesce(VEH.FLEETVEHNUM,'') AS UnitNo, VEH.CUSTID AS CustomerID
            FROM VEH
            WHERE 1 = 1 " & Where & " ORDER BY VEH.VEHID"

        For Each Row As DataRow In _DatabaseConnection.FillDataTable(Command).Rows
            Dim Vehicle As New VehicleItem
            Vehicle.VehicleID = Row("VehicleID")
            If Not IsDBNull(Row.Item("VehicleYear")) Then Vehicle.Year = CStr(Row.Item("VehicleYear"))
            Vehicle.Make = CStr(Row.Item("VehicleMake"))
            Vehicle.Model = CStr(Row.Item("VehicleModel"))
            Vehicle.License = CStr(Row.Item("License"))
            Vehicle.VIN = CStr(Row.Item("Vin"))
            Vehicle.UnitNumber = CStr(Row.Item("UnitNo"))
            If Not IsDBNull(Row("CustomerID")) Then Vehicle.Customer = New CustomerItem(CStr(Row("CustomerID")))
            Output.Add(Vehicle)
        Next
        Return Output
    End Function

    ''' <summary>
    ''' Names, company and e-mail are prefix matches ignoring case; the phone is compared as in
    ''' GetCustomersFromPhone. With no field filled the list is empty.
    ''' </summary>
    Public Overrides Function GetCustomers(Parameters As CustomerSearchParameters) As List(Of CustomerItem)
        Dim Results As New List(Of CustomerItem)
        Dim Command As New OdbcCommand
        Dim Where As String = String.Empty
        Dim Id As Long

        If TryParseId(Parameters.CustomerId, Id) Then
            Where &= " AND a.CUSTID = ?"
            Command.Parameters.AddWithValue("@CustID", Id)
        End If
        For Each Field As KeyValuePair(Of String, String) In {
                New KeyValuePair(Of String, String)("a.FIRSTNAME", Parameters.FirstName),
                New KeyValuePair(Of String, String)("a.LASTNAME", Parameters.LastName),
                New KeyValuePair(Of String, String)("a.COMPANY", Parameters.Company),
                New KeyValuePair(Of String, String)("a.EMAIL", Parameters.Email)}
            If Not String.IsNullOrEmpty(Field.Value) Then
                Where &= " AND UPPER(" & Field.Key & ") LIKE UPPER(?)"
                Command.Parameters.AddWithValue("@" & Field.Key, Field.Value & "%")
            End If
        Next
        Dim Phone As String = RemoveNonNumeric(Parameters.PhoneNumber)
        If Phone <> String.Empty Then
            Where &= " AND ? IN (LEFT(REPLACE(REPLACE(REPLACE(REPLACE(a.CELLNUM, ' ', ''), '-', ''), '(', ''), ')', ''), 10),"
            Where &= "   LEFT(REPLACE(REPLACE(REPLACE(REPLACE(a.CONTACTPHONE, ' ', ''), '-', ''), '(', ''), ')', ''), 10),"
            Where &= "   LEFT(REPLACE(REPLACE(REPLACE(REPLACE(a.DAYNUM, ' ', ''), '-', ''), '(', ''), ')', ''), 10),"
            Where &= "   LEFT(REPLACE(REPLACE(REPLACE(REPLACE(a.EVENINGNUM, ' ', ''), '-', ''), '(', ''), ')', ''), 10))"
            Command.Parameters.AddWithValue("@Phone", Phone)
        End If
        If Where = String.Empty Then Return Results

        Command.CommandText = " SELECT a.CUSTID FROM CUSTOMER a WHERE a.CUSTACTIVE = 'Y' " & Where & " ORDER BY a.LASTNAME, a.FIRSTNAME, a.COMPANY"
        For Each Row As DataRow In _DatabaseConnection.FillDataTable(Command).Rows
            Results.Add(GetCustomer(New CustomerItem(CStr(Row("CUSTID")))))
        Next
        Return Results
    End Function

    ''' <summary>
    ''' A line item gives its own technician; a work order gives those of each of its lines.
    ''' </summary>
    Public Overrides Function GetLineItemEmployees(Parameters As LineItemEmployeeSearchParameters) As List(Of LineItemEmployeeItem)
        Dim LineItemEmployees As New List(Of LineItemEmployeeItem)
        Dim Id As Long
        If Parameters.LineItem IsNot Nothing AndAlso TryParseId(Parameters.LineItem.LineItemID, Id) Then
            LineItemEmployees.AddRange(GetLineItemEmployees(Parameters.LineItem))
        ElseIf Parameters.WorkOrder IsNot Nothing AndAlso TryParseId(Parameters.WorkOrder.WorkOrderID, Id) Then
            Dim Command As New OdbcCommand("SELECT ROITEM.ROITEMID FROM ROITEM WHERE ROITEM.ROID = ? AND ROITEM.TECH IS NOT NULL ORDER BY ROITEM.SEQNUM")
            Command.Parameters.AddWithValue("@ROID", Id)
            For Each Row As DataRow In _DatabaseConnection.FillDataTable(Command).Rows
                LineItemEmployees.AddRange(GetLineItemEmployees(New LineItemItem With {.LineItemID = CStr(Row("ROITEMID"))}))
            Next
        End If
        Return LineItemEmployees
    End Function

End Class
