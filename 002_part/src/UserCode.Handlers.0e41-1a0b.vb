' Event handlers for several Foxtable forms: permission-checked buttons, a column-picker panel, a
' print preview with grouped headers and merged cells, and tree views filled from the 单位树 and 货类树
' tables over the "ckgl" connection. Click_0e4126da stores the table suffix in Vars("str4") and
' fills CheckListBox1 with one checked item per data column. Click_0e7f27f7 reads that suffix and
' those check states by column position, so the picker must be filled first and kept in column
' order. The tree handlers rely on 标题ID codes where each level adds two characters, and Vars("开关")
' stops the goods tree from loading twice.
Option Compare Text
Imports System
Imports System.Math
Imports Foxtable
Imports Foxtable.Util
Imports System.Drawing

Partial Public Module UserCode

#Region "action_0e4126da"
    Public Sub Click_0e4126da(ByVal e As Foxtable.ControlEventArgs)
        '设置参数
        If Vars("权限").Contains("Excel") = False Then
            MsgBox("无操作权限,请联系管理员!", MsgBoxStyle.Information, "提示")
            Return
        End If
        ' The print preview builds the table name from this value, so it must be set before that
        ' handler runs.
        Vars("str4") = "Table5"
        Dim dt As Table = Tables("窗口1_" & Vars("str4"))
        Dim gbox As Foxtable.WinForm.Panel = e.Form.Controls("Panel4")


        ' With no data rows the panel stays as it is and only the message shows; otherwise each
        ' click toggles the panel and rebuilds the list.
        If dt.DataTable.DataRows.Count > 0 Then
            gbox.Visible = Not gbox.Visible

            '生成隐藏列表
            Dim cbox As Foxtable.WinForm.CheckedListBox = e.Form.Controls("CheckListBox1")
            cbox.Items.Clear()
            ' index starts at 0, so item positions match DataCols order; the preview reads check
            ' states by these same positions.
            Dim index As Integer
            For Each dc As DataCol In dt.DataTable.DataCols
                cbox.Items.Add(dc.Name)
                ' Every column starts checked, so by default all columns are printed.
                cbox.SetItemChecked(index, True)
                index += 1
            Next

        Else
            MsgBox("表中无有数据!", MsgBoxStyle.Information, "提示")
        End If
    End Sub
#End Region

#Region "action_0e4eac53"
    Public Sub Click_0e4eac53(ByVal e As Foxtable.ControlEventArgs)
        '退出
        Dim Tbl As Foxtable.Table = Tables("查询表.盘点明细")
        Tbl.Focus()
        ' Row 0 is removed Count times, which empties the table before the form closes, whatever
        ' its row count.
        For x As Integer = 0 To Tbl.Count - 1
            Tbl.Rows.Remove(0)
        Next
        e.Form.Close()
    End Sub
#End Region

#Region "action_0e7f27f7"
    Public Sub Click_0e7f27f7(ByVal e As Foxtable.ControlEventArgs)
        '表格打印预览
        Dim Tbl As Foxtable.Table = Tables("窗口1_" & Vars("str4"))
        Dim cbox As Foxtable.WinForm.CheckedListBox = e.Form.Controls("CheckListBox1")
        Dim newDt As DataTable = Tbl.DataTable
        '新配置
        ''''''''''''''''''

        Dim intActualRows, intLinesCount, intMaxRows, colIndex, cellWidth, t, i, istr, iPos, intPos As Integer '生成Table: , maxCelWidth 保存表格中最大单元格字符长度,intPos
        Dim strSplit, strSplit1, strText, strCmp, prevHeaderText As String '分割后字符串
        Dim strCellText, strPrinthead As String

        Dim mergeColCount As Foxtable.WinForm.NumericComboBox = e.Form.Controls("NumericComboBox1") '合并列数
        Dim rbox As Foxtable.WinForm.RadioButton = e.Form.Controls("RadioButton1")
        ' The merge count is compared with columns, because only columns with index up to this
        ' value get vertical merging.
        If mergeColCount.Value > Tbl.DataTable.DataCols.Count Then
            MsgBox("合并列数不能大于表列数!", MsgBoxStyle.Information, "提示")
            Return
        End If
        Dim headerHeight As Integer = e.Form.Controls("NumericComboBox2").value
        Dim rowHeight As Integer = e.Form.Controls("NumericComboBox3").value


        strCmp = ""
        ' A run of underscores, so Split("_") on it gives empty parts at each header level for the
        ' first column.
        prevHeaderText = "__________"

        Dim doc As PrintDoc = New PrintDoc()
        ' NumericComboBox4 sets how many page columns the document uses; values of 1 or less also
        ' decide where the TextBox8 title goes (here or the page header).
        For i = 0 To e.Form.Controls("NumericComboBox4").value - 1
            doc.Columns.Add()
        Next
        doc.PageSetting.LeftMargin = 10
        doc.PageSetting.RightMargin = 10
        doc.PageSetting.TopMargin = 5
        doc.PageSetting.BottomMargin = 5


        Dim tableTest As C1.C1Preview.RenderTable =
            New C1.C1Preview.RenderTable()
        '设置边框颜色
        tableTest.Style.GridLines.All = New C1.C1Preview.LineDef(e.Form.Controls("ColorLabel2").Color)
        ' 水平、垂直方向居中对齐
        tableTest.Style.TextAlignHorz = C1.C1Preview.AlignHorzEnum.Center
        tableTest.Style.TextAlignVert = C1.C1Preview.AlignVertEnum.Center
        tableTest.Style.Spacing.Top = 5
        ' When CheckBox5 is unchecked the table sizes itself to content and may split across pages
        ' horizontally.
        If e.Form.Controls("CheckBox5").Checked = False Then '设置计算表格Table宽带
            tableTest.Width = "Auto"
            tableTest.CanSplitHorz = True
        End If

        If e.Form.Controls("NumericComboBox4").value <= 1 Then
            Dim newline As C1.C1Preview.RenderText = New C1.C1Preview.RenderText
            newline.Text = e.Form.Controls("TextBox8").value
            newline.Style.Font = New System.Drawing.Font("宋体", 15, FontStyle.Bold)
            newline.Style.TextAlignHorz = C1.C1Preview.AlignHorzEnum.Center
            doc.Body.Children.Add(newline)

        End If
        doc.Body.Children.Add(tableTest)

        ' strPrinthead becomes ",name1,name2,…" and is later searched to count how many columns
        ' share a header part.
        For Each header As DataCol In newDt.DataCols
            strPrinthead = strPrinthead & "," & header.Name
            'max字符分割得到最大行数及相交列 为设置合并做准备
            iPos = header.Name.Split("_").Length - 1
            ' For example, "入库_数量" has one underscore, so the header takes rows 0 and 1 and data
            ' starts at row intLinesCount + 1.
            intLinesCount = Math.Max(intLinesCount, iPos)
        Next
        For Each tmpCol As DataCol In newDt.DataCols
            ' colIndex advances for every column, checked or not, so
            ' table columns stay aligned with the data columns.
            If cbox.GetItemChecked(colIndex) = True Then
                '数据添加
                strText = tmpCol.Name & "__________"
                ' Only the first header part is measured: "数量" gives t = 4 and "Qty" gives t = 3.
                For i = 1 To Len(strText.Split("_")(0))
                    istr = Asc(Mid(strText, i, 1))
                    If istr >= 0 And istr < 128 Then
                        t = t + 1
                    Else
                        t = t + 2
                    End If
                Next

                intPos = Math.Max(intPos, t)
                For i = 0 To intLinesCount
                    '设置固定行高
                    If headerHeight > 0 Then
                        tableTest.Rows(i).Height = headerHeight
                    End If

                    tableTest.Cells(i, colIndex).Text = strText.Split("_")(i) '添加标题各cell值
                    ' 如果一个单元格为空，则于上行合并。
                    If prevHeaderText.Split("_")(i) = strText.Split("_")(i) And
                        prevHeaderText.Split("_")(i) <> "" And colIndex < newDt.DataCols.Count And
                        (colIndex < 2 OrElse tableTest.Cells(i, colIndex - 2).Text <> strText.Split("_")(i)) Then
                        ' The span is the number of times this text appears in all column names.
                        ' For example, "入库_数量" and "入库_金额" give "入库" a span of 2 on the previous
                        ' column's cell. Only the group's second column sets it, where the group starts.
                        strSplit = strPrinthead.Replace(strText.Split("_")(i), "@")
                        tableTest.Cells(i, colIndex - 1).SpanCols = Len(strSplit) - Len(strSplit.Replace("@", ""))
                    End If
                Next
                ' Data rows start one row after the last header row.
                intActualRows = intLinesCount '加上运行前行数
                For Each row As DataRow In newDt.DataRows
                    ' intPos keeps the largest width over the header and every cell, and cellWidth
                    ' is cleared after each row.
                    strCellText = row(tmpCol)
                    For i = 1 To Len(strCellText)
                        istr = Asc(Mid(strCellText, i, 1))
                        If istr >= 0 And istr < 128 Then
                            cellWidth = cellWidth + 1
                        Else
                            cellWidth = cellWidth + 2
                        End If
                    Next
                    intPos = Math.Max(intPos, cellWidth)
                    intActualRows = intActualRows + 1
                    tableTest.Cells(intActualRows, colIndex).Text = strCellText
                    strSplit1 = ""
                    ' With RadioButton1 checked, the compared value joins columns 1 through
                    ' colIndex in this row, so a cell merges down only when those columns to its
                    ' left also match.
                    If colIndex > 1 And rbox.Checked = True Then
                        For i = 1 To colIndex
                            strSplit1 = strSplit1 & tableTest.Cells(intActualRows, i).Text
                        Next
                        strCellText = strSplit1
                    End If
                    ''2.向下比较，如果两行数据相同，合并向下合并，根据输入内容处理
                    If colIndex <= mergeColCount.Value Then
                        ' Runs are closed when the value changes or at the last data row. For
                        ' example, with one header level and values A, A, B in rows 2–4: row 2
                        ' opens a run (iPos 2, count 1), row 3 makes the count 2, and row 4 sets
                        ' SpanRows 2 on cell (2, col) and opens a new run for B.
                        If strCellText <> strCmp Or
                            intActualRows - intLinesCount = newDt.DataRows.Count Then
                            If strCellText = strCmp Then
                                intMaxRows = intMaxRows + 1
                            End If
                            ' Runs of empty text or "0" are never merged, and the first row of a
                            ' column has intMaxRows 0, so it sets no span.
                            If intMaxRows <> 0 And strCmp <> "" And strCmp <> "0" Then                     '合并Cell
                                tableTest.Cells(iPos, colIndex).SpanRows = intMaxRows
                            End If
                            strCmp = strCellText : iPos = intActualRows : intMaxRows = 1
                        Else
                            intMaxRows = intMaxRows + 1
                        End If
                    End If
                    '设置固定行高
                    If rowHeight > 0 Then
                        tableTest.Rows(intActualRows).Height = rowHeight
                    End If
                    cellWidth = 0
                Next
                ' A column with no text on the last header row has its last header cell spanning
                ' down to the last header row.
                If tableTest.Cells(intLinesCount, colIndex).Text = "" Then
                    tableTest.Cells(tmpCol.Name.Split("_").Length - 1, colIndex).SpanRows = intLinesCount + 2 - tmpCol.Name.Split("_").Length
                End If
                ' For example, intPos 4 gives a width of (4 + 2.5) × 1.8 = 11.7.
                tableTest.Cols(colIndex).Width = (intPos + 2.5) * 1.8
            Else
                ' Unchecked columns stay in the table with zero width, so column indexes keep
                ' lining up with data columns.
                tableTest.Cols(colIndex).Width = 0
            End If

            ' The new text is put in front, so Split("_")(i) on this value reads the header parts
            ' of the last checked column.
            prevHeaderText = strText & prevHeaderText

            ' These are reset per column so widths and runs of equal cells do not carry over to the
            ' next column.
            intPos = 0
            t = 0
            strCmp = ""
            intMaxRows = 0
            colIndex = colIndex + 1
            intActualRows = intLinesCount
        Next

        '标题
        Dim HeaderTable As C1.C1Preview.RenderTable = New C1.C1Preview.RenderTable()

        HeaderTable.Cells(0, 0).Text = e.Form.Controls("TextBox2").value ' 标题
        ' With one page column the title is printed above the table as body text, so the page
        ' header shows the number in TextBox3 instead; otherwise the TextBox8 title goes in the
        ' header's center cell.
        If e.Form.Controls("NumericComboBox4").value <= 1 Then
            HeaderTable.Cells(0, 1).Text = e.Form.Controls("TextBox3").value ' 单号
            HeaderTable.Style.FontSize = 9
        Else
            HeaderTable.Cells(0, 1).Text = e.Form.Controls("TextBox8").value
            HeaderTable.Style.Font = New System.Drawing.Font("宋体", 15, FontStyle.Bold)
        End If

        HeaderTable.Cells(0, 2).Text = e.Form.Controls("TextBox4").value ' 页数
        '设置左、中、右对齐
        HeaderTable.Cols(0).Style.TextAlignHorz = C1.C1Preview.AlignHorzEnum.Left
        HeaderTable.Cols(1).Style.TextAlignHorz = C1.C1Preview.AlignHorzEnum.Center
        HeaderTable.Cols(2).Style.TextAlignHorz = C1.C1Preview.AlignHorzEnum.Right
        '设置边框
        If e.Form.Controls("CheckBox2").Checked = True Then
            HeaderTable.Style.Borders.Bottom = C1.C1Preview.LineDef.Default
        End If
        HeaderTable.CellStyle.Spacing.Bottom = 0.5
        doc.PageHeader = HeaderTable

        Dim FootTable As C1.C1Preview.RenderTable = New C1.C1Preview.RenderTable()
        FootTable.Cells(0, 0).Text = e.Form.Controls("TextBox5").value ' 制单人
        FootTable.Cells(0, 1).Text = e.Form.Controls("TextBox6").value ' 审核人
        FootTable.Cells(0, 2).Text = e.Form.Controls("TextBox7").value
        FootTable.Cols(0).Style.TextAlignHorz = C1.C1Preview.AlignHorzEnum.Left
        FootTable.Cols(1).Style.TextAlignHorz = C1.C1Preview.AlignHorzEnum.Center
        FootTable.Cols(2).Style.TextAlignHorz = C1.C1Preview.AlignHorzEnum.Right
        If e.Form.Controls("CheckBox3").Checked = True Then
            FootTable.Style.Borders.Top = C1.C1Preview.LineDef.Default
        End If
        FootTable.CellStyle.Spacing.Bottom = 0.5
        FootTable.Style.FontSize = 9
        doc.PageFooter = FootTable


        '标题行高亮
        tableTest.RowGroups(0, intLinesCount + 1).Header = C1.C1Preview.TableHeaderEnum.All
        tableTest.RowGroups(0, intLinesCount + 1).Style.BackColor = e.Form.Controls("ColorLabel1").Color
        doc.Preview()

    End Sub
#End Region

#Region "action_0f184c91"
    Public Sub Click_0f184c91(ByVal e As Foxtable.ControlEventArgs)
        '取消
        e.Form.Close()
        Return
    End Sub
#End Region

#Region "action_0f91a844"
    Public Sub BeforeExpandNode_0f91a844(ByVal e As Foxtable.TreeViewEventArgs)
        Dim tv As Foxtable.WinForm.TreeView = e.Form.Controls("TreeView1")
        Dim node As Foxtable.WinForm.TreeNode = e.Node
        node.Nodes.Clear() '清除子节点
        Dim cmd As New SQLCommand() '创建命令对象。
        cmd.ConnectionName = "ckgl" '设置连接名称。
        ' In SQL LIKE each "_" matches exactly one character, so this selects the IDs exactly two
        ' characters longer than the expanded node's name, its direct children. Quotes are doubled
        ' so the key stays a valid literal.
        cmd.CommandText = "Select * From [单位树] where 标题ID like '" & node.Name.Replace("'", "''") & "__' " '设置查询语句，字符串必须在sql语句外时添加单引号或双引号，字符串内的单引号或双引号必须重复输入。
        Dim dt As DataTable = cmd.ExecuteReader() '执行查询。

        For Each row As DataRow In dt.DataRows '遍历结果
            Dim key As String = row("标题ID") '获取主键
            Dim name As String = row("标题") '获取名称
            ' Grandchildren are loaded as well so that each new child node already has entries
            ' under it and can be expanded in turn.
            Dim subnode = node.Nodes.Add(key, name) '添加下级节点
            cmd.CommandText = "Select * From [单位树] where 标题ID like '" & key.Replace("'", "''") & "__' " '设置查询语句，字符串必须在sql语句外时添加单引号或双引号，字符串内的单引号或双引号必须重复输入。
            Dim dt2 As DataTable = cmd.ExecuteReader() '执行查询。
            For Each row2 As DataRow In dt2.DataRows '遍历结果
                key = row2("标题ID") '获取主键
                name = row2("标题") '获取名称
                subnode.Nodes.Add(key, name) '添加下级节点
            Next

        Next
    End Sub
#End Region

#Region "action_0f91a844"
    Public Sub NodeMouseDoubleClick_0f91a844(ByVal e As Foxtable.TreeViewEventArgs)
        With e.Form
            .Controls("TreeView1").Visible = False
            ' FullPath joins the node texts from the root down, so TextBox3 gets the whole path to
            ' the chosen unit. Focus then moves to TextBox1.
            .Controls("TextBox3").value = .Controls("TreeView1").SelectedNode.FullPath
            e.Form.Controls("TextBox1").Select()
        End With
    End Sub
#End Region

#Region "action_0f91a844"
    Public Sub Leave_0f91a844(ByVal e As Foxtable.ControlEventArgs)

        ' Leaving the tree hides it again; the buttons below show it and give it focus.
        e.Form.Controls("TreeView1").Visible = False

    End Sub
#End Region

#Region "action_101a7cfb"
    Public Sub Click_101a7cfb(ByVal e As Foxtable.ControlEventArgs)
        '退出窗体
        e.Form.Close()
    End Sub
#End Region

#Region "action_12f28b2f"
    Public Sub AfterLoad_12f28b2f(ByVal e As Foxtable.FormEventArgs)
        ' This reads the "参数设置" form's TreeView2, so that form must be open with a node selected
        ' or SelectedNode is Nothing.
        Dim tv As Foxtable.WinForm.TreeView = Forms("参数设置").Controls("TreeView2")
        e.Form.Controls("TextBox1").value = tv.SelectedNode.Text
    End Sub
#End Region

#Region "action_16b1acd1"
    Public Sub Click_16b1acd1(ByVal e As Foxtable.ControlEventArgs)
        If Vars("权限").Contains("入库信息添加") = False Then
            MsgBox("无操作权限,请联系管理员!", MsgBoxStyle.Information, "提示")
            Return
        End If
        Dim tbl As Table = Tables("窗口1_Table3")
        ' With an empty Table3 the button does nothing and shows no message.
        If tbl.Count = 0 Then '如果没有数据行，则退出
            Return
        End If
        '打开编辑窗体
        Vars("str100") = "入库"
        Forms("出入库改").Open()
    End Sub
#End Region

#Region "action_173b0eb1"
    Public Sub Click_173b0eb1(ByVal e As Foxtable.ControlEventArgs)
        e.Form.Controls("TreeView1").Visible = True
        e.Form.Controls("TreeView1").Select()
    End Sub
#End Region

#Region "action_173b0eb1"
    Public Sub MouseEnter_173b0eb1(ByVal e As Foxtable.ControlEventArgs)
        Dim tv As Foxtable.WinForm.TreeView = e.Form.Controls("TreeView1")
        ' The unit tree loads only while it is empty, so later mouse entries keep the nodes
        ' already built.
        If Not tv.Nodes.Count = 0 Then Return
        Dim cmd As New SQLCommand() '创建命令对象。
        cmd.ConnectionName = "ckgl" '设置连接名称。
        tv.Nodes.Clear() '清除子节点
        ' The pattern "__" selects the two-character root IDs.
        cmd.CommandText = "Select * From [单位树] where 标题ID like '__' " '设置查询语句，字符串必须在sql语句外时添加单引号或双引号，字符串内的单引号或双引号必须重复输入。
        Dim dt As DataTable = cmd.ExecuteReader() '执行查询。
        For Each row As DataRow In dt.DataRows '遍历结果
            Dim key As String = row("标题ID") '获取主键
            Dim name As String = row("标题") '获取名称
            Dim subnode = tv.Nodes.Add(key, name) '添加下级节点
            cmd.CommandText = "Select * From [单位树] where 标题ID like '" & key.Replace("'", "''") & "__' " '设置查询语句，字符串必须在sql语句外时添加单引号或双引号，字符串内的单引号或双引号必须重复输入。
            dt = cmd.ExecuteReader() '执行查询。
            For Each row2 As DataRow In dt.DataRows '遍历结果
                key = row2("标题ID") '获取主键
                name = row2("标题") '获取名称
                subnode.Nodes.Add(key, name) '添加下级节点
                cmd.CommandText = "Select * From [单位树] where 标题ID like '" & key.Replace("'", "''") & "__' " '设置查询语句，字符串必须在sql语句外时添加单引号或双引号，字符串内的单引号或双引号必须重复输入。
                dt = cmd.ExecuteReader() '执行查询。
            Next
        Next

        Return

    End Sub
#End Region

#Region "action_1a0b558f"
    Public Sub Click_1a0b558f(ByVal e As Foxtable.ControlEventArgs)
        e.Form.Controls("TreeView1").Visible = True
        e.Form.Controls("TreeView1").Select()
    End Sub
#End Region

#Region "action_1a0b558f"
    Public Sub MouseEnter_1a0b558f(ByVal e As Foxtable.ControlEventArgs)

        ' Vars("开关") is set to 1 after the first load, so later mouse entries skip the queries and
        ' keep the goods tree as built.
        If Vars("开关") > 0 Then Return

        Dim cmd As New SQLCommand() '创建命令对象。
        cmd.ConnectionName = "ckgl" '设置连接名称。
        Dim tv As WinForm.TreeView = e.Form.Controls("TreeView1")

        tv.Nodes.Clear() '清除子节点
        ' As with the unit tree, roots are the two-character IDs and each level below adds two
        ' characters.
        cmd.CommandText = "Select * From [货类树] where 标题ID like '__' " '设置查询语句，字符串必须在sql语句外时添加单引号或双引号，字符串内的单引号或双引号必须重复输入。
        Dim dt As DataTable = cmd.ExecuteReader() '执行查询。
        For Each row As DataRow In dt.DataRows '遍历结果
            Dim key As String = row("标题ID") '获取主键
            Dim name As String = row("标题") '获取名称
            Dim subnode = tv.Nodes.Add(key, name) '添加下级节点
            cmd.CommandText = "Select * From [货类树] where 标题ID like '" & key.Replace("'", "''") & "__' " '设置查询语句，字符串必须在sql语句外时添加单引号或双引号，字符串内的单引号或双引号必须重复输入。
            dt = cmd.ExecuteReader() '执行查询。
            For Each row2 As DataRow In dt.DataRows '遍历结果
                key = row2("标题ID") '获取主键
                name = row2("标题") '获取名称
                subnode.Nodes.Add(key, name) '添加下级节点
                cmd.CommandText = "Select * From [货类树] where 标题ID like '" & key.Replace("'", "''") & "__' " '设置查询语句，字符串必须在sql语句外时添加单引号或双引号，字符串内的单引号或双引号必须重复输入。
                dt = cmd.ExecuteReader() '执行查询。
            Next
        Next

        Vars("开关") = 1

    End Sub
#End Region

End Module
