Imports System.Web.Script.Serialization

Partial Public Class ShopManagementROWriter
    Inherits ShopManagement
    Public Overrides Function DeleteInspectionPoint(MPIPointID As Integer) As Boolean
        Dim Result As Boolean = False
        Dim SQL As String = String.Empty
        SQL &= " SELECT        COUNT(BOT_MPI_GroupPoint.MPIGroupPointID) AS UseCount"
        SQL &= " FROM BOT_MPI_GroupPoint INNER JOIN (BOT_MPI_Group INNER JOIN BOT_MPI_Header ON BOT_MPI_Group.MPIHeaderID = BOT_MPI_Header.MPIHeaderID) ON BOT_MPI_GroupPoint.MPIGroupID = BOT_MPI_Group.MPIGroupID"
        SQL &= " WHERE        BOT_MPI_Group.IsDeleted = 0 AND BOT_MPI_Header.IsDeleted = 0 AND BOT_MPI_GroupPoint.MPIPointID = {0}"
        Dim Count As Integer = _DatabaseConnection.Scalar(String.Format(SQL, MPIPointID))
        If Count = 0 Then
            _DatabaseConnection.Execute(String.Format("UPDATE BOT_MPI_Point SET IsDeleted = 1 WHERE MPIPointID = {0} ", MPIPointID))
            Result = True
        End If

        Return Result
    End Function

    Public Overrides Sub UpdateInspectionPoint(Point As InspectionPointItem)
        Dim SQL As String = "UPDATE BOT_MPI_POINT SET [Description] = '{1}', [MileInterval] = {2}, [MonthInterval] = {3}, CategoryID = {4}   WHERE MPIPointID = {0}"
        SQL = String.Format(SQL, Point.MPIPointID, Parameter(Point.Description), Point.MileInterval, Point.MonthInterval, If(Point.CategoryID = String.Empty, "NULL", "'" & Parameter(Point.CategoryID) & "'"))
        _DatabaseConnection.Execute(SQL)
    End Sub

    Public Overrides Function InsertInspectionPoint(Point As InspectionPointItem) As Integer
        Dim SQL As String = "INSERT INTO BOT_MPI_POINT  ([Description], [MileInterval], [MonthInterval], CategoryID ) VALUES ('{1}',{2}, {3}, {4} ) "
        SQL = String.Format(SQL, Point.MPIPointID, Parameter(Point.Description), Point.MileInterval, Point.MonthInterval, If(Point.CategoryID = String.Empty, "NULL", "'" & Parameter(Point.CategoryID) & "'"))
        _DatabaseConnection.Execute(SQL)
        Return _DatabaseConnection.Scalar("SELECT MAX(MPIPointID) FROM BOT_MPI_POINT")
    End Function

    Public Overrides Sub UpdateCustomer(Customer As CustomerItem)
        If Not Customer Is Nothing Then
            If (IsNumeric(Customer.CustomerID)) Then
                Dim Company As String = Customer.LastName
                If Company <> String.Empty AndAlso Customer.FirstName <> String.Empty Then
                    Company &= ", "
                End If
                Company &= Customer.FirstName
                If Company <> Customer.Company AndAlso Customer.Company <> String.Empty Then
                    Company = Customer.Company
                End If

                Dim SQL As String = String.Empty
                SQL &= "         UPDATE Customer "
                SQL &= " 			SET FNAME = '{1}', LNAME = '{2}', EMAIL = '{3}', BName = '{4}', [ADDRESS] = '{5}', "
                SQL &= "                  City = '{6}', [State] = '{7}', Zip = '{8}'   "
                SQL &= " 		WHERE CUST_NO = '{0}' "
                SQL = String.Format(SQL, Parameter(Customer.CustomerID), Parameter(Customer.FirstName), Parameter(Customer.LastName), Parameter(Customer.Email), Parameter(Company), Parameter(Customer.Address), Parameter(Customer.City), Parameter(Customer.State), Parameter(Customer.Zip))
                _DatabaseConnection.Execute(SQL)
            End If
        End If
    End Sub

    Public Overrides Function GetWelcomeStationPopularJobs() As System.Collections.Generic.List(Of CannedJobItem)
        Dim SQL As String = String.Empty

        SQL &= "          SELECT Labor_Op.row_GUID AS CannedJobID, IIF(Catagory.CATAGORY IS NULL, '', Catagory.CATAGORY) + Labor_Op.LABOR_OP AS Name, Labor_Op.DESC_LINES AS Description, Catagory.CATAGORY AS CategoryID, Catagory.DESCRIPT AS Category"
        SQL &= "          FROM Catagory RIGHT JOIN (Labor_Op INNER JOIN BOT_Kiosk_Joblist ON Labor_Op.row_GUID = BOT_Kiosk_Joblist.CannedJobId) ON Catagory.CATAGORY = Labor_Op.CATAGORY"
        SQL &= "          WHERE (((Labor_Op.DESC_LINES)<>''))"
        SQL &= "          ORDER BY Labor_Op.LABOR_OP, Labor_Op.DESC_LINES;"

        Dim Table As DataTable = _DatabaseConnection.FillDataTable(SQL)

        Return ParseCannedJobsDataTable(Table)
    End Function

    Public Overrides Sub DeleteWelcomeStationPopularJob(CannedJob As CannedJobItem)
        Dim SQL As String = "DELETE FROM BOT_Kiosk_Joblist WHERE CSTR(CannedJobID) = '{" & Parameter(CannedJob.CannedJobID) & "}'"
        _DatabaseConnection.Execute(SQL)
    End Sub

    Public Overrides Sub DeleteWelcomeStationUpsell(Upsell As UpsellItem)
        Dim SQL As String = String.Format("DELETE FROM BOT_Kiosk_Upsell_Jobs WHERE ID = {0}", Upsell.ID)
        _DatabaseConnection.Execute(SQL)
    End Sub

    Public Overrides Function GetWelcomeStationUpsells() As System.Collections.Generic.List(Of UpsellItem)
        Dim Results As New List(Of UpsellItem)

        Dim SQL As String = "SELECT * FROM BOT_Kiosk_Upsell_Jobs ORDER BY Title"

        Dim Table As DataTable = _DatabaseConnection.FillDataTable(SQL)
        For Each Row As DataRow In Table.Rows
            Dim Upsell As New UpsellItem(Row("ID"), Row("Title"), Row("Description"), Row("Key"))
            Results.Add(Upsell)
        Next

        Return Results
    End Function

    Public Overrides Sub InsertWelcomeStationPopularJob(CannedJob As CannedJobItem)
        Dim SQL As String = "INSERT INTO BOT_Kiosk_Joblist (CannedJobID) VALUES ('{" & Parameter(CannedJob.CannedJobID) & "}')"
        _DatabaseConnection.Execute(SQL)
    End Sub

    Public Overrides Sub InsertWelcomeStationUpsell(Upsell As UpsellItem)
        Dim SQL As String = String.Empty
        SQL &= "INSERT INTO BOT_Kiosk_Upsell_Jobs ([Title], [Description], [key])"
        SQL &= " VALUES ('{0}', '{1}', '{2}')"
        SQL = String.Format(SQL, Parameter(Upsell.Title), Parameter(Upsell.Description), Parameter(Upsell.Key))
        _DatabaseConnection.Execute(SQL)
    End Sub

    Public Overrides Function GetInspectionDetails(MPIID As Integer) As System.Collections.Generic.List(Of InspectionPointItem)
        Dim Results As New List(Of InspectionPointItem)()

        Dim SQL As String = String.Format("SELECT * FROM BOT_Mobile_MPI_Detail WHERE MPIID = {0} ORDER BY SequenceNo", MPIID)

        Dim Table As DataTable = _DatabaseConnection.FillDataTable(SQL)
        For Each Row As DataRow In Table.Rows
            Dim Point As New InspectionPointItem()
            Point.MPIDetailID = Row("MPIDetailID")
            Point.Category = Row("Category")
            Point.GroupName = Row("GroupName")
            Point.MonthInterval = Row("MonthInterval")
            Point.MileInterval = Row("MileInterval")
            Point.Description = Row("Description")
            Point.RecommendText = Row("RecommendText")
            Point.Note = Row("Note")
            Point.Decision = Row("Decision")
            Point.Sequence = Row("SequenceNo")
            Point.MPIPointID = CheckDbNull(Row("MPIPointID"), -1)
            Results.Add(Point)
        Next

        Return Results
    End Function

    Public Overrides Function GetInspectionHeader(MPIID As Integer) As InspectionItem
        Dim Result As New InspectionItem()

        Dim SQL As String = String.Format("SELECT * FROM BOT_Mobile_MPI_Header WHERE MPIID = {0}", MPIID)
        Dim Table As DataTable = _DatabaseConnection.FillDataTable(SQL)
        If Table.Rows.Count = 1 Then
            Dim Row As DataRow = Table.Rows(0)
            Result.MPIID = MPIID
            If Not IsDBNull(Row("RepairOrderID")) Then
                Result.WorkOrder = GetWorkOrder(New WorkOrderItem(Row("RepairOrderID")))
            End If
            Result.Customer = GetCustomer(New CustomerItem(Row("CustID")))
            Result.Vehicle = GetVehicle(New VehicleItem(Row("VehicleID")))
            If (Not IsDBNull(Row("TechnicianID"))) Then
                Result.Technician = GetEmployee(New EmployeeItem(Row("TechnicianID")))
            End If
            Result.MPIHeaderID = Row("MPITypeID")
            Result.Odometer = Row("Odometer")
            Result.DateTimeStamp = Row("DateTimeStamp")
            Result.OrderTotalBeforeInspection = CheckDbNull(Row("OrderTotalBeforeInspection"), 0)
            Result.Title = CheckDbNull(Row("ReportTitle"), String.Empty)
            Result.Status = CheckDbNull(Row("InspectionStatus"), String.Empty)
            Result.StartDateTime = CheckDbNull(Row("StartDateTime"), Nothing)
            Result.EndDateTime = CheckDbNull(Row("EndDateTime"), Nothing)
            Result.OrderRevisionID = CheckDbNull(Row("OrderRevisionID"), String.Empty)

        End If

        Return Result
    End Function

    Public Overrides Function GetInspectionHeaders() As System.Collections.Generic.List(Of InspectionItem)
        Dim Results As New List(Of InspectionItem)

        Dim SQL As String = String.Empty
        SQL &= "          SELECT        BOT_Mobile_MPI_Header.MPIID,  BOT_Mobile_MPI_Header.RepairOrderId, BOT_Mobile_MPI_Header.DateTimeStamp AS InspectionDate, BOT_Mobile_MPI_Header.GreenTotal,"
        SQL &= "          BOT_Mobile_MPI_Header.YellowTotal, BOT_Mobile_MPI_Header.RedTotal, BOT_Mobile_MPI_Header.NoneTotal, IIF(BOT_Mobile_MPI_Header.Technician IS NULL, '', BOT_Mobile_MPI_Header.Technician) AS Technician,"
        SQL &= "          IIF(BOT_Mobile_MPI_Header.ReportTitle IS NULL, '', BOT_Mobile_MPI_Header.ReportTitle) AS ReportTitle, "
        SQL &= "          IIF(BOT_Mobile_MPI_Header.InspectionStatus IS NULL, '', BOT_Mobile_MPI_Header.InspectionStatus) AS InspectionStatus,"
        SQL &= "           Vehicle.[Year]  AS VehicleYear, "
        SQL &= "          IIF(Vehicle.TMake IS NULL OR Vehicle.TMAKE = '', IIF(Vehicle.Make IS NULL OR Vehicle.Make = '', '', Vehicle.Make), Vehicle.TMAKE) AS VehicleMake,"
        SQL &= "          IIF(Vehicle.TModel IS NULL OR Vehicle.TModel = '', IIF(Vehicle.Model IS NULL OR Vehicle.Model = '', '', Vehicle.Model), Vehicle.TModel) AS VehicleModel,"
        SQL &= "          BOT_Mobile_MPI_Header.VehicleID , Customer.CUST_NO AS CustID,"
        SQL &= "          IIF(Customer.FNAME IS NULL, '', Customer.FNAME) AS FirstName,"
        SQL &= "          IIF(Customer.LNAME IS NULL, '', Customer.LNAME) AS LastName,  IIF(Customer.BNAME IS NULL, '', Customer.BNAME)  AS Company"
        SQL &= " 		 FROM Vehicle INNER JOIN (Customer INNER JOIN BOT_Mobile_MPI_Header ON Customer.CUST_NO = BOT_Mobile_MPI_Header.CustID) ON Vehicle.VEH_NO = BOT_Mobile_MPI_Header.VehicleID"
        Dim Table As DataTable = _DatabaseConnection.FillDataTable(SQL)
        For Each Row As DataRow In Table.Rows
            Dim Inspection As New InspectionItem()
            Inspection.MPIID = Row("MPIID")
            Inspection.Title = Row("ReportTitle")
            Inspection.DateTimeStamp = Row("InspectionDate")
            Inspection.Status = Row("InspectionStatus")
            Inspection.GreenTotal = Row("GreenTotal")
            Inspection.YellowTotal = Row("YellowTotal")
            Inspection.RedTotal = Row("RedTotal")

            Inspection.Technician = New EmployeeItem()
            Inspection.Technician.Name = Row("Technician")

            Inspection.Customer = New CustomerItem()
            Inspection.Customer.CustomerID = Row("CustID")
            Inspection.Customer.FirstName = Row("FirstName")
            Inspection.Customer.LastName = Row("LastName")
            Inspection.Customer.Company = Row("Company")

            Inspection.Vehicle = New VehicleItem()
            Inspection.Vehicle.VehicleID = Row("VehicleID")
            Inspection.Vehicle.Year = CheckDbNull(Row("VehicleYear"), String.Empty)
            Inspection.Vehicle.Make = Row("VehicleMake")
            Inspection.Vehicle.Model = Row("VehicleModel")

            If Not IsDBNull(Row("RepairOrderID")) Then
                Inspection.WorkOrder = New WorkOrderItem(Row("RepairOrderID"))
            End If

            Results.Add(Inspection)
        Next
        Return Results
    End Function

    Public Overrides Function GetInspectionImages(MPIID As Integer) As System.Collections.Generic.List(Of ImageItem)
        Dim Results As New List(Of ImageItem)()

        Dim SQL As String = String.Empty
        SQL &= "   SELECT        BOT_Mobile_MPIImage.MPIImageID, BOT_Mobile_MPIImage.MPIDetailID, "
        SQL &= "                             MPIID, CSTR(IIF(BOT_Mobile_MPIImage.ImageUnique IS NULL, '', CSTR(BOT_Mobile_MPIImage.ImageUnique))) AS ImageUnique"
        SQL &= "  FROM            BOT_Mobile_MPIImage INNER JOIN"
        SQL &= "                           BOT_Mobile_MPI_Detail ON BOT_Mobile_MPIImage.MPIDetailID = BOT_Mobile_MPI_Detail.MPIDetailID"
        SQL &= " WHERE MPIID = {0}"
        SQL = String.Format(SQL, MPIID)
        Dim Table As DataTable = _DatabaseConnection.FillDataTable(SQL)
        For Each Row As DataRow In Table.Rows
            Results.Add(New ImageItem(Row("MPIImageID"), Row("MPIDetailID"), Row("ImageUnique"), ImageItem.ImageType.MPIDetail))
        Next

        Return Results
    End Function

    Public Overrides Function GetInspectionDetailsForUpload(MPIID As Integer) As DataTable
        Dim SQL As String = String.Empty
        SQL = "         SELECT     t.MPIDetailID, t.MPIID, t.Category, t.GroupName, t.MonthInterval, t.MileInterval, t.Description, IIF(t.LastMiles IS NULL, 0, t.LastMiles) AS LastMiles, t.LastDate, t.MilesPercent, t.DatePercent, t.FinalPercent, t.RecommendText,"
        SQL &= "        t.Note, t.Decision, t.CalculatedDecision, t.SequenceNo"
        SQL &= "        FROM         BOT_Mobile_MPI_Detail t"
        SQL &= "         WHERE MPIID = {0}"
        SQL = String.Format(SQL, MPIID)

        Return _DatabaseConnection.FillDataTable(SQL)
    End Function

    Public Overrides Function GetInspectionHeaderForUpload(MPIID As Integer) As DataTable
        Dim SQL As String = String.Empty
        SQL = "               SELECT"
        SQL &= "                   BOT_Mobile_MPI_Header.MPIID,"
        SQL &= "                   BOT_Mobile_MPI_Header.MPITypeID,"
        SQL &= "                   BOT_Mobile_MPI_Header.RepairOrderId,"
        SQL &= "                   BOT_Mobile_MPI_Header.RepairOrderId AS RepairNumber,"
        SQL &= "                   BOT_Mobile_MPI_Header.CustID,"
        SQL &= "                   BOT_Mobile_MPI_Header.VehicleID,"
        SQL &= "                   [CUSTOMER].[FNAME]  AS CustomerFirstName,"
        SQL &= "                   [CUSTOMER].[LNAME]  AS CustomerLastName,"
        SQL &= "                   IIF([CUSTOMER].[LNAME] + ', ' + [CUSTOMER].[FNAME] = [CUSTOMER].[BNAME], '', [CUSTOMER].[BNAME]) AS CustomerCompany,"
        SQL &= "                   [VEHICLE].[YEAR] AS VehicleYear,"
        SQL &= "                   [VEHICLE].[TMAKE] AS VehicleMake,"
        SQL &= "                   [VEHICLE].[TMODEL] AS VehicleModel,"
        SQL &= "                   BOT_Mobile_MPI_Header.Odometer,"
        SQL &= "                   BOT_Mobile_MPI_Header.GreenTotal,"
        SQL &= "                   BOT_Mobile_MPI_Header.YellowTotal,"
        SQL &= "                   BOT_Mobile_MPI_Header.RedTotal,"
        SQL &= "                   BOT_Mobile_MPI_Header.NoneTotal,"
        SQL &= "                   0 As TechnicianID,"
        SQL &= "                   BOT_Mobile_MPI_Header.Technician,"
        SQL &= "                   BOT_Mobile_MPI_Header.DateTimeStamp,"
        SQL &= "                   '{1}' AS ShopPhone,"
        SQL &= "                   ReportTitle, Vehicle.VIN, Vehicle.License"
        SQL &= "           FROM          Vehicle INNER JOIN (Customer INNER JOIN BOT_Mobile_MPI_Header ON Customer.CUST_NO = BOT_Mobile_MPI_Header.CustID) ON Vehicle.VEH_NO = BOT_Mobile_MPI_Header.VehicleID"
        SQL &= "           WHERE BOT_Mobile_MPI_Header.MPIID = {0}"
        SQL = String.Format(SQL, MPIID, GetShop.Phone)

        Return _DatabaseConnection.FillDataTable(SQL)
    End Function

    Public Overrides Function InsertInspectionToWorkOrder(MPIID As Integer, URL As String) As Boolean
        Dim SQL As String = String.Empty
        SQL &= "         UPDATE [{2}] INNER JOIN BOT_Mobile_MPI_Header ON [{2}].RO_NO = BOT_Mobile_MPI_Header.RepairOrderId"
        SQL &= "             SET [{2}].COMMENTS = IIF([{2}].COMMENTS IS NULL OR [{2}].COMMENTS = '', '', [{2}].COMMENTS + CHR(13) + CHR(10)) + '{1}'"
        SQL &= "         WHERE BOT_Mobile_MPI_Header.MPIID = {0}"
        _DatabaseConnection.Execute(String.Format(SQL, MPIID, Parameter(URL), "RO"))
        _DatabaseConnection.Execute(String.Format(SQL, MPIID, Parameter(URL), "ERO"))

        Return True
    End Function

    Public Overrides Sub UpdateInspectionHeader(Inspection As InspectionItem)
        Dim SQL As String = String.Empty
        SQL = "UPDATE BOT_Mobile_MPI_Header SET InspectionStatus = '{1}' WHERE MPIID = {0}"
        SQL = String.Format(SQL, Inspection.MPIID, Parameter(Inspection.Status))
        _DatabaseConnection.Execute(SQL)

    End Sub
End Class
