Imports EvdaTo

''' <summary>
''' The team chat window: the chat with the whole team, the messages that arrived while it was
''' closed (NewMessageList, counted in the title), and the list of employees; double-clicking one
''' opens a chat with that employee.
''' </summary>
Public Class TeamChatNewForm
    Inherits TeamChatForm

    Public Property NewMessageList As New List(Of TeamChatItem)
    Private WithEvents EmployeesListBox As New ListBox With {.Dock = DockStyle.Left, .Width = 140, .DisplayMember = "Name"}

    Public Sub New()
        MyBase.New(Nothing)
        Controls.Add(EmployeesListBox)
        Text = "Team Chat"
    End Sub

    Private Sub TeamChatNewForm_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim Employees = ShopManagement.Instance.GetEmployees()
        If Employees Is Nothing Then Exit Sub
        For Each Employee In Employees
            EmployeesListBox.Items.Add(Employee)
        Next
    End Sub

    Public Sub LoadTeamChat()
        Text = If(NewMessageList.Count > 0, String.Format("Team Chat ({0} new)", NewMessageList.Count), "Team Chat")
        NewMessageList.Clear()
        LoadChatMessages()
    End Sub

    Private Sub EmployeesListBox_DoubleClick(sender As Object, e As EventArgs) Handles EmployeesListBox.DoubleClick
        Dim Employee As EmployeeItem = EmployeesListBox.SelectedItem
        If Employee IsNot Nothing Then MessageManagerHelper.ShowChatWindow(Employee, Employee.Name)
    End Sub
End Class
