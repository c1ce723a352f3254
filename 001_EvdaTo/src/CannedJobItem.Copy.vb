' Holds one canned job's identifiers, name, description and category, with every property starting
' as an empty string rather than Nothing. It renders the job as text or as a key/value pair keyed
' by CannedJobID, and treats two jobs as equal when their CannedJobID and Description match.
Imports System.Runtime.CompilerServices

Public Class CannedJobItem


   Public Sub New()
      CannedJobID = String.Empty
      Name = String.Empty
      Description = String.Empty
      Category = String.Empty
      CategoryID = String.Empty
      DisplayName = String.Empty
   End Sub

   Public Property CannedJobID() As String
   Public Property Name() As String
   Public Property Description() As String
   Public Property Category() As String
   Public Property CategoryID() As String
   Public Property DisplayName() As String

   Public Function NameAndDescription() As String
      Return Name & " - " & Description
   End Function

   Public Overrides Function ToString() As String
      Return Description
   End Function

   Public Overrides Function Equals(ByVal obj As Object) As Boolean
      Try
         ' The members of obj are looked up at run time, so any object with these two properties
         ' can match; an object without them, or Nothing, throws, is caught, and gives False.
         If CannedJobID = obj.cannedjobid And Description = obj.description Then
            Return True
         End If
      Catch ex As Exception

      End Try
      Return False
   End Function

   Public Function ToKeyValuePair() As KeyValuePair(Of String, String)
      Return ToKeyValuePair(True)
   End Function

   Public Function ToKeyValuePair(ByVal IncludeDescription As Boolean) As KeyValuePair(Of String, String)
      ' With Name "Oil" and Description "Filter", True gives the value "Oil - Filter" and False
      ' gives "Oil".
      Return New KeyValuePair(Of String, String)(CannedJobID, If(IncludeDescription, NameAndDescription, Name))
   End Function

End Class
