' Keeps a tree of bill template sections and their items in the application's SQLite database, and
' moves that tree to and from an Excel workbook. Import reads a worksheet table and builds the
' tree, treating sequence cells that start with asterisks as section rows. It then replaces the
' stored nodes and state in one transaction, inserting each node and its items recursively with
' their sort orders. Loading reads all node rows and all item rows in two queries, groups the
' items by node id, and rebuilds the tree recursively by parent id. Export loads that tree and
' writes an instruction sheet plus a data sheet whose headers are the ones import searches for, so
' an exported file can be edited and imported again.
Imports System.Data.SQLite
Imports System.Globalization
Imports System.IO

Namespace 工作表工具.一键提量
    Friend NotInheritable Class BillTemplateStore
        ''' <summary>
        ''' Key under which import records the file name of the last imported workbook in
        ''' bill_template_state.
        ''' </summary>
        Private Const SourceFileStateKey As String = "source_file"
        ''' <summary>
        ''' Key under which import records the UTC time of the last import, as a round-trip ("o")
        ''' string.
        ''' </summary>
        Private Const UpdatedUtcStateKey As String = "updated_utc"

        ''' <summary>
        ''' Private constructor; every member is Shared, so the class is used without instances.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Uses one connection for both queries and starts the recursive build from the nodes with
        ''' no parent, so an empty database yields an empty list.
        ''' </summary>
        Friend Shared Function LoadNodes() As List(Of BillTemplateNode)
            Using connection = AppDataSqliteDatabase.OpenConnection()
                Dim records = LoadNodeRecords(connection)
                Dim itemsByNode = LoadItemsByNode(connection)
                Return BuildNodes(records, itemsByNode, Nothing)
            End Using
        End Function

        ''' <summary>
        ''' Counts items only, so a database holding sections but no items reports False.
        ''' </summary>
        Friend Shared Function HasData() As Boolean
            Using connection = AppDataSqliteDatabase.OpenConnection()
                Using command = New SQLiteCommand("SELECT COUNT(1) FROM bill_template_items;", connection)
                    Return Convert.ToInt64(command.ExecuteScalar(), CultureInfo.InvariantCulture) > 0
                End Using
            End Using
        End Function

        ''' <summary>
        ''' The workbook is fully parsed and checked before the database is opened. A file that
        ''' fails to parse, or holds no items, throws with the stored template left untouched.
        ''' </summary>
        Friend Shared Function ImportFromWorkbook(filePath As String) As Integer
            If String.IsNullOrWhiteSpace(filePath) Then
                Throw New ArgumentException("导入文件不能为空。", NameOf(filePath))
            End If

            ' The table is read from a worksheet chosen among the given sheet names, then turned
            ' into the section tree.
            Dim nodes = BuildNodesFromTable(OpenXmlWorkbookTableHelper.ReadWorksheetTable(filePath, New String() {"清单模板表", "Sheet1"}))
            Dim itemCount = CountItems(nodes)
            ' A file with section rows but no item rows is rejected, so it can never wipe the
            ' saved template.
            If itemCount = 0 Then
                Throw New InvalidDataException("未在文件中读取到清单模板明细。")
            End If

            Using connection = AppDataSqliteDatabase.OpenConnection()
                Using transaction = connection.BeginTransaction()
                    ' The deletes run inside the same transaction as the inserts. If any later
                    ' insert throws, disposing the uncommitted transaction rolls everything back
                    ' to the previous data.
                    ClearAll(connection, transaction)

                    ' Root nodes get sort orders 0, 1, 2 in file order; SaveNode numbers children
                    ' and items by their index within the parent.
                    Dim order = 0
                    For Each node In nodes
                        SaveNode(connection, transaction, node, Nothing, order)
                        order += 1
                    Next

                    ' Only the file name is stored, not the directory part of the path.
                    UpsertState(connection, transaction, SourceFileStateKey, Path.GetFileName(filePath))
                    UpsertState(connection, transaction, UpdatedUtcStateKey, DateTime.UtcNow.ToString("o", CultureInfo.InvariantCulture))
                    transaction.Commit()
                End Using
            End Using

            ' The count comes from the parsed tree, not from a query after the insert.
            Return itemCount
        End Function

        ''' <summary>
        ''' Builds the workbook in memory from the tree returned by LoadNodes. When
        ''' includeExistingData is False, sample rows are written instead of the saved data.
        ''' </summary>
        Friend Shared Function ExportTemplate(savePath As String, Optional includeExistingData As Boolean = True) As Integer
            If String.IsNullOrWhiteSpace(savePath) Then
                Throw New ArgumentException("保存路径不能为空。", NameOf(savePath))
            End If

            Dim nodes = LoadNodes()
            Dim itemCount = CountItems(nodes)

            Dim instructionSheet = New OpenXmlWorkbookTableHelper.WorkbookSheet With {.Name = "导入说明"}
            instructionSheet.BoldRowIndexes.Add(1)
            instructionSheet.Rows.Add(CreateRow("一键提量清单模板导入说明"))
            instructionSheet.Rows.Add(CreateRow(""))
            instructionSheet.Rows.Add(CreateRow("1. 请在【清单模板表】工作表中填写数据，不要删除首行表头。"))
            instructionSheet.Rows.Add(CreateRow("2. 必填列：项目编码、项目名称、项目特征描述、单位；序号可按清单编号填写。"))
            instructionSheet.Rows.Add(CreateRow("3. 分部/子分部节点可在【序号】列使用 *、**、*** 标记，例如 *土建工程、**砌筑工程。"))
            instructionSheet.Rows.Add(CreateRow("4. 导入后会覆盖当前已经保存的清单模板表数据。"))
            instructionSheet.Rows.Add(CreateRow("5. 当前文件带出数据库中已保存的清单模板数据，便于备份或编辑后再导入。"))
            instructionSheet.Rows.Add(CreateRow("6. 一键提量的项目名称命名格式：名称-规格型号；没有规格型号时仅填写名称，例如 不锈钢水管-DN50、不锈钢水管。"))
            instructionSheet.Rows.Add(CreateRow("7. 清单模板项目特征的可回填字段应使用冒号和值，并以分号结束：名称：、规格型号：/规格：/型号：、材质、规格：；例如 1.名称：示例；2.规格型号：示例；3.材质、规格：示例；。"))
            instructionSheet.Rows.Add(CreateRow("8. 双击套用清单模板时，名称：写入名称；规格型号：/规格：/型号：写入规格型号；材质、规格：写入完整项目名称。项目名称不会被清单模板项目名称覆盖。"))
            ' One wide column, because every instruction row is a single cell of text.
            instructionSheet.ColumnWidths.Add(92R)

            Dim dataSheet = New OpenXmlWorkbookTableHelper.WorkbookSheet With {.Name = "清单模板表"}
            dataSheet.BoldRowIndexes.Add(1)
            ' These header texts match the names FindHeaderIndex looks for, so an exported sheet
            ' imports again without renaming columns.
            dataSheet.Rows.Add(CreateRow("序号", "项目编码", "项目名称", "项目特征描述", "单位"))
            dataSheet.ColumnWidths.Add(14R)
            dataSheet.ColumnWidths.Add(18R)
            dataSheet.ColumnWidths.Add(26R)
            dataSheet.ColumnWidths.Add(52R)
            dataSheet.ColumnWidths.Add(12R)
            ' Sample rows are written when no item is saved at all or only the template is
            ' exported. A template that has sections but no items exports the samples, not its sections.
            If includeExistingData AndAlso itemCount > 0 Then
                For Each node In nodes
                    AppendNodeRows(dataSheet.Rows, node)
                Next
            Else
                AddSampleRows(dataSheet.Rows)
            End If

            Dim sheets = New List(Of OpenXmlWorkbookTableHelper.WorkbookSheet) From {instructionSheet, dataSheet}
            OpenXmlWorkbookTableHelper.ExportWorkbook(savePath, sheets)
            ' Returns the number of exported items, so 0 means the sheet holds sample rows.
            Return If(includeExistingData, itemCount, 0)
        End Function

        ''' <summary>
        ''' The header is the first row with any non-blank cell, and every later row is a section
        ''' row, an item row or skipped. Sections nest by their asterisk count, and items attach to
        ''' the most recent section.
        ''' </summary>
        Private Shared Function BuildNodesFromTable(table As List(Of List(Of String))) As List(Of BillTemplateNode)
            If table Is Nothing OrElse table.Count = 0 Then
                Throw New InvalidDataException("模板表为空。")
            End If

            Dim headerIndex = -1
            Dim headers As List(Of String) = New List(Of String)()
            ' Leading rows that are null or hold only blank cells are skipped, so a title gap
            ' above the header is allowed.
            For i = 0 To table.Count - 1
                Dim row = table(i)
                If row Is Nothing Then Continue For
                If row.Any(Function(cell) Not String.IsNullOrWhiteSpace(cell)) Then
                    For Each cell In row
                        headers.Add((If(cell, "")).Trim())
                    Next
                    headerIndex = i
                    Exit For
                End If
            Next
            If headerIndex < 0 Then
                Throw New InvalidDataException("未找到表头行。")
            End If

            Dim sequenceIndex = FindHeaderIndex(headers, "序号")
            Dim codeIndex = FindHeaderIndex(headers, "项目编码")
            Dim nameIndex = FindHeaderIndex(headers, "项目名称")
            ' Alternate header spellings are accepted for the feature and unit columns.
            Dim featureIndex = FindHeaderIndex(headers, "项目特征描述", "特征描述")
            Dim unitIndex = FindHeaderIndex(headers, "单位", "计量单位")

            ' All five columns must exist, even though individual rows may leave the sequence cell
            ' empty.
            If sequenceIndex < 0 OrElse codeIndex < 0 OrElse nameIndex < 0 OrElse featureIndex < 0 OrElse unitIndex < 0 Then
                Throw New InvalidDataException("清单模板表必须包含：序号、项目编码、项目名称、项目特征描述、单位。")
            End If

            Dim rootNodes As New List(Of BillTemplateNode)()
            ' Holds the chain of open sections from a root down to the most recently read section;
            ' the last entry is where new items go.
            Dim treeStack As New List(Of BillTemplateNode)()
            Dim defaultNode As BillTemplateNode = Nothing
            For rowIndex = headerIndex + 1 To table.Count - 1
                Dim row = table(rowIndex)
                If row Is Nothing Then Continue For
                If row.Any(Function(cell) Not String.IsNullOrWhiteSpace(cell)) Then
                    Dim nodeLevel As Integer = 0
                    Dim nodeName As String = ""
                    If TryParseTreeNodeRow(row, sequenceIndex, nameIndex, nodeLevel, nodeName) Then
                        Dim node As New BillTemplateNode With {.Level = nodeLevel, .Name = nodeName}
                        ' Pops sections at the same or deeper level. With levels [1, 2] on the
                        ' stack, a new level-2 row pops the old level-2 node and becomes a child
                        ' of the level-1 node. A level-3 row read after [1] becomes a direct child
                        ' of level 1, even though no level 2 lies between them.
                        While treeStack.Count > 0 AndAlso treeStack(treeStack.Count - 1).Level >= nodeLevel
                            treeStack.RemoveAt(treeStack.Count - 1)
                        End While

                        ' An empty stack after popping means the section is a new root.
                        If treeStack.Count = 0 Then
                            rootNodes.Add(node)
                        Else
                            treeStack(treeStack.Count - 1).Children.Add(node)
                        End If
                        treeStack.Add(node)
                    Else
                        ' Any non-blank row that is not a section row is read as an item; cells
                        ' missing from a short row come back empty.
                        Dim item As New BillTemplateItem With {
                            .SequenceText = GetCell(row, sequenceIndex),
                            .ProjectCode = GetCell(row, codeIndex),
                            .ProjectName = GetCell(row, nameIndex),
                            .FeatureText = GetCell(row, featureIndex),
                            .UnitText = GetCell(row, unitIndex)
                        }
                        ' A row whose only text is in the sequence column is dropped, because
                        ' code, name, feature and unit are all blank.
                        If Not String.IsNullOrWhiteSpace(item.ProjectCode) OrElse
                           Not String.IsNullOrWhiteSpace(item.ProjectName) OrElse
                           Not String.IsNullOrWhiteSpace(item.FeatureText) OrElse
                           Not String.IsNullOrWhiteSpace(item.UnitText) Then
                            ' The stack stays non-empty once any section has been read, so only
                            ' items above the first section land in a synthetic level-1 root. That
                            ' root is created once and placed in the root list where the first
                            ' such item appears.
                            If treeStack.Count = 0 Then
                                If defaultNode Is Nothing Then
                                    defaultNode = New BillTemplateNode With {.Level = 1, .Name = "清单模板表"}
                                    rootNodes.Add(defaultNode)
                                End If
                                defaultNode.Items.Add(item)
                            Else
                                treeStack(treeStack.Count - 1).Items.Add(item)
                            End If
                        End If
                    End If
                End If
            Next

            Return rootNodes
        End Function

        ''' <summary>
        ''' Counts leading ASCII or full-width asterisks as the level. For example, "**砌筑工程" gives
        ''' level 2 and name "砌筑工程", while "1" or an empty cell returns False.
        ''' </summary>
        Private Shared Function TryParseTreeNodeRow(row As List(Of String), sequenceIndex As Integer, nameIndex As Integer, ByRef level As Integer, ByRef nodeName As String) As Boolean
            level = 0
            nodeName = ""

            Dim sequenceText = GetCell(row, sequenceIndex)
            If sequenceText.Length = 0 Then Return False
            While level < sequenceText.Length AndAlso (sequenceText(level) = "*"c OrElse sequenceText(level) = "＊"c)
                level += 1
            End While
            If level <= 0 Then Return False

            ' A cell of only asterisks, such as "**", takes its section name from the name column
            ' instead.
            nodeName = sequenceText.Substring(level).Trim()
            If nodeName.Length = 0 Then
                nodeName = GetCell(row, nameIndex)
            End If
            ' If both the text after the asterisks and the name cell are empty, the row is not a
            ' section. The caller then treats it as an item row and ignores the level set here.
            Return nodeName.Length > 0
        End Function

        ''' <summary>
        ''' Scans columns left to right and checks every alias for each one, so the leftmost column
        ''' matching any alias wins. Matching ignores case and the spaces removed by
        ''' NormalizeHeader.
        ''' </summary>
        Private Shared Function FindHeaderIndex(headers As List(Of String), ParamArray names() As String) As Integer
            If headers Is Nothing OrElse names Is Nothing Then Return -1
            For index = 0 To headers.Count - 1
                Dim normalized = NormalizeHeader(headers(index))
                For Each name In names
                    If String.Equals(normalized, NormalizeHeader(name), StringComparison.OrdinalIgnoreCase) Then
                        Return index
                    End If
                Next
            Next
            Return -1
        End Function

        Private Shared Function NormalizeHeader(value As String) As String
            ' Removes ASCII and full-width spaces anywhere in the header, so "项目 编码" matches
            ' "项目编码"; Trim then drops other edge whitespace.
            Return (If(value, "")).Replace(" ", "").Replace("　", "").Trim()
        End Function

        Private Shared Function GetCell(row As List(Of String), index As Integer) As String
            ' Out-of-range indexes return an empty string, so rows shorter than the header row are
            ' read without error.
            If row Is Nothing OrElse index < 0 OrElse index >= row.Count Then Return ""
            Return (If(row(index), "")).Trim()
        End Function

        ''' <summary>
        ''' Adds up the items in the given nodes and, recursively, in all their descendants. Section
        ''' rows themselves are not counted.
        ''' </summary>
        Private Shared Function CountItems(nodes As IEnumerable(Of BillTemplateNode)) As Integer
            Dim count As Integer = 0
            If nodes Is Nothing Then Return count
            For Each node In nodes
                If node Is Nothing Then Continue For
                count += node.Items.Count
                count += CountItems(node.Children)
            Next
            Return count
        End Function

        ''' <summary>
        ''' Writes depth first: the section row, then its own items, then its children. Items must
        ''' come before the children, because on import items attach to the last section read and
        ''' would otherwise fall under the final child.
        ''' </summary>
        Private Shared Sub AppendNodeRows(rows As List(Of List(Of String)), node As BillTemplateNode)
            If rows Is Nothing OrElse node Is Nothing Then Return

            ' A stored level of 0 or less is written as one asterisk, so that node imports again
            ' as a root-level section.
            Dim level = Math.Max(1, node.Level)
            Dim nodeName = (If(node.Name, "")).Trim()
            ' A node with a blank name gets no section row, so on import its items join whichever
            ' section row came before them.
            If nodeName.Length > 0 Then
                ' The section row carries the asterisks and the name in the sequence column, which
                ' is what TryParseTreeNodeRow reads back. The name column gets a copy of the name.
                rows.Add(CreateRow(New String("*"c, level) & nodeName, "", nodeName, "", ""))
            End If

            For Each item In node.Items
                If item Is Nothing Then Continue For
                rows.Add(CreateRow(item.SequenceText, item.ProjectCode, item.ProjectName, item.FeatureText, item.UnitText))
            Next

            For Each child In node.Children
                AppendNodeRows(rows, child)
            Next
        End Sub

        ''' <summary>
        ''' Rows that follow the same layout the import rules expect: a level-1 section, two level-2
        ''' sections, and three items.
        ''' </summary>
        Private Shared Sub AddSampleRows(rows As List(Of List(Of String)))
            If rows Is Nothing Then Return

            rows.Add(CreateRow("*土建工程", "", "土建工程", "", ""))
            rows.Add(CreateRow("**砌筑工程", "", "砌筑工程", "", ""))
            rows.Add(CreateRow("1", "010401001001", "不锈钢管", "1.安装部位：室内" & vbLf & "2.介质：给水" & vbLf & "3.材质、规格：示例；" & vbLf & "4.连接形式：卡压连接", "m"))
            rows.Add(CreateRow("2", "010402001001", "无缝钢管", "1.安装部位：室内" & vbLf & "2.介质：高温排水、冷凝排水" & vbLf & "3.材质、规格：示例；" & vbLf & "4.连接形式：焊接", "m"))
            rows.Add(CreateRow("**混凝土工程", "", "混凝土工程", "", ""))
            rows.Add(CreateRow("3", "010501001001", "垫层", "1.混凝土种类：示例；2.混凝土强度等级：示例", "m3"))
        End Sub

        ''' <summary>
        ''' Null values become empty strings, so every cell in the produced row is non-null.
        ''' </summary>
        Private Shared Function CreateRow(ParamArray values() As String) As List(Of String)
            Dim row = New List(Of String)()
            If values IsNot Nothing Then
                For Each value In values
                    row.Add(If(value, ""))
                Next
            End If
            Return row
        End Function

        ''' <summary>
        ''' Only the node and state tables are deleted here; it must run on the caller's open
        ''' transaction.
        ''' </summary>
        Private Shared Sub ClearAll(connection As SQLiteConnection, transaction As SQLiteTransaction)
            Using command = New SQLiteCommand("DELETE FROM bill_template_nodes;", connection, transaction)
                command.ExecuteNonQuery()
            End Using

            Using command = New SQLiteCommand("DELETE FROM bill_template_state;", connection, transaction)
                command.ExecuteNonQuery()
            End Using
        End Sub

        ''' <summary>
        ''' Inserts one node and reads its new rowid from the trailing SELECT in the same command.
        ''' That id becomes the node_id of its items and the parent_id of its children, which are
        ''' saved recursively in the same way.
        ''' </summary>
        Private Shared Sub SaveNode(connection As SQLiteConnection, transaction As SQLiteTransaction, node As BillTemplateNode, parentId As Long?, sortOrder As Integer)
            If node Is Nothing Then Return

            Dim nodeId As Long
            Using command = New SQLiteCommand("INSERT INTO bill_template_nodes(parent_id, sort_order, level, node_name) VALUES (@parentId, @sortOrder, @level, @nodeName); SELECT last_insert_rowid();", connection, transaction)
                ' Root nodes store NULL as parent_id; LoadNodes relies on this to find the roots.
                command.Parameters.AddWithValue("@parentId", If(parentId.HasValue, CType(parentId.Value, Object), DBNull.Value))
                command.Parameters.AddWithValue("@sortOrder", sortOrder)
                command.Parameters.AddWithValue("@level", node.Level)
                command.Parameters.AddWithValue("@nodeName", If(node.Name, ""))
                nodeId = Convert.ToInt64(command.ExecuteScalar(), CultureInfo.InvariantCulture)
            End Using

            For itemIndex = 0 To node.Items.Count - 1
                SaveItem(connection, transaction, nodeId, node.Items(itemIndex), itemIndex)
            Next

            For childIndex = 0 To node.Children.Count - 1
                SaveNode(connection, transaction, node.Children(childIndex), nodeId, childIndex)
            Next
        End Sub

        ''' <summary>
        ''' Null fields are stored as empty strings, so loading reads back "" rather than NULL for
        ''' them.
        ''' </summary>
        Private Shared Sub SaveItem(connection As SQLiteConnection, transaction As SQLiteTransaction, nodeId As Long, item As BillTemplateItem, sortOrder As Integer)
            If item Is Nothing Then Return

            Using command = New SQLiteCommand("INSERT INTO bill_template_items(node_id, sort_order, sequence_text, project_code, project_name, feature_text, unit_text) VALUES (@nodeId, @sortOrder, @sequenceText, @projectCode, @projectName, @featureText, @unitText);", connection, transaction)
                command.Parameters.AddWithValue("@nodeId", nodeId)
                command.Parameters.AddWithValue("@sortOrder", sortOrder)
                command.Parameters.AddWithValue("@sequenceText", If(item.SequenceText, ""))
                command.Parameters.AddWithValue("@projectCode", If(item.ProjectCode, ""))
                command.Parameters.AddWithValue("@projectName", If(item.ProjectName, ""))
                command.Parameters.AddWithValue("@featureText", If(item.FeatureText, ""))
                command.Parameters.AddWithValue("@unitText", If(item.UnitText, ""))
                command.ExecuteNonQuery()
            End Using
        End Sub

        Private Shared Sub UpsertState(connection As SQLiteConnection, transaction As SQLiteTransaction, stateKey As String, stateValue As String)
            ' ON CONFLICT(state_key) makes a repeated key overwrite its value. SQLite only accepts
            ' this when state_key has a unique or primary key constraint.
            Using command = New SQLiteCommand("INSERT INTO bill_template_state(state_key, state_value, updated_utc) VALUES (@stateKey, @stateValue, @updatedUtc) ON CONFLICT(state_key) DO UPDATE SET state_value = excluded.state_value, updated_utc = excluded.updated_utc;", connection, transaction)
                command.Parameters.AddWithValue("@stateKey", If(stateKey, ""))
                command.Parameters.AddWithValue("@stateValue", If(stateValue, ""))
                ' Each call takes its own UTC timestamp, so the row's updated_utc column can
                ' differ slightly from the value stored under the updated_utc key.
                command.Parameters.AddWithValue("@updatedUtc", DateTime.UtcNow.ToString("o", CultureInfo.InvariantCulture))
                command.ExecuteNonQuery()
            End Using
        End Sub

        ''' <summary>
        ''' Reads every node row in one query, without building any tree. In SQLite, NULL sorts
        ''' first, so root rows come before child rows, and siblings are ordered by sort_order, then
        ''' by id.
        ''' </summary>
        Private Shared Function LoadNodeRecords(connection As SQLiteConnection) As List(Of NodeRecord)
            Dim records = New List(Of NodeRecord)()
            Using command = New SQLiteCommand("SELECT id, parent_id, sort_order, level, node_name FROM bill_template_nodes ORDER BY parent_id, sort_order, id;", connection)
                Using reader = command.ExecuteReader()
                    While reader.Read()
                        Dim parentId As Long? = Nothing
                        If Not reader.IsDBNull(1) Then
                            parentId = reader.GetInt64(1)
                        End If

                        records.Add(New NodeRecord With {
                            .Id = reader.GetInt64(0),
                            .ParentId = parentId,
                            .SortOrder = reader.GetInt32(2),
                            .Level = reader.GetInt32(3),
                            .Name = If(reader.IsDBNull(4), "", reader.GetString(4))
                        })
                    End While
                End Using
            End Using
            Return records
        End Function

        ''' <summary>
        ''' Groups all item rows by node id in one pass. Because the query sorts by sort_order, then
        ''' id, each list keeps the order the items were saved in.
        ''' </summary>
        Private Shared Function LoadItemsByNode(connection As SQLiteConnection) As Dictionary(Of Long, List(Of BillTemplateItem))
            Dim result = New Dictionary(Of Long, List(Of BillTemplateItem))()
            Using command = New SQLiteCommand("SELECT node_id, sequence_text, project_code, project_name, feature_text, unit_text FROM bill_template_items ORDER BY node_id, sort_order, id;", connection)
                Using reader = command.ExecuteReader()
                    While reader.Read()
                        Dim nodeId = reader.GetInt64(0)
                        If Not result.ContainsKey(nodeId) Then
                            result(nodeId) = New List(Of BillTemplateItem)()
                        End If
                        result(nodeId).Add(New BillTemplateItem With {
                            .SequenceText = If(reader.IsDBNull(1), "", reader.GetString(1)),
                            .ProjectCode = If(reader.IsDBNull(2), "", reader.GetString(2)),
                            .ProjectName = If(reader.IsDBNull(3), "", reader.GetString(3)),
                            .FeatureText = If(reader.IsDBNull(4), "", reader.GetString(4)),
                            .UnitText = If(reader.IsDBNull(5), "", reader.GetString(5))
                        })
                    End While
                End Using
            End Using
            Return result
        End Function

        ''' <summary>
        ''' Picks the records whose ParentId equals parentId, keeping the query's order, and
        ''' attaches their items and recursively built children. Each call scans the whole list, and
        ''' a record whose parent id matches no loaded node is never reached from the roots.
        ''' </summary>
        Private Shared Function BuildNodes(records As List(Of NodeRecord), itemLookup As Dictionary(Of Long, List(Of BillTemplateItem)), parentId As Long?) As List(Of BillTemplateNode)
            Dim result = New List(Of BillTemplateNode)()
            If records Is Nothing Then Return result

            For Each record In records
                If record Is Nothing OrElse Not NullableEquals(record.ParentId, parentId) Then Continue For

                Dim node = New BillTemplateNode With {
                    .Level = record.Level,
                    .Name = record.Name
                }

                If itemLookup IsNot Nothing AndAlso itemLookup.ContainsKey(record.Id) Then
                    For Each item In itemLookup(record.Id)
                        node.Items.Add(item)
                    Next
                End If

                For Each child In BuildNodes(records, itemLookup, record.Id)
                    node.Children.Add(child)
                Next

                result.Add(node)
            Next

            Return result
        End Function

        ''' <summary>
        ''' Two empty values count as equal, which is how BuildNodes matches root records when
        ''' called with Nothing.
        ''' </summary>
        Private Shared Function NullableEquals(left As Long?, right As Long?) As Boolean
            If left.HasValue <> right.HasValue Then Return False
            If Not left.HasValue Then Return True
            Return left.Value = right.Value
        End Function

        ''' <summary>
        ''' Holds one row of bill_template_nodes exactly as read, before the rows are assembled into
        ''' BillTemplateNode objects.
        ''' </summary>
        Private NotInheritable Class NodeRecord
            Public Property Id As Long
            Public Property ParentId As Long?
            Public Property SortOrder As Integer
            Public Property Level As Integer
            Public Property Name As String
        End Class
    End Class
End Namespace
