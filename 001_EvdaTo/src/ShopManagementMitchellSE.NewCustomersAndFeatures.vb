' Writes new customers, their phone numbers and vehicles, image links and repair-order workflow
' positions into the SM tables, using ODBC commands run through _DatabaseConnection. Each method
' builds one T-SQL batch whose ? markers are filled by position, in the order parameters are
' added; ODBC does not bind by the names given. InsertCustomer has to run before InsertVehicle for
' a new customer, because the vehicle batch copies price levels, tax exemption, state and taxes
' from the customer row and needs the CustomerID stored on the item. A nested feature-set class
' reports every flag as on.
Partial Public Class ShopManagementMitchellSE
    Inherits ShopManagement

    ''' <summary>
    ''' Inserts the customer, a primary address and the default taxes in one batch, stores the new
    ''' ID on the item, then adds each phone. A Nothing customer is returned as it is, with no
    ''' database work.
    ''' </summary>
    Public Overrides Function InsertCustomer(ByVal Customer As CustomerItem) As CustomerItem

        If Not Customer Is Nothing Then

            ' The customer row takes the labor and part levels flagged as default, and OUTPUT
            ' captures its CustId so the address link and the CustomerTaxes rows can use it.
            ' SCOPE_IDENTITY() is read right after the address insert, so it links that address.
            ' Every tax with DefaultApplied = 1 is copied to the customer, and the final SELECT
            ' hands the ID to Scalar.
            Const SQL As String = "

                DECLARE @LaborID int
                DECLARE @PartID int
                DECLARE @MyDate datetime
                DECLARE @CustID int
                DECLARE @VehicleID int
                DECLARE @TaxExempt int

                DECLARE @MfgDate nvarchar(10)
                SET @MfgDate = (SELECT REPLACE(CONVERT(char(10), GetDate(),126), '-', '/'))

                SET @MyDate = GETDATE()
                SET @LaborID = (SELECT LaborRateDescriptionID FROM SM.LaborRateDescription WHERE DefaultLaborRate = 1)
                SET @PartID = (SELECT PartDiscountDescriptionID FROM SM.PartDiscountDescription WHERE PartDiscountDefault = 1)
                SET @TaxExempt = 0
                SET @CustID = NULL


                DECLARE @IDTABLE table(
                    CustID int
                )

                INSERT INTO SM.Customers (TitleId, FirstName, LastName,DOB, SpouseName,
                    JobTitle, PartLevel, LaborLevel, ChargeOK, Remarks,
                    ResaleNum, IncludeInCRMCampaign, EmailAddress,
                    FeeAssessmentDate, CurrentFeeAmount, NoLateFee, NewCustFollowUpDate, EMailReminder,
                    RefById, RefTypeId, TaxExempt ,	LastVisited , FirstVisited , DeletedRepairOrderCount ,
                    RepairOrderAdjustment, BalanceDue, CreditAmt, IsDeleted )
                OUTPUT inserted.CustId INTO @IDTABLE(CustID)
                SELECT NULL, ?, ?,NULL,'','',@PartID,@LaborID,1,?,'',1, ?,NULL,0,0,NULL,1,NULL,NULL,0,@MyDate,@MyDate,0,0,0,0,0

                SET @CustID = (SELECT TOP 1 CustID FROM @IDTABLE)

                DECLARE @AddressTypeId   int
                SET @AddressTypeId  =(SELECT AddressType.AddressTypeId   FROM SM.AddressType WHERE AddressType.AddressTypeName = 'Primary')

                INSERT INTO SM.Addresses (AddressTypeId, Company, Address, City, State, ZipCode)
                VALUES (@AddressTypeId, ?, ?, ?, ?, ?)

                INSERT INTO SM.CustomerAddresses (CustID, AddressId)
                VALUES (@CustID, SCOPE_IDENTITY())

                INSERT INTO SM.CustomerTaxes (CustId, TaxId)
                SELECT @CustID, TaxId
                FROM SM.Tax
                WHERE DefaultApplied  = 1

                SELECT @CustID AS CustID


                "
            ' Bound by position, so the order must match the markers: first name, last name, note
            ' (Remarks), email, then company, address, city, state and zip.
            Dim Cmd As New Odbc.OdbcCommand(SQL)
            ' FirstName, LastName, Note and Email must not be Nothing, since .Trim is called on
            ' each. Trimming happens before Truncate, so surrounding spaces do not use up the
            ' length limit.
            Cmd.Parameters.AddWithValue("@FirstName", Truncate(Customer.FirstName.Trim, 20))
            Cmd.Parameters.AddWithValue("@LastName", Truncate(Customer.LastName.Trim, 20))
            Cmd.Parameters.AddWithValue("@Note", Customer.Note.Trim)
            Cmd.Parameters.AddWithValue("@EmailAddress", Customer.Email.Trim)

            ' The address fields follow the customer fields because their markers come later in
            ' the batch.
            Cmd.Parameters.AddWithValue("@Company", Truncate(Customer.Company.Trim, 32))
            Cmd.Parameters.AddWithValue("@Address", Truncate(Customer.Address.Trim, 40))
            Cmd.Parameters.AddWithValue("@City", Truncate(Customer.City.Trim, 25))
            Cmd.Parameters.AddWithValue("@State", Truncate(Customer.State.Trim, 20))
            Cmd.Parameters.AddWithValue("@ZipCode", Truncate(Customer.Zip.Trim, 10))

            ' Scalar returns the CustID selected at the end of the batch. The phone loop binds
            ' this value, and InsertVehicle checks it against String.Empty.
            Customer.CustomerID = _DatabaseConnection.Scalar(Cmd)

            ' Phones are written only after the customer exists, because each phone row must be
            ' linked to the new CustID.
            If Not Customer.Phones Is Nothing AndAlso Customer.Phones.Count > 0 Then
                ' Chooses a phone description in three steps: first one whose text equals the
                ' label, then one containing CELL or MOBILE, then the blank one. Each lookup joins
                ' to this customer's phones with RIGHT OUTER JOIN and keeps rows where PhoneId IS
                ' NULL, so a description the customer already uses is skipped. For example, two
                ' phones both labelled Home: the first takes Home, and the second falls to a cell
                ' or mobile description, then to the blank one. If nothing is free, no row is
                ' written and the batch selects 0.
                Const PhoneSQL As String =
                "

                         DECLARE @CustID int = ?
                         DECLARE @PhoneLabel nvarchar(20)  = ?
                         DECLARE @PhoneNum nvarchar(15) = ?
                         DECLARE @Ext nvarchar(5) = ?

                         DECLARE @PhoneDescID int
                         IF @PhoneLabel <> ''
                            BEGIN
                                 SET @PhoneDescID =  (SELECT        TOP  1 PhoneDesc.PhoneDescID
                         							        FROM            SM.CustomerPhones INNER JOIN
                         													         SM.PhoneNum ON SM.CustomerPhones.PhoneId = SM.PhoneNum.PhoneId 
                         																	        AND CustID = @CustID RIGHT OUTER JOIN
                         													         SM.PhoneDesc ON SM.PhoneNum.PhoneDescId = SM.PhoneDesc.PhoneDescId
                         							        WHERE PhoneNum.PhoneId IS NULL AND PhoneDesc.Description = @PhoneLabel )
                            END
                         IF @PhoneDescID IS NULL
                         	BEGIN
                         		SET @PhoneDescID =  (SELECT        TOP  1 PhoneDesc.PhoneDescID
                         								FROM            SM.CustomerPhones INNER JOIN
                         														 SM.PhoneNum ON SM.CustomerPhones.PhoneId = SM.PhoneNum.PhoneId 
                         																			AND CustID = @CustID RIGHT OUTER JOIN
                         														 SM.PhoneDesc ON SM.PhoneNum.PhoneDescId = SM.PhoneDesc.PhoneDescId
                         								WHERE PhoneNum.PhoneId IS NULL AND (UPPER(PhoneDesc.Description) LIKE '%CELL%' OR UPPER(PhoneDesc.Description) LIKE '%MOBILE%') )
                         	END

                         IF @PhoneDescID IS NULL
                         	BEGIN
                         		SET @PhoneDescID =  (SELECT        TOP  1 PhoneDesc.PhoneDescID
                         								FROM            SM.CustomerPhones INNER JOIN
                         														 SM.PhoneNum ON SM.CustomerPhones.PhoneId = SM.PhoneNum.PhoneId 
                         																			AND CustID = @CustID RIGHT OUTER JOIN
                         														 SM.PhoneDesc ON SM.PhoneNum.PhoneDescId = SM.PhoneDesc.PhoneDescId
                         								WHERE PhoneNum.PhoneId IS NULL AND PhoneDesc.Description = '' )
                         	END


                         IF @PhoneDescID IS NOT NULL
                         	BEGIN
                         		INSERT INTO SM.PhoneNum (PhoneDescId, PhoneNum, Ext, Display )
                         		VALUES(@PhoneDescId, @PhoneNum, @Ext, 0)
                         		INSERT INTO SM.CustomerPhones (CustId, PhoneId) 
                         		VALUES (@CustId, SCOPE_IDENTITY())
                         		SELECT 1
                         	END
                         ELSE
                         	BEGIN
                         		SELECT 0
                         	END
                    "
                ' A new command for each phone keeps the parameter lists apart. Execute does not
                ' read the 0 or 1 result, so a phone with no free description adds no row and
                ' raises no error.
                For Each Phone As PhoneNumberItem In Customer.Phones
                    Cmd = New Odbc.OdbcCommand(PhoneSQL)
                    ' The order is CustID, label, number, extension, matching the four DECLARE
                    ' markers.
                    Cmd.Parameters.AddWithValue("@CustID", Customer.CustomerID)
                    Cmd.Parameters.AddWithValue("@PhoneLabel", Phone.PhoneType.Trim)
                    ' The number is stored in its hyphenated form, cut to 15 characters to fit the
                    ' nvarchar(15) variable in the batch; the extension is cut to 5 for the same
                    ' reason.
                    Cmd.Parameters.AddWithValue("@PhoneNum", Truncate(Phone.ToStringWithHyphens, 15))
                    Cmd.Parameters.AddWithValue("@Ext", Truncate(Phone.Extension.Trim, 5))
                    _DatabaseConnection.Execute(Cmd)

                Next


            End If


        End If

        ' Returns the same object, with CustomerID filled in when the insert ran.
        Return Customer
    End Function

    ''' <summary>
    ''' Inserts a vehicle for a customer that is already saved and stores the new VehicleID on the
    ''' item. Nothing is written when the vehicle, its customer or the customer's ID is missing, and
    ''' the item is returned either way.
    ''' </summary>
    Public Overrides Function InsertVehicle(ByVal Vehicle As VehicleItem) As VehicleItem

        If Not Vehicle Is Nothing AndAlso Not Vehicle.Customer Is Nothing AndAlso Vehicle.Customer.CustomerID <> String.Empty Then

            ' The note gets the vehicle's ToString text as a prefix, and this changes the caller's
            ' object; inserting the same item twice repeats the prefix.
            Vehicle.Note = Vehicle.ToString & " " & Vehicle.Note

            ' Year, make and model names are turned into IDs through the DMV config tables, taking
            ' TOP 1. When nothing matches, MakeId or SubModelId stays NULL. Part level, labor
            ' level and tax exemption are copied from the customer row, and the vehicle receives
            ' every CustomerTaxes row of that customer. An empty license state falls back to the
            ' state of the customer's address with AddressTypeId 1, or to ''.
            Const SQL As String =
        "


                        DECLARE @CustID int = ?
                        DECLARE @Vin nvarchar(30) = ?
                        DECLARE @Note nvarchar(max) = ?
                        DECLARE @UnitNo nvarchar(16) = ?
                        DECLARE @License nvarchar(10) = ?
                        DECLARE @LicenseState nvarchar(20) = ?

                        DECLARE @Year int = ?
                        DECLARE @Make nvarchar(50) = ?
                        DECLARE @Model nvarchar(50) = ?



                        DECLARE @LaborID int
                        DECLARE @PartID int
                        DECLARE @MyDate datetime
                        DECLARE @VehicleID int
                        DECLARE @TaxID int
                        DECLARE @TaxExempt int
                        DECLARE @MfgDate nvarchar(10)

                        SET @MfgDate = (SELECT REPLACE(CONVERT(char(10), GetDate(),126), '-', '/'))
                        SET @MyDate = GETDATE()
                        SET @LaborID = (SELECT LaborLevel FROM SM.Customers WHERE CustID = @CustID)
                        SET @PartID = (SELECT PartLevel FROM SM.Customers WHERE CustID = @CustID)
                        SET @TaxExempt = (SELECT TaxExempt FROM SM.Customers WHERE CustID = @CustID)



                        DECLARE @MakeId int = (SELECT TOP 1 DMV.Make.MakeID 
							                        FROM            DMV.ShopMgtVehicleConfig INNER JOIN
													                        DMV.Make ON DMV.ShopMgtVehicleConfig.MakeId = DMV.Make.MakeId
							                        WHERE        DMV.ShopMgtVehicleConfig.Year = @Year AND DMV.Make.Name = @Make )


                        DECLARE @ModelId int = (SELECT TOP 1 DMV.ShopMgtVehicleConfig.SubModelId AS ID 
							                        FROM            DMV.ShopMgtVehicleConfig INNER JOIN
													                          DMV.SubModel ON DMV.ShopMgtVehicleConfig.SubModelId = DMV.SubModel.SubModelId INNER JOIN
													                          DMV.Model ON DMV.SubModel.ModelId = DMV.Model.ModelId
							                         WHERE        DMV.ShopMgtVehicleConfig.Year = @Year AND DMV.ShopMgtVehicleConfig.MakeID = @MakeId AND DMV.Model.Name = @Model)


                        IF @LicenseState = ''
	                        BEGIN
		                        SET @LicenseState = ISNULL((SELECT  Addresses.[State]
								                        FROM SM.CustomerAddresses INNER JOIN
										                        SM.Addresses ON CustomerAddresses.AddressId = Addresses.AddressId AND Addresses.AddressTypeId = 1
								                        WHERE CustomerAddresses.CustID = @CustID), '')
	                        END



                        DECLARE @IDTABLE table(
                            InsertedID int
                        )

                        INSERT INTO SM.Vehicle(CustId,YEAR,MakeId,SubModelId,BodyId,EngineId,TransmissionId,BrakeId,DriveTypeId,GVWId,Odometer1,Odometer2,MilesPerDay,Vin,
                                MfgDate,InspDate,LastInDate,LastRevision,UnitNo,License,LicenseState,PartLevel,LaborLevel,
                                UseVehicleLevels,VehicleMemo,VehicleMemoPrintOnOrder,TaxExempt,IncludeInCRMCampaign,Color,DELETED)


                        OUTPUT inserted.VehicleID INTO @IDTABLE(InsertedID)

                        VALUES ( @CustID,@Year,@MakeId,@ModelId,NULL,NULL,NULL,NULL,NULL,NULL,0,0,0,@Vin,
                                        @MfgDate,@MyDate,NULL,0,@UnitNo,@License,@LicenseState,@PartID,@LaborID,
                                        0,@Note,0,@TaxExempt,1,'',0)

                                        SET @VehicleID = (SELECT TOP 1 InsertedID FROM @IDTABLE)

                        INSERT INTO SM.VehicleTaxes (VehicleId, TaxId)
                        SELECT @VehicleID, TaxId
                        FROM SM.CustomerTaxes
                        WHERE  CustID = @CustID

                        SELECT @VehicleID AS VehicleID

            "


            ' Markers are filled in DECLARE order: customer, VIN, note, unit number, license,
            ' license state, year, make, model.
            Dim Cmd As New Odbc.OdbcCommand(SQL)

            Cmd.Parameters.AddWithValue("@CustID", Vehicle.Customer.CustomerID)
            Cmd.Parameters.AddWithValue("@Vin", Truncate(Vehicle.VIN.Trim, 30))
            Cmd.Parameters.AddWithValue("@Note", Vehicle.Note.Trim)
            Cmd.Parameters.AddWithValue("@UnitNo", Truncate(Vehicle.UnitNumber.Trim, 16))
            Cmd.Parameters.AddWithValue("@License", Truncate(Vehicle.License.Trim, 10))
            ' The license-state marker is filled from the customer's State, not from the vehicle.
            ' The address fallback in the batch therefore runs only when that state is blank.
            Cmd.Parameters.AddWithValue("@LicenseState", Truncate(Vehicle.Customer.State.Trim, 20))

            ' A Year that is not a number leaves 0 and is sent as NULL. For example, "2015" binds
            ' 2015, while "" or "n/a" binds DBNull; the make and model lookups compare Year with
            ' =, so they then find nothing and both IDs stay NULL.
            Dim YearID As Integer = 0
            Integer.TryParse(Vehicle.Year, YearID)
            Cmd.Parameters.AddWithValue("@Year", If(YearID = 0, DBNull.Value, YearID))
            Cmd.Parameters.AddWithValue("@Make", Truncate(Vehicle.Make.Trim, 50))
            Cmd.Parameters.AddWithValue("@Model", Truncate(Vehicle.Model.Trim, 50))


            ' Scalar returns the VehicleID from the final SELECT of the batch.
            Vehicle.VehicleID = _DatabaseConnection.Scalar(Cmd)

        End If

        Return Vehicle

    End Function

    ''' <summary>
    ''' Chooses the image table from Image.Type, then points that image row at ItemID and stores
    ''' ImageUnique in upper case. A type not listed leaves SQL empty, and nothing runs.
    ''' </summary>
    Public Overrides Sub UpdateImage(ByVal Image As ImageItem)

        Dim SQL As String = String.Empty
        Select Case Image.Type

            Case ImageItem.ImageType.MPIDetail
                SQL =
                "
                    UPDATE SM.BOT_Mobile_MPIImage
	                    SET MPIDetailID = ?,
			                    ImageUnique = ?
                    WHERE MPIImageID = ?
                "
            Case ImageItem.ImageType.LineItem
                SQL =
                "
                    UPDATE  SM.BOT_Mobile_LineItemImage
                    SET  LineItemID = ?,
		                    ImageUnique = ?
                    WHERE LineItemImageID = ?
                "
            Case ImageItem.ImageType.Vehicle
                SQL =
                "
                    UPDATE  SM.BOT_Mobile_VehicleImage
                    SET  VehicleID = ?,
		                    ImageUnique = ?
                    WHERE VehicleImageID = ?
                "
        End Select

        ' The empty check skips the command for image types that have no table.
        If SQL <> String.Empty Then
            Dim Cmd As New Odbc.OdbcCommand(SQL)
            ' The order ItemID, ImageUnique, ImageID matches the two SET markers and the WHERE
            ' marker in all three statements.
            Cmd.Parameters.AddWithValue("@ItemID", Image.ItemID)
            Cmd.Parameters.AddWithValue("@ImageUnique", Image.ImageUnique.ToUpper)
            Cmd.Parameters.AddWithValue("@ImageID", Image.ImageID)
            _DatabaseConnection.Execute(Cmd)
        End If


    End Sub

    ''' <summary>
    ''' Deletes one image row, by ImageID, from the table that matches its type. Other types do
    ''' nothing.
    ''' </summary>
    Public Overrides Sub DeleteImage(ByVal Image As ImageItem)

        Dim SQL As String = String.Empty
        Select Case Image.Type

            Case ImageItem.ImageType.MPIDetail
                SQL = " DELETE FROM SM.BOT_Mobile_MPIImage WHERE MPIImageID = ?"
            Case ImageItem.ImageType.LineItem
                SQL = " DELETE FROM SM.BOT_Mobile_LineItemImage WHERE LineItemImageID = ?"
            Case ImageItem.ImageType.Vehicle
                SQL = " DELETE FROM SM.BOT_Mobile_VehicleImage WHERE VehicleImageID = ?"
        End Select

        If SQL <> String.Empty Then
            Dim Cmd As New Odbc.OdbcCommand(SQL)
            Cmd.Parameters.AddWithValue("@ImageID", Image.ImageID)
            _DatabaseConnection.Execute(Cmd)
        End If

    End Sub

    ''' <summary>
    ''' Lists every repair-order status with its workflow sequence. A status with no matching
    ''' BOT_Report_WorkflowStatus row reports 999 and is sorted by the key 9999, so it comes after
    ''' statuses with lower numbers. Statuses are ordered by name within the same key.
    ''' </summary>
    Public Overrides Function GetStatuses() As List(Of StatusItem)
        Dim Statuses As New List(Of StatusItem)
        Const SQL As String = "
            SELECT RepairOrderStatus.StatusDescription, ISNULL(SequenceNumber, 999) AS SequenceNumber
            FROM SM.RepairOrderStatus LEFT OUTER JOIN
		            SM.BOT_Report_WorkflowStatus ON SM.RepairOrderStatus.StatusDescription =  SM.BOT_Report_WorkflowStatus.StatusDescription
            ORDER BY ISNULL(SequenceNumber, 9999), RepairOrderStatus.StatusDescription
        "

        ' One row per status in RepairOrderStatus, because the LEFT OUTER JOIN keeps statuses that
        ' have no workflow row.
        Dim SqlTable As System.Data.DataTable = _DatabaseConnection.FillDataTable(SQL)
        For Each Row As System.Data.DataRow In SqlTable.Rows
            Dim SubStatus As New StatusItem
            With SubStatus
                ' The description is used as both ID and text, so a status is identified by its
                ' name, the same column the join matches on.
                .StatusID = Row.Item("StatusDescription")
                .StatusText = Row.Item("StatusDescription")
                ' ISNULL in the query means this value is never DBNull.
                .SequenceNumber = Row.Item("SequenceNumber")
            End With
            Statuses.Add(SubStatus)
        Next
        Return Statuses
    End Function

    ''' <summary>
    ''' Saves the work order's workflow sequence as an upsert keyed on RepairOrderID. Existing
    ''' BOT_Report_Workflow rows for the order are updated; if there are none, one row is inserted.
    ''' </summary>
    Public Overrides Sub UpdateWorkOrderWorkflow(ByVal WorkOrder As WorkOrderItem)

        Const SQL As String = "

                  DECLARE @RepairOrderID int = ?
                  DECLARE @SequenceNumber int = ?
                  IF EXISTS (SELECT TOP 1 WorkflowID FROM SM.BOT_Report_Workflow WHERE RepairOrderID = @RepairOrderID)
                  	BEGIN
                  		UPDATE SM.BOT_Report_Workflow 
                            SET SequenceNumber = @SequenceNumber 
                        WHERE RepairOrderID = @RepairOrderID
                  	END
                  ELSE
                  	BEGIN
                  		INSERT INTO SM.BOT_Report_Workflow (RepairOrderID, SequenceNumber)
                  		VALUES (@RepairOrderID, @SequenceNumber)
                  	END
   


            "
        ' Bound by position: RepairOrderID first, then the sequence, matching the two DECLARE
        ' markers.
        Dim Cmd As New Odbc.OdbcCommand(SQL)
        Cmd.Parameters.AddWithValue("@RepairOrderID", WorkOrder.WorkOrderID)
        Cmd.Parameters.AddWithValue("@SequenceNumber", WorkOrder.WorkflowSequence)
        _DatabaseConnection.Execute(Cmd)


    End Sub

    ''' <summary>
    ''' Feature flags for this class: every property returns True, so each IFeatureSet feature is
    ''' reported as on.
    ''' </summary>
    Private Class FeatureSetMitchellSE
        Implements IFeatureSet

        Public ReadOnly Property CloudClient As Boolean Implements IFeatureSet.CloudClient
            Get
                Return True
            End Get
        End Property

        Public ReadOnly Property CoreSaveSettingsAsync As Boolean Implements IFeatureSet.CoreSaveSettingsAsync
            Get
                Return True
            End Get
        End Property

        Public ReadOnly Property LubeStickerAdvancedScheduling As Boolean Implements IFeatureSet.LubeStickerAdvancedScheduling
            Get
                Return True
            End Get
        End Property


        Public ReadOnly Property LubeStickerRecommendations As Boolean Implements IFeatureSet.LubeStickerRecommendations
            Get
                Return True
            End Get
        End Property


        Public ReadOnly Property MessageManagerDisplayPhoneLabels As Boolean Implements IFeatureSet.MessageManagerDisplayPhoneLabels
            Get
                Return True
            End Get
        End Property

        Public ReadOnly Property MessageManagerIndividualChat As Boolean Implements IFeatureSet.MessageManagerIndividualChat
            Get
                Return True
            End Get
        End Property

        Public ReadOnly Property MessageManagerQuickMessage As Boolean Implements IFeatureSet.MessageManagerQuickMessage
            Get
                Return True
            End Get
        End Property

        Public ReadOnly Property MessageManagerStatusTracker As Boolean Implements IFeatureSet.MessageManagerStatusTracker
            Get
                Return True
            End Get
        End Property

        Public ReadOnly Property MessageManagerSwitchPhoneNumber As Boolean Implements IFeatureSet.MessageManagerSwitchPhoneNumber
            Get
                Return True
            End Get
        End Property

        Public ReadOnly Property MessageManagerTeamChat As Boolean Implements IFeatureSet.MessageManagerTeamChat
            Get
                Return True
            End Get
        End Property

        Public ReadOnly Property ReportProCategoryTools As Boolean Implements IFeatureSet.ReportProCategoryTools
            Get
                Return True
            End Get
        End Property

        Public ReadOnly Property ReportProCustomCommisionReport As Boolean Implements IFeatureSet.ReportProCustomCommisionReport
            Get
                Return True
            End Get
        End Property

        Public ReadOnly Property ReportProGoodyearTools As Boolean Implements IFeatureSet.ReportProGoodyearTools
            Get
                Return True
            End Get
        End Property

        Public ReadOnly Property ReportProInspectionPublish As Boolean Implements IFeatureSet.ReportProInspectionPublish
            Get
                Return True
            End Get
        End Property

        Public ReadOnly Property ReportProInspectionReportCard As Boolean Implements IFeatureSet.ReportProInspectionReportCard
            Get
                Return True
            End Get
        End Property

        Public ReadOnly Property ReportProInspectionScoreCard As Boolean Implements IFeatureSet.ReportProInspectionScoreCard
            Get
                Return True
            End Get
        End Property

        Public ReadOnly Property ReportProPriceListImport As Boolean Implements IFeatureSet.ReportProPriceListImport
            Get
                Return True
            End Get
        End Property

        Public ReadOnly Property ReportProQueryBuilder As Boolean Implements IFeatureSet.ReportProQueryBuilder
            Get
                Return True
            End Get
        End Property

        Public ReadOnly Property ReportProRevisions As Boolean Implements IFeatureSet.ReportProRevisions
            Get
                Return True
            End Get
        End Property

        Public ReadOnly Property ReportProVehicleHistoryMove As Boolean Implements IFeatureSet.ReportProVehicleHistoryMove
            Get
                Return True
            End Get
        End Property

        Public ReadOnly Property ReportProWorkFlowManager As Boolean Implements IFeatureSet.ReportProWorkFlowManager
            Get
                Return True
            End Get
        End Property

        Public ReadOnly Property WelcomeStation As Boolean Implements IFeatureSet.WelcomeStation
            Get
                Return True
            End Get
        End Property
    End Class

End Class
