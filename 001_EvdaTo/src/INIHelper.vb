''' <summary>
''' Stores and fetches entries in INI files through the Unicode Win32 private-profile functions.
''' Read fills a 1024-character buffer of spaces and keeps only the number of characters the call
''' reports. So a missing key yields the supplied default, an empty default yields String.Empty, and
''' longer values come back cut short. WriteConfig writes two values to the Config section of the
''' file path formed by appending config.ini to Utilities.AppPath.
''' </summary>
Public Class INIHelper

	Private Declare Unicode Function WritePrivateProfileString Lib "kernel32" Alias "WritePrivateProfileStringW" (ByVal lpApplicationName As String,
ByVal lpKeyName As String, ByVal lpString As String, ByVal lpFileName As String) As Integer

	Private Declare Unicode Function GetPrivateProfileString Lib "kernel32" Alias "GetPrivateProfileStringW" (ByVal lpApplicationName As String,
ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As String, ByVal nSize As Integer, ByVal lpFileName As String) _
As Integer

	Private Shared _ConfigPath As String = Utilities.AppPath & "config.ini"

	Public Shared Function Read(INIPath As String, SectionName As String, KeyName As String, DefaultValue As String) As String
		Dim rs As Integer 'return value
		Dim TheValue As String = Space(1024)
		rs = GetPrivateProfileString(SectionName, KeyName, DefaultValue, TheValue, TheValue.Length, INIPath)
		If rs > 0 Then
			Return TheValue.Substring(0, rs)
		Else
			Return String.Empty
		End If
	End Function
	Public Shared Function Read(INIPath As String, SectionName As String, KeyName As String) As String
		Return Read(INIPath, SectionName, KeyName, "")
	End Function
	Public Shared Sub Write(INIPath As String, SectionName As String, KeyName As String, TheValue As String)
		WritePrivateProfileString(SectionName, KeyName, TheValue, INIPath)
	End Sub

	Public Shared Sub WriteConfig(ShopManagement As String, Odbc As String)
		Write(_ConfigPath, "Config", "ShopManage", ShopManagement)
		Write(_ConfigPath, "Config", "ODBC", Odbc)
	End Sub
End Class
