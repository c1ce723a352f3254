Imports System.Net
Imports System.Net.Security



''' <summary>
''' Downloads like WebClient but records the final address reached after any redirects, exposing it
''' through ResponseUri once a response arrives.
''' </summary>
Public Class RedirectWebClient
    Inherits WebClient
    Public Sub New()
        MyBase.New()
        ' ServicePointManager is process-wide, so this callback replaces certificate checks for
        ' every connection in the application, accepting only those with no policy errors.
        ServicePointManager.ServerCertificateValidationCallback = Function(sender, certificate, chain, policyErrors)
                                                                      Return policyErrors = SslPolicyErrors.None
                                                                  End Function
    End Sub
    Private _responseUri As Uri
    Public ReadOnly Property ResponseUri() As Uri
        Get
            Return Me._responseUri
        End Get
    End Property
    Protected Overrides Function GetWebResponse(ByVal request As WebRequest) As WebResponse
        Try
            ' Non-HTTP requests fail this cast and go out unchanged.
            CType(request, HttpWebRequest).AllowAutoRedirect = True
        Catch
            'possible error with some client systems. This ensures that response url is returned
            'rather than original url
        End Try
        Dim response As WebResponse = MyBase.GetWebResponse(request)
        ' Overwritten on each request; stays Nothing until the first response.
        Me._responseUri = response.ResponseUri
        Return response
    End Function
End Class
