' Event handlers for a stock-keeping window set, backed by SQL queries on the "ckgl" connection.
' The handlers share state through GlobalProperties.Vars. "权限" is the permission string checked
' before actions. "str100" holds the 入库/出库 direction set by the nav bar and read when the add form
' loads. "str101" holds the name of the form that opened the goods picker, which the picker reads
' to know where to write back. Stored procedures XPCK and KCTP fill the window tables, whose 序号
' column is then renumbered from 1. Trees over [单位树] are built from IDs that grow by two
' characters per level.
Option Compare Text
Imports Foxtable

Partial Public Module UserCode

#Region "窗体事件"

    ''' <summary>
    ''' Resets the icons on the first two top-level nodes, and on as many children of node 0 as [设置]
    ''' has 入库 rows, then marks only the selected node with Accept.ico.
    ''' </summary>
    Sub AfterSelectNode_b84becf1(ByVal e As Foxtable.TreeViewEventArgs)
        Dim i As Integer
        Dim db As New SQLCommand
        db.ConnectionName = "ckgl"
        db.CommandText = "select  count(*) from [设置] where 方向 = '入库'"
        For i = 0 To 1
            e.Sender.Nodes(i).IconFile = "Next.ico"
            For K As Integer = 0 To db.ExecuteScalar - 1
                If i = 0 Then
                    e.Sender.Nodes(i).Nodes(K).IconFile = "Next.ico"
                End If
            Next
        Next
        e.Node.IconFile = "Accept.ico"

        Dim fullname As String = e.Node.FullPath
        ' Skips the first six characters of the full path and keeps up to 20 more. So when the
        ' parent text plus separator is exactly six characters long, what remains is the child
        ' node's text, which becomes the 类型 filter.
        Dim category As String = Mid(fullname, 7, 20)
        Dim tb As Foxtable.Table = GlobalProperties.Tables("窗口1_Table3")
        ' A top-level node reloads the whole 入库 result set into Table3. A child node only filters
        ' the rows already loaded, so the filter works on whatever the last reload returned.
        If e.Node.Level = 0 Then
            Dim r As Row
            db.CommandText = "execute XPCK '入库'"
            tb.DataSource = db.ExecuteReader()
            For i = 1 To tb.Count
                r = tb.Rows(i - 1)
                ' 序号 is written as text ("1", "2", …) following the current row order, so it stays
                ' a running count.
                r("序号") = "" & i
            Next
            ' The 查找 root node first reloads like any other root and then also opens the search
            ' form.
            If fullname = "查找" Then
                GlobalProperties.Forms("出入库查找").Open(Int32.MaxValue, Int32.MaxValue)
            End If
        Else
            tb.Filter = "[类型] = '" & category & "'"
        End If
        tb.AutoSizeCols(2)

    End Sub

    Sub Click_b8573949(ByVal e As Foxtable.ControlEventArgs)
        ' Editing a transfer needs the same 调拨信息添加 right as adding one, and also at least one row
        ' in Table6 to edit.
        If GlobalProperties.Vars.Var("权限").Contains("调拨信息添加") = False Then
            MsgBox("无操作权限,请联系管理员!", MsgBoxStyle.Information, "提示")
            Exit Sub
        End If
        Dim tb As Foxtable.Table = GlobalProperties.Tables("窗口1_Table6")
        If tb.Count = 0 Then
            Exit Sub
        End If
        GlobalProperties.Forms("调拨改").Open(Int32.MaxValue, Int32.MaxValue)
    End Sub

    Sub AfterLoad_b95e7857(ByVal e As Foxtable.FormEventArgs)
        GlobalProperties.Tables("查询表.出入库明细").AllowEdit = True
        ' Opens view cyk1 on the detail table with editing allowed before the form reads the
        ' shared vars below.
        GlobalProperties.Tables("查询表.出入库明细").OpenView("cyk1")

        ' Records this form's name so the goods picker later writes its choice back into this
        ' form's controls.
        GlobalProperties.Vars("str101") = e.Form.Name
        GlobalProperties.Vars("表") = GlobalProperties.Tables("查询表.出入库明细")
        With e.Form
            ' Captions come from str100. For example, "入库" gives the tab "入库单" and the title
            ' "商品入库单-添加". Any other value, including empty, gets the customer label below.
            .Controls("TabControl1").TabPages(0).text = GlobalProperties.Vars("str100") & "单"
            .Text = "商品" & GlobalProperties.Vars("str100") & "单-添加"
            If GlobalProperties.Vars("str100") = "入库" Then
                .Controls("Label5").text = "供应商/对方单位"
            Else
                .Controls("Label5").text = "客  户/对方单位"
            End If
        End With
        e.Form.Controls("DateTimePicker1").value = Date.Today
    End Sub

    Sub BeforeClose_b95e7857(ByVal e As Foxtable.FormEventArgs)
        GlobalProperties.Vars("开关") = 0
    End Sub

    Sub Click_ba82091b(ByVal e As Foxtable.ControlEventArgs)
        If GlobalProperties.Vars("权限").Contains("Excel") = False Then
            MsgBox("无操作权限,请联系管理员!", MsgBoxStyle.Information, "提示")
            Exit Sub
        End If

        ' Fixing str4 to "Table3" makes the lookup resolve to 窗口1_Table3.
        GlobalProperties.Vars("str4") = "Table3"
        Dim tb As Foxtable.Table = GlobalProperties.Tables("窗口1_" & GlobalProperties.Vars("str4"))
        Dim pnd As Foxtable.WinForm.Panel = e.Form.Controls("Panel4")
        ' The panel only toggles when the table has data. Otherwise the handler stops before
        ' touching the column list.
        If tb.DataTable.DataRows.Count > 0 Then
            pnd.Visible = Not pnd.Visible
        Else
            MsgBox("表中无有数据!", MsgBoxStyle.Information, "提示")
            Exit Sub
        End If
        Dim list As Foxtable.WinForm.CheckedListBox = e.Form.Controls("CheckListBox1")
        ' The list is rebuilt on every click, even when the panel is being hidden. Every column is
        ' added checked, and i tracks the new item's index because SetItemChecked works by index.
        list.Items.Clear()
        Dim i As Integer
        For Each col As Foxtable.DataCol In tb.DataTable.DataCols
            list.Items.Add(col.Name)
            list.SetItemChecked(i, True)
            i = i + 1
        Next
    End Sub

    Sub Click_bab23109(ByVal e As Foxtable.ControlEventArgs)
        Dim d As New SQLCommand
        d.ConnectionName = "ckgl"
        Dim str As String = "TextBox1,TextBox2,TextBox3,TextBox4,TextBox5,TextBox6,TextBox7"
        Dim name As String = "公司名称,联系人,联系地址,联系电话,传真,网址,电子信箱"
        Dim i As Integer
        For Each k As String In str.Split(","c)
            ' Text boxes and 方向 keys pair up by position: TextBox1 goes to the 公司名称 row and
            ' TextBox3 to 联系地址. Quotes in the typed value are doubled, and an empty box writes an
            ' empty string because Value & "" turns Nothing into "".
            d.CommandText = "UPDATE [设置] SET 单据前缀 = '" & Replace(e.Form.Controls(k).Value & "", "'", "''") & "' WHERE 方向 = '" & name.Split(","c)(i) & "'"
            d.ExecuteNonQuery()
            i = i + 1
        Next

    End Sub

    Sub Click_bad3354f(ByVal e As Foxtable.ControlEventArgs)
        Dim tb As Foxtable.Table = GlobalProperties.Tables("货品选择_Table1")
        Dim row As Foxtable.Row = tb.Current
        Dim name As String = GlobalProperties.CurrentTable.Name
        ' With no rows in the picker, nothing is written and the picker stays open.
        If tb.Count = 0 Then
            Exit Sub
        End If
        Dim r2 As Foxtable.Row
        ' For 出入库查找 and 报表查找 only their two search boxes are filled. Otherwise the picked goods are
        ' copied into the current row of the current table, and 账面数量 is set only for 盘点明细.
        If GlobalProperties.Vars("str101") = "出入库查找" Or GlobalProperties.Vars("str101") = "报表查找" Then
            GlobalProperties.Forms(GlobalProperties.Vars("str101")).Controls("TextBox1").value = row("货品编码")
            GlobalProperties.Forms(GlobalProperties.Vars("str101")).Controls("TextBox2").value = row("货品名称")
        Else
            r2 = GlobalProperties.Tables(name).Current
            ' The document number is taken from TextBox2 of the form that opened the picker, not
            ' from the picked goods.
            r2("单号") = GlobalProperties.Forms(GlobalProperties.Vars("str101")).Controls("TextBox2").value
            r2("货品编码") = row("货品编码")
            r2("品名") = row("货品名称")
            r2("单位") = row("计量单位")
            r2("规格") = row("规格型号")
            r2("单价") = row("入库参考价")
            If name = "查询表.盘点明细" Then
                r2("账面数量") = row("当前库存")
            End If
        End If

        ' The picker closes after either branch, so one confirm click fills exactly one target.
        e.Form.Close()
    End Sub

    Sub Click_bb6fe0a2(ByVal e As Foxtable.ControlEventArgs)
        If GlobalProperties.Vars.Var("权限").Contains("调拨信息添加") = False Then
            MsgBox("无操作权限,请联系管理员!", MsgBoxStyle.Information, "提示")
            Exit Sub
        End If
        ' Unlike editing, adding a transfer needs no existing row in Table6.
        GlobalProperties.Forms("调拨加").Open(Int32.MaxValue, Int32.MaxValue)
    End Sub

    Sub SelectedIndexChanged_bc4e0860(ByVal e As Foxtable.ControlEventArgs)
        ' Any page change hides the export column panel and closes the three search forms, so none
        ' of them act on a table that is no longer shown.
        e.Form.Controls("Panel4").Visible = False
        GlobalProperties.Forms("货品查找").Close()
        GlobalProperties.Forms("报表查找").Close()
        GlobalProperties.Forms("出入库查找").Close()
        Dim nvb As Foxtable.WinForm.NavBar = e.Form.Controls("NavBar1")
        Dim tbc As Foxtable.WinForm.TabControl = e.Form.Controls("TabControl1")
        ' Page 4 shares its tab with page 4 unless TreeView4's selected path starts with "报表", in
        ' which case it uses tab 7 (4 + 3).
        If nvb.SelectedIndex = 4 Then
            Dim tr As Foxtable.WinForm.TreeView
            tr = e.Form.Controls("TreeView4")
            Dim nodePath As String = tr.SelectedNode.FullPath
            If nodePath.StartsWith("报表") = True Then
                tbc.SelectedIndex = nvb.SelectedIndex + 3
            Else
                tbc.SelectedIndex = nvb.SelectedIndex
            End If
        Else
            tbc.SelectedIndex = nvb.SelectedIndex
        End If
        Dim i As Integer = nvb.SelectedIndex
        Dim db As New SQLCommand
        db.ConnectionName = "ckgl"
        ' Pages 1–3 reload their tables. 1 sets str100 to 入库 and fills Table3, 2 sets 出库 and fills
        ' Table4, and 3 runs KCTP into Table6 and leaves str100 unchanged.
        If i > 0 AndAlso i < 4 Then
            Dim _name As String = Nothing
            Select Case i
                Case 1
                    GlobalProperties.Vars("str100") = "入库"
                    db.CommandText = "execute XPCK '入库'"
                    _name = "Table3"
                Case 2
                    GlobalProperties.Vars("str100") = "出库"
                    db.CommandText = "execute XPCK '出库'"
                    _name = "Table4"
                Case 3
                    db.CommandText = "execute KCTP"
                    _name = "Table6"
            End Select
            Dim tb As Foxtable.Table = GlobalProperties.Tables("窗口1_" & _name)
            tb.DataSource = db.ExecuteReader()
            For k As Integer = 1 To tb.Count
                Dim row As Foxtable.Row = tb.Rows(k - 1)
                row("序号") = "" & k
            Next
            tb.AutoSizeCols(2)
            ' Data is loaded before the view right is checked. Without the right, only the grid
            ' control is hidden.
            If i = 1 And GlobalProperties.Vars("权限").Contains("入库信息查看") = False Then
                e.Form.Controls("Table3").Visible = False
                MsgBox("无查看权限,请联系管理员!", MsgBoxStyle.Information, "提示")
            ElseIf i = 2 And GlobalProperties.Vars("权限").Contains("出库信息查看") = False Then
                e.Form.Controls("Table4").Visible = False
                MsgBox("无查看权限,请联系管理员!", MsgBoxStyle.Information, "提示")
            ElseIf i = 3 And GlobalProperties.Vars("权限").Contains("调拨信息查看") = False Then
                e.Form.Controls("Table6").Visible = False
                MsgBox("无查看权限,请联系管理员!", MsgBoxStyle.Information, "提示")
            End If
        ElseIf i = 4 Then
            If GlobalProperties.Vars("权限").Contains("报表图表") = False Then
                ' Without 报表图表 the nav bar jumps to 其它单据, which raises this handler again for that
                ' page.
                nvb.SelectedPage = nvb.NavPages("其它单据")
                MsgBox("无查看权限,请联系管理员!", MsgBoxStyle.Information, "提示")
            End If

        End If


    End Sub

    Sub MouseEnter_bcf8995c(ByVal e As Foxtable.ControlEventArgs)
        Dim db As New SQLCommand
        db.ConnectionName = "ckgl"
        ' The query runs on every mouse entry, so the combo reflects the current warehouses.
        ' Clearing it first prevents duplicates, and rows with an empty 库名 are left out.
        db.CommandText = "Select 库名 From [仓库信息] where 库名 <> ''"
        Dim tb As Foxtable.DataTable = db.ExecuteReader()
        Dim combo As Foxtable.WinForm.ComboBox = e.Form.Controls("ComboBox2")
        combo.Items.Clear()
        For Each r As Foxtable.DataRow In tb.DataRows
            combo.Items.Add(r("库名"))
        Next

    End Sub

    Sub Click_beff0eb1(ByVal e As Foxtable.ControlEventArgs)
        Dim db As New SQLCommand
        db.ConnectionName = "ckgl"
        Dim f As Foxtable.WinForm.Form = e.Form
        Dim ta As Foxtable.Table = GlobalProperties.Tables("窗口1_Table6")
        ' At the last row nothing changes. Otherwise the next transfer becomes current, and its
        ' details and header fields are loaded.
        If ta.Position = ta.Count - 1 Then Exit Sub
        ta.Position = ta.Position + 1
        Dim row As Foxtable.Row = ta.Current
        GlobalProperties.Vars("str1") = row("单号")
        With GlobalProperties.Tables("查询表.调拨明细")
            .Focus()
            ' Count is read once when the loop starts, so removing row 0 that many times empties
            ' the displayed detail rows.
            For i As Integer = 0 To .Count - 1
                .Rows.Remove(0)
            Next
        End With
        Dim j As Integer
        ' Reloads 调拨明细 with only the rows of the new 单号, with quotes doubled in the number.
        GlobalProperties.DataTables("调拨明细").LoadFilter = "[单号] = '" & Replace(GlobalProperties.Vars("str1") & "", "'", "''") & "'"
        GlobalProperties.DataTables("调拨明细").Load(True)
        For Each m As String In "DateTimePicker1,TextBox2,ComboBox2,ComboBox4,ComboBox3,TextBox1".Split(","c)
            ' Controls and columns pair by position: DateTimePicker1 gets 日期, ComboBox2 gets 原仓库,
            ' and TextBox1 gets 商品摘要.
            f.Controls(m).Value = row("日期,单号,原仓库,目的仓库,经办人,商品摘要".Split(","c)(j))
            j = j + 1
        Next
    End Sub

    Sub Click_bf050589(ByVal e As Foxtable.ControlEventArgs)
        e.Form.Controls("TreeView1").Visible = True
        e.Form.Controls("TreeView1").Select()
    End Sub

    Sub MouseEnter_bf050589(ByVal e As Foxtable.ControlEventArgs)
        Dim dd As Foxtable.WinForm.TreeView
        dd = e.Form.Controls("TreeView1")
        ' The tree is filled only once. Later mouse entries keep the existing nodes.
        If dd.Nodes.Count > 0 Then
            Exit Sub
        End If
        Dim ke As New SQLCommand
        ke.ConnectionName = "ckgl"
        dd.Nodes.Clear()
        ' In LIKE, '__' matches exactly two characters, so only top-level IDs such as "01" are
        ' read. Their children are the IDs with two more characters, such as "0101".
        ke.CommandText = "Select * From [单位树] where 标题ID like '__' "
        Dim db As Foxtable.DataTable = ke.ExecuteReader()
        For Each ds As Foxtable.DataRow In db.DataRows
            Dim nd, nm As String
            nd = ds("标题ID")
            nm = ds("标题")
            Dim cc As Foxtable.WinForm.TreeNode = dd.Nodes.Add(nd, nm)
            ke.CommandText = "Select * From [单位树] where 标题ID like '" & Replace(nd, "'", "''") & "__' "
            db = ke.ExecuteReader()
            For Each ds1 As Foxtable.DataRow In db.DataRows
                nd = ds1("标题ID")
                nm = ds1("标题")
                cc.Nodes.Add(nd, nm)
                ke.CommandText = "Select * From [单位树] where 标题ID like '" & Replace(nd, "'", "''") & "__' "
                db = ke.ExecuteReader()
            Next
        Next
    End Sub

    Sub AfterLoad_bfdbaf2d(ByVal e As Foxtable.FormEventArgs)
        Dim tn As Foxtable.WinForm.TreeView = GlobalProperties.Forms("参数设置").Controls("TreeView1")
        ' Requires the 参数设置 form to be open with a node selected in its TreeView1. That node's
        ' text prefills TextBox1.
        e.Form.Controls("TextBox1").value = tn.SelectedNode.Text
    End Sub

    Sub Click_c014c0cf(ByVal e As Foxtable.ControlEventArgs)
        e.Form.Close()
    End Sub

    Sub BeforeExpandNode_c2958c08(ByVal e As Foxtable.TreeViewEventArgs)
        Dim tn As Foxtable.WinForm.TreeView = e.Form.Controls("TreeView1")
        Dim node As Foxtable.WinForm.TreeNode = e.Node

        ' Clearing first makes each expansion rebuild the children from the table instead of
        ' adding duplicates.
        node.Nodes.Clear()

        Dim db As New SQLCommand
        db.ConnectionName = "ckgl"
        ' Loads two levels under the node. Expanding "01" adds "0101" and also its children
        ' "010101", so each new child already has children of its own and can be expanded, which
        ' runs this handler again one level down.
        db.CommandText = "Select * From [单位树] where 标题ID like '" & Replace(node.Name, "'", "''") & "__' "
        Dim dt As Foxtable.DataTable = db.ExecuteReader()
        Dim dtemp As Foxtable.DataTable
        For Each d As Foxtable.DataRow In dt.DataRows
            Dim nd, nm As String
            nd = d("标题ID")
            nm = d("标题")
            Dim cc As Foxtable.WinForm.TreeNode = node.Nodes.Add(nd, nm)
            db.CommandText = "Select * From [单位树] where 标题ID like '" & Replace(nd, "'", "''") & "__' "
            dtemp = db.ExecuteReader()
            For Each t As Foxtable.DataRow In dtemp.DataRows
                nd = t("标题ID")
                nm = t("标题")
                cc.Nodes.Add(nd, nm)
            Next
        Next
    End Sub


#End Region

End Module
