' Event handlers for the stock-in/stock-out query and editing forms, all working against the
' "ckgl" connection. Global Vars carry state between them: "str100" selects inbound ("入库") or
' outbound mode, "str1" holds the current document number, "str2" holds a SQL template filled by
' the query button, and "开关" records that the unit tree is already built. Tree data in [单位树] and
' [货类树] is hierarchical by 标题ID, where each level appends two characters, so a LIKE pattern of a
' parent ID plus "__" returns its direct children. Tree views double as drop-down pickers: a
' button shows the tree, and a double-click or leaving the tree hides it again.
Option Compare Text

Imports System
Imports System.Collections.Generic
Imports System.Data
Imports Foxtable
Imports C1.C1Report

Partial Public Module UserCode


    Public Sub Click_5590ce26(ByVal e As Foxtable.ControlEventArgs) '查
        Dim SqlCmd As New SQLCommand
        SqlCmd.ConnectionName = "ckgl"

        Dim t As String
        ' Inbound mode navigates Table3 and any other mode navigates Table4 of 窗口1.
        If Vars.Var("str100") = "入库" Then
            t = "Table3"
        Else
            t = "Table4"
        End If
        Dim form = e.Form
        With Tables("窗口1_" & t)
            ' At the first row there is no previous record, so nothing changes; otherwise the
            ' cursor steps back one row, e.g. from position 3 to 2, and that row fills the form.
            If .Position = 0 Then Exit Sub
            .Position -= 1
            Dim row = .Current
            Vars.Var("str1") = row("单号")
            Dim table = Tables("查询表.出入库明细")
            table.Focus()
            ' Count is read once when the loop starts, and each pass removes whatever row is now
            ' first, so the detail view ends up empty before the reload.
            For i As Integer = 0 To table.Count - 1
                table.Rows.Remove(0)
            Next
            Dim n As Integer = 0
            ' Only detail rows of the selected document are loaded; doubling single quotes keeps a
            ' quote in the number inside the filter's string literal.
            DataTables("出入库明细").LoadFilter = "[单号] = '" & Replace(CStr(Vars.Var("str1")), "'", "''") & "'"
            DataTables("出入库明细").Load()
            ' The two lists are matched by position, so the nth control gets the nth column, e.g.
            ' the fourth control ComboBox2 receives 仓库名称; both lists must keep the same count and
            ' order.
            Dim sControl As String = "DateTimePicker1,ComboBox4,TextBox2,ComboBox2,ComboBox5,TextBox3,ComboBox3,TextBox1"
            Dim sNam As String = "日期,类型,单号,仓库名称,对方单位,部门,经办人,备注"
            For Each ss As String In sControl.Split(",")
                form.Controls(ss).Value = row(sNam.Split(",")(n))
                n += 1
            Next
            form = Nothing
        End With

    End Sub
    Public Sub Click_56b01860(ByVal e As Foxtable.ControlEventArgs) '查
        Dim form = e.Form
        Dim 控件, 數組, 語句, ss As String
        Dim conditionIndex As Integer

        控件 = "TextBox4,ComboBox4,ComboBox3,ComboBox5,ComboBox6,TextBox1,TextBox3,DateTimePicker1,DateTimePicker2"
        語句 = "单号='@$0',类型= '@$1',仓库= '@$2',供应单位= '@$3',经办人= '@$4',M.货品编码 = '@$5',部门= '@$6',日期 >= #@$7#,日期 <= #@$8#"
        ' conditionIndex is the index into 語句 and grows even for empty controls, so each control
        ' stays paired with its own condition.
        For Each 數組 In 控件.Split(",")
            ' Only controls holding a value add a clause, and each clause starts with " AND ", so
            ' ss is either empty or begins with " AND ".
            If form.Controls(數組).Value IsNot Nothing Then
                ' With CheckBox1 ticked the 单号 condition becomes a contains match: "='@$0" is
                ' replaced by " like '%value%", and the template's closing quote completes it, so
                ' A1 gives 单号 like '%A1%'.
                If conditionIndex = 0 And form.Controls("CheckBox1").Checked Then
                    ss = ss & " AND " & 語句.Split(",")(conditionIndex).Replace("='@$" & conditionIndex, " like '%" & Replace(CStr(form.Controls(數組).Value), "'", "''") & "%")
                Else
                    ' Other conditions simply swap the value in for their @$n marker, e.g. index 4
                    ' with value X gives 经办人= 'X'; the date conditions keep their # delimiters.
                    ss = ss & " AND " & 語句.Split(",")(conditionIndex).Replace("@$" & conditionIndex, Replace(CStr(form.Controls(數組).Value), "'", "''"))
                End If
            End If
            conditionIndex = conditionIndex + 1
        Next

        Dim SqlCmd As New SQLCommand
        SqlCmd.ConnectionName = "ckgl"
        Dim table = Tables("窗口1_Table7")
        ' The conditions are spliced into the template kept in Vars "str2" at its "@#$" marker.
        SqlCmd.CommandText = Vars.Var("str2").Replace("@#$", ss)
        table.DataSource = SqlCmd.ExecuteReader()
        ' Rows are numbered 1, 2, 3… in display order and stored as text in 序号.
        For i As Integer = 1 To table.Count
            Dim row = table.Rows(i - 1)
            row("序号") = "" & i
        Next
        table.AutoSizeCols(2)
        form = Nothing
    End Sub
    Public Sub Click_56fd58be(ByVal e As Foxtable.ControlEventArgs) '添加节点菜单
        Dim SqlCmd As New SQLCommand
        SqlCmd.ConnectionName = "ckgl"
        ' A count of zero rows with 节点 = 0 means no root node exists yet, so adding a child is
        ' refused.
        SqlCmd.CommandText = "select Count(节点) from [单位树] where 节点 = 0"
        Dim num = SqlCmd.ExecuteScalar()
        If num = 0 Then
            MessageBox.Show("请先增加根节点,再添加子节点!", "提示")
        Else
            Forms("单位树名").Open()
        End If
    End Sub
    Public Sub CheckedChanged_5882e208(ByVal e As Foxtable.ControlEventArgs) '改
        ' Button1 is usable exactly while this check box is ticked.
        e.Form.Controls("Button1").Enabled = e.Sender.Checked
    End Sub
    Public Sub Click_5b76c7a4(ByVal e As Foxtable.ControlEventArgs)
        Dim table = Tables("窗口1_Table4")
        ' The edit form opens only when the outbound table has rows, with the mode set to outbound
        ' first so code reading "str100" sees it.
        If table.Count = 0 Then
            Exit Sub
        Else
            Vars.Var("str100") = "出库"
            Forms("出入库改").Open()
        End If
    End Sub
    Public Sub Click_5b9d9043(ByVal e As Foxtable.ControlEventArgs) '选择货类
        ' Shows the tree as a picker and gives it focus, clearing the text box that opened it.
        e.Form.Controls("TreeView1").Visible = True
        e.Form.Controls("TreeView1").Select()
        e.Sender.value = ""
    End Sub
    Public Sub MouseEnter_5b9d9043(ByVal e As Foxtable.ControlEventArgs) '选择货类
        ' A value above zero in "开关" means the tree is already built, so it is not rebuilt on
        ' every mouse entry.
        If Vars.Var("开关") > 0 Then
            Exit Sub
        End If
        Dim SqlCmd As New SQLCommand
        SqlCmd.ConnectionName = "ckgl"
        Dim Tree As Foxtable.WinForm.TreeView
        Tree = e.Form.Controls("TreeView1")
        Dim Node As Foxtable.WinForm.TreeNode
        Dim MyDT As Foxtable.DataTable
        Dim DR, DR1 As Foxtable.DataRow   '主节点
        Dim Str1, Str2 As String
        Tree.Nodes.Clear()
        ' Each "_" matches one character, so this returns only two-character IDs, the top level.
        SqlCmd.CommandText = "Select * From [单位树] where 标题ID like '__' "
        MyDT = SqlCmd.ExecuteReader()
        For Each DR In MyDT.DataRows
            Str1 = DR("标题ID")
            Str2 = DR("标题")
            Node = Tree.Nodes.Add(Str1, Str2)
            ' Children of a top-level node are IDs of its code plus two characters, e.g. "01"
            ' yields "0101" and "0102"; this builds two levels.
            SqlCmd.CommandText = "Select * From [单位树] where 标题ID like '" & Replace(Str1, "'", "''") & "__' "
            MyDT = SqlCmd.ExecuteReader()
            For Each DR1 In MyDT.DataRows '子节点
                Str1 = DR1("标题ID")
                Str2 = DR1("标题")
                Node.Nodes.Add(Str1, Str2)
                SqlCmd.CommandText = "Select * From [单位树] where 标题ID like '" & Replace(Str1, "'", "''") & "__' "
                MyDT = SqlCmd.ExecuteReader()
            Next
        Next
        ' Marks the tree as loaded for later MouseEnter events.
        Vars.Var("开关") = 1
    End Sub
    Public Sub Click_5cee2c02(ByVal e As Foxtable.ControlEventArgs)
        Dim Tree As Foxtable.WinForm.TreeView = Forms("参数设置").Controls("TreeView1")
        Dim SqlCmd As New SQLCommand

        Dim Node = Tree.SelectedNode
        Dim Tbx As Foxtable.WinForm.TextBox = e.Form.Controls("TextBox1")

        ' The selected node in the 参数设置 form's tree must exist; its text is changed at once, and
        ' the row matched by the node's Name, which holds its 标题ID, is updated in the database.
        Node.Text = Tbx.Value

        SqlCmd.ConnectionName = "ckgl"
        SqlCmd.CommandText = "UPDATE [单位树] SET 标题 = '" & Replace(CStr(Tbx.Value), "'", "''") & "' WHERE 标题ID = '" & Replace(CStr(Node.Name), "'", "''") & "'"
        SqlCmd.ExecuteNonQuery()
        e.Form.Close()
    End Sub
    Public Sub Click_5f026fa0(ByVal e As Foxtable.ControlEventArgs)
        e.Form.Controls("TreeView1").Visible = True
        e.Form.Controls("TreeView1").Select()
        e.Form.Controls("TextBox3").value = ""
    End Sub
    Public Sub TextChanged_5f3fe811(ByVal e As Foxtable.ControlEventArgs)
        Dim form = e.Form
        ' The hint text is skipped so the placeholder never acts as a filter.
        If e.Sender.text <> "输入编码或名称查询" Then
            Dim t = Tables("窗口1_Table1")
            Dim tbox As Foxtable.WinForm.TextBox = form.Controls("TextBox1")
            Dim txt As String = Replace(CStr(tbox.Text), "'", "''")
            ' Keeps rows whose code or name contains the typed text, e.g. "12" matches code A120
            ' or any name containing 12.
            t.Filter = "[货品编码] Like '*" & txt & "*' or [货品名称] Like '*" & txt & "*'"
        End If
        form = Nothing
    End Sub
    Public Sub Enter_5f3fe811(ByVal e As Foxtable.ControlEventArgs)
        ' Entering clears the hint text; leaving with an empty box puts it back.
        e.Sender.value = Nothing
    End Sub
    Public Sub Leave_5f3fe811(ByVal e As Foxtable.ControlEventArgs)
        If e.Sender.text = "" Then
            e.Sender.value = "输入编码或名称查询"
        End If
    End Sub
    Public Sub BeforeExpandNode_5f7eeeb5(ByVal e As Foxtable.TreeViewEventArgs)
        Dim Tree As Foxtable.WinForm.TreeView
        Tree = e.Form.Controls("TreeView1")
        Dim Node, Node1 As Foxtable.WinForm.TreeNode
        Dim MyDT, MyDT1 As Foxtable.DataTable
        Dim DR, DR1 As Foxtable.DataRow   '主节点
        Dim Str1, Str2 As String
        Node = e.Node
        ' Children are cleared first so expanding the same node again does not duplicate them.
        Node.Nodes.Clear()
        Dim SqlCmd As New SQLCommand
        SqlCmd.ConnectionName = "ckgl"
        SqlCmd.CommandText = "Select * From [货类树] where 标题ID like '" & Replace(CStr(Node.Name), "'", "''") & "__' "
        MyDT = SqlCmd.ExecuteReader()
        ' Each child is loaded together with its own children, so child nodes that have
        ' descendants can show an expand marker before they are opened.
        For Each DR In MyDT.DataRows
            Str1 = DR("标题ID")
            Str2 = DR("标题")
            Node1 = Node.Nodes.Add(Str1, Str2)
            SqlCmd.CommandText = "Select * From [货类树] where 标题ID like '" & Replace(Str1, "'", "''") & "__' "
            MyDT1 = SqlCmd.ExecuteReader()
            For Each DR1 In MyDT1.DataRows '子节点
                Str1 = DR1("标题ID")
                Str2 = DR1("标题")
                Node1.Nodes.Add(Str1, Str2)
            Next
        Next
    End Sub
    Public Sub NodeMouseDoubleClick_5f7eeeb5(ByVal e As Foxtable.TreeViewEventArgs)
        Dim form = e.Form
        form.Controls("TreeView1").Visible = False
        ' The picked node's FullPath goes into TextBox3 and the tree hides again.
        form.Controls("TextBox3").value = form.Controls("TreeView1").SelectedNode.FullPath
        form = Nothing
    End Sub
    Public Sub Leave_5f7eeeb5(ByVal e As Foxtable.ControlEventArgs)
        e.Form.Controls("TreeView1").Visible = False
    End Sub
    Public Sub CheckedChanged_6287ab42(ByVal e As Foxtable.ControlEventArgs)
        Dim bl As Boolean = e.Form.Controls("CheckBox1").Checked
        Dim names = ("DateTimePicker1,TextBox2,ComboBox2,ComboBox3,TextBox1,Button2,Button3")
        Dim ss As String
        For Each ss In names.Split(",")
            e.Form.Controls(ss).Enabled = bl
        Next
        Tables("查询表.盘点明细").AllowEdit = bl
    End Sub
    Public Sub BeforeExpandNode_63fdc11b(ByVal e As Foxtable.TreeViewEventArgs)
        Dim Tree As Foxtable.WinForm.TreeView
        Tree = e.Form.Controls("TreeView1")
        Dim Node, Node1 As Foxtable.WinForm.TreeNode
        Dim MyDT, MyDT1 As Foxtable.DataTable
        Dim DR, DR1 As Foxtable.DataRow   '主节点
        Dim Str1, Str2 As String
        Node = e.Node
        Node.Nodes.Clear()
        Dim SqlCmd As New SQLCommand
        SqlCmd.ConnectionName = "ckgl"
        ' Same lazy loading as BeforeExpandNode_5f7eeeb5, for this form's goods-category tree.
        SqlCmd.CommandText = "Select * From [货类树] where 标题ID like '" & Replace(CStr(Node.Name), "'", "''") & "__' "
        MyDT = SqlCmd.ExecuteReader()
        For Each DR In MyDT.DataRows
            Str1 = DR("标题ID")
            Str2 = DR("标题")
            Node1 = Node.Nodes.Add(Str1, Str2)
            SqlCmd.CommandText = "Select * From [货类树] where 标题ID like '" & Replace(Str1, "'", "''") & "__' "
            MyDT1 = SqlCmd.ExecuteReader()
            For Each DR1 In MyDT1.DataRows '子节点
                Str1 = DR1("标题ID")
                Str2 = DR1("标题")
                Node1.Nodes.Add(Str1, Str2)
            Next
        Next
    End Sub
    Public Sub DoubleClick_63fdc11b(ByVal e As Foxtable.ControlEventArgs)
        Dim form = e.Form
        form.Controls("TreeView1").Visible = False
        form.Controls("TextBox3").Value = form.Controls("TreeView1").SelectedNode.FullPath
        ' After a pick, focus moves on to TextBox1.
        e.Form.Controls("TextBox1").Select()
        form = Nothing

    End Sub
    Public Sub Leave_63fdc11b(ByVal e As Foxtable.ControlEventArgs)
        e.Form.Controls("TreeView1").Visible = False
    End Sub
    Public Sub Click_64291825(ByVal e As Foxtable.ControlEventArgs)
        ' The permission list in Vars "权限" must contain "盘点信息添加"; otherwise a message is shown and
        ' nothing opens.
        If Vars.Var("权限").Contains("盘点信息添加") = False Then
            MsgBox("无操作权限,请联系管理员!", MsgBoxStyle.Information, "提示")
            Exit Sub
        Else
            Dim table = Tables("窗口1_Table5")
            If table.Count = 0 Then
                Exit Sub
            Else
                Forms("盘点改").Open()
            End If
        End If
    End Sub
    Public Sub Click_64675938(ByVal e As Foxtable.ControlEventArgs)
        Dim box = e.Form.Controls("TextBox2")
        ' A new stock row is added only when TextBox2 has a goods code, which becomes that row's
        ' 货品编码.
        If box.Value IsNot Nothing Then
            Dim row = Tables("查询表.库存").AddNew()
            row("货品编码") = box.Value
        Else
            MsgBox("货品编码不能为空!", MsgBoxStyle.OkCancel + MsgBoxStyle.Information, "提示")
        End If
        box = Nothing
    End Sub
    Public Sub Click_64e692f8(ByVal e As Foxtable.ControlEventArgs) '显示隐藏
        ' "str4" is set to Table7 before use, so this always works on 窗口1_Table7.
        Vars.Var("str4") = "Table7"
        Dim table = Tables("窗口1_" & Vars.Var("str4"))
        Dim pn As Foxtable.WinForm.Panel = e.Form.Controls("Panel4")
        If table.DataTable.DataRows.Count > 0 Then
            pn.Visible = Not pn.Visible
            Dim clb As Foxtable.WinForm.CheckedListBox = e.Form.Controls("CheckListBox1")
            clb.Items.Clear()
            Dim i As Integer
            Dim dc As Foxtable.DataCol
            ' The list is rebuilt with every column of the table's data, each checked; i tracks
            ' the index of the item just added.
            For Each dc In table.DataTable.DataCols
                clb.Items.Add(dc.Name)
                clb.SetItemChecked(i, True)
                i += 1
            Next
        Else
            MsgBox("表中无有数据!", MsgBoxStyle.Information, "提示")
        End If
    End Sub
    Public Sub Click_64f97977(ByVal e As Foxtable.ControlEventArgs) '关闭
        e.Form.Close()
    End Sub
    Public Sub Click_657d50e1(ByVal e As Foxtable.ControlEventArgs) '调拨
        ' Adds one blank row to the transfer detail table for the user to fill in.
        Tables("查询表.调拨明细").AddNew()
    End Sub
    Public Sub AfterLoad_6725ba3d(ByVal e As Foxtable.FormEventArgs)
        Dim form = e.Form
        ' Label3 reads 供应商 in inbound mode and 客  户 in any other mode.
        If Vars.Var("str100") = "入库" Then
            form.Controls("Label3").text = "供应商"
        Else
            form.Controls("Label3").text = "客  户"
        End If

        form = Nothing
    End Sub

End Module
