' Event handlers for the Foxtable forms of a warehouse program. Each handler queries the "ckgl"
' connection through a SQLCommand. Several handlers refill combo boxes on mouse enter, and the
' tree handlers build nested nodes from IDs in which each level adds two characters to 标题ID.
' Handlers share state through GlobalProperties.Vars: "开关" stops the goods-category tree from
' being rebuilt until the detail form closes and resets it, and "str100" carries a mode text that
' the detail form reads. Option Compare Text makes every string comparison here ignore case,
' including autoNumber = "True" and the user-name check.
Option Compare Text
Imports Foxtable

Partial Public Module UserCode

#Region "窗口1"
    ''' <summary>
    ''' Runs on every mouse enter, so the warehouse list is reloaded from 仓库信息 each time. Clearing
    ''' first keeps repeated entries from adding duplicates, and rows with an empty 库名 are excluded
    ''' by the query.
    ''' </summary>
    Public Sub MouseEnter_c38c79ed(ByVal e As Foxtable.ControlEventArgs) '仓库名称
        Dim sc As New Foxtable.SQLCommand '执行SQL命令
        sc.ConnectionName = "ckgl"
        sc.CommandText = "Select 库名 From [仓库信息] where 库名 <> ''"
        Dim t As Foxtable.DataTable = sc.ExecuteReader()

        Dim cb As Foxtable.WinForm.ComboBox '下拉框控件
        cb = CType(e.Form.Controls("ComboBox2"), Foxtable.WinForm.ComboBox) '窗体ComboBox2中的仓库
        '先清空下拉框
        cb.Items.Clear()
        For Each dr As Foxtable.DataRow In t.DataRows
            cb.Items.Add(dr("库名"))
        Next
    End Sub

    ''' <summary>
    ''' Resets the icons of top-level nodes 0 and 1, and of the children of node 0 only. The child
    ''' count comes from the number of 设置 rows whose 方向 is '出库', so a count of 3 resets children 0
    ''' through 2. The scalar is evaluated once each time the inner loop starts.
    ''' </summary>
    Public Sub AfterSelectNode_c582b4b9(ByVal e As Foxtable.TreeViewEventArgs) 'Treeview3出入库查询节点的选择
        Dim sc As New Foxtable.SQLCommand
        sc.ConnectionName = "ckgl"
        sc.CommandText = "select  count(*) from [设置] where 方向 = '出库'"
        Dim i As Integer
        Dim k As Integer
        For i = 0 To 1
            e.Sender.Nodes(i).IconFile = "Next.ico"
            '出入库管理树节点清零
            For k = 0 To sc.ExecuteScalar - 1 Step 1 '-1才可以达到条件
                If i = 0 Then
                    e.Sender.Nodes(i).Nodes(k).IconFile = "Next.ico"
                End If
            Next
        Next
        e.Node.IconFile = "Accept.ico"  '新的选定树节点
        Dim path As String = e.Node.FullPath
        ' Skips the first six characters of the full path and keeps up to 20 more, which become
        ' the 类型 filter value. For example, "abcde\出库单" gives "出库单".
        Dim category As String = Mid(path, 7, 20)   '查找文本路径
        Dim t As Foxtable.Table '内存表
        t = GlobalProperties.Tables("窗口1_Table4")
        If e.Node.Level <> 0 Then '非一级节点时，设置内存表筛选
            t.Filter = "[类型] = '" & category & "'"
        Else '一级节点时，调用存储过程XPCK，查询所有出入库记录
            ' On a top-level node the table's data source is replaced by the result of the XPCK
            ' procedure for '出库'. The loop then writes the running numbers 1..Count into 序号 as
            ' strings.
            sc.CommandText = "execute XPCK '出库'"
            t.DataSource = sc.ExecuteReader()
            For i = 1 To t.Count
                Dim Row As Foxtable.Row '行变量
                Row = t.Rows(i - 1)  '命名当前行为Row    
                Row("序号") = "" & i
            Next
            ' A root node's FullPath is just its text, so this opens the search form only for the
            ' root named "查找", after the data has loaded.
            If path = "查找" Then '一级节点“查找”
                GlobalProperties.Forms("出入库查找").Open()
            End If
        End If
        t.AutoSizeCols(2)    '数据表格第2列自动拉伸
    End Sub

#End Region

#Region "出入库查找"
    ''' <summary>
    ''' Uses the same pattern as the warehouse list: clear ComboBox3, then add every non-empty 姓名
    ''' from 员工信息 on each mouse enter.
    ''' </summary>
    Public Sub MouseEnter_c59ecf95(ByVal e As Foxtable.ControlEventArgs)
        Dim sc As New Foxtable.SQLCommand '执行SQL命令
        sc.ConnectionName = "ckgl"
        sc.CommandText = "Select 姓名 From [员工信息] where 姓名 <> ''"
        Dim t As Foxtable.DataTable = sc.ExecuteReader() '员工信息中的姓名表

        Dim cb As Foxtable.WinForm.ComboBox '下拉框控件
        cb = CType(e.Form.Controls("ComboBox3"), Foxtable.WinForm.ComboBox)
        '先清空下拉框
        cb.Items.Clear()
        For Each dr As Foxtable.DataRow In t.DataRows
            cb.Items.Add(dr("姓名")) '姓名装入窗体的下拉框
        Next

    End Sub


    Public Sub Click_c5cfda75(ByVal e As Foxtable.ControlEventArgs)
        Dim sc As New Foxtable.SQLCommand
        sc.ConnectionName = "ckgl"
        sc.CommandText = "select Count(节点) from [货类树] where 节点 = 0"
        ' The category editor opens when the count of 货类树 rows with 节点 = 0 is not zero.
        If sc.ExecuteScalar <> 0 Then '树表中无货类数量时，弹出货类增加窗口
            GlobalProperties.Forms("货类改").Open()
        End If
    End Sub

    Public Sub Click_c85e9096(ByVal e As Foxtable.ControlEventArgs)
        ' Position is -1 when no row is current, so the delete confirmation appears only when a
        ' row is selected.
        If GlobalProperties.Tables("查询表.库存").Position >= 0 Then
            '存货时才可以删除
            If MsgBox("确认删除选中的仓库?", MsgBoxStyle.OkCancel + MsgBoxStyle.Information, "提示") = MsgBoxResult.Ok Then
                GlobalProperties.Tables("查询表.库存").Current.Delete()
            End If
        Else
            MsgBox("请选定删除记录!", MsgBoxStyle.Information, "提示")
        End If
    End Sub

    Public Sub Click_c87d9939(ByVal e As Foxtable.ControlEventArgs)
        ' Shows TreeView1 as a drop-down and gives it focus.
        With e.Form
            .Controls("TreeView1").Visible = True
            .Controls("TreeView1").Select()
        End With
    End Sub

    Public Sub MouseEnter_c87d9939(ByVal e As Foxtable.ControlEventArgs)
        ' Once the tree has been built, "开关" is 1 and later mouse enters skip the rebuild.
        ' BeforeClose_d741cec0 sets it back to 0, which allows one fresh rebuild.
        If GlobalProperties.Vars("开关") > 0 Then '开关变量中有赋值的，不执行下列树表格命令
            Exit Sub
        End If
        Dim sc As New Foxtable.SQLCommand '执行SQL命令
        sc.ConnectionName = "ckgl"
        Dim tr As Foxtable.WinForm.TreeView
        tr = e.Form.Controls("TreeView1")
        Dim n As Foxtable.WinForm.TreeNode
        Dim t As Foxtable.DataTable
        tr.Nodes.Clear() '清空树表节点
        '构造字符串
        sc.CommandText = "Select * From [货类树] where 标题ID like '__' "
        t = sc.ExecuteReader()
        For Each dr As Foxtable.DataRow In t.DataRows
            Dim p_id, p_title As String
            p_id = dr("标题ID")  '创建一级节点
            p_title = dr("标题")
            n = tr.Nodes.Add(p_id, p_title)
            ' Children are the IDs that start with the parent ID followed by exactly two more
            ' characters. For example, parent "01" matches "0101" and "0102" but not "010101".
            sc.CommandText = "Select * From [货类树] where 标题ID like '" & p_id & "__' "
            ' Reassigning t does not disturb the outer For Each, which already holds the
            ' enumerator over the first result's rows.
            t = sc.ExecuteReader()
            For Each childRow As Foxtable.DataRow In t.DataRows
                p_id = childRow("标题ID")  '创建二级节点
                p_title = childRow("标题")
                n.Nodes.Add(p_id, p_title)
                sc.CommandText = "Select * From [货类树] where 标题ID like '" & p_id & "__' "
                t = sc.ExecuteReader()
            Next
        Next
        ' Marks the tree as built so the guard at the top skips later rebuilds.
        GlobalProperties.Vars("开关") = 1
    End Sub

    Public Sub Click_c8e9454d(ByVal e As Foxtable.ControlEventArgs)
        '关闭时先清空表
        Dim t As Foxtable.Table
        t = GlobalProperties.Tables("查询表.库存")
        t.Focus()
        Dim i As Integer
        ' t.Count is read once when the loop starts, so removing row 0 that many times empties the
        ' table while it shrinks.
        For i = 0 To t.Count - 1 Step 1
            t.Rows.Remove(0)
        Next
        e.Form.Close()
    End Sub

    Public Sub Click_c9aee105(ByVal e As Foxtable.ControlEventArgs)
        ' Writes pending edits in the 员工信息 data table back to its source.
        GlobalProperties.DataTables("员工信息").Save()
    End Sub

    Public Sub Click_cd278efb(ByVal e As Foxtable.ControlEventArgs) 'Chart1保存为图片
        Dim dlg As New SaveFileDialog
        ' The single filter entry lists every image extension, so the dialog shows all of them
        ' together.
        dlg.Filter = "ALL(*.Bmp;*.Emf;*.Exif;*.Gif;*.Guid;*.Icon;*.Jpg;*.Jpeg;*.Png;*.Tiff;*.Wmf)|*.Bmp;*.Emf;*.Exif;*.Gif;*.Guid;*.Icon;*.Jpg;*.Jpeg;*.Png;*.Tiff;*.Wmf"
        dlg.InitialDirectory = GlobalProperties.ProjectPath
        Dim ch As Foxtable.WinForm.Chart
        ' The chart is taken from the form 窗口1, not from the form that raised the event, so 窗口1
        ' must be open.
        ch = GlobalProperties.Forms("窗口1").Controls("Chart1")
        If dlg.ShowDialog = System.Windows.Forms.DialogResult.OK Then
            ch.SaveImage(dlg.FileName)
        End If
    End Sub

    Public Sub Click_cf71746b(ByVal e As Foxtable.ControlEventArgs) '单位_增加(树表格右键菜单）
        ' Passes the mode text "根" through a global variable before opening the 货类树名 form.
        GlobalProperties.Vars("str100") = "根"
        GlobalProperties.Forms("货类树名").Open()
    End Sub

    Public Sub Click_cfccfe55(ByVal e As Foxtable.ControlEventArgs)
        ' ProjectPath is joined to the sub-paths without a separator, so it must end with one.
        If GlobalProperties.FileSys.FileExists(GlobalProperties.ProjectPath & "bfwz\Empty.db") Then
            ' The final True overwrites the existing storage.db with the empty template.
            GlobalProperties.FileSys.CopyFile(GlobalProperties.ProjectPath & "bfwz\Empty.db", GlobalProperties.ProjectPath & "storage.db", True)
            ' Closing and reopening 窗口1 makes that form load again after the database file has
            ' been replaced.
            GlobalProperties.Forms("窗口1").Close()
            GlobalProperties.Forms("窗口1").Open()
            MsgBox("初始化数据完毕!", MsgBoxStyle.Information, "提示")
            e.Form.Close()
        Else
            MsgBox("系统文件缺少或已经被删除,初始化数据失败!", MsgBoxStyle.Information, "提示")
        End If
    End Sub

#End Region

#Region "出入库连接查询"
    Public Sub Click_d03284d8(ByVal e As Foxtable.ControlEventArgs)
        '关闭时先清空表
        Dim t As Foxtable.Table
        t = GlobalProperties.Tables("查询表.出入库明细")
        t.Focus()
        Dim i As Integer
        ' Empties the table the same way as the 库存 close button, removing row 0 once for each row
        ' counted at the start.
        For i = 0 To t.Count - 1
            t.Rows.Remove(0)
        Next
        e.Form.Close()

    End Sub
#End Region

#Region "参数设置"

#Region "窗体事件"
    Public Sub BeforeClose_d1a9b6dc(ByVal e As Foxtable.FormEventArgs) '参数设置窗体关闭前事件'关闭所有窗体时的全局变量
        ' Resets the shared mode text to "节" whenever this form closes.
        GlobalProperties.Vars("str100") = "节"
    End Sub
#End Region

#Region "货类设置"
    Public Sub Click_d263f57a(ByVal e As Foxtable.ControlEventArgs)
        ' AndAlso short-circuits, so the confirmation box appears only when a row is current.
        If GlobalProperties.Tables("查询表.设置").Position >= 0 AndAlso MsgBox("确认删除当前记录?", MsgBoxStyle.OkCancel + MsgBoxStyle.Information, "提示") = MsgBoxResult.Ok Then
            GlobalProperties.Tables("查询表.设置").Current.Delete()
        End If
    End Sub

    Public Sub Click_d46d26f8(ByVal e As Foxtable.ControlEventArgs)
        Dim tr As Foxtable.WinForm.TreeView
        tr = GlobalProperties.Forms("参数设置").Controls("TreeView1")
        Dim n As Foxtable.WinForm.TreeNode
        n = tr.SelectedNode
        ' Nothing is selected, so there is nothing to delete.
        If n Is Nothing Then Exit Sub
        If MsgBox("确认删除类型:" & n.Text & " ?", MsgBoxStyle.OkCancel + MsgBoxStyle.Information, "提示") = MsgBoxResult.Ok Then
            n.Remove() '删除树表记录

            Dim sc As New Foxtable.SQLCommand
            sc.ConnectionName = "ckgl"
            '删掉当前树节点与子节点
            sc.CommandText = "DELETE * FROM [单位树] WHERE 标题ID like '" & n.Name & "%'"
            sc.ExecuteNonQuery()
        End If
    End Sub

#End Region

#Region "单位设置"
    Public Sub MouseEnter_d812b68d(ByVal e As Foxtable.ControlEventArgs)

        Dim sc As New Foxtable.SQLCommand '执行SQL命令
        sc.ConnectionName = "ckgl"
        ' Loads the 单据前缀 values of the 设置 rows named 规格型号 into ComboBox2, clearing the list first
        ' as the other combo loaders do.
        sc.CommandText = "Select 单据前缀 From [设置] where 名称 = '规格型号'"
        Dim t As Foxtable.DataTable = sc.ExecuteReader() '规格型号表

        Dim cb As Foxtable.WinForm.ComboBox '下拉框控件
        cb = CType(e.Form.Controls("ComboBox2"), Foxtable.WinForm.ComboBox) '窗体ComboBox2中的规格型号
        '先清空下拉框
        cb.Items.Clear()
        For Each dr As Foxtable.DataRow In t.DataRows
            cb.Items.Add(dr("单据前缀"))
        Next

    End Sub


    Public Sub Click_d88d725f(ByVal e As Foxtable.ControlEventArgs)
        e.Form.Controls("TreeView1").Visible = True
        e.Form.Controls("TreeView1").Select()
    End Sub


    Public Sub Click_da038efd(ByVal e As Foxtable.ControlEventArgs)
        ' Appends a blank row to the transfer detail table.
        GlobalProperties.Tables("查询表.调拨明细").AddNew()
    End Sub


    Public Sub Click_dae668c3(ByVal e As Foxtable.ControlEventArgs)
        ' Adding a control to the reset means adding its name to this comma-separated list, with
        ' no spaces.
        Dim ctlNames As String = "TextBox3,ComboBox2,ComboBox3,NumericComboBox1,NumericComboBox2,NumericComboBox3" '控件名称列表

        Dim ctlName As String

        For Each ctlName In ctlNames.Split(",")
            e.Form.Controls(ctlName).Value = ""
        Next
    End Sub


#End Region

#End Region

#Region "库存调拨"
    Public Sub AfterLoad_dce1dde4(ByVal e As Foxtable.FormEventArgs) '窗体加载后事件'调拨
        ' The transfer details open editable in view dp1. The form name and table are stored in
        ' global variables for the save button.
        GlobalProperties.Tables("查询表.调拨明细").AllowEdit = True
        GlobalProperties.Tables("查询表.调拨明细").OpenView("dp1")
        GlobalProperties.Vars("str101") = e.Form.Name  '保存本窗体名称，给保存按钮用
        GlobalProperties.Vars("表") = GlobalProperties.Tables("查询表.调拨明细") '全局变量

        Dim sc As New Foxtable.SQLCommand
        sc.ConnectionName = "ckgl"
        e.Form.Controls("DateTimePicker1").value = Date.Today '日期:系统的今天日期

        '单号:显示单据前缀,规则以及序号
        sc.CommandText = "select 单据前缀 From [设置] where 名称 = '全局参数' and 方向 = '生成单号'"
        ' Automatic numbering happens only when the 全局参数 setting is "True", compared without
        ' regard to case.
        Dim autoNumber As String = sc.ExecuteScalar()
        If autoNumber = "True" Then
            sc.CommandText = "select 单据前缀 From [设置] where 方向 = '调拨'"
            Dim prefix As String = sc.ExecuteScalar()
            sc.CommandText = "select 单据前缀 From [设置] where 名称 = '单号规则' and 方向 = '1'"
            Dim datePattern As String = sc.ExecuteScalar()
            sc.CommandText = "select 单据前缀 From [设置] where 名称 = '单号规则' and 方向 = '2'"
            Dim seqPattern As String = sc.ExecuteScalar()
            ' IIF returns 0 when 库存调拨 has no rows, so the first sequence number becomes 1.
            sc.CommandText = "select IIF(ISNULL(MAX(_Identify)),0,MAX(_Identify)) From [库存调拨]"
            Dim maxId As String = sc.ExecuteScalar()
            ' The number is prefix + date formatted by datePattern + (highest row ID + 1) formatted by
            ' seqPattern. With seqPattern "000" and highest ID 41 the tail is 042. maxId is a string
            ' and is converted implicitly for the addition.
            e.Form.Controls("TextBox2").value = prefix & Format(e.Form.Controls("DateTimePicker1").value, datePattern) & Format((maxId + 1), seqPattern)

        End If
    End Sub
#End Region

#Region "窗口1"

#Region "窗口1事件"
    Public Sub Click_d4cee0cd(ByVal e As Foxtable.ControlEventArgs) '主窗体关闭事件'关闭窗口1
        ' Only the user "devuser" closes just the window.
        If GlobalProperties.Vars("用户") <> "devuser" Then
            e.Form.Close()
            ' Non-dev users end this program's whole process, not just this window.
            Process.GetCurrentProcess().Kill()
        Else
            e.Form.Close()
        End If
    End Sub
#End Region

#Region "盘点"
    Public Sub Click_d63447fe(ByVal e As Foxtable.ControlEventArgs)
        e.Form.Controls("TreeView1").Visible = True
        e.Form.Controls("TreeView1").Select()
    End Sub

    ''' <summary>
    ''' Loads children lazily. Each expansion clears the node and re-reads two levels below it from
    ''' 单位树, so the new children already have their own children and show as expandable. Repeated
    ''' expansions pick up changes in the table.
    ''' </summary>
    Public Sub BeforeExpandNode_d7a7de17(ByVal e As Foxtable.TreeViewEventArgs) '树节点展开事件'往来单位树表格
        Dim tr As Foxtable.WinForm.TreeView
        tr = e.Form.Controls("TreeView1")
        Dim n As Foxtable.WinForm.TreeNode
        Dim t, ts As Foxtable.DataTable
        Dim sc As Foxtable.SQLCommand
        Dim p_id, p_title As String
        Dim newNode As Foxtable.WinForm.TreeNode
        n = e.Node
        n.Nodes.Clear()
        sc = New Foxtable.SQLCommand
        sc.ConnectionName = "ckgl"
        ' Uses the same two-characters-per-level rule as the category tree, with the expanded
        ' node's Name as the prefix.
        sc.CommandText = "Select * From [单位树] where 标题ID like '" & n.Name & "__' "
        t = sc.ExecuteReader
        For Each dr As Foxtable.DataRow In t.DataRows
            p_id = dr("标题ID")  '创建一级节点
            p_title = dr("标题")
            newNode = n.Nodes.Add(p_id, p_title)
            sc.CommandText = "Select * From [单位树] where 标题ID like '" & p_id & "__' "
            ts = sc.ExecuteReader
            For Each drs As Foxtable.DataRow In ts.DataRows
                p_id = drs("标题ID")  '创建二级节点
                p_title = drs("标题")
                newNode.Nodes.Add(p_id, p_title)
            Next
        Next
    End Sub

    Public Sub NodeMouseDoubleClick_d7a7de17(ByVal e As Foxtable.TreeViewEventArgs)
        With e.Form
            .Controls("TreeView1").Visible = False
            ' Hides the drop-down tree and copies the chosen node's full path into TextBox3. A
            ' node must be selected when this runs.
            .Controls("TextBox3").value = .Controls("TreeView1").SelectedNode.FullPath
        End With
    End Sub
    Public Sub Leave_d7a7de17(ByVal e As Foxtable.ControlEventArgs)
        ' Hides the tree when it loses focus, so it behaves like a drop-down list.
        e.Form.Controls("TreeView1").Visible = False
    End Sub

    ''' <summary>
    ''' Each change to TextBox2 copies its value into 单号 on every row of 盘点明细, so the detail rows
    ''' always carry the header's number.
    ''' </summary>
    Public Sub TextChanged_d770751d(ByVal e As Foxtable.ControlEventArgs) '盘点明细'保存单号
        Dim t As Foxtable.Table
        t = GlobalProperties.Tables("查询表.盘点明细")
        Dim ii As Integer
        For ii = 0 To t.Rows.Count - 1
            t.Rows(ii)("单号") = e.Form.Controls("TextBox2").value
        Next
    End Sub
#End Region

#End Region

#Region "出入库明细"

#Region "明细窗体"
    ''' <summary>
    ''' Opens the detail form for the current row of a 窗口1 list. When "str100" is "入库" the row comes
    ''' from 窗口1_Table3, and otherwise from 窗口1_Table4. Only the 出入库明细 rows with that row's 单号 are
    ''' loaded. Header controls are then filled from the row, and the details become read-only with
    ''' their 金额 total shown.
    ''' </summary>
    Public Sub AfterLoad_d741cec0(ByVal e As Foxtable.FormEventArgs) '窗体加载事件
        GlobalProperties.Tables("查询表.出入库明细").OpenView("cyk1")
        GlobalProperties.Vars("str101") = e.Form.Name '保存本窗体名称，给保存按钮用
        '全局变量
        GlobalProperties.Vars("表") = GlobalProperties.Tables("查询表.出入库明细")

        Dim dr As Foxtable.Row 'Row 行 
        Dim t As Foxtable.Table '表 Table，定义变量“T”，这指出“T”是表
        Dim i As Integer '定义变量i为整数
        Dim field1, field2, field4, field5 As String '定义变量field1、field2、field4、field5为字符串
        Dim newform As Foxtable.WinForm.Form

        newform = e.Form
        newform.Controls("TabControl1").TabPages(0).text = GlobalProperties.Vars("str100") & "单"
        newform.Text = "商品" & GlobalProperties.Vars("str100") & "单-修改"
        field5 = "对方单位"
        If GlobalProperties.Vars("str100") = "入库" Then
            newform.Controls("Label5").text = "供应商/对方单位"
            field4 = "Table3"
        Else
            newform.Controls("Label5").text = "客  户/对方单位"
            field4 = "Table4"
        End If

        t = GlobalProperties.Tables("窗口1_" & field4)
        dr = t.Current()
        ' Keeps the selected 单号 in "str1", which also builds the load filter below.
        GlobalProperties.Vars("str1") = dr("单号")

        GlobalProperties.DataTables("出入库明细").LoadFilter = "[单号] = '" & GlobalProperties.Vars("str1") & "'"
        GlobalProperties.DataTables("出入库明细").Load()

        field1 = "DateTimePicker1,ComboBox4,TextBox2,ComboBox2,ComboBox5,TextBox3,ComboBox3,TextBox1" '控件名称列表
        field2 = "日期,类型,单号,仓库名称," & field5 & ",部门,经办人,备注" '字段名称列表
        Dim ctlName As String

        ' Pairs controls with fields by position, with i starting at 0. For example, the third
        ' control, TextBox2, receives 单号, so both lists must keep the same order and count.
        For Each ctlName In field1.Split(",")
            newform.Controls(ctlName).Value = dr(field2.Split(",")(i))
            i += 1
        Next
        GlobalProperties.Tables("查询表.出入库明细").AllowEdit = False
        ' The 金额 sum of the loaded detail rows is shown with a "￥ " prefix.
        newform.Controls("TextBox4").value = "￥ " & GlobalProperties.Tables("查询表.出入库明细").Compute("Sum(金额)")

    End Sub

    Public Sub BeforeClose_d741cec0(ByVal e As Foxtable.FormEventArgs) '明细窗体关闭事件'刷新出入库
        ' Clearing "开关" lets the next mouse enter rebuild the goods-category tree.
        GlobalProperties.Vars("开关") = 0
    End Sub
#End Region

#End Region

End Module
