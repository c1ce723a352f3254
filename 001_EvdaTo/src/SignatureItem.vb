' Stores a captured signature as an image-derived string with a capture time, and writes that
' image to a signature.png file under the application path, replacing any earlier file; any
' failure during delete or save makes Save return False.
Imports System.Web.Script.Serialization
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO

Public Class SignatureItem
    Public Property Signature As String = String.Empty
    Public Property DateTimeStamp As Date = Date.Now

    Public Shared Function GetSignaturePath() As String
        ' The file name is appended to Utilities.AppPath exactly as given, with no separator
        ' added.
        Return Utilities.AppPath & "signature.png"
    End Function

    Public Function Save() As Boolean
        Try
            System.IO.File.Delete(GetSignaturePath)
            ' Each read of Image builds a new image, so the Using block disposes only this copy
            ' once it has been written.
            Using img As System.Drawing.Image = Image
                img.Save(GetSignaturePath)
            End Using
        Catch ex As Exception
            Return False
        End Try

        Return True
    End Function

    Public Property Image As Image
        Get
            ' Every read rebuilds the image from Signature at a fixed 300 by 150 size.
            Return ImageHelper.StringToImage(Signature, New Size(300, 150))
        End Get
        Set(value As Image)
            Signature = ImageHelper.ImageToString(value)
        End Set
    End Property

End Class
