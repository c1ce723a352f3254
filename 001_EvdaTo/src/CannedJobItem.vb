''' <summary>
''' Describes a predefined job whose text fields all start empty. Equals treats two jobs as equal
''' when both CannedJobID and Description match, reading the other object's members through late
''' binding and returning False when that throws, as on Nothing. ToString shows Description, and
''' ToKeyValuePair pairs the ID with "Name - Description" by default or with Name alone.
''' </summary>
Public Class CannedJobItem
    Public Sub New()
        CannedJobID = String.Empty
        Name = String.Empty
        Description = String.Empty
        Category = String.Empty
        CategoryID = String.Empty
        DisplayName = String.Empty
    End Sub
    Public Property CannedJobID As String
    Public Property Name As String
    Public Property Description As String
    Public Property Category As String
    Public Property CategoryID As String
    Public Property DisplayName As String
    Public Function NameAndDescription() As String
        Return Me.Name & " - " & Me.Description
    End Function
    Public Overrides Function ToString() As String
        Return Description
    End Function
    Public Overrides Function Equals(obj As Object) As Boolean
        Try
            If (Me.CannedJobID = obj.cannedjobid And Me.Description = obj.description) Then
                Return True
            End If
        Catch ex As Exception

        End Try
        Return False
    End Function

    Public Function ToKeyValuePair() As KeyValuePair(Of String, String)
        Return ToKeyValuePair(True)
    End Function
    Public Function ToKeyValuePair(IncludeDescription As Boolean) As KeyValuePair(Of String, String)
        Return New KeyValuePair(Of String, String)(Me.CannedJobID, If(IncludeDescription, Me.NameAndDescription, Me.Name))
    End Function

End Class
