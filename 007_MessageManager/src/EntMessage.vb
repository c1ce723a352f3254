''' <summary>
''' A message entry; MyEnv.g_LstMessage is declared as a list of these.
''' </summary>
Public Class EntMessage
End Class
