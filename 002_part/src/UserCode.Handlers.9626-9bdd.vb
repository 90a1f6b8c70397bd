Option Compare Text
Imports Foxtable
Imports Foxtable.GlobalProperties

Partial Public Module UserCode

    '    保存货品信息
    Sub Click_96261bb9(ByVal e As Foxtable.ControlEventArgs)

        Dim cmd As New Foxtable.SQLCommand
        cmd.ConnectionName = "ckgl"

        Dim f As Foxtable.WinForm.Form = e.Form
        Dim c As String
        Dim i As Integer
        Dim ctrls As String
        Dim r As String
        Dim t As Table
        Dim k As Integer
        If f.Controls("TextBox2").value Is Nothing Then
            MsgBox("货品编码不能为空!", MsgBoxStyle.Information, "提示")
        Else

            ' Saving works as delete-then-insert. Stock rows and the product row are removed by
            ' the code in Vars "str1", which AfterLoad_9bdd59ff set from the row that was opened.
            ' So if TextBox2 holds a changed code, the old record is still removed before the new
            ' one is inserted.
            cmd.CommandText = "DELETE FROM [库存] WHERE 货品编码 = '" + Replace(Vars.Var("str1"), "'", "''") + "'"
            cmd.ExecuteNonQuery()
            ' 库存 is reloaded here so the loaded table matches the rows just deleted in the
            ' database.
            DataTables("库存").Load(True)

            cmd.CommandText = "DELETE FROM [库存商品] WHERE 货品编码 = '" + Replace(Vars.Var("str1"), "'", "''") + "'"
            cmd.ExecuteNonQuery()


            '        程序保存
            ctrls = "TextBox2,TextBox3,ComboBox3,TextBox1,ComboBox2,ComboBox4,TextBox11," + _
            "NumericComboBox1,NumericComboBox2,NumericComboBox3,NumericComboBox4" ' 控件列表
            ' Column order must match the control list above and the field list in
            ' AfterLoad_9bdd59ff so a product loads and saves field for field. Placeholders @$10
            ' to @$16 sit inside quotes as text, while @$17 to @$20 are bare numbers.
            c = "Insert Into [库存商品] (货品编码,货品类型,计量单位,货品名称,规格型号,生产厂商,备注,库存上限,库存下限,入库参考价,出库参考价) "
            c = c & " Values ('@$10','@$11','@$12','@$13','@$14','@$15','@$16',@$17,@$18,@$19,@$20)"

            ' k starts at 0 because it is declared but not set before this loop. The n-th control
            ' fills "@$" & (k + 10), since + binds before &; for example, k = 3 (TextBox1) fills
            ' "@$13", the 货品名称 column.
            For Each r In ctrls.Split(",")
                ' Only the four numeric controls (k = 7 to 10) get 0 when empty, because their
                ' placeholders are unquoted and nothing would be left between the commas; for
                ' example, an empty NumericComboBox2 at k = 8 turns "@$18" into "0".
                If f.Controls(r).value Is Nothing And k > 6 Then

                    c = c.Replace("@$" & k + 10, "0")
                    k = k + 1
                    Continue For
                End If
                ' Single quotes in the value are doubled so text stays inside its SQL literal.
                c = c.Replace("@$" & k + 10, Replace(f.Controls(r).value, "'", "''"))
                k = k + 1
            Next
            cmd.CommandText = c
            cmd.ExecuteNonQuery()


            ' The upper bound t.Count - 1 is read once at loop start, so removing row 0 that many
            ' times empties 查询表.库存.
            t = Tables("查询表.库存")
            t.Focus()

            For k = 0 To t.Count - 1
                t.Rows.Remove(0)
            Next
            ' The form closes only on the path where a code was entered and the save ran.
            f.Close()
        End If

        ' This refresh runs on both branches, even after the empty-code message, and reloads 窗口1's
        ' product list for whatever node TreeView1 has selected.
        Dim treeView As Foxtable.WinForm.TreeView = Forms("窗口1").Controls("TreeView1")
        Dim tp As String = treeView.SelectedNode.FullPath
        ' Top-level captions are three characters, so Mid from position 5 skips the caption and
        ' the backslash; for example, "按仓库\A库" gives "A库". At most 20 characters are kept.
        Dim si As String = Mid(tp, 5, 20)

        Select Case tp
            Case "按仓库", "按类型", "智能提醒"
                cmd.CommandText = "execute CKXP"
            Case "智能提醒\库存上限预警"
                cmd.CommandText = "execute CKXPC"
            Case "智能提醒\库存下限预警"
                cmd.CommandText = "execute CKXPD"
            Case "查找"
                cmd.CommandText = "execute CKXP"
            Case Else
                ' Only paths under 按仓库 have "仓" as their second character; they filter by exact
                ' warehouse name, while other paths, such as those under 按类型, pass si as a %...%
                ' contains pattern.
                If Mid(tp, 2, 1) = "仓" Then
                    cmd.CommandText = "execute CKXPB '" & Replace(si, "'", "''") & "'"
                Else
                    cmd.CommandText = "execute CKXPA '%" & Replace(si, "'", "''") & "%'"
                End If
        End Select
        Dim tb As Table = Tables("窗口1_Table1")
        tb.DataSource = cmd.ExecuteReader

        ' 序号 is rewritten as 1..Count after every reload so numbering follows the current row
        ' order.
        For i = 1 To tb.Count
            Dim rw = tb.Rows(i - 1)
            rw.Item("序号") = "" + CStr(i)
        Next
        tb.AutoSizeCols(2)
    End Sub
    '删除盘点信息
    Sub Click_964930c9(ByVal e As Foxtable.ControlEventArgs)

        ' The action runs only when the permission string in Vars "权限" contains this right.
        If Vars.Var("权限").Contains("盘点信息添加") = False Then
            MsgBox("无操作权限,请联系管理员!", MsgBoxStyle.Information, "提示")
            Exit Sub
        End If

        Dim t As Table = Tables("窗口1_Table5")

        Dim r As Row
        ' AndAlso keeps the confirmation from appearing when the grid is empty.
        If t.Count > 0 AndAlso MsgBox("确认删除选中的记录?", vbInformation + vbOKCancel, "提示") = vbOK Then
            '获取选中的行

            r = t.Current
            '创建一个SQLCommand对象
            Dim cmd As New Foxtable.SQLCommand
            '指定要连接的Connection
            cmd.ConnectionName = "ckgl"

            ' Header and detail rows share 单号, so both tables are cleared for it before the list
            ' is reloaded through KCPD and renumbered.
            cmd.CommandText = "DELETE FROM [库存盘点] WHERE 单号 = '" + Replace(CStr(r.Item("单号")), "'", "''") + "'"
            cmd.ExecuteNonQuery()
            cmd.CommandText = "DELETE FROM [盘点明细] WHERE 单号 = '" + Replace(CStr(r.Item("单号")), "'", "''") + "'"
            cmd.ExecuteNonQuery()
            '设定SQL语句
            cmd.CommandText = "execute KCPD"
            t.DataSource = cmd.ExecuteReader

            For i As Integer = 1 To t.Count
                Dim rw = t.Rows(i - 1)
                rw.Item("序号") = "" + CStr(i)
            Next
            t.AutoSizeCols(2)
        End If


    End Sub
    'Click
    Sub Click_97ca097c(ByVal e As Foxtable.ControlEventArgs)

        ' CheckBox1 must be ticked before a delete is allowed. Otherwise its text flashes red
        ' twice, with DoEvents forcing each repaint and three 300 ms sleeps holding the UI for
        ' about 0.9 s.
        Dim ck As Foxtable.WinForm.CheckBox = e.Form.Controls("CheckBox1")
        If ck.Checked Then
            If MsgBox("确定删除选定记录?", vbInformation + vbOKCancel, "提示") = vbOK Then
                Tables("查询表.员工信息").Current.Delete()
            End If
        Else
            ck.ForeColor = Color.Red
            Application.DoEvents()
            Threading.Thread.Sleep(300)
            ck.ForeColor = Color.Black
            Application.DoEvents()
            Threading.Thread.Sleep(300)
            ck.ForeColor = Color.Red
            Application.DoEvents()
            Threading.Thread.Sleep(300)
            ck.ForeColor = Color.Black
        End If
    End Sub
    '删除选定货品
    Sub Click_985c3fee(ByVal e As Foxtable.ControlEventArgs)

        ' Position is below 0 when no row is current, so the delete needs a selected row.
        If Tables("查询表.调拨明细").Position >= 0 Then
            If MsgBox("确认删除选中的货品?", vbInformation + vbOKCancel, "提示") = vbOK Then

                Tables("查询表.调拨明细").Current.Delete()

            End If
        Else
            MsgBox("请选定删除记录!", MsgBoxStyle.Information, "提示")
        End If


    End Sub
    Sub Click_98b1664f(ByVal e As Foxtable.ControlEventArgs)
        ' TreeView1 serves as a drop-down picker: it is shown here, then hidden on Leave or after
        ' a double-click writes the choice.
        e.Form.Controls("TreeView1").Visible = True
        e.Form.Controls("TreeView1").Select()
    End Sub
    '单位选择
    Sub BeforeExpandNode_99786888(ByVal e As Foxtable.TreeViewEventArgs)
        Dim tr As Foxtable.WinForm.TreeView = e.Form.Controls("TreeView1")
        Dim td As Foxtable.WinForm.TreeNode = e.Node
        ' Children are cleared and fetched again on each expand so that expanding again does not
        ' add duplicates.
        td.Nodes.Clear()
        Dim cmd As New Foxtable.SQLCommand
        cmd.ConnectionName = "ckgl"
        ' 标题ID grows by two characters per level, and the two underscores match exactly two more
        ' characters; for example, node "01" gets "0101", whose own children such as "010101" are
        ' loaded by the inner loop.
        cmd.CommandText = "Select * From [货类树] where 标题ID like '" + Replace(td.Name, "'", "''") + "__' "
        Dim dt As Foxtable.DataTable = cmd.ExecuteReader
        For Each dr As Foxtable.DataRow In dt.DataRows
            Dim id As String = dr("标题ID")
            Dim ti As String = dr("标题")
            Dim tn As Foxtable.WinForm.TreeNode = td.Nodes.Add(id, ti)
            cmd.CommandText = "Select * From [货类树] where 标题ID like '" + Replace(id, "'", "''") + "__' "
            Dim dt_1 As Foxtable.DataTable = cmd.ExecuteReader
            For Each dr_1 As Foxtable.DataRow In dt_1.DataRows
                id = dr_1("标题ID")
                ti = dr_1("标题")
                Dim tn_1 As Foxtable.WinForm.TreeNode = tn.Nodes.Add(id, ti)
            Next

        Next
    End Sub
    '双击选择
    Sub NodeMouseDoubleClick_99786888(ByVal e As Foxtable.TreeViewEventArgs)

        With e.Form
            .Controls("TreeView1").Visible = False
            ' FullPath joins the captions from the root with backslashes, so TextBox3 receives the
            ' whole type path.
            .Controls("TextBox3").value = .Controls("TreeView1").SelectedNode.FullPath
            e.Form.Controls("TextBox1").Select()
        End With
    End Sub
    'Leave
    Sub Leave_99786888(ByVal e As Foxtable.ControlEventArgs)

        e.Form.Controls("TreeView1").Visible = False
    End Sub
    'Click
    Sub Click_9a34ec85(ByVal e As Foxtable.ControlEventArgs)
        ' Vars "str100" tells form 单位树名 which group to work on before it opens.
        Vars.Var("str100") = "根"
        Forms("单位树名").Open()
    End Sub
    'AfterLoad
    Sub AfterLoad_9a9279d2(ByVal e As Foxtable.FormEventArgs)
        ' On load the form builds four trees, fills the stock list and its history grid, and draws
        ' the stock chart, all on the "ckgl" connection.
        e.Form.Controls("SplitContainer2").SplitterDistance = 400
        Dim navBar As Foxtable.WinForm.NavBar = e.Form.Controls("NavBar1")
        navBar.SelectedIndex = 0

        Dim tr As Foxtable.WinForm.TreeView = e.Form.Controls("TreeView1")
        Dim cmd As New Foxtable.SQLCommand
        cmd.ConnectionName = "ckgl"
        cmd.CommandText = "select  库名 from [仓库信息] "
        Dim dt As Foxtable.DataTable = cmd.ExecuteReader
        ' Every warehouse child uses the same key "0101"; the refresh in Click_96261bb9 tells
        ' nodes apart by FullPath, not by key.
        Dim td As Foxtable.WinForm.TreeNode = tr.Nodes.Add("a1", "按仓库", "Next.ico")
        For Each dr As Foxtable.DataRow In dt.DataRows
            td.Nodes.Add("0101", dr("库名"))
        Next
        td = tr.Nodes.Add("a2", "按类型")
        ' A 标题ID of exactly two characters marks a top-level type, and the inner loop adds one
        ' level below each.
        cmd.CommandText = "Select * From [货类树] where 标题ID like '__' "
        dt = cmd.ExecuteReader
        For Each dr As Foxtable.DataRow In dt.DataRows
            Dim id As String = dr("标题ID")
            Dim ti As String = dr("标题")
            Dim tn_0 As Foxtable.WinForm.TreeNode = td.Nodes.Add(id, ti)
            cmd.CommandText = "Select * From [货类树] where 标题ID like '" + Replace(id, "'", "''") + "__' "
            Dim dt_1 As Foxtable.DataTable = cmd.ExecuteReader
            For Each dr_1 As Foxtable.DataRow In dt_1.DataRows
                id = dr_1("标题ID")
                ti = dr_1("标题")
                Dim tn_1 As Foxtable.WinForm.TreeNode = tn_0.Nodes.Add(id, ti)
            Next
        Next
        td = tr.Nodes.Add("a3", "智能提醒")
        td.Nodes.Add("a301", "库存上限预警")
        ' Both alert nodes share key "a301"; the refresh distinguishes them by their full path.
        td.Nodes.Add("a301", "库存下限预警")
        tr.Nodes.Add("a4", "查找")
        tr.ExpandAll()
        ' Selecting the first node matches the CKXP list loaded next, which is the same command
        ' the refresh issues for "按仓库".
        tr.SelectedNode = tr.Nodes(0)

        cmd.CommandText = "execute CKXP"

        Dim t, c As Table
        t = Tables("窗口1_Table1")

        t.DataSource = cmd.ExecuteReader

        For i As Integer = 1 To t.Count
            Dim r = t.Rows(i - 1)
            r.Item("序号") = "" + CStr(i)
        Next
        c = Tables("窗口1_Table2")
        ' With rows, the history grid shows the current product through CYMXB; with none, CYMXA is
        ' given 1800-1-1 and an empty code so the grid still gets a data source.
        If t.Count > 0 Then
            Dim r = t.Current
            Dim itemCode As String = r.Item("货品编码")
            cmd.CommandText = "execute CYMXB '" + Replace(itemCode, "'", "''") + "'"
        Else
            cmd.CommandText = "execute CYMXA '1800-1-1',''"
        End If

        c.DataSource = cmd.ExecuteReader
        For i As Integer = 1 To c.Count
            Dim r = c.Rows(i - 1)
            r.Item("序号") = "" + CStr(i)
        Next

        tr.Nodes(0).IconFile = "Accept.ico"
        '1
        tr = e.Form.Controls("TreeView2")

        ' TreeView2 lists 设置 names whose 方向 is 入库, and TreeView3 below does the same for 出库.
        cmd.CommandText = "select  名称 from [设置] where 方向 = '入库'"
        dt = cmd.ExecuteReader
        td = tr.Nodes.Add("a1", "按入库类型", "Next.ico")
        For Each dr As Foxtable.DataRow In dt.DataRows
            td.Nodes.Add("0101", dr("名称"))
        Next
        tr.Nodes.Add("a4", "查找")
        tr.ExpandAll()
        tr.SelectedNode = tr.Nodes(0)

        '2
        tr = e.Form.Controls("TreeView3")

        cmd.CommandText = "select  名称 from [设置] where 方向 = '出库'"
        dt = cmd.ExecuteReader
        td = tr.Nodes.Add("a1", "按出库类型", "Next.ico")
        For Each dr As Foxtable.DataRow In dt.DataRows
            td.Nodes.Add("0101", dr("名称"))
        Next
        tr.Nodes.Add("a4", "查找")
        tr.ExpandAll()
        tr.SelectedNode = tr.Nodes(0)

        ' The empty area below the rows of all seven grids is painted white.
        Tables("窗口1_Table1").DataTable.SysStyles("EmptyArea").BackColor = Color.White
        Tables("窗口1_Table2").DataTable.SysStyles("EmptyArea").BackColor = Color.White
        Tables("窗口1_Table3").DataTable.SysStyles("EmptyArea").BackColor = Color.White
        Tables("窗口1_Table4").DataTable.SysStyles("EmptyArea").BackColor = Color.White
        Tables("窗口1_Table5").DataTable.SysStyles("EmptyArea").BackColor = Color.White
        Tables("窗口1_Table6").DataTable.SysStyles("EmptyArea").BackColor = Color.White
        Tables("窗口1_Table7").DataTable.SysStyles("EmptyArea").BackColor = Color.White


        tr = e.Form.Controls("TreeView4")

        td = tr.Nodes.Add("a1", "图表", "Next.ico")
        td.Nodes.Add("0101", "商品库存曲线图")
        td = tr.Nodes.Add("a2", "报表")
        td.Nodes.Add("0101", "仓库汇总表")
        Dim tn As Foxtable.WinForm.TreeNode = td.Nodes.Add("0101", "入库报表")
        tn.Nodes.Add("0101", "入库汇总表")
        tn.Nodes.Add("0101", "入库明细表")
        tn = td.Nodes.Add("0101", "出库报表")
        tn.Nodes.Add("0101", "出库汇总表")
        tn.Nodes.Add("0101", "出库明细表")
        tn = td.Nodes.Add("0101", "采购报表")
        tn.Nodes.Add("0101", "采购汇总表")
        tn.Nodes.Add("0101", "采购明细表")
        tn = td.Nodes.Add("0101", "销售报表")
        tn.Nodes.Add("0101", "客户销售汇总表")
        tn.Nodes.Add("0101", "商品销售汇总表")
        tn.Nodes.Add("0101", "销售明细表")
        tn = td.Nodes.Add("0101", "生产报表")
        tn.Nodes.Add("0101", "部门生产汇总表")
        tn.Nodes.Add("0101", "商品生产汇总表")
        tn.Nodes.Add("0101", "生产明细表")
        tn = td.Nodes.Add("0101", "领用报表")
        tn.Nodes.Add("0101", "部门领用汇总表")
        tn.Nodes.Add("0101", "物品领用汇总表")
        tn.Nodes.Add("0101", "领用明细表")

        tr.ExpandAll()
        ' The first leaf, 商品库存曲线图, starts as the selected report.
        tr.SelectedNode = tr.Nodes(0).Nodes(0)

        '曲线图
        Dim ch As Foxtable.WinForm.Chart = Forms("窗口1").Controls("Chart1")
        ch.ChartType = ChartTypeEnum.Line
        ch.VisualEffect = True

        '清空图表中的所有数据序列 
        ch.SeriesList.Clear()
        Dim ss As Foxtable.WinForm.ChartSeries = ch.SeriesList.Add()

        ' The Y axis starts at -200 with gridlines every 100.
        ch.AxisY.Min = -200
        ch.AxisY.Major = 100
        ch.HeaderText = "库存示意图"
        ch.HeaderFont = New System.Drawing.Font("宋体", 15, FontStyle.Bold)
        ss.DataLabelConnected = True
        ch.LegendVisible = True
        '指定图表的数据序列名
        ss.Text = "商品"
        '指定图例框位于图表的右侧
        ch.LegendCompass = CompassEnum.East

        ' The chart reads CKXP as a table, giving one point per product code with 当前库存 as its
        ' height.
        cmd.CommandText = "Select 货品编码,当前库存 from CKXP ORDER BY 货品编码"

        '将数据源连接到查询结果
        ch.DataTable = cmd.ExecuteReader
        '设置X轴数据字段
        ss.X.DataField = "货品编码"

        '设置Y轴数据字段
        ss.Y.DataField = "当前库存"
        '设置鼠标放在数据点上时的提示
        ss.TooltipText = "X = {#XVAL}, Y = {#YVAL}"

        '使批注显示出每个数据点的值
        ss.DataLabelText = "{#YVAL}"
        ss.DataLabelForeColor = Color.Blue

    End Sub
    'Click
    Sub Click_9a9e7e67(ByVal e As Foxtable.ControlEventArgs)
        ' Opening the add form requires the 商品添加 right in Vars "权限".
        If Vars.Var("权限").Contains("商品添加") = False Then
            MsgBox("无操作权限,请联系管理员!", MsgBoxStyle.Information, "提示")
            Exit Sub
        End If
        Forms("库存商品加").Open(Int32.MaxValue, Int32.MaxValue)
    End Sub
    Sub Click_9bd0016a(ByVal e As Foxtable.ControlEventArgs)

        Dim clb As Foxtable.WinForm.CheckedListBox = e.Form.Controls("CheckListBox1")

        ' Every item is ticked; an empty list runs no iterations.
        For i As Integer = 0 To clb.Items.Count - 1
            clb.SetItemChecked(i, True)
        Next
    End Sub

    Sub AfterLoad_9bdd59ff(ByVal e As Foxtable.FormEventArgs)
        Dim cmd As New Foxtable.SQLCommand
        cmd.ConnectionName = "ckgl"
        ' Table1 must have a current row, since both the code and every control value below come
        ' from r_1.
        Dim tb_1 As Foxtable.Table = Tables("窗口1_Table1")
        Dim r_1 As Foxtable.Row = tb_1.Current
        ' Vars "str1" keeps the code that was loaded; Click_96261bb9 deletes by it when saving.
        Vars.Var("str1") = r_1.Item("货品编码")

        cmd.CommandText = "select count(*) from CYMX where 货品编码 = '" + Replace(Vars.Var("str1"), "'", "''") + "'"

        Dim recordCount As Integer = cmd.ExecuteScalar
        ' View ck2 is used when the product already has rows in CYMX, and ck1 when it has none.
        If recordCount > 0 Then
            Tables("查询表.库存").OpenView("ck2")
        Else
            Tables("查询表.库存").OpenView("ck1")
        End If

        Dim c, i, s As String
        Dim r As Row
        Dim q As Integer
        Dim k As Integer
        Dim dr As Foxtable.DataRow, dt As Foxtable.DataTable
        With e.Form
            cmd.CommandText = "execute CKKCA '" + Replace(Vars.Var("str1"), "'", "''") + "'"
            dt = cmd.ExecuteReader
            For Each dr In dt.DataRows
                ' Each row from CKKCA becomes one stock row, and the loaded product code is copied
                ' onto each.
                r = Tables("查询表.库存").Rows.AddNew(1)

                r.Item("仓库名称") = dr("仓库")
                r.Item("存放位置") = dr("存放位置")
                r.Item("初始库存") = dr("初始库存")
                r.Item("当前库存") = dr("当前库存")
                r.Item("货品编码") = Vars.Var("str1")
                q = q + 1
            Next
            '程序加载   
            c = "TextBox2,TextBox3,ComboBox3,TextBox1,ComboBox2,ComboBox4,TextBox11," + _
            "NumericComboBox1,NumericComboBox2,NumericComboBox3,NumericComboBox4" ' 控件列表
            s = "货品编码,货品类型,计量单位,货品名称,规格型号,生产厂商,备注," + _
            "库存上限,库存下限,入库参考价,出库参考价" ' 字段列表

            k = 0
            For Each i In c.Split(",")

                ' Control k receives field k of s, so both lists must keep the same length and
                ' order.
                .Controls(i).value = r_1.Item(s.Split(",")(k))
                k += 1
            Next

        End With

        ' The stock rows are shown read-only after loading.
        Tables("查询表.库存").AllowEdit = False

    End Sub
    Sub BeforeClose_9bdd59ff(ByVal e As Foxtable.FormEventArgs)
        ' Closing the form resets Vars "开关" to 0.
        Vars.Var("开关") = 0
    End Sub
End Module
