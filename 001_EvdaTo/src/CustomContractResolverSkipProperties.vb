Imports System.Reflection
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Serialization

Public Class CustomContractResolverSkipProperties
    Inherits DefaultContractResolver

    Private ReadOnly _SkipPropertyList As List(Of String)

    Public Sub New(ByVal SkipPropertyList As List(Of String))
        _SkipPropertyList = SkipPropertyList

    End Sub
    Protected Overrides Function CreateProperty(member As MemberInfo, memberSerialization As MemberSerialization) As JsonProperty
        Dim Property1 As JsonProperty = MyBase.CreateProperty(member, memberSerialization)

        Dim shouldSerialize__1 = Property1.ShouldSerialize
        Property1.ShouldSerialize =
                Function(obj)
                    If (Not (shouldSerialize__1 Is Nothing OrElse shouldSerialize__1(obj))) OrElse
                        (_SkipPropertyList.Contains(Property1.PropertyName)) Then Return False

                    Return True
                End Function

        Dim Temp As String = Property1.PropertyName

        Return Property1
    End Function
End Class
