Partial Public Class ShopManagementMKey
	Inherits ShopManagement

	Public Overrides Sub InsertInspectionPointCannedJob(MPIPointID As Integer, CannedJob As CannedJobItem)
		_DatabaseConnection.Execute(String.Format("INSERT INTO BOT_MPI_PointCannedJob(MPIPointID, CannedJobID) VALUES ({0}, {1})", MPIPointID, CannedJob.CannedJobID))
	End Sub

	Public Overrides Function DeleteInspectionPoint(MPIPointID As Integer) As Boolean
		Dim bDeleted As Boolean = False

		Dim sSQL As String = String.Empty
		sSQL = " SELECT        COUNT(BOT_MPI_GroupPoint.MPIGroupPointID) AS UseCount"
		sSQL &= " FROM            BOT_MPI_GroupPoint INNER JOIN"
		sSQL &= "                          BOT_MPI_Group ON BOT_MPI_GroupPoint.MPIGroupID = BOT_MPI_Group.MPIGroupID INNER JOIN"
		sSQL &= "                          BOT_MPI_Header ON BOT_MPI_Group.MPIHeaderID = BOT_MPI_Header.MPIHeaderID"
		sSQL &= " WHERE        BOT_MPI_Group.IsDeleted = 0 AND BOT_MPI_Header.IsDeleted = 0 AND BOT_MPI_GroupPoint.MPIPointID = {0}"

		Dim UseCount As Integer = _DatabaseConnection.Scalar(String.Format(sSQL, MPIPointID))
		If UseCount = 0 Then
			_DatabaseConnection.Execute(String.Format("UPDATE BOT_MPI_Point SET IsDeleted = 1 WHERE MPIPointID = {0} ", MPIPointID))
			bDeleted = True
		End If

		Return bDeleted
	End Function

	Public Overrides Sub UpdateInspectionPoint(Point As InspectionPointItem)
		Dim sSQL As String = "UPDATE BOT_MPI_POINT SET [Description] = '{1}', [MileInterval] = {2}, [MonthInterval] = {3}, CategoryID = {4} " &
			 "  WHERE MPIPointID = {0}"

		sSQL = String.Format(sSQL, Point.MPIPointID, Utilities.Parameter(Point.Description), Point.MileInterval, Point.MonthInterval, Utilities.ReplaceIf(Point.CategoryID, String.Empty, "NULL"))
		_DatabaseConnection.Execute(sSQL)

	End Sub

	Public Overrides Function InsertInspectionPoint(Point As InspectionPointItem) As Integer
		Dim sSQL As String = "INSERT INTO BOT_MPI_POINT  ([Description], [MileInterval], [MonthInterval], CategoryID ) " &
			 "VALUES ('{1}',{2}, {3},{4} ) SELECT SCOPE_IDENTITY() "

		sSQL = String.Format(sSQL, Point.MPIPointID, Utilities.Parameter(Point.Description), Point.MileInterval, Point.MonthInterval, Utilities.ReplaceIf(Point.CategoryID, String.Empty, "NULL"))
		Return _DatabaseConnection.Scalar(sSQL)

	End Function

	Public Overrides Sub UpdateCustomer(Customer As CustomerItem)
		If Customer IsNot Nothing Then

			Dim CustomerName As String = String.Empty
			If Customer.FirstName <> String.Empty Then
				CustomerName = Customer.FirstName
			End If
			If Customer.LastName <> String.Empty Then
				If CustomerName <> String.Empty Then CustomerName &= " "
				CustomerName &= Customer.LastName
			End If

			Dim sSQL As String = String.Empty
			sSQL &= "         UPDATE Customer "
			sSQL &= " 			SET cust_FName = '{1}', cust_LName = '{2}', cust_email = '{3}', [NAME] = '{4}', [ADDRESS] = '{5}', "
			sSQL &= "                  City = '{6}', State = '{7}', Zip_Code = '{8}'   "
			sSQL &= " 		WHERE ID = {0} "

			sSQL = String.Format(sSQL, Customer.CustomerID, Utilities.Parameter(Customer.FirstName), Utilities.Parameter(Customer.LastName), Utilities.Parameter(Customer.Email),
														 Utilities.Parameter(CustomerName), Utilities.Parameter(Customer.Address), Utilities.Parameter(Customer.City), Utilities.Parameter(Customer.State), Utilities.Parameter(Customer.Zip))

			_DatabaseConnection.Execute(sSQL)
		End If

	End Sub

	Public Overrides Function GetWelcomeStationPopularJobs() As List(Of CannedJobItem)
		Dim sSQL As String = String.Empty
		sSQL &= " 	     SELECT        sp.SalesPackageID, sp.SalesPackageName, sp.Description, t1.ID AS CategoryID, t1.Descr AS Category"
		sSQL &= "          FROM            BOT_Kiosk_Joblist INNER JOIN "
		sSQL &= " 						SalesPackage sp ON BOT_Kiosk_Joblist.CannedJobID = sp.SalesPackageID LEFT OUTER JOIN"
		sSQL &= "          				(select  SalesPackageID, ID,  Descr"
		sSQL &= "          					from ("
		sSQL &= "          						select SalesPackageItem.SalesPackageID, LineClass.ID, LineClass.Descr ,row_number() "
		sSQL &= "          							over(partition by SalesPackageItem.SalesPackageID order by SalesPackageItem.ListIndex) as roworder"
		sSQL &= "          						FROM LineClass INNER JOIN"
		sSQL &= "          								SalesPackageItem ON LineClass.ID = SalesPackageItem.LineClass"
		sSQL &= "          						WHERE SalesPackageItem.LineClass IS NOT NULL"
		sSQL &= "          					) temp"
		sSQL &= "          					where roworder = 1"
		sSQL &= "          					 ) t1 ON sp.SalesPackageID = t1.SalesPackageID"
		sSQL &= "          ORDER BY sp.SalesPackageName, sp.Description"

		Return ParseCannedJobsDataTable(_DatabaseConnection.FillDataTable(sSQL))
	End Function

	Public Overrides Sub DeleteWelcomeStationPopularJob(CannedJob As CannedJobItem)
		_DatabaseConnection.Execute(String.Format("DELETE FROM BOT_Kiosk_Joblist WHERE CannedJobID = {0}", CannedJob.CannedJobID))
	End Sub

	Public Overrides Sub DeleteWelcomeStationUpsell(Upsell As UpsellItem)
		_DatabaseConnection.Execute(String.Format("DELETE FROM BOT_Kiosk_Upsell_Jobs WHERE ID = {0}", Upsell.ID))
	End Sub

	Public Overrides Function GetWelcomeStationUpsells() As List(Of UpsellItem)
		Dim Upsells As New List(Of UpsellItem)
		For Each Row As DataRow In _DatabaseConnection.FillDataTable("SELECT * FROM BOT_Kiosk_Upsell_Jobs ORDER BY Title").Rows
			Dim Upsell As New UpsellItem(Row("ID"), Row("Title"), Row("Description"), Row("Key"))
			Upsells.Add(Upsell)
		Next
		Return Upsells
	End Function

	Public Overrides Sub InsertWelcomeStationPopularJob(CannedJob As CannedJobItem)
		_DatabaseConnection.Execute(String.Format("INSERT INTO BOT_Kiosk_Joblist (CannedJobID) VALUES ({0})", CannedJob.CannedJobID))

	End Sub

	Public Overrides Sub InsertWelcomeStationUpsell(Upsell As UpsellItem)
		Dim sSQL As String = String.Empty
		sSQL &= "INSERT INTO BOT_Kiosk_Upsell_Jobs ([Title], [Description], [key])"
		sSQL &= " VALUES ('{0}', '{1}', '{2}')"

		sSQL = String.Format(sSQL, Utilities.Parameter(Upsell.Title), Utilities.Parameter(Upsell.Description), Utilities.Parameter(Upsell.Key))
		_DatabaseConnection.Execute(sSQL)

	End Sub

	Public Overrides Function GetInspectionDetails(MPIID As Integer) As List(Of InspectionPointItem)
		Dim Inspections As New List(Of InspectionPointItem)

		Dim sSQL As String = String.Format("SELECT * FROM BOT_Mobile_MPI_Detail WHERE MPIID = {0} ORDER BY SequenceNo", MPIID)

		Dim dt As DataTable = _DatabaseConnection.FillDataTable(sSQL)
		For Each Row As DataRow In dt.Rows
			Dim Inspection As New InspectionPointItem
			Inspection.MPIDetailID = Row("MPIDetailID")
			Inspection.Category = Row("Category")
			Inspection.GroupName = Row("GroupName")
			Inspection.MonthInterval = Row("MonthInterval")
			Inspection.MileInterval = Row("MileInterval")

			Inspection.Description = Row("Description")
			Inspection.RecommendText = Row("RecommendText")

			Inspection.Note = Row("Note")
			Inspection.Decision = Row("Decision")
			Inspection.Sequence = Row("SequenceNo")
			Inspection.MPIPointID = Utilities.CheckDbNull(Row("MPIPointID"), -1)

			Inspections.Add(Inspection)
		Next

		Return Inspections
	End Function

	Public Overrides Function GetInspectionHeader(MPIID As Integer) As InspectionItem
		Dim Inspection As New InspectionItem

		Dim sSQL As String = String.Format("SELECT * FROM BOT_Mobile_MPI_Header WHERE MPIID = {0}", MPIID)

		Dim dt As DataTable = _DatabaseConnection.FillDataTable(sSQL)
		If dt.Rows.Count = 1 Then
			With dt.Rows(0)
				Inspection.MPIID = MPIID
				If Not IsDBNull(.Item("RepairOrderID")) Then Inspection.WorkOrder = GetWorkOrder(New WorkOrderItem(.Item("RepairOrderID")))
				Inspection.Customer = GetCustomer(New CustomerItem(.Item("CustID")))
				Inspection.Vehicle = GetVehicle(New VehicleItem(.Item("VehicleID")))
				If Not IsDBNull(.Item("TechnicianID")) Then
					Inspection.Technician = GetEmployee(New EmployeeItem(.Item("TechnicianID")))
				End If

				Inspection.MPIHeaderID = .Item("MPITypeID")
				Inspection.Odometer = .Item("Odometer")
				Inspection.DateTimeStamp = .Item("DateTimeStamp")
				Inspection.OrderTotalBeforeInspection = Utilities.CheckDbNull(.Item("OrderTotalBeforeInspection"), 0)
				Inspection.Title = Utilities.CheckDbNull(.Item("ReportTitle"), String.Empty)
				Inspection.Status = Utilities.CheckDbNull(.Item("InspectionStatus"), String.Empty)
				Inspection.StartDateTime = Utilities.CheckDbNull(.Item("StartDateTime"), Nothing)
				Inspection.EndDateTime = Utilities.CheckDbNull(.Item("EndDateTime"), Nothing)
				Inspection.OrderRevisionID = Utilities.CheckDbNull(.Item("OrderRevisionID"), String.Empty)

			End With
		End If

		Return Inspection
	End Function

	Public Overrides Function GetInspectionHeaders() As List(Of InspectionItem)
		Dim Inspections As New List(Of InspectionItem)
		Dim sSQL As String = String.Empty
		sSQL &= " 		          SELECT        BOT_Mobile_MPI_Header.MPIID,  BOT_Mobile_MPI_Header.RepairOrderId, CONVERT(varchar, BOT_Mobile_MPI_Header.DateTimeStamp, 101) AS InspectionDate, BOT_Mobile_MPI_Header.GreenTotal,"
		sSQL &= "                              BOT_Mobile_MPI_Header.YellowTotal, BOT_Mobile_MPI_Header.RedTotal, BOT_Mobile_MPI_Header.NoneTotal, ISNULL(BOT_Mobile_MPI_Header.Technician, '') AS Technician,"
		sSQL &= "                              ISNULL(BOT_Mobile_MPI_Header.ReportTitle, '') AS ReportTitle, ISNULL(BOT_Mobile_MPI_Header.InspectionStatus, '') AS InspectionStatus,"
		sSQL &= "                              ISNULL(CONVERT(nvarchar(4), Vehicle.veh_year), '') AS VehicleYear, ISNULL(Vehicle.Make, '') AS VehicleMake,"
		sSQL &= "                                      ISNULL(Vehicle.Model, '') AS VehicleModel, Vehicle.vehicle_id AS VehicleID, customer_table.id AS CustID,"
		sSQL &= "                                      ISNULL(customer_table.cust_FName, '') AS FirstName, ISNULL(customer_table.cust_LName, '') AS LastName,  ''  AS Company"
		sSQL &= "          FROM            BOT_Mobile_MPI_Header INNER JOIN"
		sSQL &= "                              customer_table ON BOT_Mobile_MPI_Header.CustID = customer_table.id INNER JOIN"
		sSQL &= "                              Vehicle ON BOT_Mobile_MPI_Header.VehicleID = Vehicle.id"


		Dim dt As DataTable = _DatabaseConnection.FillDataTable(sSQL)
		For Each Row As DataRow In dt.Rows
			Dim Inspection As New InspectionItem

			Inspection.MPIID = Row("MPIID")
			Inspection.Title = Row("ReportTitle")
			Inspection.DateTimeStamp = Row("InspectionDate")
			Inspection.Status = Row("InspectionStatus")
			Inspection.GreenTotal = Row("GreenTotal")
			Inspection.YellowTotal = Row("YellowTotal")
			Inspection.RedTotal = Row("RedTotal")
			Inspection.Technician = New EmployeeItem
			Inspection.Technician.Name = Row("Technician")

			Inspection.Customer = New CustomerItem
			Inspection.Customer.CustomerID = Row("CustID")
			Inspection.Customer.FirstName = Row("FirstName")
			Inspection.Customer.LastName = Row("LastName")
			Inspection.Customer.Company = Row("Company")

			Inspection.Vehicle = New VehicleItem
			Inspection.Vehicle.VehicleID = Row("VehicleID")
			Inspection.Vehicle.Year = Row("VehicleYear")
			Inspection.Vehicle.Make = Row("VehicleMake")
			Inspection.Vehicle.Model = Row("VehicleModel")

			If Not IsDBNull(Row("RepairOrderID")) Then
				Inspection.WorkOrder = New WorkOrderItem(Row("RepairOrderID"))
			End If
			Inspections.Add(Inspection)
		Next

		Return Inspections
	End Function

	Public Overrides Function GetInspectionImages(MPIID As Integer) As List(Of ImageItem)
		Dim ImageDatas As New List(Of ImageItem)

		Dim sSQL As String = String.Empty
		sSQL &= " SELECT        BOT_Mobile_MPIImage.MPIImageID, BOT_Mobile_MPIImage.MPIDetailID, "
		sSQL &= "                            MPIID, ISNULL(CONVERT(nvarchar(40), BOT_Mobile_MPIImage.ImageUnique), '') AS ImageUnique"
		sSQL &= " FROM            BOT_Mobile_MPIImage INNER JOIN"
		sSQL &= "                          BOT_Mobile_MPI_Detail ON BOT_Mobile_MPIImage.MPIDetailID = BOT_Mobile_MPI_Detail.MPIDetailID"
		sSQL &= " WHERE MPIID = {0}"

		sSQL = String.Format(sSQL, MPIID)
		For Each Row As DataRow In _DatabaseConnection.FillDataTable(sSQL).Rows
			Dim ImageData As New ImageItem(Row("MPIImageID"), Row("MPIDetailID"), Row("ImageUnique"), ImageItem.ImageType.MPIDetail)
			ImageDatas.Add(ImageData)
		Next
		Return ImageDatas
	End Function

	Public Overrides Function GetInspectionDetailsForUpload(MPIID As Integer) As DataTable
		Dim sSQL As String = String.Empty

		sSQL = "SELECT  MPIDetailID, MPIID, Category, GroupName, MonthInterval, MileInterval, " &
			"        Description, LastMiles, LastDate, MilesPercent, DatePercent, FinalPercent, " &
			"        RecommendText, Note, Decision, CalculatedDecision, coalesce(SequenceNo, 0) AS SequenceNo  " &
			" FROM dbo.BOT_Mobile_MPI_Detail WHERE MPIID = {0} "

		sSQL = String.Format(sSQL, MPIID)
		Return _DatabaseConnection.FillDataTable(sSQL)

	End Function

	Public Overrides Function GetInspectionHeaderForUpload(MPIID As Integer) As DataTable
		Dim sSQL As String = String.Empty

		sSQL &= " DECLARE @MPIID int "
		sSQL &= " SET @MPIID = {0} "
		sSQL &= " SELECT  Hdr.MPIID, Hdr.MPITypeID, Hdr.RepairNumber, Hdr.RepairOrderId, "
		sSQL &= " 		Hdr.CustID, Hdr.VehicleID, "
		sSQL &= " 		customer_table.cust_FName AS CustomerFirstName, customer_table.cust_LName AS CustomerLastName, "
		sSQL &= " 		'' AS CustomerCompany, "
		sSQL &= " 		ISNULL(CONVERT(nvarchar(4), Vehicle.veh_year), '') AS VehicleYear, IsNull(Vehicle.Make,'') AS VehicleMake, IsNull(Vehicle.Model,'') AS VehicleModel, "
		sSQL &= " 		Hdr.Odometer, Hdr.GreenTotal, Hdr.YellowTotal, Hdr.RedTotal, Hdr.NoneTotal, "
		sSQL &= " 		Hdr.TechnicianID, Hdr.Technician, Hdr.DateTimeStamp, '{1}' AS ShopPhone, "
		sSQL &= " 		ISNULL(ReportTitle, '') AS ReportTitle, ISNULL(Vehicle.VIN, '') AS VIN, ISNULL(Vehicle.TAG_NUMBER, '') AS License "
		sSQL &= " FROM  BOT_Mobile_MPI_Header Hdr "
		sSQL &= " INNER JOIN dbo.customer_table ON Hdr.CustID = customer_table.ID "
		sSQL &= " INNER JOIN dbo.Vehicle ON Hdr.VehicleID = Vehicle.id "
		sSQL &= " WHERE        (Hdr.MPIID = @MPIID) "

		sSQL = String.Format(sSQL, MPIID, Utilities.Parameter(GetShop.Phone))

		Return _DatabaseConnection.FillDataTable(sSQL)
	End Function

End Class
