''' <summary>
''' Static helpers that fill combo boxes and tree controls from lists, select combo entries, pick
''' files, place and hit-test WinForms windows, and turn node or label text into simple HTML. Each
''' list converter builds one new item per input element, shows one field as text and stores the
''' identifying key in Tag, then returns an array ready for a bulk add. The selection helpers later
''' match on that Text or Tag, so both sides must use the same field. No state is kept between calls
''' except in SetMenuStyle, which edits the renderer colours shared by the whole process.
''' </summary>
Public Class FormHelper

    ''' <summary>
    ''' Corner choices for SetFormPostion. Unset is zero and makes that method do nothing.
    ''' </summary>
    Public Enum FormPosition
        Unset = 0
        TopLeft
        TopRight
        BottomLeft
        BottomRight
    End Enum

    ''' <summary>
    ''' Shows each pair's Value and stores its Key in both Tag and Value, so
    ''' SetComboxBoxSelectionByTag can find an item by key. An empty list gives an empty array.
    ''' </summary>
    Public Shared Function KeyValuePairListToComboBox(KeyValueList As List(Of KeyValuePair(Of String, String))) As DevComponents.Editors.ComboItem()
        Dim ComboItems As New List(Of DevComponents.Editors.ComboItem)

        For Each Item In KeyValueList
            Dim Combo As New DevComponents.Editors.ComboItem(Item.Value)
            Combo.Tag = Item.Key
            Combo.Value = Item.Key
            ComboItems.Add(Combo)
        Next

        Return ComboItems.ToArray
    End Function

    ''' <summary>
    ''' Only Title is shown and only ID is kept in Tag, so Description is lost in the combo.
    ''' </summary>
    Public Shared Function TitleDescriptionItemListToComboBox(TitleDescriptionList As List(Of TitleDescriptionItem)) As DevComponents.Editors.ComboItem()
        Dim ComboItems As New List(Of DevComponents.Editors.ComboItem)
        For Each Item In TitleDescriptionList
            Dim Combo As New DevComponents.Editors.ComboItem(Item.Title)
            Combo.Tag = Item.ID
            ComboItems.Add(Combo)
        Next
        Return ComboItems.ToArray
    End Function

    ''' <summary>
    ''' Uses the string as both text and Tag, so selection by text and by tag both match the same
    ''' item.
    ''' </summary>
    Public Shared Function StringListToComboBox(StringList As List(Of String)) As DevComponents.Editors.ComboItem()
        Dim ComboItems As New List(Of DevComponents.Editors.ComboItem)
        For Each Item In StringList
            Dim Combo As New DevComponents.Editors.ComboItem(Item)
            Combo.Tag = Item
            ComboItems.Add(Combo)
        Next
        Return ComboItems.ToArray
    End Function

    ''' <summary>
    ''' Displays Value and keeps Key in Tag. No check box is shown; use the overload with
    ''' DefaultCheckState for that.
    ''' </summary>
    Public Shared Function KeyValuePairListToAdvTree(KeyValueList As List(Of KeyValuePair(Of String, String))) As DevComponents.AdvTree.Node()
        Dim TreeItems As New List(Of DevComponents.AdvTree.Node)

        For Each Item In KeyValueList
            Dim Node As New DevComponents.AdvTree.Node(Item.Value)
            Node.Tag = Item.Key
            TreeItems.Add(Node)
        Next

        Return TreeItems.ToArray
    End Function

    ''' <summary>
    ''' Every node gets a visible check box that starts checked or unchecked as DefaultCheckState
    ''' says, so callers read the chosen keys back from Tag on checked nodes.
    ''' </summary>
    Public Shared Function KeyValuePairListToAdvTree(KeyValueList As List(Of KeyValuePair(Of String, String)), DefaultCheckState As Boolean) As DevComponents.AdvTree.Node()
        Dim TreeItems As New List(Of DevComponents.AdvTree.Node)

        For Each Item In KeyValueList
            Dim Node As New DevComponents.AdvTree.Node(Item.Value)
            Node.Tag = Item.Key
            Node.CheckBoxVisible = True
            Node.Checked = DefaultCheckState
            TreeItems.Add(Node)
        Next

        Return TreeItems.ToArray
    End Function

    Public Shared Function ListToAdvTree(ValueList As List(Of String)) As DevComponents.AdvTree.Node()
        Dim TreeItems As New List(Of DevComponents.AdvTree.Node)
        For Each Item In ValueList
            Dim Node As New DevComponents.AdvTree.Node(Item)
            Node.Tag = Item
            TreeItems.Add(Node)
        Next
        Return TreeItems.ToArray
    End Function

    ''' <summary>
    ''' Title becomes the node's first cell and Description a second cell, which a multi-column tree
    ''' shows side by side and NodeToHtml later joins.
    ''' </summary>
    Public Shared Function TitleDescriptionItemListToAdvTree(TitleDescriptionList As List(Of TitleDescriptionItem)) As DevComponents.AdvTree.Node()
        Dim TreeItems As New List(Of DevComponents.AdvTree.Node)
        For Each Item In TitleDescriptionList
            Dim Node As New DevComponents.AdvTree.Node(Item.Title)
            Node.Cells.Add(New DevComponents.AdvTree.Cell(Item.Description))
            Node.Tag = Item.ID
            TreeItems.Add(Node)
        Next
        Return TreeItems.ToArray
    End Function

    ''' <summary>
    ''' The colours go into entry 0 of the global renderer's ApplicationButtonColors. Every
    ''' application button that draws with that table changes, not only MenuButton.
    ''' </summary>
    Public Shared Sub SetMenuStyle(MenuButton As DevComponents.DotNetBar.ApplicationButton, DefaultColor As Color, HoverColor As Color, PressedColor As Color)
        Dim Renderer As DevComponents.DotNetBar.Rendering.Office2007Renderer = DevComponents.DotNetBar.Rendering.GlobalManager.Renderer
        Dim MenuStyle As DevComponents.DotNetBar.Rendering.Office2007ButtonItemColorTable
        MenuStyle = Renderer.ColorTable.ApplicationButtonColors.Item(0)
        ' Default state setup
        MenuStyle.Default.Background = New DevComponents.DotNetBar.Rendering.LinearGradientColorTable(DefaultColor)
        ' Mouse over state setup
        MenuStyle.MouseOver.Background = New DevComponents.DotNetBar.Rendering.LinearGradientColorTable(HoverColor)
        'pressed state setup
        MenuStyle.Pressed.Background = New DevComponents.DotNetBar.Rendering.LinearGradientColorTable(PressedColor)
        ' Force resizing
        MenuButton.ImageFixedSize = New System.Drawing.Size(28, 13)
    End Sub

    ''' <summary>
    ''' With one argument, the text also serves as value and tag.
    ''' </summary>
    Public Shared Function ComboItem(Text As String) As DevComponents.Editors.ComboItem
        Return ComboItem(Text, Text)
    End Function

    ''' <summary>
    ''' Value goes into both Value and Tag, matching what SetComboxBoxSelectionByTag compares.
    ''' </summary>
    Public Shared Function ComboItem(Text As String, Value As String) As DevComponents.Editors.ComboItem
        Dim Item As New DevComponents.Editors.ComboItem
        Item.Text = Text
        Item.Value = Value
        Item.Tag = Value
        Return Item
    End Function

    ''' <summary>
    ''' Selects the first item whose Text matches exactly. If nothing matches, the current selection
    ''' stays as it was.
    ''' </summary>
    Public Shared Sub SetComboxBoxSelection(Combo As DevComponents.DotNetBar.Controls.ComboBoxEx, Text As String)
        For Each Item As DevComponents.Editors.ComboItem In Combo.Items
            If Item.Text = Text Then
                Combo.SelectedItem = Item
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Same first-match rule as SetComboxBoxSelection, but compares each item's Tag with the given
    ''' string.
    ''' </summary>
    Public Shared Sub SetComboxBoxSelectionByTag(Combo As DevComponents.DotNetBar.Controls.ComboBoxEx, Tag As String)
        For Each Item As DevComponents.Editors.ComboItem In Combo.Items
            If Item.Tag = Tag Then
                Combo.SelectedItem = Item
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' If the dialog is cancelled, the text box keeps its old content. The dialog is disposed when
    ''' the Using block ends.
    ''' </summary>
    Public Shared Sub FilePickerSelectionToTextBox(TextBoxControl As DevComponents.DotNetBar.Controls.TextBoxX, Filter As String)
        Using FrmBrowse As New OpenFileDialog
            FrmBrowse.Filter = Filter
            If FrmBrowse.ShowDialog = DialogResult.OK Then
                TextBoxControl.Text = FrmBrowse.FileName
            End If
        End Using
    End Sub

    Public Shared Sub FilePickerSelectionToTextBox(TextBoxControl As DevComponents.DotNetBar.Controls.TextBoxX)
        ' Passes an empty filter, so the dialog does not limit the file types shown.
        FilePickerSelectionToTextBox(TextBoxControl, String.Empty)
    End Sub

    ''' <summary>
    ''' The form is moved to the edges of the primary screen's working-area size. TopLeft keeps X
    ''' and Y at 0.
    ''' </summary>
    Public Shared Sub SetFormPostion(Frm As Form, Position As FormPosition)
        If Position = FormPosition.Unset Then Return
        Dim X As Integer = 0
        Dim Y As Integer = 0
        If Position > FormPosition.Unset Then
            ' Right-hand positions align the form's right edge with the working-area width, e.g. a
            ' width of 1920 and a form 400 wide give X = 1520.
            If Position = FormPosition.BottomRight Or Position = FormPosition.TopRight Then X = Screen.PrimaryScreen.WorkingArea.Size.Width - Frm.Width
            ' Bottom positions use the same rule with heights, e.g. a height of 1040 and a form
            ' 300 tall give Y = 740.
            If Position = FormPosition.BottomLeft Or Position = FormPosition.BottomRight Then Y = Screen.PrimaryScreen.WorkingArea.Size.Height - Frm.Height
            Frm.Location = New Point(X, Y)
            Return
        End If
    End Sub

    ''' <summary>
    ''' pos is in the container's client coordinates. Visible children are checked in Controls order
    ''' and the first whose Bounds hold the point wins. The search then recurses into that child
    ''' with the point shifted by the child's Left and Top, e.g. (50,40) in a child at (10,20)
    ''' becomes (40,20). The deepest hit is returned; Nothing means no visible child covers the
    ''' point.
    ''' </summary>
    Public Shared Function FindControlAtPoint(ByVal container As Control, ByVal pos As Point) As Control
        Dim child As Control
        For Each c As Control In container.Controls
            If c.Visible AndAlso c.Bounds.Contains(pos) Then
                child = FindControlAtPoint(c, New Point(pos.X - c.Left, pos.Y - c.Top))
                If child Is Nothing Then Return c Else Return child
            End If
        Next
        Return Nothing
    End Function

    Public Shared Function FindControlAtCursor(ByVal form As Form) As Control
        Dim pos As Point = Cursor.Position
        ' Bounds and Cursor.Position are both in screen coordinates. The point is then changed to
        ' client coordinates before the recursive search.
        If form.Bounds.Contains(pos) Then Return FindControlAtPoint(form, form.PointToClient(pos))
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns True if the rectangle overlaps any screen's working area even partly, so a window
    ''' only slightly on screen still counts as visible.
    ''' </summary>
    Public Shared Function IsVisibleOnAnyScreen(rect As Rectangle) As Boolean
        For Each Display As Screen In Screen.AllScreens
            If Display.WorkingArea.IntersectsWith(rect) Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' VB treats Nothing as equal to String.Empty here, so a null value also hides the control.
    ''' When hidden, the old Text is left in place.
    ''' </summary>
    Public Shared Sub SetTextOrInvisibleIfEmpty(obj As Control, value As String)
        If value <> String.Empty Then
            obj.Text = value
            obj.Visible = True
        Else
            obj.Visible = False
        End If
    End Sub

    ''' <summary>
    ''' The delimiter follows every cell, including the last. Cells "A" and "B" with the default
    ''' give A&lt;br/&gt;&lt;br/&gt;B&lt;br/&gt;&lt;br/&gt; inside the font tag.
    ''' </summary>
    Public Shared Function NodeToHtml(Node As DevComponents.AdvTree.Node, Optional Delimeter As String = "<br/><br/>") As String
        Dim Html As String = "<font face='Tahoma' size='3'>"
        For Each Cell In Node.Cells
            Html += Cell.Text & Delimeter
        Next
        Html += "</font>"
        Return Html
    End Function

    Public Shared Function LabelToHtml(Label As DevComponents.DotNetBar.LabelX) As String
        Dim Html As String = "<font face='Tahoma' size='3'>"
        ' Only full Environment.NewLine sequences become <br/>; a lone line feed or carriage
        ' return passes through unchanged.
        Html += Label.Text.Replace(Environment.NewLine, "<br/>")
        Html += "</font>"
        Return Html
    End Function

End Class
