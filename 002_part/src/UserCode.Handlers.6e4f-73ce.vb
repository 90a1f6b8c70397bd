Option Compare Text

Partial Public Module UserCode

    ''' <summary>
    ''' Trims the value after prefixing "" so Nothing becomes an empty string, and only an exact
    ''' match from the nine listed operators is returned. Anything else, such as "≥" or an empty
    ''' box, falls back to "=". " &gt;= " returns "&gt;=".
    ''' </summary>
    Private Function ComparisonOperator(ByVal value As Object) As String
        Dim op As String = Trim("" & value)
        If Array.IndexOf(New String() {"=", "<>", "!=", ">", ">=", "<", "<=", "!>", "!<"}, op) >= 0 Then
            Return op
        End If
        Return "="
    End Function

#Region "窗口1.TreeView1事件"

    Public Sub AfterSelectNode_6e4f980f(ByVal e As Foxtable.TreeViewEventArgs) '选择节点后
        '修改节点的图标
        For i As Integer = 0 To 3
            ' Every selection first resets the icons of root nodes 0 to 3 to Next.ico, so the tree
            ' must hold at least four root nodes. Then only a selected root node gets Accept.ico.
            e.Sender.Nodes(i).IconFile = "Next.ico"
        Next
        If e.Node.Level = 0 Then
            e.Node.IconFile = "Accept.ico"
        End If

        '创建一个SQL命令
        Dim cmd As New Foxtable.SQLCommand
        cmd.ConnectionName = "ckgl"

        Dim t As String = e.Node.FullPath
        ' The node path joins node texts with a backslash, so characters 1 to 3 are the root text
        ' and character 4 is the separator. From character 5 the child text is taken, up to 20
        ' characters: "按仓库\主仓" gives "主仓". Single quotes are doubled for the SQL literal.
        Dim s As String = Replace(Mid(t, 5, 20), "'", "''")

        ' Root nodes and the two alert nodes run fixed procedures. Any other path is treated as a
        ' child of 按仓库 or 按类型.
        Select Case t
            Case "按仓库", "按类型", "智能提醒"
                cmd.CommandText = "execute CKXP"

            Case "智能提醒\库存上限预警"
                cmd.CommandText = "execute CKXPC"

            Case "智能提醒\库存下限预警"
                cmd.CommandText = "execute CKXPD"

            Case "查找"
                cmd.CommandText = "execute CKXP"
                '显示窗口
                '第一个参数是窗口的Left,第二个参数是窗口的Top
                Foxtable.GlobalProperties.Forms("货品查找").Open(Integer.MaxValue, Integer.MaxValue)

            Case Else

                ' The second character of the path tells the roots apart: "按仓库" has "仓", so a
                ' warehouse child calls CKXPB with the exact text. A type child calls CKXPA with
                ' the text wrapped in % wildcards.
                Select Case Mid(t, 2, 1)
                    Case "仓"
                        cmd.CommandText = "execute CKXPB '" & s & "'"
                    Case Else
                        cmd.CommandText = "execute CKXPA '%" & s & "%'"
                End Select
        End Select

        '获取表对象和DataView对象
        Dim t1 As Foxtable.Table = Foxtable.GlobalProperties.Tables("窗口1_Table1")
        '设置DataSource运行查询
        t1.DataSource = cmd.ExecuteReader

        '生成序号
        For i As Integer = 1 To t1.Count
            Dim r As Foxtable.Row = t1.Rows(i - 1)
            ' 序号 is rewritten as text from 1 after every reload, following the current row order.
            r("序号") = "" & i
        Next

        Dim t2 As Foxtable.Table = Foxtable.GlobalProperties.Tables("窗口1_Table2")
        '插入当前货品出入库情况
        If t1.Count > 0 Then
            ' The detail grid follows the current row of the freshly loaded list, which supplies
            ' the goods code.
            Dim rw As Foxtable.Row = t1.Current
            Dim ss As String = Replace(rw("货品编码"), "'", "''")
            Dim cb As Foxtable.WinForm.ComboBox = e.Form.Controls("ComboBox1")
            ' The period picked in ComboBox1 chooses the procedure and start date. For any other
            ' text the command keeps the list query set above, and that query is run again for
            ' Table2.
            Select Case cb.Text
                Case "全部"
                    ' "全部" passes a fixed early start date so CYMXA gets the same two arguments as
                    ' the dated periods.
                    cmd.CommandText = "execute CYMXA '1900-1-1','" & "" & "" & ss & "'"
                Case "近6笔"
                    cmd.CommandText = "execute CYMXB '" & "" & "" & ss & "'"
                Case "近一月"
                    ' The date is concatenated as a string, so its form follows the current
                    ' culture's date format.
                    cmd.CommandText = "execute CYMXA '" & Today.AddMonths(-1) & "','" & "" & "" & ss & "'"
                Case "近三月"
                    cmd.CommandText = "execute CYMXA '" & Today.AddMonths(-3) & "','" & "" & "" & ss & "'"
                Case "近一年"
                    cmd.CommandText = "execute CYMXA '" & Today.AddYears(-1) & "','" & "" & "" & ss & "'"
                Case "近三年"
                    cmd.CommandText = "execute CYMXA '" & Today.AddYears(-3) & "','" & "" & "" & ss & "'"
            End Select
        Else
            ' With an empty list, CYMXA still runs with an empty goods code so Table2 is
            ' refreshed.
            cmd.CommandText = "execute CYMXA '1900-1-1',''"
        End If

        t2.DataSource = cmd.ExecuteReader

        '生成序号
        For i As Integer = 1 To t2.Count
            Dim r As Foxtable.Row = t2.Rows(i - 1)
            r("序号") = "" & i
        Next

        '自动调整表格的列宽
        t1.AutoSizeCols(2)
        t2.AutoSizeCols(2)
    End Sub

    Public Sub BeforeExpandNode_6e4f980f(ByVal e As Foxtable.TreeViewEventArgs) '展开节点前
        Dim treeView As Foxtable.WinForm.TreeView
        treeView = e.Form.Controls("TreeView1")

        '为"按类型"创建子节点
        If e.Node.Text = "按类型" AndAlso e.Node.Level <> 0 Then
            Dim parentNode As Foxtable.WinForm.TreeNode = e.Node
            parentNode.Nodes.Clear()
            Dim cmd As New Foxtable.SQLCommand
            '首先创建子节点,数据来源于SQLCommand
            cmd.ConnectionName = "ckgl"
            ' IDs add two characters per level, so "__" matches direct children: node Name "01"
            ' loads "0101", then each child loads its own "0101xx" children. Only two levels are
            ' built.
            cmd.CommandText = "Select * From [单位树] where 标题ID like '" & Replace(parentNode.Name, "'", "''") & "__' "
            Dim tb As Foxtable.DataTable = cmd.ExecuteReader
            For Each rw As Foxtable.DataRow In tb.DataRows
                Dim titleId As String = rw("标题ID")
                Dim title As String = rw("标题")
                Dim childNode As Foxtable.WinForm.TreeNode = parentNode.Nodes.Add(titleId, title)
                '其次循环添加子节点下的子节点 
                cmd.CommandText = "Select * From [单位树] where 标题ID like '" & Replace(titleId, "'", "''") & "__' "
                Dim atb As Foxtable.DataTable = cmd.ExecuteReader
                For Each arw As Foxtable.DataRow In atb.DataRows
                    Dim subTitleId As String = arw("标题ID")
                    Dim subTitle As String = arw("标题")
                    childNode.Nodes.Add(subTitleId, subTitle)
                Next
            Next

        End If
    End Sub

#End Region

#Region "窗口1.CheckBox1事件"

    Public Sub CheckedChanged_6fecdfb2(ByVal e As Foxtable.ControlEventArgs) '选择发生变化后
        ' Checked means edit mode: the caption offers 浏览 to switch back, the partner table becomes
        ' editable and the second panel is shown.
        If e.Sender.Checked Then
            e.Sender.text = "浏览"
            Foxtable.GlobalProperties.Tables("查询表.往来单位").AllowEdit = True
            e.Form.Controls("SplitContainer1").Panel2Collapsed = False
        Else
            e.Sender.text = "编辑"
            Foxtable.GlobalProperties.Tables("查询表.往来单位").AllowEdit = False
            e.Form.Controls("SplitContainer1").Panel2Collapsed = True
        End If
    End Sub

#End Region

#Region "窗口1.Button1事件"

    Public Sub Click_705c61bc(ByVal e As Foxtable.ControlEventArgs) '单击后
        Dim f As Foxtable.WinForm.Form = e.Form

        ' The split gives {"", "NOT"}, so index 0 keeps the IN test and index 1 negates it.
        Dim inNot As String = ",NOT".Split(",")(f.Controls.Item("ComboBox5").Selectedindex)
        Dim outNot As String = ",NOT".Split(",")(f.Controls.Item("ComboBox6").Selectedindex)

        '基础SQL
        Dim B As String = "SELECT * FROM CKXP WHERE 货品编码 <> ''"
        '控件条件的SQL模板组
        Dim a1 As String = "货品类型 LIKE '%@$1%'"                              '第1组:型号
        Dim a2 As String = "货品编码 IN (SELECT 货品编码 FROM CKKC WHERE 仓库 = '@$2')"                            '第2组:仓库
        Dim a3 As String = "生产厂商 = '@$3'"                              '第3组:厂牌
        ' The date goes between # delimiters. inNot sits between the column and IN, so the text
        ' reads either "货品编码  IN" or "货品编码 NOT IN".
        Dim a4 As String = "货品编码 " & inNot & " IN (SELECT 货品编码 FROM CYMX WHERE 日期 >= #@$4# AND 方向 = '入库')"                            '第4组:入库时间
        Dim a5 As String = "货品编码 " & outNot & " IN (SELECT 货品编码 FROM CYMX WHERE 日期 >= #@$5# AND 方向 = '出库')"                            '第5组:出库时间
        ' The operator comes from ComboBox4 through ComparisonOperator, and the amount is inserted
        ' unquoted.
        Dim a6 As String = "当前库存 " & ComparisonOperator(f.Controls("ComboBox4").value) & " @$6"                            '第6组:库存数量

        'SQL具体内容
        Dim A As String

        'SQL条件
        Dim tj As String

        '用于控件定位的字符组
        Dim Q As String
        '定位排序
        Dim v As Integer

        ' The Nth control feeds template aN and placeholder @$N, so this list and a1 to a6 must
        ' keep the same order.
        Q = "TextBox3,ComboBox2,ComboBox3,NumericComboBox1,NumericComboBox2,NumericComboBox3"

        ' The templates are joined with commas and later split back on commas, so no template may
        ' contain a comma.
        A = a1 & "," & a2 & "," & a3 & "," & a4 & "," & a5 & "," & a6

        For Each C As String In Q.Split(",")
            v += 1
            ' Only a Nothing value skips a group. Every other value adds its condition with " AND
            ' ".
            If f.Controls(C).Value IsNot Nothing Then
                'A4与A5条件将换成时间语句
                If v = 4 Or v = 5 Then
                    ' The box holds a count of months back. A value of 3 gives
                    ' Today.AddMonths(-3), and matching goods have a movement on or after that
                    ' date.
                    tj = tj & " AND " & A.Split(",")(v - 1).Replace("@$" & v, Today.AddMonths(f.Controls(C).Value * -1))       '将时间条件写入条件中
                Else                            '非时间条件将写入条件中
                    tj = tj & " AND " & A.Split(",")(v - 1).Replace("@$" & v, Replace(f.Controls(C).Value, "'", "''"))
                End If
            End If
        Next

        '创建一个SQL命令
        Dim cmd As New Foxtable.SQLCommand
        cmd.ConnectionName = "ckgl"

        '获取表对象和DataView对象
        Dim t1 As Foxtable.Table = Foxtable.GlobalProperties.Tables("窗口1_Table1")
        ' B already has a WHERE clause, so the AND-prefixed conditions append directly. With none,
        ' every goods row with a non-empty code is returned.
        cmd.CommandText = B & tj

        t1.DataSource = cmd.ExecuteReader

        '生成序号
        For i As Integer = 1 To t1.Count
            Dim r As Foxtable.Row = t1.Rows(i - 1)
            r("序号") = "" & i
        Next

        Dim t2 As Foxtable.Table = Foxtable.GlobalProperties.Tables("窗口1_Table2")
        '插入当前货品出入库情况
        If t1.Count > 0 Then
            Dim rw As Foxtable.Row = t1.Current
            Dim ss As String = Replace(rw("货品编码"), "'", "''")
            ' ComboBox1 is read from 窗口1 by name rather than from the sending form.
            Dim cb As Foxtable.WinForm.ComboBox = Foxtable.GlobalProperties.Forms("窗口1").Controls("ComboBox1")
            Select Case cb.Text
                Case "全部"
                    cmd.CommandText = "execute CYMXA '1900-1-1','" & "" & "" & ss & "'"
                Case "近6笔"
                    cmd.CommandText = "execute CYMXB '" & "" & "" & ss & "'"
                Case "近一月"
                    cmd.CommandText = "execute CYMXA '" & Today.AddMonths(-1) & "','" & "" & "" & ss & "'"
                Case "近三月"
                    cmd.CommandText = "execute CYMXA '" & Today.AddMonths(-3) & "','" & "" & "" & ss & "'"
                Case "近一年"
                    cmd.CommandText = "execute CYMXA '" & Today.AddYears(-1) & "','" & "" & "" & ss & "'"
                Case "近三年"
                    cmd.CommandText = "execute CYMXA '" & Today.AddYears(-3) & "','" & "" & "" & ss & "'"
            End Select
        Else
            ' With an empty list, an empty goods code is passed so Table2 is refreshed.
            cmd.CommandText = "execute CYMXA '1800-1-1',''"
        End If

        t2.DataSource = cmd.ExecuteReader

        '生成序号
        For i As Integer = 1 To t2.Count
            Dim r As Foxtable.Row = t2.Rows(i - 1)
            r("序号") = "" & i
        Next

        '自动调整表格的列宽
        t1.AutoSizeCols(2)
        t2.AutoSizeCols(2)

        f = Nothing
    End Sub
#End Region

#Region "窗口67.DateTimePicker1事件"

    Public Sub ValueChanged_70e753bc(ByVal e As Foxtable.ControlEventArgs) '值变化后
        ' An empty picker is set to today before the number is built.
        If e.Sender.value Is Nothing Then
            e.Sender.value = Date.Today
        End If

        '创建一个SQL命令
        Dim cmd As New Foxtable.SQLCommand
        cmd.ConnectionName = "ckgl"

        '是否自动生成单号
        cmd.CommandText = "select 单据前缀 From [设置] where 名称 = '全局参数' and 方向 = '生成单号'"
        Dim autoNumber As String = cmd.ExecuteScalar
        ' Option Compare Text makes this comparison case-insensitive, so "true" also switches
        ' numbering on.
        If autoNumber = "True" Then
            cmd.CommandText = "select 单据前缀 From [设置] where 方向 = '调拨'"
            Dim prefix As String = cmd.ExecuteScalar
            cmd.CommandText = "select 单据前缀 From [设置] where 名称 = '单号规则' and 方向 = '1'"
            Dim datePattern As String = cmd.ExecuteScalar
            cmd.CommandText = "select 单据前缀 From [设置] where 名称 = '单号规则' and 方向 = '2'"
            Dim seqPattern As String = cmd.ExecuteScalar
            ' The highest _Identify in 库存调拨 is read, with 0 for an empty table.
            cmd.CommandText = "select IIF(ISNULL(MAX(_Identify)),0,MAX(_Identify)) From [库存调拨]"
            Dim num As String = cmd.ExecuteScalar
            ' The number is the prefix, then the picker date in the 方向 '1' pattern, then max+1 in
            ' the 方向 '2' pattern. For example, max 41 with pattern "000" gives "042".
            e.Form.Controls("TextBox2").value = prefix & Format(e.Form.Controls("DateTimePicker1").value, datePattern) & Format(num + 1, seqPattern)
        End If
    End Sub

#End Region

#Region "窗口66.Button1事件"

    Public Sub Click_7255825b(ByVal e As Foxtable.ControlEventArgs) '单击后
        e.Form.Controls("TextBox1").value = Nothing
    End Sub

#End Region

#Region "窗口1.Button2事件"

    Public Sub Click_7284a5d2(ByVal e As Foxtable.ControlEventArgs) '单击后
        Dim cmd As New Foxtable.SQLCommand
        cmd.ConnectionName = "ckgl"
        '定义变量
        Dim W As Foxtable.WinForm.Form = e.Form
        Dim i As Integer
        Dim controlNames As String
        Dim columnNames As String
        Dim t As Foxtable.Table
        Dim row As Foxtable.Row

        '生成调拨记录
        t = Foxtable.GlobalProperties.Tables("窗口1_Table6")
        ' Moves to the previous transfer, and does nothing when already on the first row.
        If t.Position = 0 Then Exit Sub
        t.Position = t.Position - 1
        row = t.Current
        ' The bill number is kept in Vars("str1") for use outside this handler.
        Foxtable.GlobalProperties.Vars("str1") = row("单号")                              '将单号写入全局变量

        '将子表窗口中的数据清空
        Dim t1 As Foxtable.Table = Foxtable.GlobalProperties.Tables("查询表.调拨明细")
        t1.Focus()                                                                      '先设置焦点在子表窗口中
        ' The loop bound is fixed at the start, and rows shift up after each removal, so row 0 is
        ' removed Count times.
        For i = 0 To t1.Count - 1
            t1.Rows.Remove(0)                                                           '再删除子表窗口中的数据
        Next

        '从调拨明细表中筛选出单号为所选中的行加载到数据视图中
        i = 0
        ' i is reset here because it is reused as the position in the column list below.
        Foxtable.GlobalProperties.DataTables("调拨明细").LoadFilter = "[单号] = '" & Replace("" & Foxtable.GlobalProperties.Vars("str1"), "'", "''") & "'"
        Foxtable.GlobalProperties.DataTables("调拨明细").Load(True)

        controlNames = "DateTimePicker1,TextBox2,ComboBox2,ComboBox4,ComboBox3,TextBox1"          '控件
        columnNames = "日期,单号,原仓库,目的仓库,经办人,商品摘要"                               '表头
        For Each controlName As String In controlNames.Split(",")
            ' Controls and header columns pair by position, so both lists must keep the same
            ' length and order.
            W.Controls(controlName).Value = row(columnNames.Split(",")(i))
            i = i + 1
        Next

        W = Nothing
    End Sub

#End Region

#Region "窗口1.Button4事件"

    Public Sub Click_73887405(ByVal e As Foxtable.ControlEventArgs) '单击后
        Dim A As Foxtable.Table = Foxtable.GlobalProperties.Tables("查询表.设置")
        Dim i As Integer
        Dim ord As Integer
        Dim name As String
        Dim nextName As String

        ' Moves the current settings row down one place, and does nothing on the last row.
        If A.Position <> A.Count - 1 Then
            ord = A.Item(A.Position, "ord")
            name = A.Item(A.Position, "名称")
            nextName = A.Item(A.Position + 1, "名称")

            ' Both names must be non-empty because they are the keys used to find the rows again.
            If name <> "" And nextName <> "" Then
                i = A.FindRow("[名称] = '" & Replace(name, "'", "''") & "'", 0, True)
                ' The swap sets the current row to ord+1 and the next row to the old ord. If ord
                ' is 3, the rows become 4 and 3.
                A.Item(i, "ord") = ord + 1

                i = A.FindRow("[名称] = '" & Replace(nextName, "'", "''") & "'", 0, True)
                A.Item(i, "ord") = ord

                ' The row is looked up again by name, taking the first match from row 0, because
                ' the ord change can move it. The row is then reselected and the table re-sorted
                ' by ord.
                i = A.FindRow("[名称] = '" & Replace(name, "'", "''") & "'", 0, True)
                A.Position = i
                A.Sort = "ord"
            Else
                MsgBox("名称字段存在为空的记录,请更正!", MsgBoxStyle.Information, "提示")
            End If
        End If
    End Sub

#End Region

#Region "窗口1.Button8事件"

    Public Sub Click_73ce4ef2(ByVal e As Foxtable.ControlEventArgs) '单击后
        ' The permission is a substring test on the 权限 text, so the exact name must appear in it.
        If Foxtable.GlobalProperties.Vars("权限").Contains("入库信息添加") = False Then
            MsgBox("无操作权限,请联系管理员!", MsgBoxStyle.Information, "提示")
            Exit Sub
        End If

        Dim t As Foxtable.Table = Foxtable.GlobalProperties.Tables("窗口1_Table3")
        Dim r As Foxtable.Row
        Dim treeView As Foxtable.WinForm.TreeView, rw2 As Foxtable.Row

        If t.Count > 0 Then
            If MsgBox("确认删除选中的记录?", MsgBoxStyle.OkCancel + MsgBoxStyle.Information, "提示") = MsgBoxResult.Ok Then
                r = t.Current
                Dim cmd As New Foxtable.SQLCommand
                cmd.ConnectionName = "ckgl"
                ' The bill of the current row is deleted: header first, then its details, both
                ' matched on 单号.
                cmd.CommandText = "DELETE FROM [出入库] WHERE 单号 = '" & Replace("" & r("单号"), "'", "''") & "'"
                cmd.ExecuteNonQuery()

                cmd.CommandText = "DELETE FROM [出入库明细] WHERE 单号 = '" & Replace("" & r("单号"), "'", "''") & "'"
                cmd.ExecuteNonQuery()

                '将第一个节点设为选中,并更新TreeNode与DataRowsView
                treeView = Foxtable.GlobalProperties.Forms("窗口1").Controls("TreeView2")
                ' The first root node of TreeView2 is selected before the in-bill list is reloaded
                ' with XPCK '入库'.
                treeView.SelectedNode = treeView.Nodes(0)

                cmd.CommandText = "execute XPCK '入库'"
                t.DataSource = cmd.ExecuteReader

                For i As Integer = 1 To t.Count
                    rw2 = t.Rows(i - 1)
                    ' The reloaded list is renumbered from 1, as text.
                    rw2("序号") = "" & i
                Next

                t.AutoSizeCols(2)
            End If
        End If
    End Sub

#End Region

End Module
