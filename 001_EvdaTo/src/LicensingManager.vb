Imports Newtonsoft.Json.Linq
Imports System.IO

Public Class LicensingManager

    Private _ModuleName As String = String.Empty
    Private _ShopPhone As String = String.Empty

    Private Shared _Licenses As List(Of KeyValuePair(Of String, Boolean)) = Nothing
    Public Sub New(ModuleName As String, ShopPhone As String)
        _ModuleName = ModuleName
        _ShopPhone = ShopPhone
    End Sub

    Public Shared ReadOnly Property Licenses As List(Of KeyValuePair(Of String, Boolean))
        Get
            If _Licenses Is Nothing Then
                _Licenses = GetAllLicenses()
            End If
            Return _Licenses
        End Get
    End Property

    Private Function GetLicensePath() As String
        Return Utilities.AppPath() + _ModuleName + ".blf"
    End Function


    Public Function IsLicensed() As Boolean
        Dim ReturnVal As Boolean = False
        Try

            'If the product key isn't valid, we will throw an exception
            ProductKeyHelper.ValidateProductKey()

        Catch ex As Exception

        End Try


        Try
            'First let's check the file system for a file named {module}.blf
            'This stands for bolt license file
            'If it is there, we can allow
            If File.Exists(GetLicensePath()) Then
                Dim Data As String = File.ReadAllText(GetLicensePath())

                Data = EncryptionManager.Decrypt(Data)

                Dim DataArray As String() = Data.Split({"~"c}, StringSplitOptions.RemoveEmptyEntries)

                If DataArray.Count = 3 Then
                    If DataArray(0) = _ShopPhone Then
                        If DataArray(1) = _ModuleName Then
                            Dim LastServerDate As DateTime = DateTime.MinValue
                            If DateTime.TryParse(DataArray(2), LastServerDate) Then
                                If LastServerDate > DateTime.Now.AddDays(-1) Then
                                    If LastServerDate < DateTime.Now Then
                                        'We are still within 24 hours of contacing the server, so we can check the shop
                                        ReturnVal = True
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If
            'This part is the server side check.
            If IsLicensedServerSide() Then
                'In the server check we can update the license file if the server check passes
                File.WriteAllText(GetLicensePath(), EncryptionManager.Encrypt(_ShopPhone + "~~" + _ModuleName + "~~" + DateTime.Now))
                ReturnVal = True
            End If
            'If the server check fails, but the updated file is good for 24 hours, will will allow
            'for any glitches in the server side.

        Catch ex As Exception

        End Try
            Return ReturnVal
    End Function

    Private Function IsLicensedServerSide() as Boolean
        Dim returnVal = False
        Try
            Dim json As String = HttpHelper.ExecuteRalroVexApi("licensecheck")
            Dim jsonObject = JArray.Parse(json)

            For Each jsonResponseObject As JObject In jsonObject
                Dim ModNm As String = CType(jsonResponseObject("servicedescription"), String)

                If (ModNm = _ModuleName) Then
                    Dim isActive As String = CType(jsonResponseObject("active"), String)
                    If isActive = "True" Then
                        returnVal = True
                    End If
                    'We found our module.  If the module comes back as inactive
                    'There is no reason to check the other licenses.
                    Exit For
                End If
            Next
        Catch ex As Exception

        End Try
        Return returnVal
    End Function

    Public Shared Function GetAllLicenses() As List(Of KeyValuePair(Of String, Boolean))
        Dim Licenses As New List(Of KeyValuePair(Of String, Boolean))
        Try
            Dim json As String = HttpHelper.ExecuteRalroVexApi("licensecheck")
            Dim jsonObject = JArray.Parse(json)

            For Each jsonResponseObject As JObject In jsonObject
                Licenses.Add(New KeyValuePair(Of String, Boolean)(CType(jsonResponseObject("servicedescription"), String), CType(jsonResponseObject("active"), Boolean)))
            Next
        Catch ex As Exception

        End Try
        Return Licenses
    End Function

    Public Shared Function IsModuleLicensed(ModuleName As String, IsReloadNeeded As Boolean) as Boolean
        If IsReloadNeeded Then
            _Licenses = GetAllLicenses()
        End If
        Dim IsLicensed As Boolean = False
        Dim RwLics As New List(Of KeyValuePair(Of String, Boolean))(Licenses)
        For Each lic In RwLics

            If lic.Key = ModuleName Then
                IsLicensed = lic.Value
            End If
        Next
        Return IsLicensed
    End Function

End Class
