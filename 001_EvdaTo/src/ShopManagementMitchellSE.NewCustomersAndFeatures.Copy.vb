' Provides a feature set with every flag turned on, and overrides that write new customers and
' their vehicles into the shop database through parameterized ODBC batches. InsertCustomer sends
' one batch that creates the customer, its primary address and its default tax links and returns
' the new CustId. It then sends one batch per phone, each of which picks a phone description the
' customer does not use yet. InsertVehicle needs a customer that already has an ID, and copies
' that customer's levels, tax-exempt flag and taxes onto the new vehicle. Both methods write the
' new ID back onto the object they were given and return that object.
Imports System.Data.Common
Imports System.Data.Odbc
Imports System.Drawing.Printing
Imports System.Linq.Expressions
Imports System.Security.Cryptography
Imports System.Xml.Serialization

Partial Public Class ShopManagementMitchellSE
    Inherits ShopManagement

    ''' <summary>
    ''' Every IFeatureSet flag is answered with a constant True, so any code that consults this
    ''' feature set sees all of these features enabled, and no settings are read.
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


    ''' <summary>
    ''' Inserts a customer row, its primary address and its default taxes, then its phone numbers,
    ''' and stores the new CustId on the argument; a Nothing argument is returned as is, with no
    ''' database call.
    ''' </summary>
    Public Overrides Function InsertCustomer(Customer As CustomerItem) As CustomerItem
        If Customer IsNot Nothing Then
            ' The batch reads the default labor-rate and part-discount rows and uses them as the
            ' customer's levels, and sets the current time as both first and last visit. It
            ' captures the new CustId through OUTPUT into a table variable, inserts the primary
            ' address, links it with SCOPE_IDENTITY, which must stay directly after the address
            ' insert so it returns that AddressId, and copies every tax marked DefaultApplied.
            Dim Command As String = "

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

                INSERT INTO SM.CustomerAddresses (CustId, AddressId)
                VALUES (@CustID, SCOPE_IDENTITY())

                INSERT INTO SM.CustomerTaxes (CustId, TaxId)
                SELECT @CustID, TaxId
                FROM SM.Tax
                WHERE DefaultApplied  = 1

                SELECT @CustID AS CustID


                "
            ' https://learn.microsoft.com/en-us/sql/t-sql/statements/insert-transact-sql?view=sql-server-ver16
            ' https://stackoverflow.com/a/47225390
            Dim myCommand As New OdbcCommand(Command)
            ' ODBC binds the ? markers by position, not by these names, so these nine calls must
            ' keep the markers' order: first name, last name, remarks (from Note), email, then
            ' company, address, city, state and zip. Adding or moving a ? means moving its call
            ' too.
            myCommand.Parameters.AddWithValue("@FirstName", Utilities.Truncate(Customer.FirstName.Trim(), 20))
            myCommand.Parameters.AddWithValue("@LastName", Utilities.Truncate(Customer.LastName.Trim(), 20))
            myCommand.Parameters.AddWithValue("@Note", Customer.Note.Trim())
            myCommand.Parameters.AddWithValue("@EmailAddress", Customer.Email.Trim())
            myCommand.Parameters.AddWithValue("@Company", Utilities.Truncate(Customer.Company.Trim(), 32))
            myCommand.Parameters.AddWithValue("@Address", Utilities.Truncate(Customer.Address.Trim(), 40))
            myCommand.Parameters.AddWithValue("@City", Utilities.Truncate(Customer.City.Trim(), 25))
            myCommand.Parameters.AddWithValue("@State", Utilities.Truncate(Customer.State.Trim(), 20))
            myCommand.Parameters.AddWithValue("@ZipCode", Utilities.Truncate(Customer.Zip.Trim(), 10))

            ' Scalar yields the batch's final SELECT, the new CustId, which InsertVehicle later
            ' requires to be non-empty before it will add a vehicle.
            Customer.CustomerID = _DatabaseConnection.Scalar(myCommand)

            ' Phones are optional: a null or empty list skips the second query and leaves the
            ' customer with no phone rows.
            If Customer.Phones IsNot Nothing Then
                If Customer.Phones.Count > 0 Then
                    ' The RIGHT OUTER JOIN keeps every PhoneDesc, and PhoneId IS NULL drops those
                    ' already used by this customer's numbers. The batch tries the description
                    ' equal to the label (only for a non-blank label), then any containing CELL or
                    ' MOBILE, then the blank one. If none is free, nothing is stored and it
                    ' selects 0. Otherwise it inserts the number with Display 0, links it via
                    ' SCOPE_IDENTITY and selects 1.
                    Command = "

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

                    ' Each pass inserts before the next runs, so later numbers see earlier ones as
                    ' used: two numbers both labeled Home get the Home description and then a free
                    ' cell or mobile one, or else the blank one, and a further number is not
                    ' stored once no candidate is free.
                    For Each Phone As PhoneNumberItem In Customer.Phones
                        ' A new command is built for each phone because AddWithValue appends, and
                        ' reused parameters would stay ahead of the new ones and be bound instead.
                        myCommand = New OdbcCommand(Command)
                        myCommand.Parameters.AddWithValue("@CustID", Customer.CustomerID)
                        myCommand.Parameters.AddWithValue("@PhoneLabel", Phone.PhoneType.Trim())
                        ' The 15 and 5 passed to Truncate match the nvarchar(15) and nvarchar(5)
                        ' variables these values are bound to in the batch.
                        myCommand.Parameters.AddWithValue("@PhoneNum", Utilities.Truncate(Phone.ToStringWithHyphens(), 15))
                        myCommand.Parameters.AddWithValue("@Ext", Utilities.Truncate(Phone.Extension.Trim(), 5))
                        ' The 1 or 0 the batch selects is not read here, so the caller gets no
                        ' result for each phone.
                        _DatabaseConnection.Execute(myCommand)
                    Next

                End If
            End If

        End If
        Return Customer
    End Function

    ''' <summary>
    ''' Adds a vehicle for a customer that already has an ID, such as one set by InsertCustomer, and
    ''' stores the new VehicleID on the argument.
    ''' </summary>
    Public Overrides Function InsertVehicle(Vehicle As VehicleItem) As VehicleItem
        If Vehicle IsNot Nothing Then
            If Vehicle.Customer IsNot Nothing Then
                ' All three checks must pass for the insert to run: the vehicle, its customer, and
                ' a non-empty CustomerID; otherwise the vehicle is returned with no database call.
                If Vehicle.Customer.CustomerID <> String.Empty Then
                    ' This changes the caller's object before the insert, putting the vehicle's
                    ' ToString text and a space in front of the note. Calling twice with the same
                    ' object adds the prefix twice, and a blank note leaves a trailing space that
                    ' is trimmed only from the value sent.
                    Vehicle.Note = Vehicle.ToString() & " " & Vehicle.Note
                    ' Levels and the tax-exempt flag are copied from the customer row. MfgDate
                    ' becomes today as yyyy/mm/dd, made by cutting style-126 text to ten
                    ' characters and replacing hyphens with slashes. Make and SubModel ids come
                    ' from the first config row matching the year and names; a NULL year or an
                    ' unknown name leaves that id NULL in the new vehicle row.
                    Dim Command As String = "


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
                    ' In the batch, a blank license state takes the state of the customer's
                    ' address with AddressTypeId 1, or stays blank. The new VehicleID is captured
                    ' through OUTPUT, and every tax linked to the customer is then linked to the
                    ' vehicle.
                    Dim myCommand As New OdbcCommand(Command)
                    ' Values are again bound by position and must follow the DECLARE order CustID,
                    ' Vin, Note, UnitNo, License, LicenseState, Year, Make, Model; each length
                    ' passed to Truncate matches its variable's nvarchar size.
                    myCommand.Parameters.AddWithValue("@CustID", Vehicle.Customer.CustomerID)
                    myCommand.Parameters.AddWithValue("@Vin", Utilities.Truncate(Vehicle.VIN.Trim(), 30))
                    myCommand.Parameters.AddWithValue("@Note", Vehicle.Note.Trim())
                    myCommand.Parameters.AddWithValue("@UnitNo", Utilities.Truncate(Vehicle.UnitNumber.Trim(), 16))
                    myCommand.Parameters.AddWithValue("@License", Utilities.Truncate(Vehicle.License.Trim(), 10))
                    ' The license state comes from the customer's State, so the SQL fallback
                    ' applies only when that is blank after trimming.
                    myCommand.Parameters.AddWithValue("@LicenseState", Utilities.Truncate(Vehicle.Customer.State.Trim(), 20))

                    ' For text such as "" or "n/a" TryParse leaves VinYear at 0, which is sent as
                    ' DBNull, so the Year is NULL and both id lookups find nothing; "2015" is sent
                    ' as 2015.
                    Dim VinYear As Integer = 0
                    Integer.TryParse(Vehicle.Year, VinYear)
                    myCommand.Parameters.AddWithValue("@Year", If(VinYear = 0, DBNull.Value, VinYear))
                    myCommand.Parameters.AddWithValue("@Make", Utilities.Truncate(Vehicle.Make.Trim(), 50))
                    myCommand.Parameters.AddWithValue("@Model", Utilities.Truncate(Vehicle.Model.Trim(), 50))

                    Vehicle.VehicleID = _DatabaseConnection.Scalar(myCommand)

                End If
            End If
        End If
        ' When a check failed, VehicleID is left unchanged.
        Return Vehicle
    End Function

End Class
