' Shows a popup for one call record that fades in at the bottom-right of the primary screen's
' working area, waits, then fades out and closes. Load picks a vertical slot from the shared
' ProCallHelper.PopupCount and starts LoadTimer, which hands off to WaitTimer, which starts
' UnloadTimer; moving the mouse over the main panel restarts the wait. Clicking acts on the
' record's match type: a single match opens customer information, multiple matches ask the user to
' pick, and no match prompts for a search that a double-click opens. When a popup closes, popups
' higher on screen move down one slot and the shared count drops.
Imports System.Windows.Forms.Screen
Imports EvdaTo
Public Class CallPopupForm
    ' used to control the y offset between popups
    Const Y_OFFSET As Integer = 5

    ' prevents focus from being set to a popup when shown
    Protected Overrides ReadOnly Property ShowWithoutActivation As Boolean
        Get
            ' Returning True lets Show display the popup without taking focus from the window the
            ' user is working in.
            Return True
        End Get
    End Property

    ' prevents the form from appearing in task switcher
    Protected Overrides ReadOnly Property CreateParams As System.Windows.Forms.CreateParams
        Get
            Const WS_EX_TOOLWINDOW As Integer = 8
            Dim cp As System.Windows.Forms.CreateParams = MyBase.CreateParams
            ' ORing keeps every extended style the base class set and adds only this bit.
            cp.ExStyle = cp.ExStyle Or WS_EX_TOOLWINDOW
            Return cp
        End Get
    End Property

#Region "Button"
    ''' <summary>
    ''' These handlers swap the exit button image between normal, hover and pressed states.
    ''' </summary>
    Private Sub Exit_MouseDown(sender As Object, e As MouseEventArgs) Handles ExitButton.MouseDown
        ExitButton.Image = My.Resources.x_press
    End Sub
    Private Sub Exit_MouseEnter(sender As Object, e As EventArgs) Handles ExitButton.MouseEnter
        ExitButton.Image = My.Resources.x_hover
        Cursor = Cursors.Arrow
    End Sub
    Private Sub Exit_MouseLeave(sender As Object, e As EventArgs) Handles ExitButton.MouseLeave
        ExitButton.Image = My.Resources.x
    End Sub
    Private Sub Exit_MouseUp(sender As Object, e As MouseEventArgs) Handles ExitButton.MouseUp
        ExitButton.Image = My.Resources.x_hover
    End Sub
    Private Sub Exit_Click(sender As Object, e As EventArgs) Handles ExitButton.Click
        ExitButton.Image = My.Resources.x_hover
        ' Closing raises FormClosed, which restacks the other popups and decrements the shared
        ' count.
        Me.Close()
    End Sub
#End Region

#Region "Timers"
    ' controls the animation of popup on load and after 5 seconds
    Private Sub LoadTimer_Tick(sender As Object, e As EventArgs) Handles LoadTimer.Tick
        ' Each tick adds 0.1, so starting from 0 the popup is fully opaque after about ten ticks,
        ' and then the wait phase begins.
        If Me.Opacity >= 1 Then
            LoadTimer.Enabled = False
            WaitTimer.Enabled = True
        Else
            Me.Opacity += (1 / 10)
        End If
    End Sub


    ' controls duractio of popup before animation
    Private Sub WaitTimer_Tick(sender As Object, e As EventArgs) Handles WaitTimer.Tick
        ' Starts the fade-out once the display period set in Load has elapsed.
        UnloadTimer.Enabled = True
    End Sub

    ' controls unloading of popup
    Private Sub UnloadTimer_Tick(sender As Object, e As EventArgs) Handles UnloadTimer.Tick
        ' The Opacity setter keeps values within 0 to 1, so ten steps of 0.1 down from 1 end at 0,
        ' and the following tick closes the form.
        If Me.Opacity = 0 Then
            Me.Close()
        Else
            Me.Opacity -= (1 / 10)
        End If
    End Sub

    ' keeps popup from going away whilst hovering
    Private Sub MainPanel_MouseMove(sender As Object, e As MouseEventArgs) Handles MainPanel.MouseMove
        Me.Opacity = 1
        UnloadTimer.Enabled = False
        WaitTimer.Enabled = False
        ' Disabling and then re-enabling WaitTimer restarts its interval, so the full display
        ' period runs again from the last mouse movement.
        WaitTimer.Enabled = True
    End Sub
#End Region

    ' call record to display 
    Private _CallRecord As CallRecord = Nothing

    ''' <summary>
    ''' Only stores the record; labels and icon are filled in Load.
    ''' </summary>
    Public Sub New(ByVal CallRecord As CallRecord)
        ' This call is required by the designer.
        InitializeComponent()
        ' set the record
        _CallRecord = CallRecord
    End Sub

    ''' <summary>
    ''' The setting is in seconds, so 5 gives a 5000 ms wait. The count is incremented before y is
    ''' computed. With a height of 100, the first popup's top is at Bottom minus 205 and the
    ''' second's at Bottom minus 310.
    ''' </summary>
    Private Sub PopupForm_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' set the wait time
        WaitTimer.Interval = My.Settings.SecondsDisplay * 1000
        ' increment the popup count
        ProCallHelper.PopupCount += 1
        'X-Axis Position
        Dim x As Integer = PrimaryScreen.WorkingArea.Right - Width
        'Y-Axis Position
        Dim y As Integer = PrimaryScreen.WorkingArea.Bottom - Height - ((Height + Y_OFFSET) * ProCallHelper.PopupCount)
        'change the location
        Location = New Point(x, y)
        'Set Opacity Level to 0
        Opacity = 0
        'load animation - show popup then wait
        LoadTimer.Enabled = True
        ' set the labels
        If _CallRecord.GetDisplayName() <> String.Empty Then
            ' When a display name exists it becomes the header, and the phone number joins the
            ' line number in the footer; otherwise the phone number becomes the header.
            HeaderLabel.Text = _CallRecord.GetDisplayName()
            FooterLabel.Text = _CallRecord.FormattedPhone & " • LINE " & _CallRecord.Line
        Else
            HeaderLabel.Text = _CallRecord.FormattedPhone
            FooterLabel.Text = "LINE " & _CallRecord.Line
        End If
        ' set the customer icon
        Select Case _CallRecord.MatchType
            ' Both kinds of match show the found icon; every other match type shows the not-found
            ' icon.
            Case CallRecord.CallMatchType.SingleMatch, CallRecord.CallMatchType.MultipleMatch
                CustomerPictureBox.Image = My.Resources.customer_yes
            Case Else
                CustomerPictureBox.Image = My.Resources.customer_no
        End Select

    End Sub

    ' once the window has closed move up any popups displayed bleow
    ' then decrement the popup counter
    Private Sub CallPopupForm_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        ' Any exception while walking the open forms is swallowed, so the count decrement below
        ' still runs.
        Try
            Dim openForms As FormCollection = Application.OpenForms()
            For Each form As Form In openForms
                ' if its one of our forms
                If TypeOf form Is CallPopupForm Then
                    Dim callPopupForm As CallPopupForm = CType(form, CallPopupForm)
                    ' Comparing window handles skips this form itself.
                    If callPopupForm.Handle <> Me.Handle Then
                        ' Only popups above this one, with a smaller Y, move down, by this form's
                        ' height plus the offset. For example, a height of 100 moves them 105
                        ' pixels.
                        If callPopupForm.Location.Y < Me.Location.Y Then
                            callPopupForm.Location = New Point(callPopupForm.Location.X, callPopupForm.Location.Y + (Me.Height + Y_OFFSET))
                        End If
                    End If
                End If
            Next
        Catch ex As Exception

        End Try
        ProCallHelper.PopupCount -= 1
    End Sub

    ''' <summary>
    ''' The same handler serves the panel, both labels and the icon, and it branches on the match
    ''' type.
    ''' </summary>
    Private Sub Popup_Click(sender As Object, e As EventArgs) Handles MainPanel.Click, HeaderLabel.Click, FooterLabel.Click, IconPictureBox.Click
        Select Case _CallRecord.MatchType
            Case CallRecord.CallMatchType.SingleMatch
                ProCallHelper.DisplayCustomerInformationForm(_CallRecord.Customer, _CallRecord.GetPhoneCallItem)
                ProCallHelper.DisplayCallScript()
                Me.Close()
            Case CallRecord.CallMatchType.MultipleMatch
                ' Each pair's key is later compared to CustomerID to find the chosen customer.
                Dim stringList As New List(Of KeyValuePair(Of String, String))
                For Each Customer As CustomerItem In _CallRecord.CustomerList
                    stringList.Add(Customer.toNameAddressKeyValuePair())
                Next
                Dim singleSelection As New ListSelectionDialog("Multiple Customers Found - Select Correct Customer", stringList)
                singleSelection.ShowDialog(MainFormNew)
                ' On cancel, selection keeps its default Nothing key, so the check below skips any
                ' update and the popup stays open.
                Dim selection As KeyValuePair(Of String, String) = Nothing
                If Not singleSelection.IsCancelled Then
                    selection = singleSelection.SelectionKeyValue
                End If
                singleSelection.Dispose()
                If selection.Key IsNot Nothing AndAlso selection.Key <> String.Empty Then
                    For Each Customer As CustomerItem In _CallRecord.CustomerList
                        ' The first customer whose ID equals the key wins.
                        If Customer.CustomerID = selection.Key Then
                            UpdateCallRecordAndOpenInfo(Customer)
                            Exit For
                        End If
                    Next
                End If
            ' No match only changes the footer text; the search itself opens on double-click.
            Case CallRecord.CallMatchType.NoMatch
                ' change the header to prompt for a search
                FooterLabel.Font = New Font(FooterLabel.Font.FontFamily, 10, FooterLabel.Font.Style)
                FooterLabel.Text = "CUSTOMER NOT FOUND - DOUBLE-CLICK TO SEARCH"
        End Select
    End Sub

    ''' <summary>
    ''' Only NoMatch reacts here; the other match types are handled by a single click.
    ''' </summary>
    Private Sub Popup_DoubleClick(sender As Object, e As EventArgs) Handles MainPanel.DoubleClick, HeaderLabel.DoubleClick, FooterLabel.DoubleClick, IconPictureBox.DoubleClick
        Select Case _CallRecord.MatchType
            Case CallRecord.CallMatchType.NoMatch
                Dim SearchDialog As New CustomerSearchDialog
                SearchDialog.ShowDialog(MainFormNew)
                ' If no customer was chosen, the record is left unchanged and the popup stays
                ' open.
                If SearchDialog.SelectedCustomer IsNot Nothing Then
                    UpdateCallRecordAndOpenInfo(SearchDialog.SelectedCustomer)
                End If
                SearchDialog.Dispose()
        End Select
    End Sub

    ''' <summary>
    ''' The customer is assigned first so that the history update and the information form both
    ''' receive a phone call item built from the updated record. The popup then closes.
    ''' </summary>
    Private Sub UpdateCallRecordAndOpenInfo(Customer As CustomerItem)
        'update the call record
        _CallRecord.Customer = Customer
        ' update the call history
        EvdaTo.ShopManagement.Instance.UpdatePhoneCall(_CallRecord.GetPhoneCallItem, True)
        ProCallHelper.DisplayCustomerInformationForm(Customer, _CallRecord.GetPhoneCallItem)
        ProCallHelper.DisplayCallScript()
        Me.Close()

    End Sub
End Class
