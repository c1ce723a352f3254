''' <summary>
''' Shows HTML content; Dialogs sets the title and ContentWebBrowser's document.
''' </summary>
Public Class WebBrowserForm
End Class
