' Stand-in for the Raccoom.Xml RSS library, which no registry serves: loads the RSS 2.0 document
' at a URI (http or file) and exposes its items in document order.

Public Class RssChannel

    Public ReadOnly Property Items As New List(Of RssItem)

    Public Sub New(ByVal url As Uri)
        For Each item As XElement In XDocument.Load(url.AbsoluteUri).Root.Element("channel").Elements("item")
            Items.Add(New RssItem With {.Title = CStr(item.Element("title"))})
        Next
    End Sub

End Class

Public Class RssItem

    Public Property Title As String

End Class
