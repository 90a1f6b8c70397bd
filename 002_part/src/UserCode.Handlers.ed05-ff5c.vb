' Event handlers for a Foxtable project's forms and controls, working against the "ckgl"
' connection. They fill combo boxes and column drop-downs from queries, reload filtered
' DataTables, open and close forms, insert 出入库 rows, and delete goods through SQL built as
' strings. State passes between handlers through GlobalProperties.Vars. Click_fc2b411c sets
' "str100" before opening 出入库加, and Click_f1181799 later reads it to pick the inserted type and
' which grid to refresh. "权限" gates actions, and "开关" is reset to 0 on closing. Option Compare
' Text makes string comparisons here ignore case.
Option Compare Text

Imports Foxtable

Public Module UserCode

    ''' <summary>
    ''' Module-level, so every handler sees the same value; it starts at 0, and only
    ''' MouseEnter_f70394e6 reads it, skipping its refresh when it is nonzero.
    ''' </summary>
    Dim Flag As Integer

#Region "BeforeClose"
    ''' <summary>
    ''' Click_ee6e043e also sets "开关" to 0 after closing its form, so both routes leave the same
    ''' value.
    ''' </summary>
    Public Sub BeforeClose_f13ca10a(ByVal e As Foxtable.FormEventArgs) '请勿修改或删除此行
        '您的代码：
        GlobalProperties.Vars.Var("开关") = 0
    End Sub

#End Region

#Region "AfterClose"
#End Region

#Region "BeforeLoad"
#End Region

#Region "AfterLoad"
    Public Sub AfterLoad_f8c7e890(ByVal e As Foxtable.FormEventArgs) '请勿修改或删除此行
        '您的代码：
        If GlobalProperties.Vars.Var("用户") <> "adminuser" Then
            For Each t As Table In GlobalProperties.Tables
                t.Visible = False
            Next
            GlobalProperties.QAT.Visible = False
            GlobalProperties.ConfigBar.Visible = False
        End If
        ' This part runs for every user: ComboBox1 gets every 名称 in [权限], with no filter on empty
        ' names.
        Dim sqlcmd As New SQLCommand
        sqlcmd.ConnectionName = "ckgl"
        sqlcmd.CommandText = "select 名称 From [权限]"
        Dim dt As Foxtable.DataTable = sqlcmd.ExecuteReader
        Dim cb As Foxtable.WinForm.ComboBox = e.Form.Controls("ComboBox1")
        cb.ComboList = dt.GetComboListString("名称", "", "")
    End Sub

    Public Sub AfterLoad_f13ca10a(ByVal e As Foxtable.FormEventArgs) '请勿修改或删除此行
        '您的代码：
        GlobalProperties.Tables("查询表.库存").AllowEdit = True
        Dim sqlcmd As New SQLCommand
        sqlcmd.ConnectionName = "ckgl"
        ' The view is opened before the 仓库名称 drop-down is assigned below.
        GlobalProperties.Tables("查询表.库存").OpenView("ck1")
        ' DISTINCT and the <> '' filter keep duplicate and blank warehouse names out of the list.
        sqlcmd.CommandText = "select DISTINCT 库名 from 仓库信息 where 库名 <> ''"
        Dim dt As Foxtable.DataTable = sqlcmd.ExecuteReader
        Dim s As String
        Dim r As Foxtable.DataRow
        For Each r In dt.DataRows
            ' s starts as Nothing, which VB concatenates as "", so rows A and B give "|A|B", with
            ' each item preceded by "|"; with no rows s stays Nothing.
            s = s & "|" & r("库名")
        Next
        GlobalProperties.Tables("查询表.库存").Cols("仓库名称").ComboList = s
    End Sub

    Public Sub AfterLoad_f40d4741(ByVal e As Foxtable.FormEventArgs) '请勿修改或删除此行
        '您的代码：
        e.Form.Controls("SplitContainer1").Panel2.collapsed = True
        Dim t As Table = GlobalProperties.Tables("查询表.仓库信息")
        t.OpenView("ck1")
        ' Only 仓库信息 rows with a non-empty 库名 are reloaded into the table shown in the opened view,
        ' which is then made read-only.
        GlobalProperties.DataTables("仓库信息").LoadFilter = "[库名] <> ''"
        GlobalProperties.DataTables("仓库信息").Load(True)
        t.AllowEdit = False
        ' Clears only this local reference; the table itself stays open.
        t = Nothing
    End Sub

#End Region

#Region "BeforeAddNew"
#End Region

#Region "AfterAddNew"
#End Region

#Region "BeforeDelete"
#End Region

#Region "AfterDelete"
#End Region

#Region "BeforeEdit"
#End Region

#Region "AfterEdit"
#End Region

#Region "BeforeSave"
#End Region

#Region "AfterSave"
#End Region

#Region "BeforeCommit"
#End Region

#Region "AfterCommit"
#End Region

#Region "BeforeUndo"
#End Region

#Region "AfterUndo"
#End Region

#Region "BeforeLoadFilter"
#End Region

#Region "AfterLoadFilter"
#End Region

#Region "MouseDown"
#End Region

#Region "MouseUp"
    '显示盘点仓库
    Public Sub MouseUp_f8841cc4(ByVal e As Foxtable.ControlMouseEventArgs) '请勿修改或删除此行
        '您的代码：
        Dim sqlcmd As New SQLCommand
        sqlcmd.ConnectionName = "ckgl"

        ' The list is shown at the mouse X and 50 pixels below the mouse Y.
        Dim ccb As Foxtable.WinForm.CheckedListBox = e.Form.Controls("CheckListBox2")
        ccb.Visible = True
        ccb.Left = e.X
        ccb.Top = e.Y + 50

        ' Clearing first makes item indices start at 0, which the counter i below relies on.
        ccb.Items.Clear()
        sqlcmd.CommandText = "select 货品编码,货品名称 From CKXP"
        Dim dt As Foxtable.DataTable = sqlcmd.ExecuteReader
        Dim i As Integer
        For Each r As Foxtable.DataRow In dt.DataRows
            ccb.Items.Add(r("货品编码"))
            ' i is the index of the item just added, so each added code is ticked as it goes in;
            ' three rows give indices 0, 1 and 2.
            ccb.SetItemChecked(i, True)
            '列表中的项目全部选中
            i = i + 1
        Next
        ' Focus moves to the list so it can be used at once.
        ccb.Select()
    End Sub

#End Region

#Region "MouseMove"
#End Region

#Region "MouseEnter"

    '员工下拉列表
    Public Sub MouseEnter_ed05f0f1(ByVal e As Foxtable.ControlEventArgs) '请勿修改或删除此行
        '您的代码：
        Dim sqlcmd As New SQLCommand
        ' Runs on every mouse entry and clears ComboBox3 first, so the 姓名 list reflects the table
        ' at that moment and never accumulates repeats.
        sqlcmd.ConnectionName = "ckgl"
        sqlcmd.CommandText = "Select 姓名 From [员工信息] where 姓名 <> ''"
        Dim dt As Foxtable.DataTable = sqlcmd.ExecuteReader
        '载入下拉列表
        Dim cb As Foxtable.WinForm.ComboBox = e.Form.Controls("ComboBox3")
        cb.Items.Clear()
        Dim r As Foxtable.DataRow
        For Each r In dt.DataRows
            cb.Items.Add(r("姓名"))
        Next
    End Sub

    Public Sub MouseEnter_eec68caf(ByVal e As Foxtable.ControlEventArgs) '请勿修改或删除此行
        '您的代码：
        Dim sqlcmd As New SQLCommand
        sqlcmd.ConnectionName = "ckgl"
        ' Unlike the query in AfterLoad_f13ca10a there is no DISTINCT, so a 库名 stored twice
        ' appears twice.
        sqlcmd.CommandText = "Select 库名 From [仓库信息] where 库名 <> ''"
        Dim dt As Foxtable.DataTable = sqlcmd.ExecuteReader
        '载入下拉列表
        Dim cb As Foxtable.WinForm.ComboBox = e.Form.Controls("ComboBox2")
        cb.Items.Clear()
        Dim r As Foxtable.DataRow
        For Each r In dt.DataRows
            cb.Items.Add(r("库名"))
        Next
    End Sub

    '单位新增的下拉列表
    Public Sub MouseEnter_f088fbc7(ByVal e As Foxtable.ControlEventArgs) '请勿修改或删除此行
        '您的代码： 
        Dim sqlcmd As New SQLCommand
        sqlcmd.ConnectionName = "ckgl"

        ' The filter is on 单位类型, not 单位名称, so a unit with a type but an empty name still adds a
        ' blank item.
        sqlcmd.CommandText = "Select 单位名称 From [往来单位] where 单位类型 <> ''"
        Dim dt As Foxtable.DataTable = sqlcmd.ExecuteReader

        '载入下拉列表
        Dim cb As Foxtable.WinForm.ComboBox = e.Form.Controls("ComboBox4")
        cb.Items.Clear()
        Dim r As Foxtable.DataRow
        For Each r In dt.DataRows
            cb.Items.Add(r("单位名称"))
        Next
    End Sub

    '入库明细 库名
    Public Sub MouseEnter_f30ebdf4(ByVal e As Foxtable.ControlEventArgs) '请勿修改或删除此行
        '您的代码：
        Dim sqlcmd As New Foxtable.SQLCommand
        sqlcmd.ConnectionName = "ckgl"
        sqlcmd.CommandText = "Select 库名 From [仓库信息] where 库名 <> ''"
        Dim dt As Foxtable.DataTable = sqlcmd.ExecuteReader
        '载入下拉列表
        Dim cb As Foxtable.WinForm.ComboBox = e.Form.Controls("ComboBox2")
        cb.Items.Clear()
        Dim r As Foxtable.DataRow
        For Each r In dt.DataRows
            cb.Items.Add(r("库名"))
        Next
    End Sub

    '新加单位
    Public Sub MouseEnter_f4ea6ad0(ByVal e As Foxtable.ControlEventArgs) '请勿修改或删除此行
        '您的代码：
        Dim sqlcmd As New SQLCommand
        sqlcmd.ConnectionName = "ckgl"

        ' Same query as MouseEnter_f088fbc7, but it fills ComboBox5.
        sqlcmd.CommandText = "Select 单位名称 From [往来单位] where 单位类型 <> ''"
        Dim dt As Foxtable.DataTable = sqlcmd.ExecuteReader

        '载入下拉列表
        Dim cb As Foxtable.WinForm.ComboBox = e.Form.Controls("ComboBox5")
        cb.Items.Clear()
        Dim r As Foxtable.DataRow
        For Each r In dt.DataRows
            cb.Items.Add(r("单位名称"))
        Next
    End Sub

    ''' <summary>
    ''' Only while Flag is 0, this rebuilds the 仓库名称 drop-down exactly as AfterLoad_f13ca10a does,
    ''' so warehouses added after the form loaded appear.
    ''' </summary>
    Public Sub MouseEnter_f70394e6(ByVal e As Foxtable.ControlEventArgs) '请勿修改或删除此行
        '您的代码：
        If Flag <> 0 Then

        Else

            Dim sqlcmd As New SQLCommand
            sqlcmd.ConnectionName = "ckgl"
            sqlcmd.CommandText = "select DISTINCT 库名 from 仓库信息 where 库名 <> ''"
            Dim dt As Foxtable.DataTable = sqlcmd.ExecuteReader
            Dim s As String
            Dim r As Foxtable.DataRow
            For Each r In dt.DataRows
                s = s & "|" & r("库名")
            Next
            GlobalProperties.Tables("查询表.库存").Cols("仓库名称").ComboList = s
        End If
    End Sub

    '计量单位下拉列表
    Public Sub MouseEnter_fb833ebc(ByVal e As Foxtable.ControlEventArgs) '请勿修改或删除此行
        '您的代码：
        Dim sqlcmd As New SQLCommand
        sqlcmd.ConnectionName = "ckgl"
        ' Each 设置 row whose 名称 is '计量单位' gives one item, taken from its 单据前缀 column.
        sqlcmd.CommandText = "Select 单据前缀 From [设置] where 名称 = '计量单位'"
        Dim dt As Foxtable.DataTable = sqlcmd.ExecuteReader
        '载入下拉列表
        Dim cb As Foxtable.WinForm.ComboBox = e.Form.Controls("ComboBox3")
        cb.Items.Clear()
        Dim r As Foxtable.DataRow
        For Each r In dt.DataRows
            cb.Items.Add(r("单据前缀"))
        Next
    End Sub

    Public Sub MouseEnter_fd7b0086(ByVal e As Foxtable.ControlEventArgs) '请勿修改或删除此行
        '您的代码：
        Dim sqlcmd As New SQLCommand
        sqlcmd.ConnectionName = "ckgl"
        sqlcmd.CommandText = "Select 库名 From [仓库信息] where 库名 <> ''"
        Dim dt As Foxtable.DataTable = sqlcmd.ExecuteReader
        '载入下拉列表
        Dim cb As Foxtable.WinForm.ComboBox = e.Form.Controls("ComboBox2")
        cb.Items.Clear()
        Dim r As Foxtable.DataRow
        For Each r In dt.DataRows
            cb.Items.Add(r("库名"))
        Next
    End Sub

#End Region

#Region "MouseLeave"
#End Region

#Region "MouseHover"
#End Region

#Region "ValueChanged"
#End Region

#Region "CheckedChanged"
    Public Sub CheckedChanged_f768ad26(ByVal e As Foxtable.ControlEventArgs) '请勿修改或删除此行
        '您的代码：
        If e.Sender.Checked Then
            ' Opens the form only when the box becomes checked; unchecking does nothing.
            GlobalProperties.Forms("报表查找").Open(Integer.MaxValue, Integer.MaxValue)
        End If
    End Sub

    '生成权限按钮
    Public Sub CheckedChanged_fe8305e6(ByVal e As Foxtable.ControlEventArgs) '请勿修改或删除此行
        '您的代码：
        Dim sqlcmd As New SQLCommand
        sqlcmd.ConnectionName = "ckgl"
        ' Runs on every check change, checked or unchecked, creating a radio button for each 权限
        ' row in Panel1 of 管理, five per row.
        sqlcmd.CommandText = "select 名称 From [权限]"
        Dim dt As Foxtable.DataTable = sqlcmd.ExecuteReader
        Dim n As Integer
        Dim cnt As Integer = dt.DataRows.Count
        ' Row count is Ceiling(cnt / 5): 12 permissions give rows 0 to 2, and 0 permissions give 0
        ' To -1, so nothing is created.
        For i As Integer = 0 To Math.Ceiling(cnt / 5) - 1
            ' Full rows run j from 0 to 4; the last row, when cnt is not a multiple of 5, stops at
            ' cnt Mod 5 - 1. For cnt = 12, the rows hold 5, 5 and 2 buttons.
            For j As Integer = 0 To IIf(i = Math.Ceiling(cnt / 5) - 1 And Not (cnt Mod 5 = 0), cnt Mod 5 - 1, 4)
                ' n counts across both loops, so buttons are named rad0, rad1, … and take 名称 from
                ' DataRows in order.
                Dim rad As Foxtable.WinForm.RadioButton = GlobalProperties.Forms("管理").CreateControl("rad" & n, ControlTypeEnum.RadioButton)
                rad.Text = dt.DataRows(n)("名称")
                ' Each 80×70 button sits in its own grid cell: Left is 2 + j*80 and Top is i*70.
                rad.Left = 2 + j * 80
                rad.Top = i * 70
                rad.Width = 80
                rad.Height = 70
                rad.TextAlign = System.Drawing.ContentAlignment.BottomCenter
                rad.ImageFile = GlobalProperties.ProjectPath & "Images\ne.ico"
                rad.ImageAlign = System.Drawing.ContentAlignment.TopCenter
                rad.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText
                rad.Appearance = System.Windows.Forms.Appearance.Button
                GlobalProperties.Forms("管理").Controls("Panel1").AddControl(rad)
                n = n + 1
            Next
        Next
    End Sub

#End Region

#Region "Click"

    '库存盘点删除货品
    Public Sub Click_ed07f0e1(ByVal e As Foxtable.ControlEventArgs) '请勿修改或删除此行
        '您的代码：
        If GlobalProperties.Tables("查询表.盘点明细").Position >= 0 Then
            If MsgBox("确认删除选中的货品?", MsgBoxStyle.Information + MsgBoxStyle.OkCancel, "提示") = MsgBoxResult.Ok Then
                GlobalProperties.Tables("查询表.盘点明细").Current.Delete()
            End If
        Else
            MsgBox("请选定删除记录!", MsgBoxStyle.Information, "提示")
        End If
    End Sub

    'ecck
    Public Sub Click_ee6e043e(ByVal e As Foxtable.ControlEventArgs) '请勿修改或删除此行
        '您的代码：
        e.Form.Close()
        ' Runs after Close, setting "开关" to 0 as BeforeClose_f13ca10a does.
        GlobalProperties.Vars.Var("开关") = 0
    End Sub

    Public Sub Click_ef0f2640(ByVal e As Foxtable.ControlEventArgs) '请勿修改或删除此行
        '您的代码：
        e.Form.Controls("TextBox1").Select()
    End Sub

    'Click Event for 设置
    Public Sub Click_f0e402ec(ByVal e As Foxtable.ControlEventArgs) '请勿修改或删除此行
        '您的代码： 
        Dim r As Foxtable.Row = GlobalProperties.Tables("查询表.设置").Rows.AddNew(1)
        ' Gives the new row the next ord: the row count, which already includes the new row.
        r("ord") = GlobalProperties.Tables("查询表.设置").Count()
    End Sub

    '入库单添加保存
    Public Sub Click_f1181799(ByVal e As Foxtable.ControlEventArgs) '请勿修改或删除此行
        '您的代码：  
        Dim sqlcmd As New SQLCommand
        sqlcmd.ConnectionName = "ckgl"
        Dim tableName As String

        Dim fm As Foxtable.WinForm.Form = e.Form
        '控件验证 
        If fm.Controls("ComboBox2").Value Is Nothing Then
            MsgBox("请选择仓库!", MsgBoxStyle.Information, "提示")
            fm.Controls("ComboBox2").Select()
        ElseIf fm.Controls("ComboBox4").Value Is Nothing Then
            MsgBox("请选择入库类型!", MsgBoxStyle.Information, "提示")
            fm.Controls("ComboBox4").Select()
        Else
            '更新删除出库明细表数据
            sqlcmd.CommandText = "DELETE FROM [出入库] WHERE 单号 = '" & Replace(CStr(GlobalProperties.Vars.Var("str1")), "'", "''") & "'"
            sqlcmd.ExecuteNonQuery()
            '增加新数据
            Dim controlNames, sSQL As String
            Dim n As Integer
            ' Order matters: the k-th name fills @$k, matching the columns after 出入库, so
            ' DateTimePicker1 goes to 日期, TextBox2 to 单号, and TextBox1 to 备注. Reordering either
            ' list shifts values into the wrong columns.
            controlNames = "DateTimePicker1,ComboBox4,TextBox2,ComboBox2,ComboBox5,TextBox3,ComboBox3,TextBox1"
            sSQL = "Insert Into [出入库] (出入库,日期,类型,单号,仓库名称,供应单位,部门,经办人,备注) "
            '插入该句SQL语句后面的值，其中 @$0 ---对应 controlNames 字段表中for循环截取的第几个字段
            sSQL = sSQL & " Values ('" & Replace(CStr(GlobalProperties.Vars.Var("str100")), "'", "''") & "','@$0','@$1','@$2','@$3','@$4','@$5','@$6','@$7')"
            Dim s As String
            For Each s In controlNames.Split(",")
                ' Each pass replaces "@$n" textually. n stays below 10, so "@$1" never matches
                ' part of a longer marker; CStr turns a Nothing value into "", which is stored as
                ' ''.
                sSQL = sSQL.Replace("@$" & n, Replace(CStr(fm.Controls(s).Value), "'", "''"))
                n = n + 1
            Next
            sqlcmd.CommandText = sSQL
            sqlcmd.ExecuteNonQuery()

            '设置填充表数据
            GlobalProperties.DataTables("出入库明细").LoadFilter = "[关联] = ''"
            GlobalProperties.DataTables("出入库明细").Load(True)
            fm.Close()
        End If
        ' Everything from here on runs whether or not validation passed, so the grid refresh
        ' happens even when nothing was saved.
        fm = Nothing

        ' "入库" refreshes Table3 through XPCK '入库' and selects the first node of TreeView2; any
        ' other value refreshes Table4 through '出库' and uses TreeView3.
        If GlobalProperties.Vars.Var("str100") = "入库" Then
            sqlcmd.CommandText = "execute XPCK '入库'"
            tableName = "Table3"
            Dim tree As Foxtable.WinForm.TreeView = GlobalProperties.Forms("窗口1").Controls("TreeView2")
            tree.SelectedNode = tree.Nodes(0)

        Else
            sqlcmd.CommandText = "execute XPCK '出库'"
            tableName = "Table4"
            Dim tree As Foxtable.WinForm.TreeView = GlobalProperties.Forms("窗口1").Controls("TreeView3")
            tree.SelectedNode = tree.Nodes(0)
        End If

        ' The grid is found by the name "窗口1_" plus the chosen table name, and its rows are
        ' replaced by the procedure's result.
        Dim dt As Foxtable.Table = GlobalProperties.Tables("窗口1_" & tableName)
        dt.DataSource = sqlcmd.ExecuteReader

        Dim i As Integer
        ' Renumbers 序号 from 1 as text, so three rows get "1", "2" and "3"; with no rows the loop
        ' does not run.
        For i = 1 To dt.Count()
            Dim r As Foxtable.Row = dt.Rows(i - 1)
            r("序号") = "" & i
        Next
        dt.AutoSizeCols(2)

    End Sub

    Public Sub Click_f2c651bd(ByVal e As Foxtable.ControlEventArgs) '请勿修改或删除此行
        '您的代码： 
        GlobalProperties.Tables("查询表.盘点明细").AddNew()

    End Sub
    Public Sub Click_f47c9aee(ByVal e As Foxtable.ControlEventArgs) '请勿修改或删除此行
        '您的代码：

        e.Form.Close()

    End Sub

    Public Sub Click_ff5c4380(ByVal e As Foxtable.ControlEventArgs) '请勿修改或删除此行
        '您的代码： 
        Dim dt As Table = GlobalProperties.Tables("查询表.员工信息")
        ' CanUndo means unsaved edits. OK saves and closes, Cancel leaves the form open with the
        ' edits, and with no edits the table is reloaded with the [关联] = '' filter.
        If dt.CanUndo = True Then
            If MsgBox("已修改记录,是否保存?", MsgBoxStyle.Information + MsgBoxStyle.OkCancel, "提示") = MsgBoxResult.Ok Then
                GlobalProperties.DataTables("员工信息").Save()
                e.Form.Close()
            End If
        Else
            GlobalProperties.DataTables("员工信息").LoadFilter = "[关联] = ''"
            GlobalProperties.DataTables("员工信息").Load(True)
            e.Form.Close()
        End If
    End Sub

    '删除所有选中的货品
    Public Sub Click_f813eb93(ByVal e As Foxtable.ControlEventArgs) '请勿修改或删除此行
        '您的代码： 

        If GlobalProperties.Vars.Var("权限").Contains("商品添加") = False Then
            MsgBox("无操作权限,请联系管理员!", MsgBoxStyle.Information, "提示")
        Else
            Dim dt As Table = GlobalProperties.Tables("窗口1_Table1")
            Dim Tree As Foxtable.WinForm.TreeView = e.Form.Controls("TreeView1")
            Dim path As String = Tree.SelectedNode.FullPath
            ' Skips the first four characters of the node path: "按仓库\A库" gives "A库", the child
            ' node text used by the procedures below.
            Dim name As String = Mid(path, 5, 20)
            ' Needs at least one grid row; the row deleted is dt.Current.
            If dt.Count > 0 Then
                If MsgBox("确认删除选中的商品及所有相关信息?", MsgBoxStyle.Information + MsgBoxStyle.OkCancel, "提示") = MsgBoxResult.Ok Then
                    Dim r As Foxtable.Row = dt.Current
                    Dim bm As String = r("货品编码")
                    Dim sqlcmd As New SQLCommand
                    sqlcmd.ConnectionName = "ckgl"
                    ' Each DELETE runs as its own command across five tables by 货品编码, so if one
                    ' fails the earlier ones have already taken effect.
                    sqlcmd.CommandText = "DELETE FROM [库存商品] WHERE 货品编码 = '" + Replace(bm, "'", "''") + "'"
                    sqlcmd.ExecuteNonQuery()
                    sqlcmd.CommandText = "DELETE FROM [库存] WHERE 货品编码 = '" + Replace(bm, "'", "''") + "'"
                    sqlcmd.ExecuteNonQuery()
                    sqlcmd.CommandText = "DELETE FROM [出入库明细] WHERE 货品编码 = '" + Replace(bm, "'", "''") + "'"
                    sqlcmd.ExecuteNonQuery()
                    sqlcmd.CommandText = "DELETE FROM [盘点明细] WHERE 货品编码 = '" + Replace(bm, "'", "''") + "'"
                    sqlcmd.ExecuteNonQuery()
                    sqlcmd.CommandText = "DELETE FROM [调拨明细] WHERE 货品编码 = '" + Replace(bm, "'", "''") + "'"
                    sqlcmd.ExecuteNonQuery()

                    ' The grid is then reloaded with the procedure that matches the selected node,
                    ' so it no longer shows the deleted goods.
                    Select Case path
                        Case "按仓库", "按类型", "智能提醒", "查找"
                            sqlcmd.CommandText = "execute CKXP"
                        Case "智能提醒\库存上限预警"
                            sqlcmd.CommandText = "execute CKXPC"
                        Case "智能提醒\库存下限预警"
                            sqlcmd.CommandText = "execute CKXPD"
                        Case Else
                            ' The second character of the path decides the procedure: paths
                            ' beginning "按仓库" call CKXPB with the exact name, and all others call
                            ' CKXPA with the name wrapped in % signs.
                            Dim lx As String = Mid(path, 2, 1)
                            If lx = "仓" Then
                                sqlcmd.CommandText = "execute CKXPB '" + Replace(name, "'", "''") + "'"
                            Else
                                sqlcmd.CommandText = "execute CKXPA '%" + Replace(name, "'", "''") + "%'"
                            End If
                    End Select
                    dt.DataSource = sqlcmd.ExecuteReader
                    Dim i As Integer
                    ' Same 1-based 序号 renumbering as in Click_f1181799.
                    For i = 1 To dt.Count()
                        Dim r1 As Foxtable.Row = dt.Rows(i - 1)
                        r1("序号") = "" & i
                    Next
                    dt.AutoSizeCols(2)
                End If
            End If
        End If
    End Sub

    Public Sub Click_fc2b411c(ByVal e As Foxtable.ControlEventArgs) '请勿修改或删除此行
        '您的代码：
        If GlobalProperties.Vars.Var("权限").Contains("入库信息添加") = False Then
            MsgBox("无操作权限,请联系管理员!", MsgBoxStyle.Information, "提示")
        Else
            ' Set before opening 出入库加 so that Click_f1181799 inserts "入库" and refreshes Table3.
            GlobalProperties.Vars.Var("str100") = "入库"
            GlobalProperties.Forms("出入库加").Open(Integer.MaxValue, Integer.MaxValue)
        End If
    End Sub

    Public Sub Click_fd446a75(ByVal e As Foxtable.ControlEventArgs) '请勿修改或删除此行
        '您的代码：

        e.Form.Close()
    End Sub

    '仓库添加保存
    Public Sub Click_fe445b28(ByVal e As Foxtable.ControlEventArgs) '请勿修改或删除此行
        '您的代码：
        GlobalProperties.DataTables("设置").LoadFilter = "[关联] = ''"
        GlobalProperties.DataTables("设置").Load(True)
        e.Form.Close()
    End Sub

    '添加权限
    Public Sub Click_fa869687(ByVal e As Foxtable.ControlEventArgs) '请勿修改或删除此行
        '您的代码：
        If e.Form.Controls("TextBox1").value = "" Then
            MsgBox("请选择用户!", MsgBoxStyle.Information, "提示")
        Else
            GlobalProperties.Forms("权限").Open(Integer.MaxValue, Integer.MaxValue)
        End If
    End Sub

    Public Sub Click_fe82ce5f(ByVal e As Foxtable.ControlEventArgs) '请勿修改或删除此行
        '您的代码：
        '开启树状列表
        e.Form.Controls("TreeView1").Visible = True
        e.Form.Controls("TreeView1").Select()
        e.Form.Controls("TextBox3").value = ""
    End Sub

#End Region

#Region "RowValidating"
#End Region

#Region "InvalidRowValue"
#End Region

#Region "Validating"
#End Region

#Region "InvalidValue"
#End Region

#Region "QueryEditValue"
#End Region

End Module
