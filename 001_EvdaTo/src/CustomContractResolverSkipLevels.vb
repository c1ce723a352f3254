Imports System.Reflection
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Serialization

Public Class CustomContractResolverSkipLevels
    Inherits DefaultContractResolver

    Private ReadOnly _includeProperty As Func(Of Boolean)

    Public Sub New(ByVal includeProperty As Func(Of Boolean))
        _includeProperty = includeProperty
    End Sub

    Protected Overrides Function CreateProperty(member As MemberInfo, memberSerialization As MemberSerialization) As JsonProperty
        Dim property1 As JsonProperty = MyBase.CreateProperty(member, memberSerialization)

        Dim shouldSerialize__1 = property1.ShouldSerialize
        property1.ShouldSerialize =
                Function(obj)
                    If _
                            Not _includeProperty() OrElse
                            Not (shouldSerialize__1 Is Nothing OrElse shouldSerialize__1(obj)) OrElse
                            (property1.PropertyName = "UniqueID") Then Return False

                    Return True
                End Function

        Dim b As String = property1.PropertyName

        Return property1
    End Function
End Class
