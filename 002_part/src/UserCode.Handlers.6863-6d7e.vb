' Event handlers for the stock-entry, transfer and goods-picker forms, all querying through the
' SQL connection "ckgl". The save handlers put each control's value into numbered @$n placeholders
' of an INSERT. They then reload a detail table and refill a grid on 窗口1 from a stored procedure,
' numbering its 序号 column from 1. The tree handlers build category levels by matching 标题ID on a
' parent ID plus two more characters. Selecting a node runs a procedure that refills 货品选择_Table1.
' Forms share state through Var entries such as str100, str1, str101 and 权限.
Option Compare Text
Imports Foxtable

Partial Public Module UserCode

    Public Sub Click_68630538(e As Foxtable.ControlEventArgs)
        Dim cmd As New SQLCommand
        cmd.ConnectionName = "ckgl"
        Dim f As WinForm.Form = e.Form
        Dim cnt As Integer
        ' The two checks exit before anything is written, so the insert and the grid refresh below
        ' run only when both combos have a value.
        If f.Controls("ComboBox2").Value Is Nothing Then
            MsgBox("请选择仓库!", MsgBoxStyle.Information + MsgBoxStyle.OkOnly, "提示")
            f.Controls("ComboBox2").Select()
            Exit Sub
        ElseIf f.Controls("ComboBox4").Value Is Nothing Then
            MsgBox("请选择入库类型!", MsgBoxStyle.Information + MsgBoxStyle.OkOnly, "提示")
            f.Controls("ComboBox4").Select()
            Exit Sub
        Else
            Dim str As String
            ' The position in this list is the placeholder number, so the order maps the controls
            ' to columns: 0 DateTimePicker1 goes to 日期, 1 ComboBox4 to 类型, 2 TextBox2 to 单号, and
            ' so on up to 7 TextBox1 to 备注. Reordering the list moves values into other columns.
            str = "DateTimePicker1,ComboBox4,TextBox2,ComboBox2,ComboBox5,TextBox3,ComboBox3,TextBox1"
            Dim s1 As String = "Insert Into [出入库] (出入库,日期,类型,单号,仓库名称,供应单位,部门,经办人,备注) "
            ' The first value comes from Var("str100"), which is also what picks the 入库 or 出库
            ' refresh below. Doubling single quotes keeps a value like O'Neil inside its literal
            ' as O''Neil.
            s1 = s1 & " Values ('" & Replace(CStr(Var("str100")), "'", "''") & "','@$0','@$1','@$2','@$3','@$4','@$5','@$6','@$7')"
            For Each s As String In str.Split(",")
                ' On the first pass cnt is 0, so the text '@$0' becomes the date picker's value;
                ' each later pass fills the next placeholder.
                s1 = s1.Replace("@$" & cnt, Replace(CStr(f.Controls(s).Value), "'", "''"))
                cnt += 1
            Next
            cmd.CommandText = s1
            cmd.ExecuteNonQuery()

            ' Reloads the detail table with only the rows whose 关联 is empty.
            DataTables("出入库明细").LoadFilter = "[关联] = ''"
            DataTables("出入库明细").Load(True)

            ' With CheckBox1 unchecked the form closes; with it checked the same controls are
            ' cleared for the next entry.
            if f.Controls("CheckBox1").Checked = False then
                f.Close
            Else
                For Each s As String In str.Split(",")
                    f.Controls(s).Value = ""
                Next
            End If
        End If
        f = Nothing '将窗体变量Form置为空

        Dim tb As String
        ' The refresh calls XPCK with the same direction that was saved. Its rows go into Table3
        ' for 入库 or Table4 otherwise, and the first node of the matching tree is selected.
        If Var("str100") = "入库" Then
            cmd.CommandText = "execute XPCK '入库'"
            tb = "Table3"
            Dim tree As WinForm.TreeView
            tree = Forms("窗口1").Controls("TreeView2")
            tree.SelectedNode = tree.Nodes(0)
        Else
            cmd.CommandText = "execute XPCK '出库'"
            tb = "Table4"
            Dim tree As WinForm.TreeView

            tree = Forms("窗口1").Controls("TreeView3")
            tree.SelectedNode = tree.Nodes(0)
        End If

        Dim t As Foxtable.Table = Tables("窗口1" & "_" & tb)
        t.DataSource = cmd.ExecuteReader
        Dim i As Integer
        Dim row As Row
        ' 序号 gets the row position as text, so three rows get "1", "2" and "3". The "近10笔" and
        ' "全部" filters on Table4 depend on this numbering.
        For i = 1 To t.Count
            row = t.Rows(i - 1)
            row("序号") = "" & i
        Next
        t.AutoSizeCols(2)
    End Sub

    Public Sub Click_688ab4e8(e As Foxtable.ControlEventArgs)
        ' Only users whose 权限 text contains "Excel" may open the column chooser.
        if var("权限").Contains("Excel") = False then
            MsgBox("无操作权限,请联系管理员!", MsgBoxStyle.Information + MsgBoxStyle.OkOnly, "提示")
            Exit Sub
        end if

        var("str4") = "Table6"
        Dim dt As Foxtable.Table = Tables("窗口1" & "_" & Var("str4"))
        Dim columnPanel As WinForm.Panel
        columnPanel = e.Form.Controls("Panel4")
        if dt.DataTable.DataRows.Count > 0 then
            ' Each click with data toggles Panel4's visibility. The list is rebuilt on every such
            ' click, whether or not the panel ends up shown.
            columnPanel.Visible = Not columnPanel.Visible
            Dim Lb As WinForm.CheckedListBox = e.Form.Controls("CheckListBox1")
            Lb.Items.Clear()
            Dim i As Integer '定义计数变量。
            For Each col As DataCol In dt.DataTable.DataCols  '遍历表中所有列
                 Lb.Items.Add(col.Name)  '将列名作为选项添加到CheckedListBox中
                 ' Items.Add appends at the end, so the counter i is always the index of the item
                 ' just added.
                 Lb.SetItemChecked(i, True)   '选中对应的选项
                 i = i + 1   '计数变量加1
            Next 
        else
            MsgBox("表中无有数据!", MsgBoxStyle.Information + MsgBoxStyle.OkOnly, "提示")
            Exit sub
        end if
    End Sub

    Public Sub TextChanged_68fefb1e(e As Foxtable.ControlEventArgs)
        Dim dt As Foxtable.Table
        dt = Tables("窗口1" & "_Table4")
        Dim Str = e.Sender.text
        ' Any text other than these six leaves the current filter in place.
        If Str = "全部" Then
            dt.Filter = "[序号] > 0"
        ElseIf Str = "近10笔" Then
            dt.Filter = "[序号] <= 10"
        ElseIf Str = "近一月" Then
            ' The date bound comes from today's date converted to text. For example, 近一月 keeps
            ' only rows dated within the last month.
            dt.Filter = "[日期] >= '" & Today.AddMonths(-1) & "'"
        ElseIf Str = "近三月" Then
            dt.Filter = "[日期] >= '" & Today.AddMonths(-3) & "'"
        ElseIf Str = "近一年" Then
            dt.Filter = "[日期] >= '" & Today.AddYears(-1) & "'"
        ElseIf Str = "近三年" Then
            dt.Filter = "[日期] >= '" & Today.AddYears(-3) & "'"
        End If
    End Sub

    Public Sub AfterLoad_6969aded(e As Foxtable.FormEventArgs)
        Dim TV As WinForm.TreeView
        TV = e.Form.Controls("TreeView1")
        Dim sqlcmd As New SQLCommand
        sqlcmd.ConnectionName = "ckgl"
        sqlcmd.CommandText = "select  库名 from [仓库信息] "
        Dim Dt As DataTable = sqlcmd.ExecuteReader
        ' Dt is reused for the category queries below, so Dt1 holds on to the warehouse rows for
        ' the selection loop at the end.
        Dim Dt1 = Dt
        Dim Tn As WinForm.TreeNode
        Tn = TV.Nodes.Add("a1", "按仓库")
        Dim row As DataRow
        For Each row In Dt.DataRows
            Tn.Nodes.Add("0101", row("库名"))
        Next
        Dim name As String
        Dim text As String
        Tn = TV.Nodes.Add("a2", "按类型")
        ' LIKE '__' matches IDs of exactly two characters, which are the top category level. The
        ' inner query takes the parent ID plus two characters, giving the next level.
        sqlcmd.CommandText = "Select * From [货类树] where 标题ID like '__' "
        Dt = sqlcmd.ExecuteReader
        Dim row1 As DataRow
        For Each row1 In Dt.DataRows
            name = row1("标题ID")
            text = row1("标题")
            Dim Node1 As WinForm.TreeNode = Tn.Nodes.Add(name, text)

            sqlcmd.CommandText = "Select * From [货类树] where 标题ID like '" & Replace(name, "'", "''") & "__' "
            Dt = sqlcmd.ExecuteReader
            Dim row2 As DataRow
            For Each row2 In Dt.DataRows
                name = row2("标题ID")
                text = row2("标题")
                Node1.Nodes.Add(name, text)
            Next
        Next
        Tn = TV.Nodes.Add("a3", "智能提醒")
        Tn.Nodes.Add("a301", "库存上限预警")
        Tn.Nodes.Add("a301", "库存下限预警")

        Dim i As Integer
        TV.ExpandAll()
        Dim controlName As String
        ' The warehouse to select is read from the form named in Var("str101"). That form keeps it
        ' in TextBox2 when it is 报表查找 and in ComboBox2 otherwise.
        If Var("str101") = "报表查找" Then
            controlName = "TextBox2"
        Else
            controlName = "ComboBox2"
        End If
        ' i follows the row order of Dt1, which is the order the warehouse nodes were added. If
        ' the third warehouse matches, Nodes(0).Nodes(2) is selected.
        For Each row3 As DataRow In Dt1.DataRows
            If Forms(Var("str101")).Controls(controlName).value = row3("库名") Then
                TV.SelectedNode = TV.Nodes(0).Nodes(i)
            End If
            i = i + 1
        Next

        Tables("货品选择_Table1").DataTable.SysStyles("EmptyArea").BackColor = Color.White
    End Sub

    Public Sub MouseEnter_69f38376(e As Foxtable.ControlEventArgs)
        ' Together with the MouseLeave handler below, this turns the control blue while the
        ' pointer is over it.
        e.Sender.ForeColor = color.Blue
    End Sub

    Public Sub MouseLeave_69f38376(e As Foxtable.ControlEventArgs)
        e.Sender.ForeColor = color.Black
    End Sub

    Public Sub MouseEnter_6b58774c(e As Foxtable.ControlEventArgs)
        Dim sqlcmd As New SQLCommand
        sqlcmd.ConnectionName = "ckgl"
        sqlcmd.CommandText = "Select 库名 From [仓库信息] where 库名 <> ''"

        Dim Dt As DataTable = sqlcmd.ExecuteReader

        Dim Box As WinForm.ComboBox = e.Form.Controls("ComboBox2")
        ' Clearing first keeps repeated mouse-enters from adding the warehouse names again. Empty
        ' names are left out by the query.
        Box.Items.Clear()

        For Each row As DataRow In Dt.DataRows
            Box.Items.Add(row("库名"))
        Next
    End Sub

    Public Sub AfterSelectNode_6bac3362(e As Foxtable.TreeViewEventArgs)
        Dim sqlcmd As New SQLCommand
        sqlcmd.ConnectionName = "ckgl"
        Dim Dt As DataTable
        Dim StrFull As String = e.Node.FullPath
        ' FullPath is built from node texts. Skipping the three-character root and its separator
        ' leaves the rest: "按仓库\一号库" gives "一号库". At most 20 characters are taken.
        Dim str As String = Mid(StrFull, 5, 20)
        Select Case StrFull
            ' The two grouping roots run no query.
            Case "按仓库", "按类型"
            Case "智能提醒"
                sqlcmd.CommandText = "execute CKXP"
                Dt = sqlcmd.ExecuteReader
            Case "智能提醒\库存上限预警"
                sqlcmd.CommandText = "execute CKXPC"
                Dt = sqlcmd.ExecuteReader
            Case "智能提醒\库存下限预警"
                sqlcmd.CommandText = "execute CKXPD"
                Dt = sqlcmd.ExecuteReader
            Case Else
                Dim secondChar As String = Mid(StrFull, 2, 1)
                ' The second character is "仓" only for paths under 按仓库. Those paths look up one
                ' warehouse exactly, while category paths pass a %…% pattern to CKXPA.
                If secondChar = "仓" Then
                    sqlcmd.CommandText = "execute CKXPB '" & Replace(str, "'", "''") & "'"
                    Dt = sqlcmd.ExecuteReader
                Else
                    sqlcmd.CommandText = "execute CKXPA '%" & Replace(str, "'", "''") & "%'"
                    Dt = sqlcmd.ExecuteReader
                End If
        End Select
        Dim dt1 As Foxtable.Table
        dt1 = Tables("货品选择_Table1")
        dt1.DataSource = Dt
        Dim i As Integer
        Dim row As Row
        ' Numbers the picker rows 1..Count in the same way as the 窗口1 grids.
        For i = 1 To dt1.Count
            row = dt1.Rows(i - 1)
            row("序号") = "" & i
        Next
        Tables("货品选择_Table1").AutoSizeCols(2)

    End Sub

    Public Sub BeforeExpandNode_6bac3362(e As Foxtable.TreeViewEventArgs)

        Dim TV As WinForm.TreeView = e.Form.Controls("TreeView1")

        ' Only a node whose text is 按类型 and that is not a root gets rebuilt. A root node with that
        ' text exits at once.
        If e.Node.Text = "按类型" Then
            If e.Node.Level = 0 Then
                Exit Sub
            Else
                Dim BaseNode As WinForm.TreeNode = e.Node  '获取主节点
                ' Clearing before loading keeps repeated expands from duplicating children. The
                ' node's Name is the ID prefix for the two levels loaded from 单位树.
                BaseNode.Nodes.Clear()  '清空主节点下面所有子节点
                Dim sqlcmd As New SQLCommand  '新建SQLCommand对象，用于加载数据
                sqlcmd.ConnectionName = "ckgl"
                sqlcmd.CommandText = "Select * From [单位树] where 标题ID like '" & Replace(BaseNode.Name, "'", "''") & "__' "
                Dim Dt As DataTable = sqlcmd.ExecuteReader  '执行命令
                Dim 标题ID, 标题 As String   '定义与栏目表中标题名称和标题ID对应的变量
                '遍历加载的所有数据行，生成树节点，并添加到主节点下
                For Each row As DataRow In Dt.DataRows
                    标题ID = row("标题ID")
                    标题 = row("标题")
                    Dim Node1 As WinForm.TreeNode = BaseNode.Nodes.Add(标题ID, 标题)

                    sqlcmd.CommandText = "Select * From [单位树] where 标题ID like '" & Replace(标题ID, "'", "''") & "__' "
                    Dim Dt2 As DataTable = sqlcmd.ExecuteReader  '执行命令
                    For Each row2 As DataRow In Dt2.DataRows
                        标题ID = row2("标题ID")
                        标题 = row2("标题")
                        Node1.Nodes.Add(标题ID, 标题)
                    Next
                Next
            End If
        End If
    End Sub

    Public Sub CheckedChanged_6bc3c258(e As Foxtable.ControlEventArgs)

        Dim str As String
        Dim vaL As Boolean
        str = "DateTimePicker1,TextBox2,ComboBox2,ComboBox4,ComboBox3,TextBox1,Button2,Button3"
        vaL = e.Form.Controls("CheckBox1").Checked
        For Each s As String In str.Split(",")
            ' One checkbox enables or disables the entry controls and the two buttons together,
            ' and the grid's editing follows the same state.
            e.Form.Controls(s).Enabled = vaL
        Next
        Tables("查询表.调拨明细").AllowEdit = vaL
    End Sub

    Public Sub Click_6d7e8f59(e As Foxtable.ControlEventArgs)
        Dim cmd As New SQLCommand
        cmd.ConnectionName = "ckgl"
        Dim f As WinForm.Form = e.Form
        Dim cnt As Integer
        If f.Controls("ComboBox2").Value Is Nothing Then
            MsgBox("请选择调出仓库!", MsgBoxStyle.Information + MsgBoxStyle.OkOnly, "提示")
            f.Controls("ComboBox2").Select()
            Exit Sub
        ElseIf f.Controls("ComboBox4").Value Is Nothing Then
            MsgBox("请选择调入仓库!", MsgBoxStyle.Information + MsgBoxStyle.OkOnly, "提示")
            f.Controls("ComboBox4").Select()
            Exit Sub
        ElseIf f.Controls("ComboBox4").Value = f.Controls("ComboBox2").Value Then
            MsgBox("调入仓库和调出仓库不能相同!", MsgBoxStyle.Information + MsgBoxStyle.OkOnly, "提示")
            f.Controls("ComboBox4").Select()
            Exit Sub
        Else
            ' The row whose 单号 equals Var("str1") is deleted first, so saving again replaces that
            ' transfer instead of adding a second one. The new 单号 comes from TextBox2.
            cmd.CommandText = "DELETE FROM [库存调拨] WHERE 单号 = '" & Replace(CStr(Var("str1")), "'", "''") & "'"
            cmd.ExecuteNonQuery
            Dim str As String
            ' As in the stock-entry save, position sets the column: DateTimePicker1 goes to 日期,
            ' TextBox2 to 单号, ComboBox2 to 原仓库, ComboBox4 to 目的仓库, ComboBox3 to 经办人 and TextBox1
            ' to 商品摘要.
            str = "DateTimePicker1,TextBox2,ComboBox2,ComboBox4,ComboBox3,TextBox1"
            Dim s1 As String = "Insert Into [库存调拨] (日期,单号,原仓库,目的仓库,经办人,商品摘要) "
            s1 = s1 & " Values ('@$0','@$1','@$2','@$3','@$4','@$5')"
            For Each s As String In str.Split(",")
                s1 = s1.Replace("@$" & cnt, Replace(CStr(f.Controls(s).Value), "'", "''"))
                cnt += 1
            Next
            cmd.CommandText = s1
            cmd.ExecuteNonQuery()
            DataTables("调拨明细").LoadFilter = "[关联] = ''"
            DataTables("调拨明细").Load(True)
            f.Close
        End If
        f = Nothing '将窗体变量Form置为空

        ' KCTP refills 窗口1_Table6, the table the column chooser above reads from.
        cmd.CommandText = "execute KCTP"
        Dim dt As Foxtable.Table
        dt = Tables("窗口1" & "_Table6")
        dt.DataSource = cmd.ExecuteReader

        Dim I As Integer
        Dim row As Row
        For I = 1 To dt.Count
            row = dt.Rows(I - 1)
            row("序号") = "" & I
        Next
        dt.AutoSizeCols(2)
    End Sub

End Module
