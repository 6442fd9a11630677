' Converts an XML string into a DataSet of string-column tables. ProcessData walks the node tree
' depth first through ProcessChild and Interpret_Node. Each value is filed under a table named
' after the parent of its element, in a column named after that element, or element_attribute for
' attributes. AddTable sets the current table in DT and TableName, and AddData then buffers the
' value in colTables, so the two must run in that order. Only after the walk does
' FlushData_to_DataSet turn the nth value of each column into row n; any exception makes
' ProcessData return Nothing.
Imports System.Data
Imports System.Xml

Public Class clsRSSParser

    ''' <summary>
    ''' Records each table AddTable created: its name with a ":index" suffix, the parent inner XML
    ''' that decides whether later nodes share it, and that index.
    ''' </summary>
    Private Structure strUTable
        Dim TableName As String
        Dim InnerXML As String
        Dim Index As Integer
    End Structure
    ''' <summary>
    ''' Name and Value hold the attribute without its prefix; s is a display form that
    ''' Interpret_Node only tests for being non-empty.
    ''' </summary>
    Private Structure strAttr
        Dim s As String
        Dim Name As String
        Dim Value As String
    End Structure

    Private DS As DataSet     'the "container"
    ''' <summary>
    ''' DT and DC persist between calls: AddData writes into whatever table the last AddTable chose,
    ''' and compares against the last column looked up.
    ''' </summary>
    Private DT As DataTable
    Private DR As DataRow
    Private DC As DataColumn
    ''' <summary>
    ''' Names and parent inner XML saved by the last element node, reused by a following text or
    ''' CDATA node.
    ''' </summary>
    Private PreTable As String = ""
    Private PreInnerXML As String = ""
    Private PreName As String = ""
    Private TableName As String = ""
    Private colUTables As List(Of strUTable)
    Private ColumnName As String = ""

    ''' <summary>
    ''' Maps full table name to a SortedList of column name to List(Of String) values in arrival
    ''' order; being sorted, tables and columns flush in name order.
    ''' </summary>
    Private colTables As New SortedList


    ''' <summary>
    ''' ResetData disposes the DataSet returned by the previous call and replaces it.
    ''' </summary>
    Public Function ProcessData(ByVal data As String) As DataSet
        'Parse the XML data into a data set

        Dim iCount As Integer
        Dim node As XmlNode
        Dim LevelCount As Integer


        Try
            'Reset all data
            ResetData()

            Dim m_xml As XmlDocument
            Dim m_nodelist As XmlNodeList

            'Create an XML document object

            m_xml = New XmlDocument()
            ' Without a resolver LoadXml fetches no external DTDs or entities.
            m_xml.XmlResolver = Nothing

            'Load the XML document from the specified string
            m_xml.LoadXml(data)

            'Get a list of nodes in the XML doc

            m_nodelist = m_xml.ChildNodes

            For Each node In m_nodelist
                If node Is Nothing Then
                Else
                    If node.ChildNodes Is Nothing Then
                        iCount = 0
                    Else
                        iCount = node.ChildNodes.Count
                    End If
                    If iCount > 0 Then
                        LevelCount += 1

                        'recursive call for sub nodes
                        ProcessChild(node, LevelCount)
                        LevelCount -= 1
                    Else
                        'Leaf node 
                        Interpret_Node(node, LevelCount)
                    End If
                End If

            Next node

            FlushData_to_DataSet()


        Catch ex As Exception

            Return Nothing
        End Try


        Return DS

    End Function

    ''' <summary>
    ''' For example, inside an item element, a title element holding text A adds nothing itself but
    ''' saves PreTable item and PreName title; its text node then reuses them, calling
    ''' AddTable("item", the item's inner XML) and AddData("title", "A").
    ''' </summary>
    Private Sub Interpret_Node(ByRef r_node As XmlNode, ByVal Level As Integer)


        ' The XML declaration, processing instructions and comments hold no feed data.
        If r_node Is Nothing OrElse r_node.NodeType = XmlNodeType.XmlDeclaration OrElse r_node.NodeType = XmlNodeType.ProcessingInstruction OrElse r_node.NodeType = XmlNodeType.Comment Then

            Exit Sub

        End If

        Dim a_attr() As strAttr = Nothing
        Dim NoColumn As Boolean = False
        Dim TName As String
        Dim CName As String
        Dim Data As String
        Dim ParentInnerXML As String

        Try

            If r_node.Attributes Is Nothing Then
                NoColumn = True
            Else
                a_attr = ProcessAttributes(r_node.Attributes)

                If a_attr Is Nothing Then
                    NoColumn = True
                ElseIf a_attr.Length < 1 Then
                    NoColumn = True
                End If

            End If

            'Node data

            TName = ""
            CName = ""
            Data = ""
            ParentInnerXML = ""

            TName = SplitNodeName(r_node.ParentNode.Name)
            ParentInnerXML = r_node.ParentNode.InnerXml
            CName = SplitNodeName(r_node.Name)
            Data = r_node.Value

            ' Text and CDATA nodes have no usable name of their own, so they reuse the names saved
            ' by their element.
            If CName.Trim.ToLower = "#text" OrElse CName.Trim.ToLower = "#cdata-section" Then

                TName = PreTable
                ParentInnerXML = PreInnerXML
                CName = PreName

            Else
                ' Only the latest element is remembered, so in mixed content, text after a nested
                ' child element is filed under that child's names.
                PreTable = TName
                PreInnerXML = ParentInnerXML
                PreName = CName
            End If

            ' An element has no Value, so one without attributes stops here having only saved its
            ' names.
            If NoColumn Then
                If String.IsNullOrEmpty(Data) Then
                    Exit Sub
                Else
                    AddTable(TName, ParentInnerXML)
                    AddData(CName, Data)
                End If
            Else

                ' For example, a url attribute on an enclosure element inside item goes to column
                ' enclosure_url of the item table.
                AddTable(TName, ParentInnerXML)

                For Each sA As strAttr In a_attr
                    If String.IsNullOrEmpty(sA.s) = False Then
                        AddData(CName & "_" & sA.Name, sA.Value)
                    End If
                Next sA

            End If


        Catch ex As Exception
            ' ProcessData then gives Nothing, not a half-filled DataSet.
            Throw
        End Try


    End Sub
    ''' <summary>
    ''' "dc:creator" gives "creator"; with several colons only the second segment is kept, so
    ''' "a:b:c" gives "b".
    ''' </summary>
    Private Function SplitNodeName(ByVal sIn As String) As String

        If sIn Is Nothing Then Return ""
        If String.IsNullOrEmpty(sIn.Trim) Then Return ""

        If sIn.Contains(":") = False Then Return sIn.Trim

        Dim a() As String = sIn.Split(":")

        Return a(1).Trim

    End Function
    ''' <summary>
    ''' The node is filed before its children, so its saved names are in place when its text child
    ''' arrives.
    ''' </summary>
    Private Sub ProcessChild(ByRef m_node As XmlNode, ByVal Level As Integer)

        Dim node As XmlNode
        Dim nodes As XmlNodeList
        Dim iCount As Integer

        Try

            Interpret_Node(m_node, Level)

            Level += 1

            nodes = m_node.ChildNodes

            For Each node In nodes
                If node Is Nothing Then
                Else
                    If node.ChildNodes Is Nothing Then
                        iCount = 0
                    Else
                        iCount = node.ChildNodes.Count
                    End If
                    If iCount > 0 Then
                        Level += 1
                        'recursive call for sub nodes
                        ProcessChild(node, Level)
                        Level -= 1
                    Else
                        'Leaf node 
                        Interpret_Node(node, Level)
                    End If
                End If

            Next node

            Level -= 1

        Catch ex As Exception
            Throw
        End Try

    End Sub
    Private Function ProcessAttributes(ByRef A As XmlAttributeCollection) As strAttr()


        Dim AList As New List(Of strAttr)
        Dim attr As XmlNode
        Dim sTemp As String = ""


        If A Is Nothing Then
            Return Nothing
        End If

        If A.Count < 1 Then
            Return Nothing
        End If


        For i As Integer = 0 To A.Count - 1
            attr = A.Item(i)

            If attr Is Nothing Then
                Continue For
            Else

                Dim sA As New strAttr
                sA.s = ">>> " & SplitNodeName(attr.Name) & "=" & attr.Value & " <<<"
                sA.Name = SplitNodeName(attr.Name)
                sA.Value = attr.Value
                AList.Add(sA)

            End If

        Next

        Return AList.ToArray

    End Function
    ''' <summary>
    ''' Recovers the base of a name built by AddTable, e.g. "item:2" gives "item"; names without a
    ''' colon return untrimmed.
    ''' </summary>
    Private Function StripDigit(ByVal sIn As String) As String

        If sIn Is Nothing Then Return ""
        If String.IsNullOrEmpty(sIn) Then Return ""
        If sIn.Contains(":") = False Then Return sIn

        Dim a() As String = Split(sIn, ":")

        Return a(0).Trim

    End Function


    Private Sub ResetData()

        If colUTables IsNot Nothing Then
            colUTables.Clear()
        End If
        TableName = ""
        ColumnName = ""
        PreInnerXML = ""
        PreName = ""
        PreTable = ""

        'Release all existing data containers
        If DS IsNot Nothing Then
            DS.Dispose()
        End If


        DS = New DataSet("XML")

        Try
            If colTables IsNot Nothing Then
                colTables.Clear()
            End If
        Catch ex As Exception
            MsgBox("colTables.Clear: " & ex.Message)
        End Try


        Try

        Catch ex As Exception
            MsgBox("DGV Reset: " & ex.Message)
        End Try


    End Sub

    ''' <summary>
    ''' Nodes whose parents have identical inner XML share one table; different content gets the
    ''' next index. For example, the first item's children create item:0; children of a second item
    ''' with other content find item:0 with a mismatched inner XML, so LastIndex ends at 0 and
    ''' item:1 is created.
    ''' </summary>
    Private Sub AddTable(ByVal TName As String, ByVal InnerXML As String)


        Dim bFound As Boolean
        Dim i As Integer
        Dim LastIndex As Integer

        ' An empty name leaves DT and TableName from the previous call, so the following AddData
        ' writes there.
        If String.IsNullOrEmpty(TName) Then
            Exit Sub
        End If

        If colUTables Is Nothing Then
            colUTables = New List(Of strUTable)
        End If


        If DS Is Nothing Then
            DS = New DataSet("XML")     'the "container"
        End If


        bFound = False
        LastIndex = -1

        'Check for empty innerXML
        'Always create a new table for empty inner XML
        ', otherwise, search for a matching table
        If String.IsNullOrEmpty(InnerXML) = False Then

            'First scan and see if we have added this one before
            For Each uT As strUTable In colUTables
                ' On a match TName becomes the full name such as item:0, which the base-name test
                ' below then no longer equals.
                If uT.InnerXML = InnerXML Then
                    If StripDigit(uT.TableName) = TName Then
                        bFound = True
                        TName = uT.TableName
                        If uT.Index > LastIndex Then
                            LastIndex = uT.Index
                        End If
                    End If
                Else

                End If


                ' Tracks the highest index used for this base name, whatever the inner XML, so a
                ' new table gets a fresh index.
                If StripDigit(uT.TableName) = TName Then
                    If uT.Index > LastIndex Then
                        LastIndex = uT.Index
                    End If
                End If

            Next uT


            If bFound = False Then

                DT = Nothing

                Try
                    ' Whether or not this lookup finds a table, both branches below create
                    ' TName:(LastIndex + 1), e.g. item:0 when none exist yet.
                    DT = DS.Tables.Item(TName & ":" & IIf(LastIndex < 0, "0", LastIndex.ToString))
                Catch ex As Exception
                    DT = Nothing
                End Try

                If DT Is Nothing Then

                    'Add a new one
                    Dim uT As New strUTable
                    LastIndex += 1
                    uT.Index = LastIndex
                    uT.InnerXML = InnerXML
                    uT.TableName = TName & ":" & uT.Index.ToString
                    DT = DS.Tables.Add(uT.TableName)
                    colUTables.Add(uT)
                    TableName = uT.TableName

                Else

                    'Add a new one
                    Dim uT As New strUTable
                    LastIndex += 1
                    uT.Index = LastIndex
                    uT.InnerXML = InnerXML
                    uT.TableName = TName & ":" & uT.Index.ToString
                    DT = DS.Tables.Add(uT.TableName)
                    colUTables.Add(uT)
                    TableName = uT.TableName
                End If

            Else
                DT = Nothing

                Try
                    DT = DS.Tables.Item(TName)
                Catch ex As Exception
                    DT = Nothing
                End Try

                If DT Is Nothing Then
                    'Can't happen
                Else

                    'Use existing table
                    TableName = TName

                End If
            End If
        Else

            'Catch all empty, find the last unique table name created
            For i = 0 To colUTables.Count - 1
                ' With no parent inner XML, the lowest-numbered existing TName:i is reused;
                ' otherwise TName:0 is created with a placeholder inner XML.
                Try
                    DT = DS.Tables.Item(TName & ":" & i.ToString)
                Catch ex As Exception
                    DT = Nothing
                End Try

                If DT IsNot Nothing Then
                    TableName = DT.TableName
                    Exit Sub
                End If

            Next

            Dim uT As New strUTable
            LastIndex = 0
            uT.Index = LastIndex
            uT.InnerXML = "xxx"
            uT.TableName = TName & ":" & uT.Index.ToString
            DT = DS.Tables.Add(uT.TableName)
            colUTables.Add(uT)
            TableName = uT.TableName

        End If


    End Sub
    ''' <summary>
    ''' DT must already be set, which AddData checks; new columns are typed String.
    ''' </summary>
    Private Sub AddColumn(ByVal CName As String)

        If String.IsNullOrEmpty(CName) Then
            'No columns
            Exit Sub
        End If

        Try
            DC = DT.Columns.Item(CName)

        Catch ex As Exception
            DC = Nothing
        End Try

        If DC Is Nothing Then
            DC = DT.Columns.Add(CName, GetType(System.String))
        End If

        ColumnName = CName

    End Sub
    ''' <summary>
    ''' Buffers one value; no row is written until FlushData_to_DataSet. A missing column name
    ''' becomes DATA, and blank DATA values are skipped, while other columns keep blank values.
    ''' </summary>
    Private Sub AddData(ByVal CName As String, ByVal Data As String)

        If String.IsNullOrEmpty(CName) Then
            CName = "DATA"
        End If

        If Data Is Nothing Then
            Data = ""
        End If

        'Filter out empty data
        If CName = "DATA" And String.IsNullOrEmpty(Data.Trim) Then Exit Sub
        If DT Is Nothing Then Exit Sub

        'Add column if necessary
        If DC Is Nothing Then

            AddColumn(CName)
        Else
            ' Only names are compared, so a same-named column of another table can leave DT
            ' without this column; FlushData_to_DataSet adds any such column before filling rows.
            If DC.ColumnName <> CName Then
                AddColumn(CName)
            End If
        End If

        If DC Is Nothing Then
            'Can't continue
            Exit Sub
        End If


        'Add to storage for the table
        Dim ColDat As SortedList = Nothing
        Try
            ColDat = colTables.Item(TableName)
        Catch ex As Exception
            ColDat = Nothing
        End Try

        If ColDat Is Nothing Then
            ColDat = New SortedList

            colTables.Add(TableName, ColDat)
        End If


        Dim bddata As List(Of String) = Nothing

        Try
            bddata = ColDat.Item(CName)
        Catch ex As Exception
            bddata = Nothing
        End Try

        If bddata Is Nothing Then
            bddata = New List(Of String)
            ColDat.Add(CName, bddata)
        End If


        ' Arrival order decides the row: the nth value of a column lands in row n.
        bddata.Add(Data)



    End Sub

    ''' <summary>
    ''' For example, a table whose title list is A, B and whose link list is L gives two rows, {link
    ''' L, title A} and {title B}, the second with no link. odd_RowData is cleared after each table
    ''' so rows do not carry over.
    ''' </summary>
    Private Sub FlushData_to_DataSet()

        Dim ColDat As SortedList = Nothing
        Dim bddata As List(Of String) = Nothing
        Dim colData As SortedList
        Dim odd_RowData As New Collections.Specialized.OrderedDictionary
        Dim RowData As String = ""
        Dim ColName As String = ""

        If colTables Is Nothing Then
            Exit Sub
        End If

        Try

            For i As Integer = 0 To colTables.Count - 1
                ColDat = colTables.GetByIndex(i)

                If ColDat Is Nothing Then
                Else
                    DT = Nothing
                    DT = DS.Tables.Item(colTables.GetKey(i))

                    If DT Is Nothing Then
                        Continue For
                    Else
                        For c As Integer = 0 To ColDat.Count - 1
                            bddata = ColDat.GetByIndex(c)

                            If bddata Is Nothing Then
                            Else
                                For ri As Integer = 0 To bddata.Count - 1
                                    RowData = bddata(ri)

                                    'Get a dictionary list for this row of data
                                    colData = Nothing
                                    Try
                                        ' Row maps are inserted in ri order because every column
                                        ' list starts at position 0, so indexing by position below
                                        ' follows row order.
                                        colData = odd_RowData.Item("K" & ri.ToString)
                                    Catch ex As Exception
                                        colData = Nothing
                                    End Try

                                    If colData Is Nothing Then
                                        colData = New SortedList
                                        odd_RowData.Add("K" & ri.ToString, colData)
                                    End If

                                    'Add to existing or getting row colum data list
                                    colData.Add(ColDat.GetKey(c), RowData)

                                Next ri
                            End If

                        Next c

                        For ri As Integer = 0 To odd_RowData.Count - 1
                            colData = odd_RowData.Item(ri)
                            If colData Is Nothing Then
                                Continue For
                            Else

                                ' This row is only a probe: assigning a missing column throws, and
                                ' the catch adds it as a String column.
                                DR = DT.NewRow

                                For c As Integer = 0 To colData.Count - 1
                                    ColName = colData.GetKey(c).ToString
                                    RowData = colData.GetByIndex(c).ToString

                                    Try
                                        DR.Item(ColName) = ""
                                    Catch ex As Exception
                                        'Missed ADD column
                                        DT.Columns().Add(ColName)
                                    End Try
                                Next c

                                ' A fresh row taken after the probe pass has every added column;
                                ' the probe row is discarded.
                                DR = DT.NewRow
                                For c As Integer = 0 To colData.Count - 1
                                    ColName = colData.GetKey(c).ToString
                                    RowData = colData.GetByIndex(c).ToString

                                    Try
                                        DR.Item(ColName) = RowData
                                    Catch ex As Exception
                                        'Missed ADD column
                                    End Try
                                Next c

                                DT.Rows.Add(DR)
                            End If

                        Next ri

                        'Clear the temporary row data storage
                        odd_RowData.Clear()

                    End If
                End If

            Next i

        Catch ex As Exception
            ' Rethrown errors reach ProcessData, which returns Nothing.
            Throw
        End Try

    End Sub


End Class
