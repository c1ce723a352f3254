''' <summary>
''' WebClient that remembers the URI of the last response it received, so after redirects are
''' followed, ResponseUri gives the final address.
''' </summary>
Public Class RedirectWebClient
    Inherits System.Net.WebClient

    Private _responseUri As Uri

    Public ReadOnly Property ResponseUri As Uri
        Get
            Return _responseUri
        End Get
    End Property

    Protected Overrides Function GetWebResponse(ByVal request As System.Net.WebRequest) As System.Net.WebResponse
        Dim response As System.Net.WebResponse = MyBase.GetWebResponse(request)
        Me._responseUri = (response.ResponseUri)
        Return response
    End Function
End Class
