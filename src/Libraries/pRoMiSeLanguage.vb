Imports System.Xml

Namespace pRoMiSeLanguage

    Public Class Language_Data
        Public Property ItemID As Integer
        Public Property Lang As String = ""
    End Class

    Public Class pRoMiSeLanguage
        ''' <summary>Texts of a form, group and language from the XML file at path, ordered by item ID; itemID -1 = all items.</summary>
        Public Shared Function ListLangInfo(ByVal formID As Integer, ByVal groupID As Integer, ByVal itemID As Integer, ByVal langID As Integer, ByVal path As String) As List(Of Language_Data)
            ' On hosts whose separator is not a backslash, backslashes in the path are turned into
            ' that separator so Windows-style paths still load; on Windows the path is used as
            ' given.
            If IO.Path.DirectorySeparatorChar <> "\"c Then path = path.Replace("\"c, IO.Path.DirectorySeparatorChar)
            Dim doc As New XmlDocument
            doc.Load(path)
            Dim list As New List(Of Language_Data)
            ' Form, group and language are filtered in the XPath by exact text, so an attribute
            ' must hold the plain decimal form of the number: FormID="3" matches formID 3, but
            ' "03" does not.
            For Each node As XmlElement In doc.SelectNodes(String.Format("/Languages/Text[@FormID='{0}' and @GroupID='{1}' and @LangID='{2}']", formID, groupID, langID))
                ' CInt throws if the ItemID attribute is not a number.
                Dim id As Integer = CInt(node.GetAttribute("ItemID"))
                If itemID = -1 OrElse itemID = id Then
                    list.Add(New Language_Data With {.ItemID = id, .Lang = node.InnerText})
                End If
            Next
            ' Sorts ascending by item ID; OrderBy is stable, so texts that share an ID keep their
            ' order in the file.
            Return list.OrderBy(Function(x) x.ItemID).ToList()
        End Function
    End Class

End Namespace
