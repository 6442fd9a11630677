' RssToolkit stand-in: the RSS library the server falls back on is not served here. It reads an
' RSS document and gives its channel and item tables, as Module1.GetRSSData asks of it.

Namespace Rss
    Public Class RssDocument
        Private Channel As XElement

        Public Shared Function Load(ByVal reader As System.Xml.XmlReader) As RssDocument
            Dim rss As XElement = XDocument.Load(reader).Root
            If rss.Name.LocalName <> "rss" OrElse rss.Element("channel") Is Nothing Then
                Throw New System.Xml.XmlException("Not an RSS document: " & rss.Name.LocalName)
            End If
            Return New RssDocument With {.Channel = rss.Element("channel")}
        End Function

        ''' <summary>
        ''' A "channel" table with the channel's own fields and an "item" table with a row a item;
        ''' a column is a child element of RSS's own (no namespace) with no children of its own.
        ''' </summary>
        Public Function ToDataSet() As System.Data.DataSet
            Dim ds As New System.Data.DataSet("rss")
            AddRows(ds.Tables.Add("channel"), {Channel})
            AddRows(ds.Tables.Add("item"), Channel.Elements("item"))
            Return ds
        End Function

        Private Shared Sub AddRows(ByVal table As System.Data.DataTable, ByVal rows As IEnumerable(Of XElement))
            Dim fields = From row In rows From field In row.Elements() Where Not field.HasElements AndAlso field.Name.Namespace = XNamespace.None Select field
            For Each name As String In fields.Select(Function(f) f.Name.LocalName).Distinct()
                table.Columns.Add(name)
            Next
            For Each row As XElement In rows
                Dim dr As System.Data.DataRow = table.NewRow()
                For Each field As XElement In row.Elements().Where(Function(f) Not f.HasElements AndAlso f.Name.Namespace = XNamespace.None)
                    dr(field.Name.LocalName) = field.Value
                Next
                table.Rows.Add(dr)
            Next
        End Sub
    End Class
End Namespace
