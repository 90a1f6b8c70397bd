Option Compare Text
Imports Foxtable
Imports Foxtable.GlobalProperties

Partial Public Module UserCode

    ''' <summary>
    ''' Refills ComboBox3 each time the mouse enters it. The items are cleared first, so repeated
    ''' hovers do not stack duplicate entries.
    ''' </summary>
    Public Sub MouseEnter_dd4b8098(ByVal e As Foxtable.ControlEventArgs)

        ' 获取数据
        Dim cmd As New SQLCommand
        cmd.ConnectionName = "ckgl"
        ' Measurement units are kept as 单据前缀 values on the 设置 rows whose 名称 is 计量单位, the same
        ' column that holds 规格型号 in MouseEnter_d812b68d.
        cmd.CommandText = "Select 单据前缀 From [设置] where 名称 = '计量单位'"
        Dim CKtb As Foxtable.DataTable = cmd.ExecuteReader()

        ' 获取控件
        Dim cb As Foxtable.WinForm.ComboBox = e.Form.Controls("ComboBox3")

        ' 清除原有条目
        cb.Items.Clear()
        ' 根据数据添加条目
        For Each dr As Foxtable.DataRow In CKtb.DataRows
            cb.Items.Add(dr("单据前缀"))
        Next
    End Sub

    ''' <summary>
    ''' Adds one node to 单位树 and to the 参数设置 TreeView1. When str100 is 根, as Click_cf71746b sets it,
    ''' the node is a new top-level entry; any other value adds a child under the selected node.
    ''' With CheckBox1 checked the form stays open for another entry; unchecked, it closes after the
    ''' insert.
    ''' </summary>
    Public Sub Click_de6d6fb5(ByVal e As Foxtable.ControlEventArgs)

        ' BeforeClose_d1a9b6dc resets str100 to 节, so the child branch is the default once 参数设置
        ' has closed.
        If Vars("str100") = "根" Then

            Dim Cbx As Foxtable.WinForm.CheckBox = e.Form.Controls("CheckBox1")
            If Cbx.Checked = True Then
                Dim Tree As Foxtable.WinForm.TreeView = Forms("参数设置").Controls("TreeView1")
                Dim cmd As New SQLCommand
                cmd.ConnectionName = "ckgl"
                cmd.CommandText = "select Count(节点) from [单位树] where 节点 = 0"
                ' The new root's serial is one more than the number of level-0 rows. With 3 roots,
                ' Num is 4 and serial is "04". IDs are built two characters per level to match the
                ' like '__' lookups used when loading the tree.
                Dim Num As Integer = cmd.ExecuteScalar + 1
                Dim serial As String = Format(Num, "00")
                Dim titleBox As Foxtable.WinForm.TextBox = e.Form.Controls("TextBox1")

                '加入当前
                Dim NewNode As Foxtable.WinForm.TreeNode = Tree.Nodes.Add(serial, titleBox.Value)
                ' The new root becomes the selection, and the child branch reads the selection as
                ' its parent.
                Tree.SelectedNode = NewNode
                ' Single quotes in the title are doubled so they stay inside the SQL literal. 节点
                ' records level 0 and 节点位 the position Num.
                cmd.CommandText = "Insert Into [单位树] (标题ID,标题,节点,节点位) Values('" & serial & "','" & Replace(CStr(titleBox.Value), "'", "''") & "',0," & Num & ")"
                cmd.ExecuteNonQuery()

                titleBox.Value = ""
                ' Focus goes back to the text box because the form stays open for the next title.
                titleBox.Select()
            Else
                Dim Tree As Foxtable.WinForm.TreeView = Forms("参数设置").Controls("TreeView1")
                Dim cmd As New SQLCommand
                cmd.ConnectionName = "ckgl"
                cmd.CommandText = "select Count(节点) from [单位树] where 节点 = 0"
                Dim Num As Integer = cmd.ExecuteScalar + 1
                Dim serial As String = Format(Num, "00")
                Dim titleBox As Foxtable.WinForm.TextBox = e.Form.Controls("TextBox1")

                '加入当前
                Dim NewNode As Foxtable.WinForm.TreeNode = Tree.Nodes.Add(serial, titleBox.Value)
                Tree.SelectedNode = NewNode
                cmd.CommandText = "Insert Into [单位树] (标题ID,标题,节点,节点位) Values('" & serial & "','" & Replace(CStr(titleBox.Value), "'", "''") & "',0," & Num & ")"
                cmd.ExecuteNonQuery()

                titleBox.Value = ""
                e.Form.Close()
            End If

        Else
            Dim Cbx As Foxtable.WinForm.CheckBox = e.Form.Controls("CheckBox1")
            If Cbx.Checked = True Then
                Dim Tree As Foxtable.WinForm.TreeView = Forms("参数设置").Controls("TreeView1")
                Dim cmd As New SQLCommand
                cmd.ConnectionName = "ckgl"

                ' 获取序列号
                Dim NowNode As Foxtable.WinForm.TreeNode = Tree.SelectedNode
                ' The child ID is the parent ID plus a two-digit serial. For parent "03" with two
                ' children already, the count is 2, Num is 3 and the ID is "0303". The pattern
                ' parentId & "__" counts only direct children, since deeper IDs are longer.
                Dim parentId As String = NowNode.Name
                ' 节点 stores the depth, so a child of a root is written as 1.
                Dim childLevel As Integer = NowNode.Level + 1
                ' 1.使用SQL计算生成一个新节点
                cmd.CommandText = "select Count(节点) from [单位树] where 标题ID like '" & parentId & "__'"
                Dim Num As Integer = cmd.ExecuteScalar + 1
                Dim serial As String = Format(Num, "00")
                Dim titleBox As Foxtable.WinForm.TextBox = e.Form.Controls("TextBox1")

                '加入当前
                NowNode.Nodes.Add(parentId & serial, titleBox.Value)
                cmd.CommandText = "Insert Into [单位树] (标题ID,标题,节点,节点位) Values('" & parentId & serial & "','" & Replace(CStr(titleBox.Value), "'", "''") & "'," & childLevel & "," & Num & ")"
                cmd.ExecuteNonQuery()

                titleBox.Value = ""
                titleBox.Select()
                ' The selection is re-read and expanded so the added child is shown under its
                ' parent.
                NowNode = Tree.SelectedNode
                NowNode.Expand()
            Else
                Dim Tree As Foxtable.WinForm.TreeView = Forms("参数设置").Controls("TreeView1")
                Dim cmd As New SQLCommand
                cmd.ConnectionName = "ckgl"

                ' 获取序列号
                Dim NowNode As Foxtable.WinForm.TreeNode = Tree.SelectedNode
                Dim parentId As String = NowNode.Name
                Dim childLevel As Integer = NowNode.Level + 1
                ' 1.使用SQL计算生成一个新节点
                cmd.CommandText = "select Count(节点) from [单位树] where 标题ID like '" & parentId & "__'"
                Dim Num As Integer = cmd.ExecuteScalar + 1
                Dim serial As String = Format(Num, "00")
                Dim titleBox As Foxtable.WinForm.TextBox = e.Form.Controls("TextBox1")

                '加入当前
                NowNode.Nodes.Add(parentId & serial, titleBox.Value)
                cmd.CommandText = "Insert Into [单位树] (标题ID,标题,节点,节点位) Values('" & parentId & serial & "','" & Replace(CStr(titleBox.Value), "'", "''") & "'," & childLevel & "," & Num & ")"
                cmd.ExecuteNonQuery()

                titleBox.Value = ""
                NowNode = Tree.SelectedNode
                NowNode.Expand()
                e.Form.Close()
            End If
        End If

    End Sub

    ''' <summary>
    ''' Chooses the template by str100: 出库 uses 领用出库单.xls, and every other value uses 采购入库单.xls.
    ''' Form values are then filled into the template's marks, and the built workbook is opened.
    ''' </summary>
    Public Sub Click_de76b55e(ByVal e As Foxtable.ControlEventArgs)

        Dim xlsFile As String
        If Vars("str100") = "出库" Then
            xlsFile = "领用出库单.xls"
        Else
            xlsFile = "采购入库单.xls"
        End If
        If FileSys.FileExists(ProjectPath & "Attachments\" & xlsFile) Then
            If Tables("查询表.出入库明细").Count > 0 Then
                ' When CheckBox2 is ticked, every row from 0 to the last is selected in the first
                ' column before the report is built.
                If e.Form.Controls("CheckBox2").Checked Then Tables("查询表.出入库明细").Select(0, 0, Tables("查询表.出入库明细").Rows.Count - 1, 0)

                ' 获取模板
                Dim Book As New Foxtable.XLS.Book(ProjectPath & "Attachments\" & xlsFile)
                ' 将查询值放入变量中
                Dim count As Integer = 0
                ' name1 gives the mark names and name2 the controls that feed them. The two lists
                ' pair by position and must keep the same order and count. For example, 金额合计 comes
                ' from TextBox4, which AfterLoad_d741cec0 fills with "￥ " and the summed 金额.
                Dim name1 As String = "日期,单号,仓库,对方单位,部门,类型,经办人,备注,金额合计"
                Dim name2 As String = "DateTimePicker1,TextBox2,ComboBox2,ComboBox5,TextBox3,ComboBox4,ComboBox3,TextBox1,TextBox4"
                For Each name As String In name2.Split(",")
                    Book.Marks.Add(name1.Split(",")(count), e.Form.Controls(name).Value)
                    count += 1
                Next
                ' 根据变量生成报表
                Book.Build()
                ' 保存报表（生成报表后必须保存才能打开）
                Book.Save(ProjectPath & "Reports\" & xlsFile)
                ' 通过EXCEL打开生成的报表
                Dim p As New Foxtable.Process
                p.File = ProjectPath & "Reports\" & xlsFile
                p.Start()
            Else
                MsgBox("当前表无有记录!", MsgBoxStyle.Information, "提示")
            End If
        Else
            MsgBox("找不到""" & xlsFile & """模板!", MsgBoxStyle.Information, "提示")
        End If

    End Sub

    ''' <summary>
    ''' Rewrites the 库存盘点 header for the document number in str1: the old rows for that 单号 are
    ''' deleted, then one row is inserted from the form. A missing warehouse only warns and returns
    ''' focus to ComboBox2.
    ''' </summary>
    Public Sub Click_e10b14c3(ByVal e As Foxtable.ControlEventArgs)
        Dim cmd As New Foxtable.SQLCommand
        cmd.ConnectionName = "ckgl"

        Dim frm As Foxtable.WinForm.Form = e.Form
        If frm.Controls("ComboBox2").Value Is Nothing Then
            MsgBox("请选择仓库!", MsgBoxStyle.Information, "提示")
            frm.Controls("ComboBox2").Select()
        Else
            ' 清楚【盘点单】里的所有项
            cmd.CommandText = "DELETE FROM [库存盘点] WHERE 单号 = '" & Replace(CStr(Vars("str1")), "'", "''") & "'"
            cmd.ExecuteNonQuery()
            '新建主表数据
            Dim count As Integer
            Dim name1, name2 As String
            name1 = "DateTimePicker1,TextBox2,ComboBox2,ComboBox3,TextBox1"
            name2 = "Insert Into [库存盘点] (日期,单号,仓库名称,经办人,备注) "
            ' The placeholders @$0 to @$4 are swapped in order for the five controls' values, with
            ' quotes doubled. Values are always quoted, whatever the field type.
            name2 &= " Values ('@$0','@$1','@$2','@$3','@$4')"
            For Each name As String In name1.Split(",")
                name2 = name2.Replace("@$" & count, Replace(CStr(frm.Controls(name).Value), "'", "''"))
                count += 1
            Next
            cmd.CommandText = name2
            cmd.ExecuteNonQuery()

            ' 加载没有关联的【盘点明细】
            DataTables("盘点明细").LoadFilter = "[关联] = ''"
            DataTables("盘点明细").Load()
            frm.Close()
        End If
        ' Everything from here on runs in both branches. KCPD is re-run and Table5 reloaded even
        ' when the warehouse check failed.
        frm = Nothing
        ' 生成【盘点单明细】表
        cmd.CommandText = "execute KCPD"
        Dim t As Foxtable.Table = Tables("窗口1_Table5")
        t.DataSource = cmd.ExecuteReader()

        ' 序号 is written as text, 1 to Count in display order, after each reload.
        For i As Integer = 1 To t.Count
            Dim r As Foxtable.Row = t.Rows(i - 1)
            r("序号") = "" & i
        Next
        t.AutoSizeCols()
    End Sub

    ''' <summary>
    ''' Copies the new number into 单号 on every 出入库明细 row on each text change, mirroring
    ''' TextChanged_d770751d for 盘点明细.
    ''' </summary>
    Public Sub TextChanged_e35bf10c(ByVal e As Foxtable.ControlEventArgs)

        Dim t As Foxtable.Table = Tables("查询表.出入库明细")
        For i As Integer = 0 To t.Rows.Count - 1
            t.Rows(i)("单号") = e.Form.Controls("TextBox2").value
        Next

    End Sub

    ''' <summary>
    ''' 权限 is checked with Contains, so any permission string that includes 商品添加 passes.
    ''' </summary>
    Public Sub Click_e3f3b843(ByVal e As Foxtable.ControlEventArgs)
        If Vars("权限").Contains("商品添加") = False Then MsgBox("无操作权限,请联系管理员!", MsgBoxStyle.Information, "提示") : Exit Sub
        '如果商品表内为空不打开
        Dim t As Foxtable.Table = Tables("窗口1_Table1")
        If t.Count = 0 Then Exit Sub
        '打开“库存商品改”窗体，并将窗体放大到最大
        Forms("库存商品改").Open(Integer.MaxValue, Integer.MaxValue)
    End Sub

    ''' <summary>
    ''' Rebuilds the expanding node's children from 单位树 on each expansion. Clearing first prevents
    ''' duplicates, and grandchildren are loaded too so each new child already shows whether it can
    ''' expand.
    ''' </summary>
    Public Sub BeforeExpandNode_e42b12e4(ByVal e As Foxtable.TreeViewEventArgs)
        Dim Tree As Foxtable.WinForm.TreeView = e.Form.Controls("TreeView1")
        Dim node As Foxtable.WinForm.TreeNode = e.Node

        ' 清除所有子节点
        node.Nodes.Clear()

        ' 使用SQL更快地加载节点
        ' 1.使用SQL语句从总表中选择一级子节点
        ' 2.将结果放在数据表中，再逐行加入第一节点的子节点
        Dim cmd As New Foxtable.SQLCommand
        cmd.ConnectionName = "ckgl"

        ' 添加一级节点（根节点）的子节点
        cmd.CommandText = "Select * From [单位树] where 标题ID like '" & node.Name & "__' "
        Dim tb1 As Foxtable.DataTable = cmd.ExecuteReader()
        For Each dr As Foxtable.DataRow In tb1.DataRows
            Dim name As String = dr("标题ID")
            Dim text As String = dr("标题")
            Dim newnode As Foxtable.WinForm.TreeNode = node.Nodes.Add(name, text)

            ' 使用SQL语句查询子节点的子节点，并将结果放在数据表中
            cmd.CommandText = "Select * From [单位树] where 标题ID like '" & name & "__' "
            Dim tb2 As Foxtable.DataTable = cmd.ExecuteReader()

            ' 使用同样的方法加载第二级子节点
            For Each dr2 As Foxtable.DataRow In tb2.DataRows
                Dim name2 As String = dr2("标题ID")
                Dim text2 As String = dr2("标题")
                newnode.Nodes.Add(name2, text2)

            Next

        Next

    End Sub

    ''' <summary>
    ''' Hides the picker tree and copies the chosen node's full path into TextBox3, then moves focus
    ''' on to TextBox1.
    ''' </summary>
    Public Sub NodeMouseDoubleClick_e42b12e4(ByVal e As Foxtable.TreeViewEventArgs)
        With e.Form
            .Controls("TreeView1").Visible = False
            .Controls("TextBox3").value = .Controls("TreeView1").SelectedNode.FullPath
            e.Form.Controls("TextBox1").Select()
        End With
    End Sub

    ''' <summary>
    ''' Leaving the tree hides it again, so together with the buttons that show it, the tree behaves
    ''' like a drop-down.
    ''' </summary>
    Public Sub Leave_e42b12e4(ByVal e As Foxtable.ControlEventArgs)
        e.Form.Controls("TreeView1").Visible = False
    End Sub

    Public Sub MouseEnter_e4b007fb(ByVal e As Foxtable.ControlEventArgs)

        ' 获取数据
        Dim cmd As New SQLCommand
        cmd.ConnectionName = "ckgl"
        ' Only partners with a non-empty 单位类型 are offered in ComboBox5.
        cmd.CommandText = "Select 单位名称 From [往来单位] where 单位类型 <> ''"
        Dim Unittb As Foxtable.DataTable = cmd.ExecuteReader()

        ' 获取控件
        Dim cb As Foxtable.WinForm.ComboBox = e.Form.Controls("ComboBox5")

        ' 清除原有条目
        cb.Items.Clear()
        ' 根据数据添加条目
        For Each dr As Foxtable.DataRow In Unittb.DataRows
            cb.Items.Add(dr("单位名称"))
        Next

    End Sub

    Public Sub Click_e58d3129(ByVal e As Foxtable.ControlEventArgs)
        ' Position is -1 when no row is current, so a delete is attempted only on a selected row.
        If Tables("查询表.盘点明细").Position >= 0 Then
            If MsgBox("确认删除选中的货品?", MsgBoxStyle.Information + MsgBoxStyle.OkCancel, "提示") = MsgBoxResult.Ok Then
                Tables("查询表.盘点明细").Current.Delete()
            End If
        Else
            MsgBox("请选定删除记录!", MsgBoxStyle.Information, "提示")
        End If
    End Sub

    ''' <summary>
    ''' Removes all 出入库明细 rows by always taking index 0, so indexes do not shift, then closes the
    ''' form.
    ''' </summary>
    Public Sub Click_e6ef108a(ByVal e As Foxtable.ControlEventArgs)

        Dim t As Foxtable.Table = Tables("查询表.出入库明细")
        t.Focus()
        For i As Integer = 0 To t.Count - 1
            t.Rows.Remove(0)
        Next
        e.Form.Close()

    End Sub

    Public Sub Click_e708d178(ByVal e As Foxtable.ControlEventArgs)
        e.Form.Close()
    End Sub

    ''' <summary>
    ''' A cleared date is put back to today, so the picker never stays empty.
    ''' </summary>
    Public Sub ValueChanged_e7d5f4c5(ByVal e As Foxtable.ControlEventArgs)
        If e.Sender.value Is Nothing Then
            e.Sender.value = Date.Today
        End If
    End Sub

    ''' <summary>
    ''' The second panel starts collapsed, and only employees with a non-empty 姓名 are loaded into a
    ''' read-only view.
    ''' </summary>
    Public Sub AfterLoad_e8bffcd5(ByVal e As Foxtable.FormEventArgs)

        e.Form.Controls("SplitContainer1").Panel2Collapsed = True
        ' 加载员工信息表
        Dim t As Foxtable.Table = Tables("查询表.员工信息")
        t.OpenView("yk1")
        DataTables("员工信息").LoadFilter = "[姓名] <> ''"
        DataTables("员工信息").Load()
        t.AllowEdit = False

    End Sub

    Public Sub MouseEnter_e952ce84(ByVal e As Foxtable.ControlEventArgs)
        ' 获取数据
        Dim cmd As New SQLCommand
        cmd.ConnectionName = "ckgl"
        cmd.CommandText = "Select 姓名 From [员工信息] where 姓名 <> ''"
        Dim Usertb As Foxtable.DataTable = cmd.ExecuteReader()

        ' 获取控件
        Dim cb As Foxtable.WinForm.ComboBox = e.Form.Controls("ComboBox3")

        ' 清除原有条目
        cb.Items.Clear()

        ' 根据数据添加条目
        For Each dr As Foxtable.DataRow In Usertb.DataRows
            cb.Items.Add(dr("姓名"))
        Next
    End Sub

    ''' <summary>
    ''' Inserts one 库存商品 row built from eleven controls, then reloads 窗口1's Table1 according to the
    ''' node selected in 窗口1's tree.
    ''' </summary>
    Public Sub Click_eb533e17(ByVal e As Foxtable.ControlEventArgs)
        Dim count As Integer
        Dim cmd As New SQLCommand
        cmd.ConnectionName = "ckgl"

        Dim frm As Foxtable.WinForm.Form = e.Form
        If frm.Controls("TextBox2").Value Is Nothing Then
            MsgBox("货品编码不能为空!", MsgBoxStyle.Information, "提示")
        Else
            ' 往【库存商品】添加商品
            DataTables("库存").Load()
            Dim name1, name2 As String
            name1 = "TextBox2,TextBox3,ComboBox3,TextBox1,ComboBox2,ComboBox4,TextBox11,NumericComboBox1,NumericComboBox2,NumericComboBox3,NumericComboBox4"
            name2 = "Insert Into [库存商品] (货品编码,货品类型,计量单位,货品名称,规格型号,生产厂商,备注,库存上限,库存下限,入库参考价,出库参考价) "
            ' Placeholders are numbered from 10 so each has exactly two digits, and replacing @$1x
            ' cannot match part of another. For example, count 0 fills @$10 from TextBox2 into
            ' 货品编码.
            name2 &= " Values ('@$10','@$11','@$12','@$13','@$14','@$15','@$16',@$17,@$18,@$19,@$20)"
            For Each name As String In name1.Split(",")
                ' Positions 7 to 10, the four numeric fields from 库存上限 to 出库参考价, are left
                ' unquoted, and an empty one becomes 0. Earlier empty fields are converted as
                ' text.
                If frm.Controls(name).Value Is Nothing And count > 6 Then
                    name2 = name2.Replace("@$" & count + 10, "0")
                Else
                    name2 = name2.Replace("@$" & count + 10, Replace(CStr(frm.Controls(name).Value), "'", "''"))
                End If
                count += 1
            Next
            cmd.CommandText = name2
            cmd.ExecuteNonQuery()

            ' Unticked CheckBox1 closes the form. Ticked, it clears the inputs and empties 查询表.库存
            ' for the next item.
            If frm.Controls("CheckBox1").Checked = False Then
                ' 关闭新增商品窗体
                frm.Close()
            Else
                ' 不关闭新增商品窗体
                For Each name As String In name1.Split(",")
                    frm.Controls(name).Value = ""
                Next
                Dim t As Foxtable.Table = Tables("查询表.库存")
                t.Focus()
                For i As Integer = 0 To t.Count - 1
                    t.Rows.Remove(0)
                Next
            End If
        End If
        frm = Nothing

        '刷新树
        Dim Tree As Foxtable.WinForm.TreeView = Forms("窗口1").Controls("TreeView1")
        ' The refresh reads the FullPath of 窗口1's selected tree node, so a node must be selected
        ' there.
        Dim item1 As String = Tree.SelectedNode.FullPath
        ' This drops the first four characters of the path. For "按仓库\A库", item2 is "A库".
        Dim item2 As String = Mid(item1, 5, 20)

        ' The roots 按仓库, 按类型 and 智能提醒 all run CKXP. Every other path is routed at byPath.
        Select Case item1
            Case "按仓库", "按类型"
            Case "智能提醒"
            Case Else
                GoTo byPath
        End Select
        cmd.CommandText = "execute CKXP"
        GoTo fillTable
byPath:
        If item1 = "智能提醒\库存上限预警" Then : cmd.CommandText = "execute CKXPC"
        ElseIf item1 = "智能提醒\库存下限预警" Then : cmd.CommandText = "execute CKXPD"
        ElseIf item1 = "查找" Then : cmd.CommandText = "execute CKXP"
        Else
            ' A path whose second character is 仓, as in "按仓库\A库", filters by warehouse through
            ' CKXPB. Any other path goes to CKXPA with item2 wrapped in % for a partial match.
            Select Case Mid(item1, 2, 1)
                Case "仓"
                    cmd.CommandText = "execute CKXPB '" & Replace(item2, "'", "''") & "'"
                Case Else
                    cmd.CommandText = "execute CKXPA '%" & Replace(item2, "'", "''") & "%'"
            End Select
        End If
        '生成【仓库信息】明细表并刷新序号
fillTable:
        ' Table1 takes the procedure's result, and 序号 is renumbered as text from 1.
        Dim t2 As Foxtable.Table = Tables("窗口1_Table1")
        t2.DataSource = cmd.ExecuteReader()
        For i As Integer = 1 To t2.Count
            Dim r As Foxtable.Row = t2.Rows(i - 1)
            r("序号") = "" & i
        Next
        t2.AutoSizeCols()

    End Sub

End Module
