''' <summary>
''' Repair information for the vehicle of a work order: logs in (asking for the account when none
''' is saved), opens the vehicle's home page and loads each chosen topic into the browser.
''' </summary>
Public Class CymeRioForm
    Private _WorkOrder As WorkOrderItem
    Private _CymeRio As CymeRioHelper

    Public Sub New(WorkOrder As WorkOrderItem)
        InitializeComponent()
        _WorkOrder = WorkOrder
        _CymeRio = New CymeRioHelper(Me)
    End Sub

    Private Sub CymeRioForm_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        If Not _CymeRio.Login() Then
            Close()
            Return
        End If
        If _WorkOrder IsNot Nothing AndAlso _WorkOrder.Vehicle IsNot Nothing Then
            _CymeRio.SetVehicle(_WorkOrder.Vehicle)
        End If
        ShowResult(_CymeRio.GetVehicleHomePage())
    End Sub

    Private Sub ShowResult(Result As CymeRioHelper.CymeRioResult)
        If Result.ChildCymeRioResultList.Count > 0 Then
            ResultsTreeView.Nodes.Clear()
            AddNodes(ResultsTreeView.Nodes, Result.ChildCymeRioResultList)
        End If
        If Result.Content IsNot Nothing Then
            ContentWebBrowser.DocumentText = CymeRioHelper.StyleHtml(Result.Content)
        End If
    End Sub

    Private Shared Sub AddNodes(Nodes As TreeNodeCollection, Results As List(Of CymeRioHelper.CymeRioResult))
        For Each Result In Results
            Dim Node As TreeNode = Nodes.Add(Result.Name)
            Node.Tag = Result
            AddNodes(Node.Nodes, Result.ChildCymeRioResultList)
        Next
    End Sub

    Private Sub ResultsTreeView_NodeMouseDoubleClick(sender As Object, e As TreeNodeMouseClickEventArgs) Handles ResultsTreeView.NodeMouseDoubleClick
        Dim Result As CymeRioHelper.CymeRioResult = e.Node.Tag
        If Result.URL <> String.Empty Then
            ShowResult(_CymeRio.GetData(Result.URL))
        End If
    End Sub
End Class
