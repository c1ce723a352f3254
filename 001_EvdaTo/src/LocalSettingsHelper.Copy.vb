''' <summary>
''' Stores the public properties of the runtime type as keys in the INI file's "Settings" section,
''' found by reflection. Load parses Boolean and DateTime values and assigns other values as raw
''' strings, while Save writes every current value back.
''' </summary>
Public Class LocalSettingsHelper
    Private _SettingsFileAndPath As String = String.Empty
    Public Sub New()
        Me.New(My.Application.Info.AssemblyName & ".ini")
    End Sub
    Public Sub New(SettingsFile As String)
        _SettingsFileAndPath = AppPath() & SettingsFile
    End Sub
    Public Sub Load()
        For Each pInfo As System.Reflection.PropertyInfo In Me.GetType.GetProperties
            Dim iniRead As String = INIHelper.Read(_SettingsFileAndPath, "Settings", pInfo.Name)

            ' An empty read leaves the property at its current value.
            If iniRead <> String.Empty Then
                Dim ConversionSuccess As Boolean = True
                Dim ConvertedValue As Object = Nothing

                Select Case pInfo.PropertyType
                    Case GetType(Boolean)
                        ConversionSuccess = Boolean.TryParse(iniRead, ConvertedValue)
                    Case GetType(DateTime)
                        ConversionSuccess = DateTime.TryParse(iniRead, ConvertedValue)
                    Case Else

                        ' Any other type gets the unconverted string, so SetValue accepts it only
                        ' for properties that take a String.
                        ConvertedValue = iniRead
                End Select

                ' A failed TryParse, such as "yes" for a Boolean, keeps the old value.
                If ConversionSuccess Then
                    pInfo.SetValue(Me, ConvertedValue)
                End If
            End If
        Next
    End Sub
    Public Sub Save()
        For Each pInfo As System.Reflection.PropertyInfo In Me.GetType.GetProperties
            INIHelper.Write(_SettingsFileAndPath, "Settings", pInfo.Name, pInfo.GetValue(Me))
        Next
    End Sub
End Class
