''' <summary>
''' Reads values out of a telegram.
''' </summary>
Public Class XmlHelper
    ''' <summary>
    ''' The text of the first element of that name, or "" when there is none.
    ''' </summary>
    Public Shared Function GetItemValueByTagName(ByVal doc As Xml.XmlDocument, ByVal tagName As String) As String
        Dim node As Xml.XmlNode = doc.GetElementsByTagName(tagName).Item(0)
        If node Is Nothing Then Return ""
        Return node.InnerText
    End Function

    ''' <summary>
    ''' One row per element of that name, with one text column per child element; a child that an
    ''' element lacks reads as "".
    ''' </summary>
    Public Shared Function ConvertXmlNodeListToDataTable(ByVal doc As Xml.XmlDocument, ByVal tagName As String) As DataTable
        Dim table As New DataTable(tagName)
        For Each element As Xml.XmlNode In doc.GetElementsByTagName(tagName)
            Dim row As DataRow = table.NewRow()
            For Each child As Xml.XmlNode In element.ChildNodes
                If child.NodeType = Xml.XmlNodeType.Element Then
                    If Not table.Columns.Contains(child.Name) Then
                        table.Columns.Add(New DataColumn(child.Name, GetType(String)) With {.DefaultValue = ""})
                    End If
                    row(child.Name) = child.InnerText
                End If
            Next
            table.Rows.Add(row)
        Next
        Return table
    End Function
End Class
