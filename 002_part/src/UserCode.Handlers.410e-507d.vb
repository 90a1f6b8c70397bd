' Event handlers for a warehouse program's Foxtable forms, all running SQL through the "ckgl"
' connection. They add category nodes to TreeView2 and the 货类树 table, refill combo boxes from the
' database, query and delete stock records, build stocktake numbers from the 设置 table, and step
' through goods to show their stock. They share state through Vars entries and the module's
' inverted flag. Vars("str100") picks root-node versus child-node adding and 入库 versus other
' queries. Vars("str1") carries the current goods code. Option Compare Text makes every string
' comparison here case-insensitive.
Option Compare Text

Imports Foxtable
Imports Foxtable.WinForm

Partial Public Module UserCode

    '添加
    '添加
    Sub Click_410e7a50(ByVal e As ControlEventArgs)
        ' "根" adds a top-level node; anything else adds a child under the selected node. In both
        ' cases a checked CheckBox1 keeps the form open for more entries, and unchecked closes it
        ' after one.
        If Vars("str100") = "根" Then

            Dim cb As CheckBox = e.Form.Controls("CheckBox1")

            If cb.Checked Then
                Dim tree As TreeView = Forms("参数设置").Controls("TreeView2")

                Dim sql As New SQLCommand
                sql.ConnectionName = "ckgl"
                sql.CommandText = "select Count(节点) from [货类树] where 节点 = 0"
                ' The next root ID is the count of rows with 节点 = 0, plus one, padded to two
                ' digits. With 3 roots, i = 4 and s = "04"; past 99 the ID grows to three digits.
                Dim i As Integer = sql.ExecuteScalar + 1
                Dim s As String = Format(i, "00")

                Dim tx As TextBox = e.Form.Controls("TextBox1")

                ' The tree node's key is the same s that is stored as 标题ID, so later child lookups
                ' can use the node's Name as the database ID prefix.
                Dim n As TreeNode = tree.Nodes.Add(s, tx.Value)

                tree.SelectedNode = n

                '添加节点到SQL数据表
                sql.CommandText = "Insert Into [货类树] (标题ID,标题,节点,节点位) Values('" & s & "','" & Replace(CStr(tx.Value), "'", "''") & "',0," & i & ")"

                sql.ExecuteNonQuery()

                ' Clearing and refocusing the box lets the next name be typed straight away in
                ' batch mode.
                tx.Value = ""
                tx.Select()
            Else
                Dim tree As TreeView = Forms("参数设置").Controls("TreeView2")

                Dim sql As New SQLCommand
                sql.ConnectionName = "ckgl"
                sql.CommandText = "select Count(节点) from [货类树] where 节点 = 0"
                Dim i As Integer = sql.ExecuteScalar + 1
                Dim s As String = Format(i, "00")

                Dim tx As TextBox = e.Form.Controls("TextBox1")

                Dim n As TreeNode = tree.Nodes.Add(s, tx.Value)

                tree.SelectedNode = n

                '添加节点到SQL数据表
                sql.CommandText = "Insert Into [货类树] (标题ID,标题,节点,节点位) Values('" & s & "','" & Replace(CStr(tx.Value), "'", "''") & "',0," & i & ")"

                sql.ExecuteNonQuery()

                tx.Value = ""
                ' Single-entry mode closes the dialog after the insert.
                e.Form.Close()
            End If


        Else
            Dim cb As CheckBox = e.Form.Controls("CheckBox1")

            If cb.Checked Then
                Dim tree As TreeView = Forms("参数设置").Controls("TreeView2")

                Dim sql As New SQLCommand
                sql.ConnectionName = "ckgl"

                ' A node must be selected in TreeView2, otherwise reading .Name throws.
                Dim 根据节点 As TreeNode = tree.SelectedNode
                Dim 根据节点标题ID As String = 根据节点.Name
                ' Root nodes have Level 0 and are stored with 节点 = 0, so Level + 1 keeps the
                ' stored depth matching the tree depth.
                Dim 下一级级别 As Integer = 根据节点.Level + 1

                '计算选中节点的子节点数量
                sql.CommandText = "select Count(节点) from [货类树] where 标题ID like '" & 根据节点标题ID & "__'"

                ' In LIKE, each "_" matches exactly one character, so parentID & "__" counts only
                ' direct children. For parent "04" with "0401" and "0402", i = 3 and the new ID is
                ' "0403".
                Dim i As Integer = sql.ExecuteScalar + 1

                Dim s As String = Format(i, "00")

                Dim tx As TextBox = e.Form.Controls("TextBox1")

                根据节点.Nodes.Add(根据节点标题ID & s, tx.Value)
                sql.CommandText = "Insert Into [货类树] (标题ID,标题,节点,节点位) Values('" & 根据节点标题ID & s & "','" & Replace(CStr(tx.Value), "'", "''") & "'," & 下一级级别 & "," & i & ")"
                sql.ExecuteNonQuery()

                ' The selection is not moved to the new child, so the parent is re-read and
                ' expanded to show it.
                tx.Value = ""
                tx.Select()
                根据节点 = tree.SelectedNode
                根据节点.Expand()

            Else
                Dim tree As TreeView = Forms("参数设置").Controls("TreeView2")

                Dim sql As New SQLCommand
                sql.ConnectionName = "ckgl"

                Dim 根据节点 As TreeNode = tree.SelectedNode
                Dim 根据节点标题ID As String = 根据节点.Name
                Dim 下一级级别 As Integer = 根据节点.Level + 1

                '计算选中节点的子节点数量
                sql.CommandText = "select Count(节点) from [货类树] where 标题ID like '" & 根据节点标题ID & "__'"

                Dim i As Integer = sql.ExecuteScalar + 1

                Dim s As String = Format(i, "00")

                Dim tx As TextBox = e.Form.Controls("TextBox1")

                根据节点.Nodes.Add(根据节点标题ID & s, tx.Value)
                sql.CommandText = "Insert Into [货类树] (标题ID,标题,节点,节点位) Values('" & 根据节点标题ID & s & "','" & Replace(CStr(tx.Value), "'", "''") & "'," & 下一级级别 & "," & i & ")"
                sql.ExecuteNonQuery()

                tx.Value = ""
                根据节点 = tree.SelectedNode
                根据节点.Expand()
                e.Form.Close()
            End If

        End If

    End Sub

    '窗口装载后
    '设置查询表
    Sub AfterLoad_413dc85b(ByVal e As FormEventArgs)


        ' Starts with the second panel hidden.
        e.Form.Controls("SplitContainer1").Panel2Collapsed = True

        ' Opens view kc1 in the query table, loads only 往来单位 rows with a non-empty 单位类型, then
        ' makes the grid read-only.
        With Tables("查询表.往来单位")
            .OpenView("kc1")
            DataTables("往来单位").LoadFilter = "[单位类型] <> ''"
            DataTables("往来单位").Load(True)

            .AllowEdit = False

        End With

    End Sub

    '鼠标进入时
    Sub MouseEnter_416eacea(ByVal e As ControlEventArgs)
        ' Rerun on every mouse entry so newly added warehouses appear. Clearing first avoids
        ' duplicate items.
        Dim sql As New SQLCommand
        sql.ConnectionName = "ckgl"
        sql.CommandText = "Select 库名 From [仓库信息] where 库名 <> ''"

        Dim dt As DataTable = sql.ExecuteReader
        Dim cb2 As ComboBox = e.Form.Controls("ComboBox2")
        cb2.Items.Clear()

        For Each dr As DataRow In dt.DataRows
            cb2.Items.Add(dr("库名"))
        Next
    End Sub

    '删除
    Sub Click_42f5b900(ByVal e As ControlEventArgs)

        ' The permission check is a substring test on the Vars("权限") string.
        If Vars("权限").Contains("出库信息添加") = False Then
            MsgBox("无操作权限,请联系管理员!", MsgBoxStyle.Information, "提示")
            Exit Sub
        End If

        Dim t As Table = Tables("窗口1_Table4")
        ' AndAlso skips the confirmation prompt when the table is empty.
        If t.Count > 0 AndAlso MsgBox("确认删除选中的记录?", MsgBoxStyle.Information + MsgBoxStyle.OkCancel, "提示") = MsgBoxResult.Ok Then
            Dim r As Row = t.Current
            Dim sql As New SQLCommand
            sql.ConnectionName = "ckgl"
            ' The header in 出入库 and the detail lines in 出入库明细 are deleted by the same 单号, with
            ' single quotes doubled.
            sql.CommandText = "DELETE FROM [出入库] WHERE 单号 = '" & Replace("" & r("单号"), "'", "''") & "'"
            '删除数据
            sql.ExecuteNonQuery()
            sql.CommandText = "DELETE FROM [出入库明细] WHERE 单号 = '" & Replace("" & r("单号"), "'", "''") & "'"
            '删除数据
            sql.ExecuteNonQuery()

            Dim tree As TreeView = Forms("窗口1").Controls("TreeView3")
            ' Needs at least one node in TreeView3.
            tree.SelectedNode = tree.Nodes(0)

            ' Reloads outgoing records through the XPCK procedure, then renumbers 序号 from 1 in
            ' display order.
            sql.CommandText = "execute XPCK '出库'"
            t.DataSource = sql.ExecuteReader
            For i As Integer = 1 To t.Count
                Dim rr As Row = t.Rows(i - 1)
                rr("序号") = "" & i
            Next
            t.AutoSizeCols(2)
        End If

    End Sub

    '全选
    Sub Click_42f6a926(ByVal e As ControlEventArgs)

        If Vars("权限").Contains("Excel") = False Then
            MsgBox("无操作权限,请联系管理员!", MsgBoxStyle.Information, "提示")
            Exit Sub
        End If

        ' Setting str4 here means any later code reading it sees Table1.
        Vars("str4") = "Table1"
        Dim t As Table = Tables("窗口1_" & Vars("str4"))

        Dim columnPanel As Panel = e.Form.Controls("Panel4")

        If t.DataTable.DataRows.Count > 0 Then
            ' The panel's visibility toggles on each click, but the column list is rebuilt either
            ' way.
            columnPanel.Visible = Not columnPanel.Visible

            Dim list As CheckedListBox = e.Form.Controls("CheckListBox1")

            list.Items.Clear()
            Dim i As Integer


            ' i starts at 0 and follows the index of the item just added, so every column name is
            ' listed checked.
            For Each col As DataCol In t.DataTable.DataCols
                list.Items.Add(col.Name)
                list.SetItemChecked(i, True)
                i += 1

            Next
        Else
            MsgBox("表中无有数据!", MsgBoxStyle.Information, "提示")

        End If


    End Sub

    '鼠标进入时
    Sub MouseEnter_4618a116(ByVal e As ControlEventArgs)
        Dim sql As New SQLCommand
        sql.ConnectionName = "ckgl"
        sql.CommandText = "Select 姓名 From [员工信息] where 姓名 <> ''"

        Dim dt As DataTable = sql.ExecuteReader
        Dim cb2 As ComboBox = e.Form.Controls("ComboBox6")
        cb2.Items.Clear()

        For Each dr As DataRow In dt.DataRows
            cb2.Items.Add(dr("姓名"))
        Next
    End Sub

    ''' <summary>
    ''' One module-level flag, so every control wired to this handler shares and flips the same
    ''' state.
    ''' </summary>
    Dim inverted As Boolean
    '反填充
    Sub DoubleClick_46c2e312(ByVal e As ControlEventArgs)

        If inverted Then
            inverted = False
        Else
            inverted = True
        End If
        e.Sender.Inverted = inverted


    End Sub

    '查询
    Sub Click_48e3ba5d(ByVal e As ControlEventArgs)
        Dim f As Form = e.Form

        ' controlNames and conditionTemplates pair up by position: the nth control fills placeholder
        ' @$n in the nth comma-separated fragment, so both lists must keep the same order and count.
        Dim controlNames As String = "TextBox4,ComboBox4,ComboBox2,ComboBox5,ComboBox6,TextBox1,TextBox3,DateTimePicker1,DateTimePicker2"
        ' The select ends inside an open quote, which is closed after Vars("str100") is appended
        ' below.
        Dim selectSql As String = "select 序号, 类型, 单号, 日期, 仓库名称, 部门, 对方单位, 经办人, 总金额, 商品名称,备注 from XPCKA where 出入库 = '"
        ' This fragment must contain no comma, because conditionTemplates is split on commas and a
        ' comma here would shift every later placeholder.
        Dim codeCondition As String = "单号 in (select 单号 from 出入库明细 where 货品编码 = '@$5')"
        Dim conditionTemplates As String = "单号='@$0',类型= '@$1',仓库名称= '@$2',对方单位= '@$3',经办人= '@$4'," & codeCondition & ",部门= '@$6',日期 >= #@$7#,日期 <= #@$8#"
        Dim whereClause As String
        Dim tableName As String
        Dim n As Integer

        ' A control with no value adds no condition, but n still advances. Control number n
        ' therefore always maps to template number n.
        For Each c As String In controlNames.Split(",")
            If f.Controls(c).Value IsNot Nothing Then
                ' With CheckBox1 checked, the first template "单号='@$0'" becomes a partial match.
                ' Its "='@$0" is swapped for " like '%value%", so input ABC gives "单号 like
                ' '%ABC%'".
                If n = 0 And f.Controls("CheckBox1").Checked Then
                    whereClause &= " AND " & conditionTemplates.Split(",")(n).Replace("='@$" & n, " like '%" & Replace("" & f.Controls(c).Value, "'", "''") & "%")
                Else
                    ' Plain substitution of "@$n" with the quote-doubled value. All indexes stay
                    ' below 10, so "@$1" cannot match inside another placeholder.
                    whereClause &= " AND " & conditionTemplates.Split(",")(n).Replace("@$" & n, Replace("" & f.Controls(c).Value, "'", "''"))
                End If
            End If

            n += 1
        Next

        ' "入库" results go to Table3 and everything else to Table4. The same str100 value also
        ' filters the 出入库 column.
        If Vars("str100") = "入库" Then
            tableName = "Table3"
        Else
            tableName = "Table4"
        End If

        Dim sql As New SQLCommand
        sql.ConnectionName = "ckgl"

        Dim table As Table = Tables("窗口1_" & tableName)
        sql.CommandText = selectSql & Vars("str100") & "'" & whereClause

        table.DataSource = sql.ExecuteReader

        ' n is reused as the 1-based row number for 序号.
        For n = 1 To table.Count
            Dim row As Row = table.Rows(n - 1)
            row("序号") = "" & n
        Next

        table.AutoSizeCols(2)
    End Sub

    '保存
    Sub Click_4978d0fe(ByVal e As ControlEventArgs)
        DataTables("往来单位").Save()
    End Sub

    '返回
    Sub Click_4ced7343(ByVal e As ControlEventArgs)

        Dim t As Table = Tables("查询表.仓库信息")

        ' CanUndo signals unsaved edits. OK reloads 仓库信息 with the [关联] = '' filter before the form
        ' closes.
        If t.CanUndo = True Then
            If MsgBox("已修改记录,是否保存?", MsgBoxStyle.Information + MsgBoxStyle.OkCancel, "提示") = MsgBoxResult.Ok Then
                DataTables("仓库信息").LoadFilter = "[关联] = ''"
                DataTables("仓库信息").Load(True)
            End If
        Else
            t.Focus()

            ' The bound is fixed from the starting count, so removing index 0 that many times
            ' empties the grid.
            For i As Integer = 0 To t.Count - 1
                t.Rows.Remove(0)
            Next
        End If

        e.Form.Close()
    End Sub

    '选择时间段
    Sub TextChanged_4d28e446(ByVal e As ControlEventArgs)
        Dim t As Table = Tables("窗口1_Table3")
        ' "全部" and "近10笔" filter on 序号, which depends on the query handlers having numbered rows
        ' 1..n. The other choices compare 日期 against today minus the period.
        Select Case e.Sender.text
            Case "全部"
                t.Filter = "[序号] > 0"
            Case "近10笔"
                t.Filter = "[序号] <= 10"
            Case "近一月"
                t.Filter = "[日期] >= '" & Today.AddMonths(-1) & "'"
            Case "近三月"
                t.Filter = "[日期] >= '" & Today.AddMonths(-3) & "'"
            Case "近一年"
                t.Filter = "[日期] >= '" & Today.AddYears(-1) & "'"
            Case "近三年"
                t.Filter = "[日期] >= '" & Today.AddYears(-3) & "'"
        End Select
    End Sub

    '存放位置
    Sub Click_4dc51bc6(ByVal e As ControlEventArgs)
        DataTables("库存").LoadFilter = "[关联] = ''"
        DataTables("库存").Load(True)
        e.Form.Close()
    End Sub

    '单号
    '单号
    Sub ValueChanged_4fa25a11(ByVal e As ControlEventArgs)

        ' An empty date defaults to today before the number is built.
        If e.Sender.value Is Nothing Then
            e.Sender.value = Date.Today
        End If
        Dim sql As New SQLCommand
        sql.ConnectionName = "ckgl"
        sql.CommandText = "select 单据前缀 From [设置] where 名称 = '全局参数' and 方向 = '生成单号'"
        Dim autoNumber As String = CStr(sql.ExecuteScalar)
        ' Numbers are generated only when the global setting reads "True".
        If autoNumber = "True" Then
            sql.CommandText = "select 单据前缀 From [设置] where 方向 = '盘点'"
            Dim prefix As String = CStr(sql.ExecuteScalar)

            sql.CommandText = "select 单据前缀 From [设置] where 名称 = '单号规则' and 方向 = '1'"
            Dim datePattern As String = CStr(sql.ExecuteScalar)

            sql.CommandText = "select 单据前缀 From [设置] where 名称 = '单号规则' and 方向 = '2'"
            Dim seqPattern As String = CStr(sql.ExecuteScalar)

            ' An empty 库存盘点 gives 0, so the first number's sequence part formats 1.
            sql.CommandText = "select IIF(ISNULL(MAX(_Identify)),0,MAX(_Identify)) From [库存盘点]"
            Dim maxId As String = CStr(sql.ExecuteScalar)


            ' Number = 盘点 prefix + date formatted by rule 1 + (highest stocktake row ID + 1) formatted
            ' by rule 2; with rule 2 "000" and highest ID 12 the tail is "013".
            e.Form.Controls("TextBox2").value = prefix & Format(e.Form.Controls("DateTimePicker1").value, datePattern) & Format(maxId + 1, seqPattern)
        End If
    End Sub

    '库存
    Sub Click_507d51ed(ByVal e As ControlEventArgs)
        Dim f As Form = e.Form

        Dim t As Table = Tables("窗口1_Table1")

        ' Acts as a "next" button: it moves one row down and does nothing on the last row.
        If t.Position = t.Count - 1 Then Exit Sub
        t.Position = t.Position + 1

        Dim r As Row = t.Current

        ' str1 holds the goods code used for the CKKCA call and stamped on each stock row.
        Vars("str1") = r("货品编码")

        Dim tt As Table = Tables("查询表.库存")
        tt.Focus()

        Dim i As Integer
        ' The loop bound is fixed at the start, so removing row 0 each time clears the query
        ' table.
        For i = 0 To tt.Count - 1
            tt.Rows.Remove(0)
        Next


        Dim sql As New SQLCommand
        sql.ConnectionName = "ckgl"
        sql.CommandText = "execute CKKCA '" & Replace("" & Vars("str1"), "'", "''") & "'"

        Dim ta As DataTable = sql.ExecuteReader
        For Each r2 As DataRow In ta.DataRows
            ' Each warehouse row returned by CKKCA becomes one new row, copying its location and
            ' its initial and current stock.
            Dim r3 As Row = Tables("查询表.库存").Rows.AddNew(1)
            r3("仓库名称") = r2("仓库")
            r3("存放位置") = r2("存放位置")
            r3("初始库存") = r2("初始库存")
            r3("当前库存") = r2("当前库存")
            r3("货品编码") = Vars("str1")
            i += 1
        Next


        Dim s, s2 As String
        ' The 11 control names in s pair by position with the 11 column names in s2. Both lists
        ' must keep the same order and count.
        s = "TextBox2,TextBox3,ComboBox3,TextBox1,ComboBox2,ComboBox4,TextBox11,NumericComboBox1,NumericComboBox2,NumericComboBox3,NumericComboBox4"
        s2 = "货品编码,货品类型,计量单位,货品名称,规格型号,生产厂商,备注,库存上限,库存下限,入库参考价,出库参考价"


        i = 0
        For Each c As String In s.Split(",")
            f.Controls(c).Value = r(s2.Split(",")(i))
            i += 1
        Next


    End Sub
End Module
