' Groups file helpers: base64-encoding a file, uploading it to a web API and turning the returned
' identifier into a download URL or file name, creating a folder under the user's temp directory,
' and extracting a file's Windows shell icon. An upload reads the file through FileToString, posts
' it as XML through WebRequestHelper, and then maps the response according to the item type and
' the requested return type. ExtractAssociatedIcon calls a native function through
' SafeNativeMethods, copies the icon into a managed object and frees the native handle with
' DestroyIcon.
Imports System.Web
Imports System.Drawing
Imports System.Runtime.InteropServices


Public Class FileHelper
    ''' <summary>
    ''' These numeric values are what the upload sends in its type element.
    ''' </summary>
    Public Enum FileUploadType
        Vehicle = 0
        LineItem = 1
        MPIDetail = 2
        Logo = 3
        Contact = 4
        Badge = 5
        Diagnostic = 7
        LicensePlate = 8
        PDF = 9
        Video = 10
        Report = 11
        WebsiteImage = 12
        Signature = 13
    End Enum

    Public Enum FileUploadReturnType
        FullUrl = 0
        GuidOnly = 1
        GuidAndExtension = 2
    End Enum

    Public Shared Function FileToString(Path As String) As String
        Dim Data As Byte() = IO.File.ReadAllBytes(Path)
        ' The whole file is read into memory and grows by about a third when encoded.
        Return Convert.ToBase64String(Data)
    End Function

    Public Shared Function UploadFileToRalroVex(ReturnType As FileUploadReturnType, FilePath As String, ItemType As FileUploadType, ItemID As String) As String
        Dim Response As String = String.Empty

        If IO.File.Exists(FilePath) Then
            Try
                ' Placeholders are filled as shop phone, base64 content, type and item id, so the
                ' element order differs from the argument order.
                Dim postData = "<?xml version=""1.0"" encoding=""utf-8""?><root><shopphone>{0}</shopphone><itemid>{3}</itemid><type>{2}</type><image>{1}</image></root>"
                ' CStr on the enum gives its number, so PDF is sent as "9".
                postData = String.Format(postData, ShopManagement.Instance.GetShop.Phone, EvdaTo.FileHelper.FileToString(FilePath), CStr(ItemType), ItemID)
                Dim qs As New List(Of KeyValuePair(Of String, String))
                qs.Add(New KeyValuePair(Of String, String)("request", "imageupload"))
                Dim whr As New WebRequestHelper
                Response = whr.MakeRequest(New WebRequestHelper.RequestParameters With {.Url = "https://api.example/api/api.aspx", .Data = postData, .QueryStringParameters = qs})
                ' A missing file, an exception before a reply, or an empty reply all return
                ' String.Empty.
                If Not Response = String.Empty Then
                    Dim fileFolder = "images"
                    Dim fileExtension = ".png"
                    ' Images default to the images folder with .png. Diagnostic maps to
                    ' diagnostics with .html, and PDF or Report map to pdf with .pdf.
                    Select Case ItemType
                        Case FileUploadType.Diagnostic
                            fileFolder = "diagnostics"
                            fileExtension = ".html"
                        Case FileUploadType.PDF, FileUploadType.Report
                            fileFolder = "pdf"
                            fileExtension = ".pdf"
                    End Select

                    Select Case ReturnType
                        Case FileUploadReturnType.FullUrl
                            Response = String.Format("http://download.example/{1}/{0}{2}", Response, fileFolder, fileExtension)
                        Case FileUploadReturnType.GuidAndExtension
                            Response = String.Format("{0}{1}", Response, fileExtension)
                        Case FileUploadReturnType.GuidOnly
                            'Return just what was returned from the upload
                    End Select
                End If
            Catch ex As Exception

            End Try
        End If

        Return Response
    End Function

    ''' <summary>
    ''' Uploads with FullUrl as the return type.
    ''' </summary>
    Public Shared Function UploadFileToRalroVex(FilePath As String, ItemType As FileUploadType, ItemID As String) As String
        Return UploadFileToRalroVex(FileUploadReturnType.FullUrl, FilePath, ItemType, ItemID)
    End Function

    Public Shared Function GetTempDirectory(Folder As String) As String
        ' The path ends with a backslash so callers can append a file name directly, and the
        ' folder is created if missing.
        Dim fPath As String = FormatPath(System.IO.Path.GetTempPath()) & Folder & "\"
        If Not IO.Directory.Exists(fPath) Then
            IO.Directory.CreateDirectory(fPath)
        End If
        Return fPath
    End Function

    ''' <summary>
    ''' Extracts the associated Icon from the given file.
    ''' </summary>
    ''' <param name="filePath">The name of the file containing an Icon.</param>
    ''' <returns>The System.Drawing.Icon representation of the image that is
    ''' associated with the specified file or null if the filePath is invalid.</returns>
    ''' <remarks>Note: This uses the default index in the original file</remarks>
    Public Shared Function ExtractAssociatedIcon(ByVal filePath As String) As Icon
        ' Index 0 asks for the file's first or default icon.
        Dim index As UInt16 = 0
        If filePath Is Nothing Then
            Throw New System.ArgumentException(String.Format("'{0}' is not valid for '{1}'", "null", "filePath"), "filePath")
        End If
        Dim fileUri As System.Uri
        Try
            ' Absolute paths parse as file URIs. A relative path throws UriFormatException and is
            ' retried as a full path.
            fileUri = New System.Uri(filePath)
        Catch ex As System.UriFormatException
            ' filePath is probably relative; try to get the absolute path
            filePath = System.IO.Path.GetFullPath(filePath)
            fileUri = New System.Uri(filePath)
        End Try

        ' A URI that is not a file, such as http, returns Nothing without calling native code.
        If fileUri.IsFile Then
            If Not (System.IO.File.Exists(filePath)) Then
                Throw New System.IO.FileNotFoundException(filePath)
            End If
            ' The native function may write a path back into this buffer, so it is given room for
            ' 260 characters, the classic Windows path limit.
            Dim buf As New System.Text.StringBuilder(260)
            buf.Append(filePath)
            ' This can return null if there is no icon to extract
            Dim iconHandle = SafeNativeMethods.ExtractAssociatedIconA(New HandleRef(Nothing, IntPtr.Zero), buf, index) ' Returns nothing if index is invalid
            If iconHandle <> IntPtr.Zero Then
                Try
                    Using ico = System.Drawing.Icon.FromHandle(iconHandle)
                        ' Icon.FromHandle does not own the handle, so the clone is kept and the
                        ' native icon is released in the Finally block.
                        Return CType(ico.Clone(), Icon)
                    End Using
                Finally
                    DestroyIcon(iconHandle)
                End Try
            End If
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Frees a native icon handle. ExtractAssociatedIcon calls it once it has cloned the icon.
    ''' </summary>
    <DllImport("user32.dll", SetLastError:=True)>
    Private Shared Function DestroyIcon(hIcon As IntPtr) As <MarshalAs(UnmanagedType.Bool)> Boolean
    End Function
End Class
