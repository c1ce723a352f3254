''' <summary>
''' Persists the public properties of this object, including any a subclass adds, as keys in the
''' Settings section of an INI file in the application folder, found by reflection. Load reads each
''' key back, and when the file does not exist yet it calls Save so the current values become the
''' file's contents.
''' </summary>
Public Class LocalSettingsHelper
    Private _SettingsFileAndPath As String = String.Empty
    Public Sub New()
        Me.New(My.Application.Info.AssemblyName & ".ini")
    End Sub
    Public Sub New(ByVal SettingsFile As String)
        _SettingsFileAndPath = Utilities.AppPath() & SettingsFile
    End Sub
    Public Sub Load()
        If IO.File.Exists(_SettingsFileAndPath) Then
            For Each p As System.Reflection.PropertyInfo In Me.GetType.GetProperties
                Dim v As String = INIHelper.Read(_SettingsFileAndPath, "Settings", p.Name)
                ' An empty key leaves the property at its current value.
                If Not v = String.Empty Then
                    Dim ValueHandled As Boolean = True
                    Dim NewValue As Object = Nothing
                    Select Case p.PropertyType
                        Case GetType(Boolean)
                            ValueHandled = Boolean.TryParse(v, NewValue)
                        Case GetType(Date)
                            ValueHandled = Date.TryParse(v, NewValue)
                        Case Else
                            NewValue = v
                    End Select
                    ' Boolean or Date text that fails to parse leaves the property unchanged
                    ' instead of resetting it.
                    If ValueHandled Then
                        p.SetValue(Me, NewValue, Nothing)
                    End If
                End If
            Next
        Else : Save() : End If
    End Sub
    Public Sub Save()
        For Each p As System.Reflection.PropertyInfo In Me.GetType.GetProperties
            INIHelper.Write(_SettingsFileAndPath, "Settings", p.Name, CStr(p.GetValue(Me, Nothing)))
        Next
    End Sub
End Class
