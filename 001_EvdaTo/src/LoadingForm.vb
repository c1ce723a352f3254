''' <summary>
''' Borderless notice shown while something loads; Dialogs sets LoadingLabel's text.
''' </summary>
Public Class LoadingForm
End Class
