' Reads a vehicle's odometer from another program's window and does the database work for lube
' stickers, advanced schedules, canned jobs, appointments, signatures, coupons and repair-order
' odometers. Every database call goes through the inherited _DatabaseConnection, using
' FillDataTable or FillDataRow for reads and Execute with an OdbcCommand for writes. The two
' GetCannedJobs overloads share ParseCannedJobsDataTable for row mapping.
' InsertLubeStickerSelection writes the rows that GetLubeStickerSelection reads back, newest
' first. The screen reader uses only Win32 window lookups and no database access.
Imports System.Data.Odbc

Partial Public Class ShopManagementMitchellSE
    Inherits ShopManagement
#Region "Declarations"

    ''' <summary>
    ''' When True, GetWorkOrderSignature also checks payment verification data and may return that
    ''' signature in place of the mobile one.
    ''' </summary>
    Private _IsNativeSignatureCapture As Boolean
#End Region

#Region "Public Methods - Function"

    ''' <summary>
    ''' Walks a fixed chain of child windows down to a dialog holding two Edit boxes and returns the
    ''' larger numeric value of the two. Any window it cannot reach, or text it cannot convert,
    ''' gives 0.
    ''' </summary>
    Public Overrides Function GetVehicleOdometerFromScreen() As Integer

        Dim hWnd As IntPtr = Win32Helper.FindWindow(Nothing, "DemoForm")

        If hWnd <> 0 Then

            ' Uses the DemoForm window as the start point and searches the windows after it for
            ' the first window of this class.
            hWnd = Win32Helper.FindWindowEx(vbNullString, hWnd, "WindowsForms10.Window.8.app.0.34f5582", Nothing)

        Else

            hWnd = Win32Helper.FindWindow("WindowsForms10.Window.8.app.0.34f5582", Nothing)

        End If

        ' Descends four levels, each time taking the first child of the same class.
        hWnd = Win32Helper.FindWindowEx(hWnd, IntPtr.Zero, "WindowsForms10.Window.8.app.0.34f5582", Nothing)
        hWnd = Win32Helper.FindWindowEx(hWnd, IntPtr.Zero, "WindowsForms10.Window.8.app.0.34f5582", Nothing)
        hWnd = Win32Helper.FindWindowEx(hWnd, IntPtr.Zero, "WindowsForms10.Window.8.app.0.34f5582", Nothing)
        hWnd = Win32Helper.FindWindowEx(hWnd, IntPtr.Zero, "WindowsForms10.Window.8.app.0.34f5582", Nothing)

        If hWnd = 0 Then

            ' Second attempt when the first chain ended at 0: the same four-level descent, using
            ' the other window class.
            hWnd = Win32Helper.FindWindow("WindowsForms10.Window.8.app.0.1ca0192", Nothing)
            hWnd = Win32Helper.FindWindowEx(hWnd, IntPtr.Zero, "WindowsForms10.Window.8.app.0.1ca0192", Nothing)
            hWnd = Win32Helper.FindWindowEx(hWnd, IntPtr.Zero, "WindowsForms10.Window.8.app.0.1ca0192", Nothing)
            hWnd = Win32Helper.FindWindowEx(hWnd, IntPtr.Zero, "WindowsForms10.Window.8.app.0.1ca0192", Nothing)
            hWnd = Win32Helper.FindWindowEx(hWnd, IntPtr.Zero, "WindowsForms10.Window.8.app.0.1ca0192", Nothing)

        End If

        If hWnd = 0 Then

            ' Last attempt: find the top window by either of two titles, then descend four levels
            ' using that window's own class name.
            hWnd = Win32Helper.FindWindow(Nothing, "Mitchell 1 TeamWorks SE")
            If hWnd = 0 Then hWnd = Win32Helper.FindWindow(Nothing, "ShopKey Professional SE")
            Dim sb As New System.Text.StringBuilder("", 256)
            ' GetClassName fills the StringBuilder, whose 256-character capacity matches the
            ' length passed.
            Win32Helper.GetClassName(hWnd, sb, 256)
            Dim sClass As String = sb.ToString
            hWnd = Win32Helper.FindWindowEx(hWnd, IntPtr.Zero, sClass, Nothing)
            hWnd = Win32Helper.FindWindowEx(hWnd, IntPtr.Zero, sClass, Nothing)
            hWnd = Win32Helper.FindWindowEx(hWnd, IntPtr.Zero, sClass, Nothing)
            hWnd = Win32Helper.FindWindowEx(hWnd, IntPtr.Zero, sClass, Nothing)

        End If

        If hWnd <> 0 Then

            Dim hwndView As IntPtr = Win32Helper.FindWindowEx(hWnd, IntPtr.Zero, "AfxFrameOrView90", Nothing)
            Dim hwndDialog As IntPtr = Win32Helper.FindWindowEx(hwndView, IntPtr.Zero, "#32770", Nothing)
            ' Passing the first dialog as the child-after argument selects the second #32770
            ' sibling under the view, whose first #32770 child holds the Edit boxes.
            hwndDialog = Win32Helper.FindWindowEx(hwndView, hwndDialog, "#32770", Nothing)
            hwndDialog = Win32Helper.FindWindowEx(hwndDialog, IntPtr.Zero, "#32770", Nothing)
            Dim Odo1 As IntPtr = Win32Helper.FindWindowEx(hwndDialog, IntPtr.Zero, "Edit", Nothing)
            ' Odo1 is passed as the child-after argument, so Odo2 is the next Edit sibling after
            ' Odo1.
            Dim Odo2 As IntPtr = Win32Helper.FindWindowEx(hwndDialog, Odo1, "Edit", Nothing)
            Dim sOdo1 As String
            Dim sOdo2 As String

            Try

                sOdo1 = Win32Helper.GetTextFromHandle(Odo1)
                sOdo2 = Win32Helper.GetTextFromHandle(Odo2)

                ' A non-numeric box is ignored. Example: "" and "45380" returns 45380, and "45210"
                ' and "45380" returns 45380 through the CDbl comparison. If both are non-numeric,
                ' the result is 0.
                If Not IsNumeric(sOdo1) And Not IsNumeric(sOdo2) Then Return 0
                If Not IsNumeric(sOdo1) Then Return sOdo2
                If Not IsNumeric(sOdo2) Then Return sOdo1
                If CDbl(sOdo1) >= CDbl(sOdo2) Then Return sOdo1
                If CDbl(sOdo1) < CDbl(sOdo2) Then Return sOdo2

            Catch

                ' Any failure while reading or converting the text falls back to 0, the same value
                ' as for a window that was not found.
                Return 0

            End Try

        End If

        Return 0

    End Function
    ''' <summary>
    ''' Queues one sticker print row. DateTimeStamp is set by the server through getdate().
    ''' </summary>
    Public Overrides Sub InsertCloudPrint(ByVal CloudPrint As CloudPrintItem)

        Dim Query As String = String.Empty
        Query &= " INSERT INTO SM.BOT_LSP_AutoPrint (PrintType, VehicleID, CurrentMiles, SelectedInterval, ComputerName, StickerData, DateTimeStamp)"
        Query &= " VALUES (?, ?, ?, ?, ?, ?, getdate())"

        Dim cmd = New OdbcCommand(Query)
        ' ODBC binds ? placeholders by position, not by name, so these Add calls must keep the
        ' column order of the INSERT.
        cmd.Parameters.AddWithValue("@PrintType", CloudPrint.PrintType)
        cmd.Parameters.AddWithValue("@VehicleID", CloudPrint.VehicleID)
        cmd.Parameters.AddWithValue("@CurrentMiles", CloudPrint.CurrentMiles)
        cmd.Parameters.AddWithValue("@SelectedInterval", CloudPrint.SelectedInterval)
        cmd.Parameters.AddWithValue("@ComputerName", CloudPrint.ComputerName)
        cmd.Parameters.AddWithValue("@StickerData", CloudPrint.StickerData)
        _DatabaseConnection.Execute(cmd)

    End Sub
    Public Overrides Sub DeleteRecommendation(ByVal Recommendation As RecommendationItem)

        Dim cmd = New OdbcCommand("DELETE FROM SM.Recommendations WHERE RecommendationID = ?")
        cmd.Parameters.AddWithValue("@RecommendationID", Recommendation.RecommendationID)
        _DatabaseConnection.Execute(cmd)

    End Sub
    ''' <summary>
    ''' Shared mapper for both GetCannedJobs overloads. Each row must have CannedJobID, Name and
    ''' Description. The category columns come from a LEFT OUTER JOIN and may be null, so they go
    ''' through CheckDbNull with String.Empty as the fallback.
    ''' </summary>
    Private Function ParseCannedJobsDataTable(ByVal Results As DataTable) As List(Of CannedJobItem)

        Dim CannedJobList As New List(Of CannedJobItem)
        Dim CannedJob As CannedJobItem

        For Each Row As DataRow In Results.Rows

            CannedJob = New CannedJobItem
            CannedJob.CannedJobID = Row.Item("CannedJobID")
            CannedJob.Name = Row.Item("Name")
            CannedJob.Description = Row.Item("Description")
            CannedJob.CategoryID = CheckDbNull(Row.Item("CategoryID"), String.Empty)
            CannedJob.Category = CheckDbNull(Row.Item("Category"), String.Empty)
            ' Example: Name "OIL" and Description "Full service" give DisplayName "OIL - Full
            ' service".
            CannedJob.DisplayName = CannedJob.Name & " - " & CannedJob.Description

            CannedJobList.Add(CannedJob)

        Next

        Return CannedJobList

    End Function
    Public Overrides Function GetCannedJobs() As List(Of CannedJobItem)

        Dim Query As String = String.Empty
        Query &= " SELECT        SM.CannedJob.CannedJobId, SM.CannedJob.Name, SM.CannedJob.Description, SM.Category.CategoryId, SM.Category.Description AS Category"
        Query &= " FROM            SM.CannedJob LEFT OUTER JOIN"
        Query &= "                          SM.Category ON SM.CannedJob.CategoryId = SM.Category.CategoryId"
        ' Canned jobs with a null or empty description are left out, and jobs without a category
        ' are kept because of the outer join.
        Query &= " WHERE ISNULL(SM.CannedJob.Description, '') <> ''"
        Query &= " ORDER BY CannedJob.Name, CannedJob.Description "

        Return ParseCannedJobsDataTable(_DatabaseConnection.FillDataTable(Query))

    End Function
    ''' <summary>
    ''' Lists the canned jobs used by line items on one repair order. The joins run from line item
    ''' through RepairOrderLineItemSequence to the repair order, and DISTINCT makes a job used by
    ''' several line items appear once.
    ''' </summary>
    Public Overrides Function GetCannedJobs(ByVal WorkOrder As WorkOrderItem) As List(Of CannedJobItem)

        Dim Query As String = String.Empty
        Query &= " SELECT      DISTINCT  SM.CannedJob.CannedJobId, SM.CannedJob.Name, SM.CannedJob.Description, SM.Category.CategoryId, SM.Category.Description AS Category "
        Query &= " FROM            SM.LineItem INNER JOIN"
        Query &= "                          SM.RepairOrder INNER JOIN"
        Query &= "                          SM.RepairOrderLineItemSequence ON SM.RepairOrder.RepairOrderId = SM.RepairOrderLineItemSequence.RepairOrderId ON SM.LineItem.LineItemId = SM.RepairOrderLineItemSequence.LineItemId INNER JOIN"
        Query &= "                          SM.CannedJob ON SM.LineItem.CannedJobId = SM.CannedJob.CannedJobId LEFT OUTER JOIN"
        Query &= "                          SM.Category ON SM.CannedJob.CategoryId = SM.Category.CategoryId"
        Query &= " WHERE        (ISNULL(SM.CannedJob.Description, N'') <> '') AND (SM.RepairOrder.RepairOrderId = {0})"
        Query &= " ORDER BY SM.CannedJob.Name, SM.CannedJob.Description"
        ' WorkOrderID is written into the query text through {0}, not bound as a parameter.
        Query = String.Format(Query, WorkOrder.WorkOrderID)

        Return ParseCannedJobsDataTable(_DatabaseConnection.FillDataTable(Query))

    End Function
    ''' <summary>
    ''' Only canned jobs that have a row in BOT_LSP_AdvSched are returned, because of the inner
    ''' join. The canned-job fields are mapped the same way as in ParseCannedJobsDataTable.
    ''' </summary>
    Public Overrides Function GetAdvancedSchedules() As List(Of AdvancedScheduleItem)

        Dim AdvancedScheduleList As New List(Of AdvancedScheduleItem)

        Dim Query As String = String.Empty
        Query &= " SELECT        SM.BOT_LSP_AdvSched.AdvSchedId, SM.CannedJob.CannedJobId, SM.CannedJob.Name, SM.CannedJob.Description, SM.Category.CategoryId, SM.Category.Description AS Category, SM.BOT_LSP_AdvSched.AutoAddRec, "
        Query &= "                          SM.BOT_LSP_AdvSched.AutoAddAppt, SM.BOT_LSP_AdvSched.OdoInterval, SM.BOT_LSP_AdvSched.DaysInterval, SM.BOT_LSP_AdvSched.RecText, SM.BOT_LSP_AdvSched.ApptLaborHrs, "
        Query &= "                          SM.BOT_LSP_AdvSched.DeleteOldRec"
        Query &= " FROM            SM.CannedJob INNER JOIN"
        Query &= "                          SM.BOT_LSP_AdvSched ON SM.CannedJob.CannedJobId = SM.BOT_LSP_AdvSched.CannedJobId LEFT OUTER JOIN"
        Query &= "                          SM.Category ON SM.CannedJob.CategoryId = SM.Category.CategoryId"
        Query &= " WHERE        (ISNULL(SM.CannedJob.Description, N'') <> '')"
        Query &= " ORDER BY SM.CannedJob.Name, SM.CannedJob.Description"

        Dim Results As DataTable = _DatabaseConnection.FillDataTable(Query)
        Dim AdvancedSchedule As AdvancedScheduleItem

        For Each row As DataRow In Results.Rows

            AdvancedSchedule = New AdvancedScheduleItem
            AdvancedSchedule.AdvancedScheduleID = row.Item("AdvSchedID")
            AdvancedSchedule.AutoAddRecommendation = row.Item("AutoAddRec")
            AdvancedSchedule.AutoAddAppointment = row.Item("AutoAddAppt")
            AdvancedSchedule.LaborHours = row.Item("ApptLaborHrs")
            AdvancedSchedule.Recommendation = row.Item("RecText")
            AdvancedSchedule.OdometerInterval = row.Item("OdoInterval")
            AdvancedSchedule.DaysInterval = row.Item("DaysInterval")
            ' The code assigns into AdvancedSchedule.CannedJob directly and never creates it here.
            AdvancedSchedule.CannedJob.CannedJobID = row.Item("CannedJobID")
            AdvancedSchedule.CannedJob.Name = row.Item("Name")
            AdvancedSchedule.CannedJob.Description = row.Item("Description")
            AdvancedSchedule.CannedJob.CategoryID = CheckDbNull(row.Item("CategoryID"), String.Empty)
            AdvancedSchedule.CannedJob.Category = CheckDbNull(row.Item("Category"), String.Empty)
            AdvancedSchedule.CannedJob.DisplayName = AdvancedSchedule.CannedJob.Name & " - " & AdvancedSchedule.CannedJob.Description

            AdvancedScheduleList.Add(AdvancedSchedule)

        Next

        Return AdvancedScheduleList

    End Function
    Public Overrides Sub DeleteAdvancedSchedule(ByVal AdvancedSchedule As AdvancedScheduleItem)

        Dim cmd = New OdbcCommand("DELETE FROM SM.BOT_LSP_AdvSched WHERE AdvSchedID = ?")
        cmd.Parameters.AddWithValue("@AdvSchedID", AdvancedSchedule.AdvancedScheduleID)
        _DatabaseConnection.Execute(cmd)

    End Sub
    ''' <summary>
    ''' The new row's Rank is one more than the current maximum, or 1 when the table is empty
    ''' because MAX gives NULL. Example: ranks 1 to 4 give a new rank of 5.
    ''' </summary>
    Public Overrides Sub InsertAdvancedSchedule(ByVal AdvancedSchedule As AdvancedScheduleItem)

        Dim Query As String = String.Empty
        Query &= " INSERT INTO [SM].[BOT_LSP_AdvSched] ([Rank], [CannedJobId],[AutoAddRec],[RecText],[AutoAddAppt],[ApptLaborHrs],[OdoInterval],[DaysInterval])"
        Query &= " VALUES ((SELECT ISNULL(MAX(Rank) + 1, 1) FROM SM.BOT_LSP_AdvSched), ?,?,?,?,?,?,?)"

        Dim cmd = New OdbcCommand(Query)
        ' Positional binding: this order must match the column list after Rank, from CannedJobId
        ' through DaysInterval.
        cmd.Parameters.AddWithValue("@CannedJobID", AdvancedSchedule.CannedJob.CannedJobID)
        cmd.Parameters.AddWithValue("@AutoAddRec", AdvancedSchedule.AutoAddRecommendation)
        cmd.Parameters.AddWithValue("@RecText", AdvancedSchedule.Recommendation)
        cmd.Parameters.AddWithValue("@AutoAddAppt", AdvancedSchedule.AutoAddAppointment)
        cmd.Parameters.AddWithValue("@ApptLaborHrs", AdvancedSchedule.LaborHours)
        cmd.Parameters.AddWithValue("@OdoInterval", AdvancedSchedule.OdometerInterval)
        cmd.Parameters.AddWithValue("@DaysInterval", AdvancedSchedule.DaysInterval)
        _DatabaseConnection.Execute(cmd)

    End Sub

    ''' <summary>
    ''' Returns Nothing when the vehicle is Nothing, when its ID is not numeric, or when no
    ''' selection has been saved. Otherwise it returns the most recent selection by DatePerformed.
    ''' </summary>
    Public Overrides Function GetLubeStickerSelection(ByVal Vehicle As VehicleItem) As LubeStickerItem

        Dim LubeSticker As LubeStickerItem = Nothing

        If Vehicle IsNot Nothing Then

            ' The numeric check runs before the ID is written into the query text.
            If IsNumeric(Vehicle.VehicleID) Then

                Dim Query As String = " SELECT TOP 1 * FROM SM.BOT_LSP_Selection WHERE VehicleID = '{0}' ORDER BY DatePerformed DESC "
                Query = String.Format(Query, Vehicle.VehicleID)

                Dim Results As DataTable = _DatabaseConnection.FillDataTable(Query)

                If Results.Rows.Count = 1 Then

                    LubeSticker = New LubeStickerItem
                    LubeSticker.Interval.AddDays = Results.Rows(0).Item("AddDays")
                    LubeSticker.Interval.AddOdometer = Results.Rows(0).Item("AddOdom")
                    LubeSticker.Viscosity = CheckDbNull(Results.Rows(0).Item("OilViscosity"), String.Empty)
                    ' A null OilType is shown as "Custom Interval", and a null viscosity as an
                    ' empty string.
                    LubeSticker.Interval.Description = CheckDbNull(Results.Rows(0).Item("OilType"), "Custom Interval")

                End If

            End If

        End If

        Return LubeSticker

    End Function
    ''' <summary>
    ''' Does nothing unless the sticker has a work order, that work order has a vehicle, and the
    ''' vehicle ID is numeric. DatePerformed is set by the server, so the newest insert is the one
    ''' GetLubeStickerSelection returns.
    ''' </summary>
    Public Overrides Sub InsertLubeStickerSelection(ByVal LubeSticker As LubeStickerItem)

        If LubeSticker.WorkOrder IsNot Nothing Then

            If LubeSticker.WorkOrder.Vehicle IsNot Nothing Then

                If IsNumeric(LubeSticker.WorkOrder.Vehicle.VehicleID) Then

                    Dim Query As String = "INSERT INTO SM.BOT_LSP_Selection (VehicleID, AddOdom, AddDays, OilViscosity, OilType, DatePerformed) VALUES (?, ?, ?, ?, ?, getdate())"

                    Dim cmd = New OdbcCommand(Query)
                    cmd.Parameters.AddWithValue("@VehicleID", LubeSticker.WorkOrder.Vehicle.VehicleID)
                    cmd.Parameters.AddWithValue("@AddOdom", LubeSticker.Interval.AddOdometer)
                    cmd.Parameters.AddWithValue("@AddDays", LubeSticker.Interval.AddDays)
                    cmd.Parameters.AddWithValue("@OilViscosity", LubeSticker.Viscosity)
                    cmd.Parameters.AddWithValue("@OilType", LubeSticker.Interval.Description)
                    _DatabaseConnection.Execute(cmd)

                End If

            End If

        End If

    End Sub
    ''' <summary>
    ''' Returns one pair per calendar day on or after StartDate, in ascending order. Days without
    ''' appointments do not appear. CAST AS DATE drops the time, so appointments at 08:00 and 14:30
    ''' on the same day count as 2 for that day.
    ''' </summary>
    Public Overrides Function GetAppointmentsCountByDate(ByVal StartDate As Date) As List(Of KeyValuePair(Of Date, Integer))

        Dim Appointments As New List(Of KeyValuePair(Of Date, Integer))
        Dim Query As String = String.Empty

        ' With the enhanced scheduler, counts come from SM.Schedule start dates. Otherwise they
        ' come from repair orders in phase 9, using their ScheduleDate.
        If _IsEnhancedScheduler = True Then

            Query &= " SELECT CAST(Schedule.StartDate AS DATE) AS AppointmentDate, COUNT(Schedule.StartDate) As AppointmentCount"
            Query &= " FROM SM.Schedule"
            Query &= " WHERE CAST(Schedule.StartDate AS DATE) >= '{0}'"
            Query &= " GROUP BY CAST(Schedule.StartDate AS DATE)"
            Query &= " ORDER BY CAST(Schedule.StartDate AS DATE) ASC"

        Else

            Query &= " SELECT CAST(RepairOrder.ScheduleDate AS DATE) AS AppointmentDate, COUNT(RepairOrder.ScheduleDate) As AppointmentCount"
            Query &= " FROM SM.RepairOrder"
            Query &= " WHERE RepairOrder.RepairOrderPhaseID = 9 AND CAST(RepairOrder.ScheduleDate AS DATE) >= '{0}'"
            Query &= " GROUP BY CAST(RepairOrder.ScheduleDate AS DATE)"
            Query &= " ORDER BY CAST(RepairOrder.ScheduleDate AS DATE) ASC"

        End If

        ' The start date is written as yyyy-MM-dd text into the {0} placeholder of whichever query
        ' was built.
        Query = String.Format(Query, StartDate.ToString("yyyy-MM-dd"))

        Dim Results As DataTable = _DatabaseConnection.FillDataTable(Query)

        For Each row As DataRow In Results.Rows
            Appointments.Add(New KeyValuePair(Of Date, Integer)(row.Item("AppointmentDate"), row.Item("AppointmentCount")))
        Next

        Return Appointments

    End Function
    ''' <summary>
    ''' Always returns an empty list.
    ''' </summary>
    Public Overrides Function GetCalendars() As List(Of KeyValuePair(Of String, String))

        Return New List(Of KeyValuePair(Of String, String))

    End Function
    ''' <summary>
    ''' Does nothing without the enhanced scheduler. The batch looks up the first active status
    ''' described as 'Confirmed' and leaves the appointment unchanged when no such status exists.
    ''' </summary>
    Public Overrides Sub UpdateAppointmentToConfirmed(ByVal Appointment As AppointmentItem)

        If _IsEnhancedScheduler = True Then

            Dim Query As String = String.Empty
            Query &= "   DECLARE @StatusID int = (SELECT TOP 1 StatusID FROM SM.ScheduleStatus WHERE Description = 'Confirmed' AND IsActive = 1)"
            Query &= "   IF @StatusID IS NOT NULL"
            Query &= " 	BEGIN"
            Query &= " 		UPDATE SM.Schedule SET StatusId = @StatusID WHERE ScheduleID = ?"
            Query &= " 	END"

            Dim cmd = New OdbcCommand(Query)
            cmd.Parameters.AddWithValue("@ScheduleID", Appointment.AppointmentID)
            _DatabaseConnection.Execute(cmd)

        End If

    End Sub

    ''' <summary>
    ''' Returns a fixed set of file names, the same on every call.
    ''' </summary>
    Public Overrides Function GetReportProFileNames() As ReportProFileNameItem

        Dim ReportProFileName As New ReportProFileNameItem

        ReportProFileName.Data = "DATA.BOT"
        ReportProFileName.Rev = "REV.BOT"
        ReportProFileName.Est = "EST.BOT"
        ReportProFileName.EstRev = "ESTREV.BOT"
        ReportProFileName.Options = "OPTIONS.BOT"
        ReportProFileName.Reports = "REPORTS.XML"

        Return ReportProFileName

    End Function
    Public Overrides Function GetDatabaseConnectionSettings() As DatabaseConnectionSettings

        Return New DatabaseConnectionSettings("SMUser", "<database-password>")

    End Function
    ''' <summary>
    ''' Starts from the mobile signature table. When native capture is on, it also reads the newest
    ''' payment that has verification data, and it returns that payment signature when no mobile
    ''' image was loaded or when the payment is newer.
    ''' </summary>
    Public Overrides Function GetWorkOrderSignature(ByVal WorkOrder As WorkOrderItem) As SignatureItem

        Dim Signature As New SignatureItem

        Dim Dt As DataTable = _DatabaseConnection.FillDataTable("SELECT TOP 1 SignatureImage, DateTimeStamp FROM SM.BOT_Mobile_SignatureImage WHERE RepairOrderID =  " & WorkOrder.WorkOrderID)

        ' When no mobile row exists, Signature stays as newly constructed, which the comparison
        ' further down treats as having no mobile image.
        If Dt.Rows.Count = 1 Then

            Signature.Signature = Dt.Rows(0).Item("SignatureImage")
            Signature.DateTimeStamp = Dt.Rows(0).Item("DateTimeStamp")

        End If

        '' Check for native signature
        If _IsNativeSignatureCapture Then

            Dim Query As String = String.Empty
            Query &= " SELECT TOP 1 "
            ' The XML value() call turns the binary VerificationData column into base64 text, so
            ' both sources return the image as a string.
            Query &= "     cast('' as xml).value("
            Query &= "         'xs:base64Binary(sql:column(""Payment.VerificationData""))', 'varchar(max)'"
            Query &= "     ) AS SignatureImage, PaymentDate AS DateTimeStamp "
            Query &= " FROM SM.Payment "
            Query &= " WHERE RepairOrderID  = {0} AND VerificationData IS NOT NULL "
            Query &= " ORDER BY PaymentDate DESC"
            Query = String.Format(Query, WorkOrder.WorkOrderID)

            Dim PaymentRow As DataRow = _DatabaseConnection.FillDataRow(Query)

            If PaymentRow IsNot Nothing Then

                Dim PaymentSignature As New SignatureItem

                PaymentSignature.Signature = PaymentRow.Item("SignatureImage")
                PaymentSignature.DateTimeStamp = PaymentRow.Item("DateTimeStamp")

                '' No mobile signature image, or the native image DateTime is later than the mobile image DateTime
                If Signature.Signature = String.Empty OrElse PaymentSignature.DateTimeStamp > Signature.DateTimeStamp Then

                    Return PaymentSignature

                End If

            End If

        End If

        Return Signature

    End Function

#End Region

#Region "Coupons"

    ''' <summary>
    ''' Returns coupons whose category matches any recommendation on the vehicle of the given repair
    ''' order. DISTINCT keeps one copy when several recommendations share a category.
    ''' </summary>
    Public Overrides Function GetCoupons(ByVal WorkOrder As WorkOrderItem) As List(Of CouponItem)

        Dim Coupons As New List(Of CouponItem)

        Dim Query As String = String.Empty
        Query &= " SELECT    DISTINCT    SM.BOT_Report_Coupons.CouponID, SM.BOT_Report_Coupons.CategoryID, SM.BOT_Report_Coupons.CouponTitle, SM.BOT_Report_Coupons.CouponDescription, SM.BOT_Report_Coupons.CouponDisclaimer, "
        Query &= "                          SM.Category.Description AS CategoryDescription"
        Query &= " FROM            SM.BOT_Report_Coupons INNER JOIN"
        Query &= "                          SM.Recommendations ON SM.BOT_Report_Coupons.CategoryID = SM.Recommendations.CategoryId INNER JOIN"
        Query &= "                          SM.RepairOrder ON SM.Recommendations.VehicleId = SM.RepairOrder.VehicleId INNER JOIN"
        Query &= "                          SM.Category ON SM.BOT_Report_Coupons.CategoryId = SM.Category.CategoryId"
        ' WorkOrderID is concatenated into the query text.
        Query &= "  WHERE     SM.RepairOrder.RepairOrderID =  " & WorkOrder.WorkOrderID

        Dim dt As DataTable = _DatabaseConnection.FillDataTable(Query)

        For Each row As DataRow In dt.Rows
            Coupons.Add(New CouponItem(row.Item("CouponID"), row.Item("CouponTitle"), row.Item("CouponDescription"), row.Item("CouponDisclaimer"), row.Item("CategoryID"), row.Item("CategoryDescription")))
        Next

        Return Coupons

    End Function
    ''' <summary>
    ''' Returns every coupon whose CategoryID matches a row in SM.Category. The inner join drops
    ''' coupons without a matching category.
    ''' </summary>
    Public Overrides Function GetCoupons() As List(Of CouponItem)

        Dim Coupons As New List(Of CouponItem)

        Dim Query As String = String.Empty
        Query &= " SELECT   DISTINCT     SM.BOT_Report_Coupons.CouponID, SM.BOT_Report_Coupons.CategoryID, SM.BOT_Report_Coupons.CouponTitle, SM.BOT_Report_Coupons.CouponDescription, SM.BOT_Report_Coupons.CouponDisclaimer, "
        Query &= "                          SM.Category.Description AS CategoryDescription"
        Query &= " FROM            SM.BOT_Report_Coupons INNER JOIN"
        Query &= "                          SM.Category ON SM.BOT_Report_Coupons.CategoryId = SM.Category.CategoryId"

        Dim dt As DataTable = _DatabaseConnection.FillDataTable(Query)

        For Each row As DataRow In dt.Rows
            Coupons.Add(New CouponItem(row.Item("CouponID"), row.Item("CouponTitle"), row.Item("CouponDescription"), row.Item("CouponDisclaimer"), row.Item("CategoryID"), row.Item("CategoryDescription")))
        Next

        Return Coupons

    End Function
    Public Overrides Sub DeleteCoupon(ByVal Coupon As CouponItem)

        Dim cmd = New OdbcCommand("DELETE FROM SM.BOT_Report_Coupons WHERE CouponID = ?")
        cmd.Parameters.AddWithValue("@CouponID", Coupon.CouponID)
        _DatabaseConnection.Execute(cmd)

    End Sub
    ''' <summary>
    ''' CouponID is not in the column list, so its value comes from the table's own definition. The
    ''' four ? placeholders bind by position in the order of the Add calls below.
    ''' </summary>
    Public Overrides Sub InsertCoupon(ByVal Coupon As CouponItem)

        Dim Query As String = String.Empty
        Query &= "   INSERT INTO SM.BOT_Report_Coupons (CouponTitle, CouponDescription, CouponDisclaimer, CategoryID)"
        Query &= "   SELECT ?, ?, ?, ?"

        Dim cmd = New OdbcCommand(Query)
        cmd.Parameters.AddWithValue("@CouponTitle", Coupon.Title)
        cmd.Parameters.AddWithValue("@CouponDescription", Coupon.Description)
        cmd.Parameters.AddWithValue("@CouponDisclaimer", Coupon.Disclaimer)
        cmd.Parameters.AddWithValue("@CategoryID", Coupon.CategoryID)
        _DatabaseConnection.Execute(cmd)

    End Sub
#End Region

#Region "WorkOrder Maintenance"

    ''' <summary>
    ''' Saves the work order's in and out odometer readings on the repair order. The vehicle's
    ''' odometer is updated as well, but only when this repair order is the vehicle's most recently
    ''' posted one (phase 6 or 7) and the vehicle still shows this order's old readings.
    ''' </summary>
    Public Overrides Sub UpdateWorkOrderOdometer(ByVal WorkOrder As WorkOrderItem)

        Dim Query As String = String.Empty
        Query &= " DECLARE @RepairOrderID int"
        Query &= " DECLARE @Odometer1 int"
        Query &= " DECLARE @Odometer2 int"
        ' The three ? placeholders are bound in the order RepairOrderID, OdometerIn, OdometerOut,
        ' matching the Add calls below.
        Query &= " SET @RepairOrderID  = ?"
        Query &= " SET @Odometer1 = ?"
        Query &= " SET @Odometer2 = ?"
        Query &= " DECLARE @MaxPostedRepairOrderID int"
        Query &= " DECLARE @VehicleID int"
        Query &= " SET @VehicleID = (SELECT TOP 1 VehicleID FROM SM.RepairOrder WHERE RepairOrderID = @RepairOrderID)"
        Query &= " SET @MaxPostedRepairOrderID = (SELECT TOP 1 RepairOrderID FROM SM.RepairOrder WHERE VehicleID = @VehicleID  AND RepairOrder.RepairOrderPhaseId IN (6,7) ORDER BY DatePosted DESC)"
        ' ISNULL with -1 makes the test false when the vehicle has no posted repair order, so the
        ' vehicle is left unchanged.
        Query &= " IF @RepairOrderID = ISNULL(@MaxPostedRepairOrderID, -1)"
        Query &= " BEGIN"
        Query &= " 	UPDATE       SM.Vehicle"
        Query &= " 	SET                SM.Vehicle.Odometer1 = @Odometer1, SM.Vehicle.Odometer2 = @Odometer2"
        Query &= " 	FROM            SM.Vehicle INNER JOIN"
        ' The join only matches when the vehicle's current odometers equal this order's stored
        ' OdometerIn and OdometerOut. Example: the order holds 50100/50150 and the vehicle shows
        ' 50100/50150, so new readings of 50200/50250 reach the vehicle. If the vehicle already
        ' shows 52000, it keeps that value.
        Query &= " 							 SM.RepairOrder ON SM.Vehicle.VehicleId = SM.RepairOrder.VehicleId AND "
        Query &= " 									SM.Vehicle.Odometer1 = SM.RepairOrder.OdometerIn AND "
        Query &= " 									SM.Vehicle.Odometer2 = SM.RepairOrder.OdometerOut"
        Query &= " 	WHERE RepairOrder.VehicleId IS NOT NULL AND RepairOrder.RepairOrderId = @MaxPostedRepairOrderID"
        Query &= " END"
        ' This update runs after the vehicle update because the join above compares against the
        ' order's old readings. It always applies, whether or not the vehicle was changed.
        Query &= " UPDATE SM.RepairOrder"
        Query &= " SET OdometerIn = @Odometer1, OdometerOut = @Odometer2"
        Query &= " WHERE RepairOrderID = @RepairOrderID"

        Dim cmd = New OdbcCommand(Query)
        cmd.Parameters.AddWithValue("@RepairOrderID", WorkOrder.WorkOrderID)
        cmd.Parameters.AddWithValue("@Odometer1", WorkOrder.OdometerIn)
        cmd.Parameters.AddWithValue("@Odometer2", WorkOrder.OdometerOut)
        _DatabaseConnection.Execute(cmd)

    End Sub

#End Region

End Class
