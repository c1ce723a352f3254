Imports System.Collections
Imports System.IO
Imports Newtonsoft.Json

''' <summary>
''' Copies, compares and serializes service history records. The children of a record are the
''' service history records in its list properties (for example a work order's line items).
''' </summary>
Public Class ServiceHistoryUtilities

    Public Shared Function GetJsonSettings() As JsonSerializerSettings
        Return New JsonSerializerSettings With {
            .ReferenceLoopHandling = ReferenceLoopHandling.Ignore,
            .NullValueHandling = NullValueHandling.Ignore,
            .MissingMemberHandling = MissingMemberHandling.Ignore}
    End Function

    Public Shared Function Serialize(Obj As Object) As String
        Return JsonConvert.SerializeObject(Obj, GetJsonSettings())
    End Function

    Public Shared Sub Serialize(Obj As Object, FileName As String)
        File.WriteAllText(FileName, Serialize(Obj))
    End Sub

    ''' <summary>
    ''' A deep copy through JSON. With IsPopulated the copy is taken of the record's PopulateData,
    ''' which loads its children.
    ''' </summary>
    Public Shared Function CloneServiceHistory(Of T As IServiceHistory)(Item As T, IsPopulated As Boolean) As T
        Dim Source As IServiceHistory = Item
        If IsPopulated Then Source = Source.PopulateData()
        Return JsonConvert.DeserializeObject(Of T)(Serialize(Source), GetJsonSettings())
    End Function

    ''' <summary>
    ''' The same record (same type and service history id), whatever its details.
    ''' </summary>
    Public Shared Function IsEqual(Item1 As IServiceHistory, Item2 As IServiceHistory) As Boolean
        Return Item1 IsNot Nothing AndAlso Item1.Equals(Item2)
    End Function

    ''' <summary>
    ''' True when there is no cached copy or any detail differs from it.
    ''' </summary>
    Public Shared Function IsChanged(Cached As IServiceHistory, Current As IServiceHistory) As Boolean
        Return Cached Is Nothing OrElse Not Cached.DetailEquals(Current)
    End Function

    ''' <summary>
    ''' Sets every empty list property to Nothing, in the record and in its children, so that an
    ''' empty list and a missing one serialize alike.
    ''' </summary>
    Public Shared Sub SetEmptyChildrenToNull(ByRef Item As IServiceHistory)
        If Item Is Nothing Then Exit Sub
        For Each Prop In GetListProperties(Item)
            Dim List As IList = Prop.GetValue(Item)
            If List.Count = 0 Then
                Prop.SetValue(Item, Nothing)
            Else
                For Each Child In List.OfType(Of IServiceHistory)()
                    SetEmptyChildrenToNull(Child)
                Next
            End If
        Next
    End Sub

    ''' <summary>
    ''' Adds to DeleteList the children of the cached record (at any depth) that the current record
    ''' no longer has.
    ''' </summary>
    Public Shared Sub FindServiceHistoryForDelete(DeleteList As List(Of IServiceHistory), Cached As IServiceHistory, Current As IServiceHistory)
        If Cached Is Nothing OrElse Current Is Nothing Then Exit Sub
        For Each Prop In GetListProperties(Cached)
            Dim CurrentChildren As List(Of IServiceHistory) = GetChildren(Prop, Current)
            For Each CachedChild In GetChildren(Prop, Cached)
                Dim CurrentChild = CurrentChildren.FirstOrDefault(Function(x) IsEqual(x, CachedChild))
                If CurrentChild Is Nothing Then
                    DeleteList.Add(CachedChild)
                Else
                    FindServiceHistoryForDelete(DeleteList, CachedChild, CurrentChild)
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Item1 is a copy of the current record holding only the children that are new or changed
    ''' against the cached record, or Nothing when nothing changed. Item2 tells whether the record
    ''' itself is new or changed.
    ''' </summary>
    Public Shared Function FindServiceHistoryForInsertUpdate(Of T As IServiceHistory)(Current As T, Cached As T) As Tuple(Of T, Boolean)
        If Not IsChanged(Cached, Current) Then Return Tuple.Create(Of T, Boolean)(Nothing, False)
        Dim Result As T = CloneServiceHistory(Current, False)
        If Cached IsNot Nothing Then
            For Each Prop In GetListProperties(Result)
                Dim CachedChildren As List(Of IServiceHistory) = GetChildren(Prop, Cached)
                Dim List As IList = Prop.GetValue(Result)
                For Index As Integer = List.Count - 1 To 0 Step -1
                    Dim Child = TryCast(List(Index), IServiceHistory)
                    If Child IsNot Nothing AndAlso Not IsChanged(CachedChildren.FirstOrDefault(Function(x) IsEqual(x, Child)), Child) Then List.RemoveAt(Index)
                Next
            Next
        End If
        Return Tuple.Create(Result, True)
    End Function

    ''' <summary>
    ''' The readable and writable list properties of the record that hold a list at the moment.
    ''' </summary>
    Private Shared Function GetListProperties(Item As Object) As List(Of Reflection.PropertyInfo)
        Return Item.GetType.GetProperties.Where(Function(p) p.CanRead AndAlso p.CanWrite AndAlso p.GetIndexParameters.Length = 0 AndAlso GetType(IList).IsAssignableFrom(p.PropertyType) AndAlso p.GetValue(Item) IsNot Nothing).ToList
    End Function

    Private Shared Function GetChildren(Prop As Reflection.PropertyInfo, Item As Object) As List(Of IServiceHistory)
        Dim List As IList = If(Item Is Nothing, Nothing, Prop.GetValue(Item))
        If List Is Nothing Then Return New List(Of IServiceHistory)
        Return List.OfType(Of IServiceHistory).ToList
    End Function
End Class
