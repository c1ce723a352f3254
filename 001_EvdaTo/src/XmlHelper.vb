' Parses an XML string into a validity flag, an HTML table or a DataSet. Each helper catches every
' parse exception and signals failure its own way: False, the unchanged input text, or Nothing.
' The table builder calls itself on each child element that has children, so XML nesting becomes
' nested tables.
Imports System.Text

Public Class XmlHelper

    Public Shared Function IsValidXml(ByVal Xml As String) As Boolean

        Dim Result As Boolean = False

        Try
            Dim xmlDoc As New System.Xml.XmlDocument
            ' Any exception raised while parsing lands in the Catch and yields False.
            xmlDoc.LoadXml(Xml)
            Result = True
        Catch ex As Exception
            Result = False
        End Try

        Return Result

    End Function

    Public Shared Function ConvertXmlToHtmlTable(ByVal xml As String) As String

        Dim Result As New StringBuilder("<table align='center' border='1' class='xmlTable'>" & vbCrLf)

        Try

            Dim xDoc As System.Xml.Linq.XDocument = System.Xml.Linq.XDocument.Parse(xml)
            Dim RootElement As System.Xml.Linq.XElement = xDoc.Root

            ' Only the root's direct children become rows, and the root's own name, attributes and
            ' text are not output. For <a><b x='1'>t</b></a> the result is one row, with b, a
            ' newline and x=1 in the first cell and t in the second.
            For Each Element As System.Xml.Linq.XElement In RootElement.Elements

                If Not Element.HasElements Then

                    Dim ElementName As String = ""
                    Result.Append("<tr>")

                    ElementName = Element.Name.ToString

                    If Element.HasAttributes Then
                        For Each attr As System.Xml.Linq.XAttribute In Element.Attributes
                            ElementName &= Environment.NewLine & attr.Name.ToString & "=" & attr.Value.ToString
                        Next
                    End If

                    Result.Append("<td>" & ElementName & "</td>")
                    Result.Append("<td>" & Element.Value & "</td>")
                    Result.Append("</tr>")

                Else

                    Dim ElementName As String = ""
                    Result.Append("<tr>")

                    ElementName = Element.Name.ToString

                    If Element.HasAttributes Then
                        For Each attr As System.Xml.Linq.XAttribute In Element.Attributes
                            ElementName &= Environment.NewLine & attr.Name.ToString & "=" & attr.Value.ToString
                        Next
                    End If

                    Result.Append("<td>" & ElementName & "</td>")
                    ' The child is serialized and parsed again as its own root, so its children
                    ' become rows of an inner table placed inside this cell.
                    Result.Append("<td>" & ConvertXmlToHtmlTable(Element.ToString) & "</td>")
                    Result.Append("</tr>")

                End If

            Next

            Result.Append("</table>")

        Catch ex As Exception
            ' On failure the partly built table is dropped and the caller gets the original text
            ' back.
            Return xml
        End Try

        Return Result.ToString

    End Function

    Public Shared Function ConvertXmlToDataset(ByVal XML As String) As DataSet

        Dim NewDataset As New DataSet

        Try

            Dim xr As New System.IO.StringReader(XML)
            NewDataset.ReadXml(xr)

        Catch ex As Exception
            NewDataset = Nothing
        End Try

        Return NewDataset

    End Function

End Class
