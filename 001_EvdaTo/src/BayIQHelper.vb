' Exchanges customer, vehicle, transaction, gift card and work-order data with a remote rewards
' web API using JSON. Nested payload classes are filled from shop data. MakeRequest wraps each
' payload with the stored credentials and an action name, Base64-encodes the JSON and posts it as
' a form field. ProcessResponse turns the reply into a Response holding a success flag, a message
' and the raw results text. Credentials and store ID come either from ShopManagement settings or
' from the constructor, and every call on the instance reuses them.
Imports System.Text
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Web.Script.Serialization
Imports DevComponents.DotNetBar

Public Class BayIQHelper

    ''' <summary>
    ''' MakeRequest uses this endpoint instead of production when a debugger is attached or the
    ''' sandbox account is configured.
    ''' </summary>
    Private Const URL_SANDBOX As String = "http://www.mccrdev.com/api/v2"

    Private Const URL_PRODUCTION As String = "https://www.mycarcarerewards.com/api/v2"

    ''' <summary>
    ''' Sent in every request envelope; an empty username or password makes IsValidCredentials
    ''' return False without a network call.
    ''' </summary>
    Private _Username As String = String.Empty

    Private _Password As String = String.Empty

    ''' <summary>
    ''' Only ExportHistory reads this, and it replaces an empty value with "1" on first use.
    ''' </summary>
    Private _StoreID As String = String.Empty


    ''' <summary>
    ''' Reads the settings once at construction, so later settings changes do not reach an existing
    ''' instance.
    ''' </summary>
    Sub New()

        _Username = ShopManagement.Instance.Settings(SettingKey.BayIQUsername)
        _Password = ShopManagement.Instance.Settings(SettingKey.BayIQPassword)
        _StoreID = ShopManagement.Instance.Settings(SettingKey.BayIQStoreID)

    End Sub

    Sub New(Username As String, Password As String, StoreID As String)

        _Username = Username
        _Password = Password
        _StoreID = StoreID

    End Sub

    ''' <summary>
    ''' Runs a throwaway search for "test" and treats the credentials as invalid only when the
    ''' server's error message is exactly "Invalid username/password". Any other failure, such as no
    ''' reply or a different error text, still returns True.
    ''' </summary>
    Public Function IsValidCredentials() As Boolean

        Dim IsValid As Boolean = True

        If _Username = String.Empty OrElse _Password = String.Empty Then
            IsValid = False
        Else

            Dim Response = ProcessResponse(MakeRequest("test", Actions.search))

            If Not Response.IsSuccess Then
                If Response.Message = "Invalid username/password" Then
                    IsValid = False
                End If
            End If

        End If

        Return IsValid

    End Function

    ''' <summary>
    ''' Envelope for every request: MakeRequest fills action and data, and the serializer writes the
    ''' property names as they are spelled, so they must keep their lowercase API names.
    ''' </summary>
    Public Class RootObject

        Sub New(UserName As String, Password As String)

            Me.username = UserName
            Me.password = Password

        End Sub

        Public Property username As String
        Public Property password As String
        Public Property action As String
        Public Property data As Object

    End Class

    ''' <summary>
    ''' Payload for the register action; card starts as Nothing, so it is serialized as null unless
    ''' a card number is set.
    ''' </summary>
    Public Class CustomerData
        Public Property customer As Customer
        Public Property card As String

        Sub New()

            card = Nothing

        End Sub

    End Class

    Public Class Customer
        Public Property first_name As String
        Public Property last_name As String
        Public Property email As String
        Public Property phone As String
        Public Property birth_month As String
        Public Property birth_day As String
        Public Property address As String
        Public Property unit_number As String
        Public Property city As String
        Public Property state As String
        Public Property virtual_card As Integer
        Public Property sms As Integer
        Public Property type As String
        Public Property zip As String
        Public Property mailer_id As String
        Public Property store_number As String
        Public Property employee_id As String

        ''' <summary>
        ''' Defaults sent unless the caller overrides them: no virtual card (0), SMS enabled (1) and
        ''' a "retail" customer type; the optional fields start as Nothing and serialize as null.
        ''' </summary>
        Sub New()

            unit_number = Nothing
            virtual_card = 0
            sms = 1
            type = "retail"
            mailer_id = Nothing
            store_number = Nothing
            employee_id = Nothing

        End Sub

    End Class

    ''' <summary>
    ''' Filled by hand in SearchCustomer rather than by deserialization. The list properties start
    ''' empty, so callers can loop over them even when the reply has no bonuses, promotions or
    ''' vehicles.
    ''' </summary>
    Public Class CustomerResponse
        Inherits Customer

        Public Property id As Integer
        Public Property card As String
        Public Property points As String
        Public Property point_dollar As String
        Public Property bonuses As List(Of KeyValuePair(Of String, String))
        Public Property promotions As List(Of KeyValuePair(Of String, String))
        Public Property vehicles As List(Of VehicleResponse)

        Public Sub New()

            MyBase.New()

            card = ""
            bonuses = New List(Of KeyValuePair(Of String, String))
            promotions = New List(Of KeyValuePair(Of String, String))
            vehicles = New List(Of VehicleResponse)

        End Sub

    End Class

    ''' <summary>
    ''' Payload for addVehicle; vehicle is pre-created so callers can set its fields directly.
    ''' </summary>
    Public Class VehicleData
        Public Property vehicle As New Vehicle
        Public Property user_id As Integer
    End Class

    Public Class Vehicle
        Public Property name As String
        Public Property year As Integer
        Public Property make As String
        Public Property model As String
        Public Property mileage As Integer
        Public Property plate_number As String
        Public Property vin As String

    End Class

    Public Class VehicleResponse
        Inherits Vehicle

        Public Property id As Integer

    End Class

    Public Class Search
        Public Property search As String = String.Empty
    End Class

    ''' <summary>
    ''' The two-argument constructor converts the rewards user id with CInt, so a non-numeric id
    ''' throws before any request is made.
    ''' </summary>
    Public Class GiftCard
        Public Property card As String
        Public Property user_id As Integer

        Sub New()

        End Sub

        Sub New(CardNumber As String, RewardsUserID As String)

            card = CardNumber
            user_id = CInt(RewardsUserID)

        End Sub

    End Class

    ''' <summary>
    ''' Results holds the "results" value as JSON text, and stays Nothing when the reply has no such
    ''' key. Message is Nothing when the reply could not be parsed.
    ''' </summary>
    Public Class Response
        Public IsSuccess As Boolean
        Public Message As String
        Public Results As String
    End Class

    ''' <summary>
    ''' Payload for processTransaction; the header, and its vehicle and rewards members, are created
    ''' up front so callers only assign values.
    ''' </summary>
    Public Class TransactionData
        Public Property transaction As New TransactionHeader
        Public Property user_id As Integer


        Public Class Vehicle
            Public Property vehicle_id As Integer
        End Class

        Public Class Rewards
            Public Property bonuses As Integer()
            Public Property promotions As Integer()
            Public Property point_dollar As Double
        End Class

        Public Class LineItem

            'line_type is required per the API, but the example given ommits it
            'type is allowed, but no guidance on what is actually allowed

            Public Sub New()
            End Sub

            Public Sub New(ShopManagementLineItem As LineItemItem)

                type = ShopManagementLineItem.TypeName
                code = ShopManagementLineItem.PartNumber
                ' Labor lines report hours as the quantity and all other lines report the item
                ' count, e.g. a 2.0-hour labor line sends "2.0" rather than 1.
                quantity = If(ShopManagementLineItem.LineType = LineItemItem.LineItemType.Labor, ShopManagementLineItem.Hours, ShopManagementLineItem.Quantity)
                description = ShopManagementLineItem.Description
                cost = ShopManagementLineItem.Cost
                price = ShopManagementLineItem.UnitSale
                total = ShopManagementLineItem.TotalSale

            End Sub

            Public Property technician As String
            Public Property type As String
            Public Property code As String
            Public Property vendor As String
            Public Property manufacturer As String
            Public Property quantity As String

            'Code	Type	Part Number	Vendor	Manufacturer	Description	Quantity	Price	Cost
            'XTPS 	Parts	XTPS	Sales Vendor	C2	Express Lube Synthetic Blend Oil 5W-30	0.2	13.95	11.85

            '{"code": "21", "type": "Labor", "quantity": "2.0", "description": "AC Labor 2.0", "price": 150.00, "total": 300.00}

            Public Property description As String
            Public Property cost As Double
            Public Property price As Double
            Public Property total As Double
            'true if customer declined service, given this was on a previous work order and customer decided not to proceed with repair 
            'at current visit
            Public Property declined_service As Boolean
            'true if work is recommended by the technician
            Public Property recommended_service As Boolean

            'line_type is "labor" for labor line items and "parts" for parts/misc. line items in the History flow
            'type is also "labor" for labor line items and "parts" for parts/misc. line items in the Transactions flow

        End Class

        ''' <summary>
        ''' line_items is not pre-created, so it serializes as null unless the caller assigns an
        ''' array.
        ''' </summary>
        Public Class TransactionHeader
            Public Property invoice_number As Integer
            Public Property amount As Double
            Public Property department As String
            'Pick us up 
            'Shuttle 
            'Customer waiting 
            Public Property payment_type As String
            'Cash
            'Check
            'Credit
            'Debit
            'Barter
            'Charge
            'Wright Express
            'Voyager 
            Public Property employee_id As String
            Public Property notes As String

            Public Property vehicle As New Vehicle
            Public Property rewards As New Rewards

            Public Property line_items As LineItem()

        End Class

    End Class

    ''' <summary>
    ''' Payload shapes for the import action used by ExportHistory, one Data object per work order;
    ''' these nested classes shadow the outer Customer, Vehicle and LineItem names inside History.
    ''' </summary>
    Public Class History

        Sub New()

        End Sub

        Public Class Data

            Sub New()

            End Sub

            Public Property Customer As New Customer
            Public Property LineItems As New List(Of LineItem)

            Public Property Vehicle As New Vehicle
            Public Property WorkOrder As New WorkOrder

        End Class

        Public Class Customer

            Sub New()

            End Sub

            ''' <summary>
            ''' Maps a shop customer into the import shape. The type is "Retail" when the company is
            ''' empty and "Commercial" otherwise. CInt on the customer id throws if that id is not
            ''' numeric.
            ''' </summary>
            Sub New(CoreCustomer As CustomerItem, StoreID As String)

                customer_id = CInt(CoreCustomer.CustomerID)
                name_first = CoreCustomer.FirstName
                name_last = CoreCustomer.LastName
                type = If(CoreCustomer.Company = String.Empty, "Retail", "Commercial")
                company = CoreCustomer.Company
                address = CoreCustomer.Address
                city = CoreCustomer.City
                state = CoreCustomer.State
                ' A non-numeric ZIP leaves zip at 0. A numeric one becomes an integer, so "02134"
                ' is sent as 2134.
                If IsNumeric(CoreCustomer.Zip) Then
                    zip = CInt(CoreCustomer.Zip)
                End If
                email = CoreCustomer.Email
                store_id = StoreID

            End Sub

            Public Property customer_id As Integer
            Public Property name_first As String
            Public Property name_last As String


            Public Property store_id As String

            Public Property type As String

            Public Property company As Object

            Public Property address As String
            Public Property address2 As String
            Public Property city As String
            Public Property state As String
            Public Property zip As Integer
            Public Property email As String

            Public Property phone_mobile As String
            Public Property phone_home As String
            Public Property phone_work As String


            ''' <summary>
            ''' Matches phone types without regard to case; when several entries share a type, the
            ''' last one wins. With Nothing or an empty list, all three phone fields stay unset.
            ''' </summary>
            Public Sub SetPhones(PhoneList As List(Of PhoneNumberItem))
                If PhoneList IsNot Nothing Then
                    If PhoneList.Count > 0 Then
                        For Each PhoneItem As PhoneNumberItem In PhoneList
                            Select Case PhoneItem.PhoneType.ToUpper
                                Case "HOME"
                                    phone_home = PhoneItem.PhoneNumber
                                Case "MOBILE", "CELL", "CELL PHONE", "CELLULAR"
                                    phone_mobile = PhoneItem.PhoneNumber
                            End Select
                        Next

                        'send at least one number, fall back to any provided number if home/mobile not provided
                        If phone_home = String.Empty AndAlso phone_mobile = String.Empty Then
                            phone_mobile = PhoneList(0).PhoneNumber
                        End If

                    End If
                End If

            End Sub

        End Class

        Public Class LineItem

            Sub New()

            End Sub

            ''' <summary>
            ''' Unlike the transaction line item, quantity here is always the item quantity, even
            ''' for labor lines.
            ''' </summary>
            Sub New(CoreLineItem As LineItemItem)

                line_type = CoreLineItem.TypeName
                quantity = CoreLineItem.Quantity
                ' CRLF is replaced before the lone CR and LF, so "A" CRLF "B" becomes "A B" with
                ' one space rather than two.
                description = CoreLineItem.Description.Replace(vbCrLf, " ").Replace(vbCr, " ").Replace(vbLf, " ")
                cost = CoreLineItem.Cost
                price = CoreLineItem.UnitSale
                total = CoreLineItem.TotalSale
                part_number = CoreLineItem.PartNumber

            End Sub

            Public Property technician As String
            Public Property line_type As String
            Public Property code As String
            Public Property vendor As String
            Public Property manufacturer As String
            Public Property quantity As String
            Public Property description As String
            Public Property cost As Double
            Public Property price As Double
            Public Property total As Double
            Public Property declined_service As Integer?
            Public Property recommended_service As Integer?
            Public Property part_number As String

        End Class

        Public Class Vehicle

            Sub New()

            End Sub

            ''' <summary>
            ''' CInt on the id and year throws if the shop vehicle holds non-numeric text in either
            ''' field.
            ''' </summary>
            Sub New(CoreVehicle As VehicleItem)

                vehicle_id = CInt(CoreVehicle.VehicleID)
                year = CInt(CoreVehicle.Year)
                make = CoreVehicle.Make
                model = CoreVehicle.Model
                vin = CoreVehicle.VIN
                plate = CoreVehicle.License

            End Sub

            Public Property vehicle_id As Integer
            Public Property year As Integer
            Public Property make As String
            Public Property model As String
            Public Property engine As String
            Public Property vin As String
            Public Property plate As String
            Public Property color As String
            Public Property mileage As Integer
            Public Property lastin_date As String

        End Class

        Public Class WorkOrder

            Sub New()

            End Sub

            ''' <summary>
            ''' The date is sent as zero-padded year-month-day text; the other totals keep their
            ''' defaults unless set elsewhere.
            ''' </summary>
            Sub New(CoreWorkOrder As WorkOrderItem)

                mileage_in = CoreWorkOrder.OdometerIn
                total = CoreWorkOrder.OrderTotal
                invoice_date = CoreWorkOrder.OrderDate.ToString("yyyy-MM-dd")

            End Sub

            Public Property tech_writer As String = String.Empty
            Public Property mileage_in As Integer
            Public Property labor_total As Double
            Public Property parts_total As Integer
            Public Property estimate As String
            Public Property tax1 As Double = 0.0
            Public Property tax2 As Double
            Public Property tax3 As Double
            Public Property total As Double
            Public Property other_charges As Integer
            Public Property discount As Object
            Public Property invoice_date As String
            Public Property description As String

        End Class

        Public HistoryList As New List(Of Data)

    End Class

    ''' <summary>
    ''' Parses the reply as a JSON object. A "status" of "success" copies "message" and, if present,
    ''' "results" as text. Any other status copies "error". For example, a reply with status "error"
    ''' and error "Invalid username/password" gives IsSuccess False with that message. A parse error
    ''' or a missing key lands in the Catch and gives IsSuccess False with Message left Nothing.
    ''' </summary>
    Private Function ProcessResponse(RawResponse As String) As Response

        Dim Response = New Response

        Try

            Dim JObject As JObject = JObject.Parse(RawResponse)

            If CStr(JObject.GetValue("status")) = "success" Then

                Response.Message = JObject.GetValue("message").ToString

                If JObject.GetValue("results") IsNot Nothing Then
                    Response.Results = JObject.GetValue("results").ToString
                End If

                Response.IsSuccess = True

            Else
                Response.IsSuccess = False
                Response.Message = JObject.GetValue("error").ToString
            End If

        Catch ex As Exception
            Response.IsSuccess = False
        End Try

        Return Response

    End Function


    Public Function RegisterCustomer(CustomerData As CustomerData) As Response

        Return ProcessResponse(MakeRequest(CustomerData, Actions.register))

    End Function

    ''' <summary>
    ''' Returns Nothing when the request fails, after showing the server message in a dialog. It
    ''' also returns Nothing when a successful message holds no colon.
    ''' </summary>
    Public Function RegisterVehicle(VehicleData As VehicleData) As VehicleResponse

        Dim VehicleResponse As VehicleResponse = Nothing

        Dim Response = ProcessResponse(MakeRequest(VehicleData, Actions.addVehicle))

        If Response.IsSuccess Then

            If Response.Message.Contains(":") Then

                ' Copies the submitted vehicle's fields into a VehicleResponse by round-tripping
                ' them through JSON, since the reply carries only the new id.
                VehicleResponse = JsonConvert.DeserializeObject(Of VehicleResponse)(JsonConvert.SerializeObject(VehicleData.vehicle))

                ' The id is the text ParseHelper.GetStringFrom returns for the ":" delimiter in
                ' the success message, converted with CInt.
                VehicleResponse.id = CInt(ParseHelper.GetStringFrom(Response.Message, ":"))

            ElseIf Response.Results IsNot Nothing Then

            End If


        Else

            Dialogs.ShowMessageBox(Response.Message, "Report Pro")

        End If


        Return VehicleResponse

    End Function

    Public Function RegisterTransaction(TransactionData As TransactionData) As Response

        Return ProcessResponse(MakeRequest(TransactionData, Actions.processTransaction))

    End Function

    Public Function RegisterGiftCard(GiftCard As GiftCard) As Response

        Return ProcessResponse(MakeRequest(GiftCard, Actions.redeemGiftCard))

    End Function

    'POST /search 

    Public Function SearchCustomer(SearchText As String) As Customer

        ' Returns Nothing when the reply has no results, empty results, results that are not a
        ' JSON object, or an object with no entries. Otherwise only the first matching customer is
        ' returned, typed as Customer, though the object is a CustomerResponse.
        Dim CustomerResponse As CustomerResponse = Nothing

        Dim Search As New Search
        Search.search = SearchText


        Dim Response = MakeRequest(Search, Actions.search)
        Dim Post = ProcessResponse(Response)

        If Post.Results IsNot Nothing Then

            If Post.Results <> String.Empty Then

                Dim JObject As JObject = TryCast(JToken.Parse(Post.Results), JObject)

                If JObject IsNot Nothing Then

                    If JObject.Count > 0 Then


                        ' Results are an object keyed by customer id; for a first entry named
                        ' "123", Path is "123", so id becomes 123. First is then applied again to
                        ' step from the property to its value object.
                        Dim CustomerToken As JToken = JObject.First

                        CustomerResponse = New CustomerResponse
                        CustomerResponse.id = CInt(CustomerToken.Path)
                        CustomerToken = CustomerToken.First

                        CustomerResponse.card = CStr(CustomerToken("card"))

                        ' The rewards object is read without a null check, so a customer entry
                        ' must include it.
                        Dim RewardsToken As JObject = CustomerToken("rewards")

                        CustomerResponse.points = CStr(RewardsToken("points"))
                        CustomerResponse.point_dollar = CStr(RewardsToken("point_dollar"))

                        Dim BonusesToken As JToken = RewardsToken("bonuses")

                        ' Bonuses and promotions are only read when they are JSON objects; each
                        ' name/value pair is stored as text, and any other shape leaves the list
                        ' empty.
                        If TypeOf BonusesToken Is JObject Then

                            For Each obj As KeyValuePair(Of String, JToken) In CType(BonusesToken, JObject)

                                CustomerResponse.bonuses.Add(New KeyValuePair(Of String, String)(obj.Key, obj.Value))


                            Next

                        End If

                        Dim PromotionsToken As JToken = RewardsToken("promotions")

                        If TypeOf PromotionsToken Is JObject Then

                            For Each obj As KeyValuePair(Of String, JToken) In CType(PromotionsToken, JObject)

                                CustomerResponse.promotions.Add(New KeyValuePair(Of String, String)(obj.Key, obj.Value))

                            Next

                        End If

                        Dim VehiclesToken As JToken = CustomerToken("vehicles")

                        ' Vehicles come as an object of vehicle entries keyed by name; each
                        ' entry's own "id" field supplies the vehicle id, and mileage is not read.
                        If TypeOf VehiclesToken Is JObject Then

                            For Each obj As KeyValuePair(Of String, JToken) In CType(VehiclesToken, JObject)

                                Dim VehicleObject As JObject = CType(obj.Value, JObject)

                                Dim NewVehicle As New VehicleResponse
                                NewVehicle.id = CInt(VehicleObject("id"))
                                NewVehicle.name = CStr(VehicleObject("name"))
                                NewVehicle.year = CInt(VehicleObject("year"))
                                NewVehicle.make = VehicleObject("make")
                                NewVehicle.model = VehicleObject("model")
                                NewVehicle.vin = VehicleObject("vin")
                                NewVehicle.plate_number = VehicleObject("plate_number")

                                CustomerResponse.vehicles.Add(NewVehicle)

                            Next

                        End If


                    End If
                End If

            End If
        End If

        Return CustomerResponse

    End Function

    ''' <summary>
    ''' Action.ToString sends these member names as the API action, so renaming a member changes the
    ''' request.
    ''' </summary>
    Public Enum Actions
        search
        register
        processTransaction
        addVehicle
        redeemGiftCard
        import

    End Enum


    ''' <summary>
    ''' Builds the envelope, serializes it with JavaScriptSerializer, then UTF-8 encodes and
    ''' Base64-encodes it into a single "input" form field. It returns whatever text
    ''' HttpHelper.HttpPost gives back, which callers hand to ProcessResponse.
    ''' </summary>
    Private Function MakeRequest(Data As Object, Action As Actions) As String

        Dim Root As RootObject = New RootObject(_Username, _Password)
        Root.action = Action.ToString
        Root.data = Data

        Dim Json As String = New JavaScriptSerializer().Serialize(Root)
        Dim JsonBytes = Encoding.UTF8.GetBytes(Json)

        Dim EncodedJson As String = Convert.ToBase64String(JsonBytes)

        Dim PostData = "input=" & EncodedJson

        Dim ServerURL As String = URL_PRODUCTION

        ' The sandbox is chosen whenever a debugger is attached, so debugging sessions never post
        ' to production.
        If Debugger.IsAttached OrElse _Username = "sandbox.user@service.example" Then
            ServerURL = URL_SANDBOX
        End If

        Return HttpHelper.HttpPost(ServerURL, PostData, "application/x-www-form-urlencoded", Nothing)

    End Function

    '/import 

    Public Sub ExportHistory(StartDate As Date, EndDate As Date)

        ' The default is written back to the field, so later calls on the same instance also send
        ' "1".
        If _StoreID = String.Empty Then
            _StoreID = "1"
        End If

        Dim ExportCount As Integer = 0
        Dim FailedCount As Integer = 0

        Dim WorkOrderItemList = ShopManagement.Instance.GetWorkOrders(StartDate, EndDate)

        If WorkOrderItemList.Count > 0 Then

            For Each WorkOrderItem As WorkOrderItem In WorkOrderItemList

                ' Work orders missing a customer or vehicle are skipped without being counted as
                ' failures.
                If WorkOrderItem.Customer IsNot Nothing AndAlso WorkOrderItem.Vehicle IsNot Nothing Then


                    Dim ImportData = New History.Data

                    ' Each order's customer, phones, vehicle and line items are fetched separately
                    ' through ShopManagement. The vehicle mileage comes from the work order's
                    ' odometer.
                    ImportData.WorkOrder = New History.WorkOrder(WorkOrderItem)

                    ImportData.Customer = New History.Customer(ShopManagement.Instance.GetCustomer(WorkOrderItem.Customer), _StoreID)
                    ImportData.Customer.SetPhones(ShopManagement.Instance.GetCustomerPhones(WorkOrderItem.Customer))

                    ImportData.Vehicle = New History.Vehicle(ShopManagement.Instance.GetVehicle(WorkOrderItem.Vehicle))

                    ImportData.Vehicle.mileage = WorkOrderItem.GetOdometer

                    Dim LineItemList = ShopManagement.Instance.GetLineItems(WorkOrderItem)

                    For Each LineItemItem In LineItemList

                        ImportData.LineItems.Add(New History.LineItem(LineItemItem))

                    Next

                    ' One import request is sent per work order, so a failure affects only that
                    ' order and the loop goes on with the next.
                    Dim Response = ProcessResponse(MakeRequest(ImportData, Actions.import))

                    If Response IsNot Nothing AndAlso Not Response.IsSuccess Then
                        FailedCount += 1
                    End If

                    ExportCount += 1

                End If

            Next

        End If

        ' Only a failure count is reported, once, after every order has been tried; successful
        ' exports produce no message.
        If FailedCount > 0 Then
            Dialogs.ShowMessageBox(FailedCount & " work order(s) could not be exported.", "Report Pro")
        End If

    End Sub
End Class
