''' <summary>
''' Reads the leaf elements of an XML file into a dictionary, writes text as UTF-8, and escapes the
''' five XML special characters.
''' </summary>
Friend Class XmlUtil

    ''' <summary>
    ''' The name and text of each element that holds no other element.
    ''' </summary>
    Friend Shared Function ReadXml(path As String) As Dictionary(Of String, String)
        Dim dic As New Dictionary(Of String, String)
        For Each element In XDocument.Load(path).Descendants()
            ' Namespaces are dropped, and a later element with the same local name overwrites an
            ' earlier one: <a><URL>x</URL><b><URL>y</URL></b></a> gives URL=y.
            If Not element.HasElements Then dic(element.Name.LocalName) = element.Value
        Next
        Return dic
    End Function

    Friend Shared Sub WriteXml(path As String, text As String)
        File.WriteAllText(path, text, System.Text.Encoding.UTF8)
    End Sub

    Friend Shared Function ConvertEscapeString(text As String) As String
        If text Is Nothing Then Return ""
        ' "&" is replaced first so that entities added afterwards are not escaped twice: "a<b&c"
        ' becomes "a&lt;b&amp;c".
        Return text.Replace("&", "&amp;").Replace("<", "&lt;").Replace(">", "&gt;").Replace("""", "&quot;").Replace("'", "&apos;")
    End Function
End Class
