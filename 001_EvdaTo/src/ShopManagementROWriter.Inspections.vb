Imports System.Data.OleDb
Imports EvdaTo.BOLTWebService

Public Partial Class ShopManagementROWriter
    Inherits ShopManagement

#Region "Serivce Calls"

    Public Overrides Sub UpdateCustomer(Customer As CustomerItem)
        Dim Company As String

        If Not Customer Is Nothing Then
            If IsNumeric(Customer.CustomerID) Then
                Company = Customer.LastName
                If Company <> String.Empty AndAlso Customer.FirstName <> String.Empty Then Company = Company & ", "
                Company = Company & Customer.FirstName

                If Company <> Customer.Company AndAlso Customer.Company <> String.Empty Then
                    Company = Customer.Company
                End If

                Dim strSQL As String
                strSQL = String.Empty

                strSQL = strSQL & "         UPDATE Customer "
                strSQL = strSQL & " 			SET FNAME = '{1}', LNAME = '{2}', EMAIL = '{3}', BName = '{4}', [ADDRESS] = '{5}', "
                strSQL = strSQL & "                  City = '{6}', [State] = '{7}', Zip = '{8}'   "
                strSQL = strSQL & " 		WHERE CUST_NO = '{0}' "
                strSQL = String.Format(strSQL, Customer.CustomerID, Parameter(Customer.FirstName), Parameter(Customer.LastName), Parameter(Customer.Email), _
                                       Parameter(Company), Parameter(Customer.Address), Parameter(Customer.City), Parameter(Customer.State), Parameter(Customer.Zip))
                _DatabaseConnection.Execute(strSQL)
            End If
        End If
    End Sub
    Public Overrides Function GetWelcomeStationPopularJobs() As List(Of CannedJobItem)
        Dim strSQL As String = String.Empty

        strSQL &= "          SELECT Labor_Op.row_GUID AS CannedJobID, IIF(Catagory.CATAGORY IS NULL, '', Catagory.CATAGORY) + Labor_Op.LABOR_OP AS Name, Labor_Op.DESC_LINES AS Description, Catagory.CATAGORY AS CategoryID, Catagory.DESCRIPT AS Category"
        strSQL &= "          FROM Catagory RIGHT JOIN (Labor_Op INNER JOIN BOT_Kiosk_Joblist ON Labor_Op.row_GUID = BOT_Kiosk_Joblist.CannedJobId) ON Catagory.CATAGORY = Labor_Op.CATAGORY"
        strSQL &= "          WHERE (((Labor_Op.DESC_LINES)<>''))"
        strSQL &= "          ORDER BY Labor_Op.LABOR_OP, Labor_Op.DESC_LINES;"

        Dim dt As DataTable = _DatabaseConnection.FillDataTable(strSQL)

        Return ParseCannedJobsDataTable(dt)
    End Function
    Public Overrides Sub DeleteWelcomeStationPopularJob(CannedJob As CannedJobItem)
        ' Update Welcome Joblist table to decide whether to show them in the kiosk
        _DatabaseConnection.Execute("DELETE FROM BOT_Kiosk_Joblist WHERE CSTR(CannedJobID) = '{" & Parameter(CannedJob.CannedJobID) & "}'")
    End Sub
    Public Overrides Sub DeleteWelcomeStationUpsell(Upsell As UpsellItem)
        _DatabaseConnection.Execute(String.Format("DELETE FROM BOT_Kiosk_Upsell_Jobs WHERE ID = {0}", Upsell.ID))
    End Sub
    Public Overrides Function GetWelcomeStationUpsells() As List(Of UpsellItem)
        Dim upsells As New List(Of UpsellItem)

        Dim dt As DataTable = _DatabaseConnection.FillDataTable("SELECT * FROM BOT_Kiosk_Upsell_Jobs ORDER BY Title")
        Dim upsell As UpsellItem
        For Each dr As DataRow In dt.Rows
            upsell = New UpsellItem(CStr(dr("ID")), CStr(dr("Title")), CStr(dr("Description")), CStr(dr("Key")))
            upsells.Add(upsell)
        Next

        Return upsells
    End Function
    Public Overrides Sub InsertWelcomeStationPopularJob(CannedJob As CannedJobItem)
        ' Update Welcome Joblist table to decide whether to show them in the kiosk
        _DatabaseConnection.Execute("INSERT INTO BOT_Kiosk_Joblist (CannedJobID) VALUES ('{" & Parameter(CannedJob.CannedJobID) & "}')")
    End Sub
    Public Overrides Sub InsertWelcomeStationUpsell(Upsell As UpsellItem)
        Dim strSQL As String = String.Empty

        strSQL &= "INSERT INTO BOT_Kiosk_Upsell_Jobs ([Title], [Description], [key])"
        strSQL &= " VALUES ('{0}', '{1}', '{2}')"
        strSQL = String.Format(strSQL, Parameter(Upsell.Title), Parameter(Upsell.Description), Parameter(Upsell.Key))

        _DatabaseConnection.Execute(strSQL)
    End Sub
    Public Overrides Function GetInspectionDetails(MPIID As Integer) As List(Of InspectionPointItem)
        Dim Points As New List(Of InspectionPointItem)

        Dim strSQL As String
        strSQL = String.Format("SELECT * FROM BOT_Mobile_MPI_Detail WHERE MPIID = {0} ORDER BY SequenceNo", MPIID)
        Dim dt As DataTable = _DatabaseConnection.FillDataTable(strSQL)
        Dim Point As InspectionPointItem

        For Each dr As DataRow In dt.Rows
            Point = New InspectionPointItem
            Point.MPIDetailID = dr("MPIDetailID")
            Point.Category = dr("Category")
            Point.GroupName = dr("GroupName")
            Point.MonthInterval = dr("MonthInterval")
            Point.MileInterval = dr("MileInterval")
            Point.Description = CheckDbNull(dr("Description"), String.Empty)
            Point.RecommendText = dr("RecommendText")
            Point.Note = dr("Note")
            Point.Decision = dr("Decision")
            Point.Sequence = dr("SequenceNo")
            Point.MPIPointID = CheckDbNull(dr("MPIPointID"), -1)
            Points.Add(Point)

        Next

        Return Points
    End Function
    Public Overrides Function GetInspectionHeader(MPIID As Integer) As InspectionItem
        Dim Inspection As New InspectionItem
        Dim strSQL As String
        strSQL = String.Format("SELECT * FROM BOT_Mobile_MPI_Header WHERE MPIID = {0}", MPIID)
        Dim dt As DataTable = _DatabaseConnection.FillDataTable(strSQL)
        If dt.Rows.Count = 1 Then
            Dim dr As DataRow = dt.Rows(0)
            Inspection.MPIID = MPIID
            If Not IsDBNull(dr("RepairOrderID")) Then
                Inspection.WorkOrder = GetWorkOrder(New WorkOrderItem(CStr(dr("RepairOrderID"))))
            End If
            Inspection.Customer = GetCustomer(New CustomerItem(CStr(dr("CustID"))))
            Inspection.Vehicle = GetVehicle(New VehicleItem(CStr(dr("VehicleID"))))
            If Not IsDBNull(dr("TechnicianID")) Then
                Inspection.Technician = GetEmployee(New EmployeeItem(CStr(dr("TechnicianID"))))
            End If

            Inspection.MPIHeaderID = dr("MPITypeID")
            Inspection.Odometer = dr("Odometer")
            Inspection.DateTimeStamp = dr("DateTimeStamp")
            Inspection.OrderTotalBeforeInspection = CheckDbNull(dr("OrderTotalBeforeInspection"), 0)
            Inspection.Title = CheckDbNull(dr("ReportTitle"), String.Empty)
            Inspection.Status = CheckDbNull(dr("InspectionStatus"), String.Empty)
            Inspection.StartDateTime = CheckDbNull(dr("StartDateTime"), Nothing)
            Inspection.EndDateTime = CheckDbNull(dr("EndDateTime"), Nothing)
            Inspection.OrderRevisionID = CheckDbNull(dr("OrderRevisionID"), String.Empty)


        End If

        Return Inspection
    End Function
    Public Overrides Function GetInspectionHeaders() As List(Of InspectionItem)
        Dim Inspections As New List(Of InspectionItem)
        Dim strSQL As String = String.Empty
        strSQL &= "          SELECT        BOT_Mobile_MPI_Header.MPIID,  BOT_Mobile_MPI_Header.RepairOrderId, BOT_Mobile_MPI_Header.DateTimeStamp AS InspectionDate, BOT_Mobile_MPI_Header.GreenTotal,"
        strSQL &= "          BOT_Mobile_MPI_Header.YellowTotal, BOT_Mobile_MPI_Header.RedTotal, BOT_Mobile_MPI_Header.NoneTotal, IIF(BOT_Mobile_MPI_Header.Technician IS NULL, '', BOT_Mobile_MPI_Header.Technician) AS Technician,"
        strSQL &= "          IIF(BOT_Mobile_MPI_Header.ReportTitle IS NULL, '', BOT_Mobile_MPI_Header.ReportTitle) AS ReportTitle, "
        strSQL &= "          IIF(BOT_Mobile_MPI_Header.InspectionStatus IS NULL, '', BOT_Mobile_MPI_Header.InspectionStatus) AS InspectionStatus,"
        strSQL &= "           Vehicle.[Year]  AS VehicleYear, "
        strSQL &= "          IIF(Vehicle.TMake IS NULL OR Vehicle.TMAKE = '', IIF(Vehicle.Make IS NULL OR Vehicle.Make = '', '', Vehicle.Make), Vehicle.TMAKE) AS VehicleMake,"
        strSQL &= "          IIF(Vehicle.TModel IS NULL OR Vehicle.TModel = '', IIF(Vehicle.Model IS NULL OR Vehicle.Model = '', '', Vehicle.Model), Vehicle.TModel) AS VehicleModel,"
        strSQL &= "          BOT_Mobile_MPI_Header.VehicleID , Customer.CUST_NO AS CustID,"
        strSQL &= "          IIF(Customer.FNAME IS NULL, '', Customer.FNAME) AS FirstName,"
        strSQL &= "          IIF(Customer.LNAME IS NULL, '', Customer.LNAME) AS LastName,  IIF(Customer.BNAME IS NULL, '', Customer.BNAME)  AS Company"
        strSQL &= " 		 FROM Vehicle INNER JOIN (Customer INNER JOIN BOT_Mobile_MPI_Header ON Customer.CUST_NO = BOT_Mobile_MPI_Header.CustID) ON Vehicle.VEH_NO = BOT_Mobile_MPI_Header.VehicleID"

        Dim dt As DataTable = _DatabaseConnection.FillDataTable(strSQL)
        For Each dr As DataRow In dt.Rows
            Dim Inspection As New InspectionItem

            Inspection.MPIID = dr("MPIID")
            Inspection.Title = dr("ReportTitle")
            Inspection.DateTimeStamp = dr("InspectionDate")
            Inspection.Status = dr("InspectionStatus")
            Inspection.GreenTotal = dr("GreenTotal")
            Inspection.YellowTotal = dr("YellowTotal")
            Inspection.RedTotal = dr("RedTotal")

            Inspection.Technician = New EmployeeItem
            Inspection.Technician.Name = dr("Technician")

            Inspection.Customer = New CustomerItem
            Inspection.Customer.CustomerID = dr("CustID")
            Inspection.Customer.FirstName = dr("FirstName")
            Inspection.Customer.LastName = dr("LastName")
            Inspection.Customer.Company = dr("Company")


            Inspection.Vehicle = New VehicleItem
            Inspection.Vehicle.VehicleID = dr("VehicleID")
            Inspection.Vehicle.Year = CheckDbNull(dr("VehicleYear"), String.Empty)
            Inspection.Vehicle.Make = dr("VehicleMake")
            Inspection.Vehicle.Model = dr("VehicleModel")
            If Not IsDBNull(dr("RepairOrderID")) Then
                Inspection.WorkOrder = New WorkOrderItem(CStr(dr("RepairOrderID")))
            End If
            Inspections.Add(Inspection)
        Next

        Return Inspections
    End Function
    Public Overrides Function GetInspectionImages(MPIID As Integer) As List(Of ImageItem)
        Dim Images As New List(Of ImageItem)
        Dim strSQL As String

        strSQL = String.Empty
        strSQL &= "   SELECT        BOT_Mobile_MPIImage.MPIImageID, BOT_Mobile_MPIImage.MPIDetailID, "
        strSQL &= "                             MPIID, CSTR(IIF(BOT_Mobile_MPIImage.ImageUnique IS NULL, '', CSTR(BOT_Mobile_MPIImage.ImageUnique))) AS ImageUnique"
        strSQL &= "  FROM            BOT_Mobile_MPIImage INNER JOIN"
        strSQL &= "                           BOT_Mobile_MPI_Detail ON BOT_Mobile_MPIImage.MPIDetailID = BOT_Mobile_MPI_Detail.MPIDetailID"
        strSQL &= " WHERE MPIID = {0}"
        strSQL = String.Format(strSQL, MPIID)

        Dim dt As DataTable = _DatabaseConnection.FillDataTable(strSQL)
        For Each dr As DataRow In dt.Rows
            Images.Add(New ImageItem(CStr(dr("MPIImageID")), CStr(dr("MPIDetailID")), CStr(dr("ImageUnique")), ImageItem.ImageType.MPIDetail))
        Next

        Return Images
    End Function
    Public Overrides Function GetInspectionDetailsForUpload(MPIID As Integer) As DataTable
        Dim strSQL As String = String.Empty
        strSQL = "         SELECT     t.MPIDetailID, t.MPIID, t.Category, t.GroupName, t.MonthInterval, t.MileInterval, t.Description, IIF(t.LastMiles IS NULL, 0, t.LastMiles) AS LastMiles, t.LastDate, t.MilesPercent, t.DatePercent, t.FinalPercent, t.RecommendText,"
        strSQL &= "        t.Note, t.Decision, t.CalculatedDecision, t.SequenceNo"
        strSQL &= "        FROM         BOT_Mobile_MPI_Detail t"
        strSQL &= "         WHERE MPIID = {0}"

        strSQL = String.Format(strSQL, MPIID)

        Return _DatabaseConnection.FillDataTable(strSQL)
    End Function
    Public Overrides Function GetInspectionHeaderForUpload(MPIID As Integer) As DataTable
        Dim strSQL As String = String.Empty
        strSQL = "               SELECT"
        strSQL &= "                   BOT_Mobile_MPI_Header.MPIID,"
        strSQL &= "                   BOT_Mobile_MPI_Header.MPITypeID,"
        strSQL &= "                   BOT_Mobile_MPI_Header.RepairOrderId,"
        strSQL &= "                   BOT_Mobile_MPI_Header.RepairOrderId AS RepairNumber,"
        strSQL &= "                   BOT_Mobile_MPI_Header.CustID,"
        strSQL &= "                   BOT_Mobile_MPI_Header.VehicleID,"
        strSQL &= "                   [CUSTOMER].[FNAME]  AS CustomerFirstName,"
        strSQL &= "                   [CUSTOMER].[LNAME]  AS CustomerLastName,"
        strSQL &= "                   IIF([CUSTOMER].[LNAME] + ', ' + [CUSTOMER].[FNAME] = [CUSTOMER].[BNAME], '', [CUSTOMER].[BNAME]) AS CustomerCompany,"
        strSQL &= "                   [VEHICLE].[YEAR] AS VehicleYear,"
        strSQL &= "                   [VEHICLE].[TMAKE] AS VehicleMake,"
        strSQL &= "                   [VEHICLE].[TMODEL] AS VehicleModel,"
        strSQL &= "                   BOT_Mobile_MPI_Header.Odometer,"
        strSQL &= "                   BOT_Mobile_MPI_Header.GreenTotal,"
        strSQL &= "                   BOT_Mobile_MPI_Header.YellowTotal,"
        strSQL &= "                   BOT_Mobile_MPI_Header.RedTotal,"
        strSQL &= "                   BOT_Mobile_MPI_Header.NoneTotal,"
        strSQL &= "                   0 As TechnicianID,"
        strSQL &= "                   BOT_Mobile_MPI_Header.Technician,"
        strSQL &= "                   BOT_Mobile_MPI_Header.DateTimeStamp,"
        strSQL &= "                   '{1}' AS ShopPhone,"
        strSQL &= "                   ReportTitle, Vehicle.VIN, Vehicle.License"
        strSQL &= "           FROM          Vehicle INNER JOIN (Customer INNER JOIN BOT_Mobile_MPI_Header ON Customer.CUST_NO = BOT_Mobile_MPI_Header.CustID) ON Vehicle.VEH_NO = BOT_Mobile_MPI_Header.VehicleID"
        strSQL &= "           WHERE BOT_Mobile_MPI_Header.MPIID = {0}"
        strSQL = String.Format(strSQL, MPIID, GetShop().Phone)

        Return _DatabaseConnection.FillDataTable(strSQL)
    End Function
    Public Overrides Function InsertInspectionToWorkOrder(MPIID As Integer, URL As String) As Boolean
        Dim strSQL As String = String.Empty
        strSQL &= "         UPDATE [{2}] INNER JOIN BOT_Mobile_MPI_Header ON [{2}].RO_NO = BOT_Mobile_MPI_Header.RepairOrderId"
        strSQL &= "             SET [{2}].COMMENTS = IIF([{2}].COMMENTS IS NULL OR [{2}].COMMENTS = '', '', [{2}].COMMENTS + CHR(13) + CHR(10)) + '{1}'"
        strSQL &= "         WHERE BOT_Mobile_MPI_Header.MPIID = {0}"

        _DatabaseConnection.Execute(String.Format(strSQL, MPIID, Parameter(URL), "RO"))
        _DatabaseConnection.Execute(String.Format(strSQL, MPIID, Parameter(URL), "ERO"))


        Return True
    End Function
    Public Overrides Sub UpdateInspectionHeader(Inspection As InspectionItem)
        _DatabaseConnection.Execute(String.Format("UPDATE BOT_Mobile_MPI_Header 
                                                        SET InspectionStatus = '{1}',
                                                                RedTotal = {2},
                                                                YellowTotal = {3},
                                                                GreenTotal = {4},
                                                                NoneTotal = {5}
                                                    WHERE MPIID = {0}", Inspection.MPIID, Parameter(Inspection.Status), Inspection.RedTotal, Inspection.YellowTotal, Inspection.GreenTotal, Inspection.NoneTotal))
    End Sub

#End Region

End Class
