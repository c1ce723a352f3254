Imports DevComponents.DotNetBar

Imports System.Drawing

Imports DrawingSize = System.Drawing.Size

Public Class Dialogs

    ''' <summary>
    ''' Returns whatever SelectedWorkOrder holds once the modal dialog closes. There is no cancel
    ''' check here, so a cancelled dialog yields whatever that property holds at that point.
    ''' </summary>
    Public Shared Function ShowOrdersDialog() As WorkOrderItem
        Dim wod As New WorkOrdersDialog
        wod.ShowDialog()
        Return wod.SelectedWorkOrder
    End Function

    Public Shared Function ShowTitleDescriptionDialog() As TitleDescriptionItem
        Return ShowTitleDescriptionDialog(Nothing, TitleDescriptionDialog.ExtraOption.None)
    End Function

    Public Shared Function ShowTitleDescriptionDialogWithExtras(Extras As TitleDescriptionDialog.ExtraOption) As TitleDescriptionItem
        Return ShowTitleDescriptionDialog(Nothing, Extras)
    End Function

    Public Shared Function ShowTitleDescriptionDialog(Item As TitleDescriptionItem) As TitleDescriptionItem
        Return ShowTitleDescriptionDialog(Item, TitleDescriptionDialog.ExtraOption.None)
    End Function

    ''' <summary>
    ''' Extras must be applied before ShowDialog, because ShowDialog blocks until the user closes
    ''' the form. The result is the dialog's TitleDescription when the user confirms and Nothing
    ''' when they cancel, so callers must test for Nothing even if they passed in an item.
    ''' </summary>
    Public Shared Function ShowTitleDescriptionDialog(Item As TitleDescriptionItem, Extras As TitleDescriptionDialog.ExtraOption) As TitleDescriptionItem
        If Item Is Nothing Then Item = New TitleDescriptionItem
        Dim tdd As New TitleDescriptionDialog(Item)
        tdd.SetExtraOptions(Extras)
        tdd.ShowDialog()
        If Not tdd.IsCancelled Then
            Item = tdd.TitleDescription
        Else
            Item = Nothing
        End If

        Return Item
    End Function

    ''' <summary>
    ''' Passing String.Empty as the title makes the main overload keep the dialog's own caption.
    ''' </summary>
    Public Shared Function ShowDateDialog(DefaultDate As Date) As Date
        Return ShowDateDialog(DefaultDate, String.Empty)
    End Function

    Public Shared Function ShowDateDialog(DefaultDate As Date, Title As String) As Date

        ' In VB, Nothing for a Date is Date.MinValue. That value is returned on cancel, so callers
        ' detect a cancel by comparing the result with Date.MinValue.
        Dim SelectedDate As Date = Nothing

        Dim dsd As New DateSelectionDialog(DefaultDate)
        If Not String.IsNullOrEmpty(Title) Then
            dsd.Text = Title
        End If

        dsd.ShowDialog()
        If Not dsd.IsCancelled Then
            SelectedDate = dsd.SelectedDate
        End If

        Return SelectedDate

    End Function

    ''' <summary>
    ''' The result is True when the user cancelled, which is the reverse of a success flag.
    ''' </summary>
    Public Shared Function ShowConnectionDialog() As Boolean
        Dim cd As New ConnectionDialog
        cd.ShowDialog()
        Return cd.IsCancelled
    End Function

    Public Shared Function ShowCustomerSearchDialog() As CustomerItem
        Return ShowCustomerSearchDialog(False)
    End Function

    Public Shared Function ShowCustomerSearchDialog(IsTopmost As Boolean) As CustomerItem
        Dim csd As New CustomerSearchDialog
        ' TopMost is set before ShowDialog so that the form opens above other windows from the
        ' start.
        csd.TopMost = IsTopmost
        csd.ShowDialog()
        Return csd.SelectedCustomer
    End Function

    ''' <summary>
    ''' This method and its overload are not Shared, so they are called on a Dialogs instance,
    ''' unlike the rest of the class.
    ''' </summary>
    Public Function ShowLoadingDialog() As LoadingForm
        Return ShowLoadingDialog("Loading. . .")
    End Function

    ''' <summary>
    ''' Show is non-modal, so the caller keeps running while the form is visible. The caller holds
    ''' the returned form and later passes it to HideLoadingDialog to close it.
    ''' </summary>
    Public Function ShowLoadingDialog(Message As String) As LoadingForm
        Dim lf As New LoadingForm
        lf.LoadingLabel.Text = Message
        lf.Show()
        Return lf
    End Function

    Public Shared Sub HideLoadingDialog(frm As LoadingForm)
        frm.Close()
    End Sub

    Public Shared Sub ShowToastNotification(Parent As Control, Description As String)
        ToastNotification.Show(Parent, Description)
    End Sub

    Public Shared Sub ShowToastNotification(Parent As Control, Description As String, Image As Image)
        ToastNotification.Show(Parent, Description, Image)
    End Sub

    Public Shared Function ShowMessageBox(Description As String) As DialogResult
        Return ShowMessageBox(Description, String.Empty, MessageBoxButtons.OK, MessageBoxIcon.None)
    End Function

    Public Shared Function ShowMessageBox(Description As String, Title As String) As DialogResult
        Return ShowMessageBox(Description, Title, MessageBoxButtons.OK, MessageBoxIcon.None)
    End Function

    Public Shared Function ShowMessageBox(Description As String, Title As String, Buttons As MessageBoxButtons) As DialogResult
        Return ShowMessageBox(Description, Title, Buttons, MessageBoxIcon.None)
    End Function

    ''' <summary>
    ''' EnableGlass is a Shared setting on MessageBoxEx. Setting it here also affects any other
    ''' MessageBoxEx shown afterwards. Every other ShowMessageBox overload reaches this one with OK
    ''' and no icon as defaults.
    ''' </summary>
    Public Shared Function ShowMessageBox(Description As String, Title As String, Buttons As MessageBoxButtons, Icon As MessageBoxIcon) As DialogResult
        MessageBoxEx.EnableGlass = False
        Return DevComponents.DotNetBar.MessageBoxEx.Show(Description, Title, Buttons, Icon)
    End Function

    ''' <summary>
    ''' The result is Nothing on cancel but can be an empty string on confirm, so callers can tell
    ''' "cancelled" from "left blank".
    ''' </summary>
    Public Shared Function ShowInputBox(Description As String, Title As String, Optional DefaultValue As String = "", Optional IsPassword As Boolean = False) As String
        Dim Result As String = Nothing
        Dim inputBox As New BasicInputForm(Title, Description, DefaultValue, IsPassword)
        inputBox.ShowDialog()

        If Not inputBox.IsCancelled Then
            Result = inputBox.Input
        End If

        Return Result
    End Function

    ''' <summary>
    ''' IsPassword is passed as False. Masking is done instead by setting PasswordChar on the text
    ''' box before the dialog is shown.
    ''' </summary>
    Public Shared Function ShowPasswordInputBox(Description As String, Title As String) As String
        Dim Result As String = Nothing
        Dim inputBox As New BasicInputForm(Title, Description, String.Empty, False)
        inputBox.InputTextBox.PasswordChar = "*"c
        inputBox.ShowDialog()

        If Not inputBox.IsCancelled Then
            Result = inputBox.Input
        End If

        Return Result
    End Function

    ''' <summary>
    ''' Each pair is wrapped in a MultiSelectItem in list order. The check state is left at
    ''' MultiSelectItem's own default.
    ''' </summary>
    Public Shared Function ShowMultiSelectDialog(Title As String, KeyValueList As List(Of KeyValuePair(Of String, String))) As List(Of KeyValuePair(Of String, String))

        Dim Parameters As New MultiSelectDialog.MultiSelectDialogParameters

        For Each KeyValue In KeyValueList
            Dim Label As New MultiSelectDialog.MultiSelectItem(KeyValue)
            Parameters.ItemList.Add(Label)
        Next
        Parameters.Title = Title

        Return ShowMultiSelectDialog(Parameters)

    End Function

    ''' <summary>
    ''' Same as the previous overload, except that every item starts with DefaultCheckState.
    ''' </summary>
    Public Shared Function ShowMultiSelectDialog(Title As String, KeyValueList As List(Of KeyValuePair(Of String, String)), DefaultCheckState As Boolean) As List(Of KeyValuePair(Of String, String))

        Dim Parameters As New MultiSelectDialog.MultiSelectDialogParameters

        For Each KeyValue In KeyValueList
            Dim Label As New MultiSelectDialog.MultiSelectItem(KeyValue)
            Label.IsChecked = DefaultCheckState
            Parameters.ItemList.Add(Label)
        Next
        Parameters.Title = Title

        Return ShowMultiSelectDialog(Parameters)

    End Function

    ''' <summary>
    ''' This overload also passes the search-box visibility and the topmost flag through the
    ''' parameters object.
    ''' </summary>
    Public Shared Function ShowMultiSelectDialog(Title As String, KeyValueList As List(Of KeyValuePair(Of String, String)), DefaultCheckState As Boolean, HideSearchTextBox As Boolean, DisplayAsTopMostForm As Boolean) As List(Of KeyValuePair(Of String, String))

        Dim Parameters As New MultiSelectDialog.MultiSelectDialogParameters

        For Each KeyValue In KeyValueList
            Dim Label As New MultiSelectDialog.MultiSelectItem(KeyValue)
            Label.IsChecked = DefaultCheckState
            Parameters.ItemList.Add(Label)
        Next
        Parameters.Title = Title
        Parameters.IsSearchBoxHidden = HideSearchTextBox
        Parameters.IsTopMost = DisplayAsTopMostForm

        Return ShowMultiSelectDialog(Parameters)

    End Function

    ''' <summary>
    ''' The result is the dialog's selected key/value list when confirmed and Nothing when
    ''' cancelled.
    ''' </summary>
    Public Shared Function ShowMultiSelectDialog(Parameters As MultiSelectDialog.MultiSelectDialogParameters) As Object
        Dim Result As List(Of KeyValuePair(Of String, String)) = Nothing

        Dim IMD As New MultiSelectDialog(Parameters)
        IMD.ShowDialog()

        If Not IMD.IsCancelled Then
            Result = IMD.SelectionKeyValueList
        End If

        Return Result
    End Function

    Public Shared Function ShowListSelectDialog(Title As String, KeyValueList As List(Of KeyValuePair(Of String, String))) As KeyValuePair(Of String, String)
        Return ShowListSelectDialog(Title, KeyValueList, False)
    End Function

    Public Shared Function ShowListSelectDialog(Title As String, KeyValueList As List(Of KeyValuePair(Of String, String)), IsTopMost As Boolean) As KeyValuePair(Of String, String)
        ' A new KeyValuePair has Nothing for both Key and Value, and that is what a cancel
        ' returns. Callers detect a cancel by testing Key Is Nothing.
        Dim Result As New KeyValuePair(Of String, String)

        Dim LSD As New ListSelectionDialog(Title, KeyValueList)
        LSD.TopMost = IsTopMost
        LSD.ShowDialog()

        If Not LSD.IsCancelled Then
            Result = LSD.SelectionKeyValue
        End If

        Return Result
    End Function

    ''' <summary>
    ''' This string-list version returns the selected value, or Nothing on cancel. Unlike the
    ''' key/value version, it has no topmost option.
    ''' </summary>
    Public Shared Function ShowListSelectDialog(Title As String, ValueList As List(Of String)) As String
        Dim Result As String = Nothing

        Dim LSD As New ListSelectionDialog(Title, ValueList)
        LSD.ShowDialog()

        If Not LSD.IsCancelled Then
            Result = LSD.SelectionValue
        End If

        Return Result
    End Function

    Public Shared Sub ShowWebBrowserForm(Title As String, Content As String, IsModal As Boolean)
        ' Size.Empty tells the four-argument overload to keep the form's designed size.
        ShowWebBrowserForm(Title, Content, IsModal, Size.Empty)
    End Sub

    Public Shared Sub ShowWebBrowserForm(Title As String, Content As String, IsModal As Boolean, FormSize As System.Drawing.Size)
        Dim WBF As New WebBrowserForm
        WBF.Text = Title
        ' DocumentText renders Content as HTML directly, with no navigation to a page.
        WBF.ContentWebBrowser.DocumentText = Content
        If Not FormSize.IsEmpty Then
            WBF.Size = FormSize
        End If

        ' When modal, this call blocks until the form closes. Otherwise it returns at once and the
        ' form stays open on its own.
        If IsModal Then
            WBF.ShowDialog()
        Else
            WBF.Show()
        End If
    End Sub

    Public Shared Sub ShowCymeRioForm(WorkOrder As WorkOrderItem)
        Dim Form As New CymeRioForm(WorkOrder)
        Form.ShowDialog()
    End Sub

    Public Shared Sub ShowCymeRioForm()
        ' Passes Nothing as the work order to the form's constructor.
        ShowCymeRioForm(Nothing)
    End Sub

    Public Shared Function ShowUpdateForm(ProductName As String, Parent As System.Windows.Forms.Form) As DialogResult
        Dim Dialog As New UpdateForm(ProductName)
        ' Parent becomes the owner of the modal dialog, and the dialog's result is returned
        ' unchanged.
        Return Dialog.ShowDialog(Parent)
    End Function

End Class
