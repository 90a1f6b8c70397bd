' Event handlers for a warehouse application's forms, working against the "ckgl" database
' connection. They manage user accounts and their permission lists, fill drop-down lists from
' database tables, filter lookup tables as the user types, load and renumber a stock-count table,
' export a stocktaking sheet from an Excel template, and build a lazily expanded unit tree. Many
' handlers share the global Vars("用户") as a "controlName,userName" pair, where an empty value
' means a new user is being created. Option Compare Text makes every string comparison here
' case-insensitive, and Option Strict Off allows the late-bound .value and .text calls on
' controls.
Option Compare Text
Option Strict Off
Option Explicit On

Imports Foxtable
Imports Foxtable.Command
Imports Foxtable.Font
Imports Foxtable.WinForm
Imports System.Math
Imports C1.C1Report
Imports Foxtable.XLS


Partial Public Module UserCode

    ''' <summary>
    ''' Deletes the permission row for the selected user and removes that user's control from the
    ''' form. The control name comes from the first part of Vars("用户") and the user name from the
    ''' second. "rad0" is refused, so the first user can never be deleted.
    ''' </summary>
    Public Sub Click_018df7ea(ByVal e As Foxtable.ControlEventArgs)
        '用途：将选中的用户删除
        Dim sqlCmd As SQLCommand
        Dim iRow As Integer
        If e.Form.Controls("TextBox1").value = "" Then
            MsgBox("请选择用户!", MsgBoxStyle.Information, "提示")
            Exit Sub
        End If

        If Vars.var("用户") <> "" Then
            If Vars.var("用户").split(",")(0) = "rad0" Then
                MsgBox("第一个用户不能删除!", MsgBoxStyle.Information, "提示")
                Exit Sub
            End If
            If MsgBox("确定删除用户:" & Vars.var("用户").split(",")(1), MsgBoxStyle.Information + MsgBoxStyle.OkCancel, "提示") <> MsgBoxResult.Ok Then
                Exit Sub
            End If
            sqlCmd = New SQLCommand
            sqlCmd.ConnectionName = "ckgl"
            ' The user name is placed between quotes in the SQL text, so each single quote is
            ' doubled to keep the literal intact.
            sqlCmd.CommandText = "DELETE FROM [权限] WHERE 名称 = '" & Replace(CStr(Vars.var("用户").split(",")(1)), "'", "''") & "'"   'SQL操作语句
            sqlCmd.ExecuteNonQuery()   '执行SQL操作语句
            For iRow = 0 To 50
                e.Form.RemoveControl(Vars.var("用户").split(",")(0))
            Next
            ' Clearing TextBox1 leaves the form with no selected user, so the empty check at the
            ' top stops a second click.
            e.Form.Controls("TextBox1").value = ""
        End If

    End Sub

    ''' <summary>
    ''' Rebuilds ComboBox4 from the warehouse table every time the mouse enters it, so warehouses
    ''' added elsewhere appear without reopening the form. Rows with an empty warehouse name are
    ''' filtered out in SQL.
    ''' </summary>
    Public Sub MouseEnter_02127cbd(ByVal e As Foxtable.ControlEventArgs)
        '用途：下拉窗口打开时清空仓库信息
        Dim dtB As DataTable
        Dim sqlCmd As SQLCommand   'SQL命令
        sqlCmd = New SQLCommand
        sqlCmd.ConnectionName = "ckgl"
        sqlCmd.CommandText = "Select 库名 From [仓库信息] where 库名 <> ''"   'SQL命令
        dtB = sqlCmd.ExecuteReader

        Dim cmb As ComboBox = CType(e.Form.Controls("ComboBox4"), ComboBox)
        cmb.Items.Clear()   '清空组合框原有的选项
        For Each drB As DataRow In dtB.DataRows
            cmb.Items.Add(drB("库名"))   '将记录添加到组合框
        Next
    End Sub

    ''' <summary>
    ''' Filters the goods table on every keystroke. A row matches when its code or its name contains
    ''' the typed text, for example "12" matches "A123".
    ''' </summary>
    Public Sub TextChanged_02610e7f(ByVal e As Foxtable.ControlEventArgs)
        '用途：查询表既时更新
        Dim tb As table, Sender As textbox, frm As Form
        frm = e.form
        ' The placeholder text is skipped so that showing the hint does not filter the table down
        ' to nothing.
        If e.sender.text <> "输入编码或名称查询" Then
            tb = Tables("货品选择_Table1")
            Sender = CType(frm.Controls("TextBox1"), TextBox)
            tb.Filter = "[货品编码] Like '*" & Sender.text.Replace("'", "''") & "*' or [货品名称] Like '*" & Sender.text.Replace("'", "''") & "*'"

        End If
        frm = Nothing
    End Sub

    ''' <summary>
    ''' Together with the Leave handler below, this runs the placeholder cycle: the hint disappears
    ''' on entry and comes back only when the box is left empty.
    ''' </summary>
    Public Sub Enter_02610e7f(ByVal e As Foxtable.ControlEventArgs)
        ' Entering clears the placeholder so the user types into an empty box; typed text stays.
        If e.Sender.text = "输入编码或名称查询" Then e.Sender.value = Nothing
    End Sub

    Public Sub Leave_02610e7f(ByVal e As Foxtable.ControlEventArgs)
        If e.Sender.text = "" Then
            e.Sender.value = "输入编码或名称查询"
        End If
    End Sub

    ''' <summary>
    ''' Copies the order number in TextBox2 into the 单号 column of every detail row on each change,
    ''' so all rows keep the current number. An empty table leaves the loop with nothing to do.
    ''' </summary>
    Public Sub TextChanged_02b02782(ByVal e As Foxtable.ControlEventArgs)
        '用途：将输入的单号写入出入库明细的每一行
        Dim tb As Table
        Dim i As Integer
        tb = Tables("查询表.出入库明细")
        For i = 0 To tb.Rows.Count - 1
            tb.Rows(i)("单号") = e.Form.Controls("TextBox2").value
        Next
    End Sub

    ''' <summary>
    ''' Switches to the fourth tab and loads the result of the KCTP stored procedure into Table6. It
    ''' then numbers the rows and checks the viewing permission.
    ''' </summary>
    Public Sub Click_02b6fcf2(ByVal e As Foxtable.ControlEventArgs)
        '用途：默认界面加载后计算表的序号
        Dim sqlCmd As SQLCommand
        Dim tb As Table
        Dim dr As Row
        Dim i As Integer
        e.Form.Controls("TabControl1").SelectedIndex = 3
        sqlCmd = New SQLCommand
        sqlCmd.ConnectionName = "ckgl"
        sqlCmd.CommandText = "execute KCTP"   'SQL命令
        tb = Tables("窗口1_Table6")
        tb.DataSource = sqlCmd.ExecuteReader
        '设置序号为行号
        For i = 1 To tb.Count
            dr = tb.Rows(i - 1)
            dr("序号") = "" & i
        Next

        tb.AutoSizeCols(2)
        ' The permission check runs after loading, so the data is fetched even when the grid is
        ' then hidden.
        If Vars.var("权限").Contains("盘点信息查看") = False Then
            e.Form.Controls("Table6").Visible = False
            MsgBox("无查看权限,请联系管理员!", MsgBoxStyle.Information, "提示")
        End If
    End Sub

    Public Sub MouseEnter_03c9a751(ByVal e As Foxtable.ControlEventArgs)
        '用途：下拉窗口打开时清空仓库信息
        Dim dtB As DataTable
        Dim sqlCmd As SQLCommand   'SQL命令
        sqlCmd = New SQLCommand
        sqlCmd.ConnectionName = "ckgl"
        sqlCmd.CommandText = "Select 库名 From [仓库信息] where 库名 <> ''"   'SQL命令
        dtB = sqlCmd.ExecuteReader

        Dim cmb As ComboBox = CType(e.Form.Controls("ComboBox4"), ComboBox)
        cmb.Items.Clear()   '清空组合框原有的选项
        For Each drB As DataRow In dtB.DataRows
            cmb.Items.Add(drB("库名"))   '将记录添加到组合框
        Next
    End Sub

    ''' <summary>
    ''' Resets the permission checklist to its default state. An item is checked only when its index
    ''' is above 3 and even, so items 4, 6, 8 and onward are checked while items 0–3 and every odd
    ''' index are cleared.
    ''' </summary>
    Public Sub Click_06422f29(ByVal e As Foxtable.ControlEventArgs)
        '用途：将获取到的用户权限首次记录在checkedlistbox
        Dim ckLi As CheckedListBox, i As Integer

        ckLi = CType(e.Form.Controls("CheckListBox1"), CheckedListBox)
        For i = 0 To ckLi.Items.Count - 1
            If i > 3 And i Mod 2 = 0 Then
                ckLi.SetItemChecked(i, True)
                Continue For
            End If
            ckLi.SetItemChecked(i, False)
        Next

    End Sub

    ''' <summary>
    ''' Fills the stocktaking template's marks from the form and saves the result under Reports,
    ''' then opens it. This happens only when the template exists and the detail table has rows.
    ''' </summary>
    Public Sub Click_06d32847(ByVal e As Foxtable.ControlEventArgs)
        Dim strH As String()
        Dim str As String
        Dim i As Integer
        Dim bk As XLS.Book
        Dim pl As Process
        '检查模板是否存在
        If FileSys.FileExists(ProjectPath & "Attachments\库存盘点单.xls") Then
            '检查表是否存在记录
            If Tables("查询表.盘点明细").count(False) > 0 Then
                ' With CheckBox2 ticked, the first column is selected across every row before the
                ' workbook is built.
                If e.Form.Controls("CheckBox2").Checked Then
                    Tables("查询表.盘点明细").Select(0, 0, Tables("查询表.盘点明细").Rows.Count - 1, 0)
                End If
                bk = New Book(ProjectPath & "Attachments\库存盘点单.xls")
                ' strH and the control-name list are paired by position through i, which starts at
                ' 0. Both lists must keep the same length and order, or a mark gets the wrong
                ' value or the index runs past strH.
                strH = "日期,单号,仓库,经办人,备注,金额合计".split(",")
                For Each str In "DateTimePicker1,TextBox2,ComboBox2,ComboBox3,TextBox1,TextBox4".split(",")
                    bk.Marks.Add(strH(i), e.Form.Controls(str).Value)
                    i += 1
                Next
                '生成并保存
                bk.Build()
                bk.Save(ProjectPath & "Reports\库存盘点单.xls")
                pl = New Process
                pl.File = ProjectPath & "Reports\库存盘点单.xls"
                pl.Start()

            Else
                MsgBox("当前表无有记录!", MsgBoxStyle.Information, "提示")
            End If
        Else
            MsgBox("找不到""库存盘点单.xls""模板!", MsgBoxStyle.Information, "提示")
        End If


    End Sub

    Public Sub Click_07416d4c(ByVal e As Foxtable.ControlEventArgs)
        '用途：清除textbox的信息
        Dim Sender As textbox = CType(e.Form.Controls("TextBox1"), TextBox)
        Sender.Value = Nothing
    End Sub

    Public Sub MouseEnter_07416d4c(ByVal e As Foxtable.ControlEventArgs)
        '用途：鼠标进入时设置背景色
        Dim Sender As Label = CType(Forms("窗口1").Controls("Label6"), Label)
        Sender.BackColor = Color.LightSteelBlue
    End Sub

    Public Sub MouseLeave_07416d4c(ByVal e As Foxtable.ControlEventArgs)
        '用途：离开清除背景色
        Dim Sender As Label = CType(Forms("窗口1").Controls("Label6"), Label)
        Sender.BackColor = Color.Transparent
    End Sub

    ''' <summary>
    ''' Besides closing the form, this resets the shared 开关 flag to 0.
    ''' </summary>
    Public Sub Click_089619fc(ByVal e As Foxtable.ControlEventArgs)
        '用途：关闭窗口
        e.Form.Close()
        Vars.var("开关") = 0

    End Sub

    Public Sub Click_08b47600(ByVal e As Foxtable.ControlEventArgs)
        '用途：关闭窗口
        e.Form.Close()
    End Sub
    ''' <summary>
    ''' Asks to save when the 往来单位 table has undoable edits. Choosing Cancel leaves the form open.
    ''' With no edits, the table is reloaded with only rows whose 关联 is empty, and then the form
    ''' closes.
    ''' </summary>
    Public Sub Click_097db3a9(ByVal e As Foxtable.ControlEventArgs)
        '用途：判断是否有改动，保存改动
        Dim tb As Table
        tb = Tables("查询表.往来单位")
        If tb.CanUndo Then
            If MsgBox("已修改记录,是否保存?", MsgBoxStyle.Information + MsgBoxStyle.OkCancel, "提示") = MsgBoxResult.Ok Then
                DataTables("往来单位").Save()
                e.Form.Close()
            End If
        Else
            DataTables("往来单位").LoadFilter = "[关联] = ''"   '加载窗体时进行过滤
            DataTables("往来单位").Load(True)
            e.Form.Close()
        End If

    End Sub

    Public Sub MouseEnter_0a273a75(ByVal e As Foxtable.ControlEventArgs)
        '用途：下拉窗口打开时根据现有记录添加货品规格
        Dim dtB As DataTable
        Dim sqlCmd As SQLCommand   'SQL命令
        sqlCmd = New SQLCommand
        sqlCmd.ConnectionName = "ckgl"
        sqlCmd.CommandText = "Select 单据前缀 From [设置] where 名称 = '规格型号'"   'SQL命令
        dtB = sqlCmd.ExecuteReader

        Dim cmb As ComboBox = CType(e.Form.Controls("ComboBox2"), ComboBox)
        cmb.Items.Clear()   '清空组合框原有的选项
        For Each drB As DataRow In dtB.DataRows
            cmb.Items.Add(drB("单据前缀"))   '将记录添加到组合框
        Next
    End Sub

    ''' <summary>
    ''' Opens the 单位改 form only when the unit tree already has a root row (节点 = 0); otherwise the
    ''' click does nothing.
    ''' </summary>
    Public Sub Click_0b4cf686(ByVal e As Foxtable.ControlEventArgs)
        '用途：查询是否有根节点
        Dim sqlCmd As SQLCommand
        sqlCmd = New SQLCommand
        sqlCmd.ConnectionName = "ckgl"
        sqlCmd.CommandText = "select Count(节点) from [单位树] where 节点 = 0"   'SQL操作语句
        If sqlCmd.ExecuteScalar <> 0 Then
            Forms("单位改").Open(Int32.MaxValue, Int32.MaxValue)
        End If
    End Sub
    ''' <summary>
    ''' Saves a user: it validates the input, encrypts the password and the checklist value, and
    ''' then updates or inserts a row. An empty Vars("用户") means a new user. Otherwise the row named
    ''' by its second part is updated, and the matching control on the 管理 form is renamed.
    ''' </summary>
    Public Sub Click_0bcd0953(ByVal e As Foxtable.ControlEventArgs)
        '用途：将设置的仓库权限，保存至数据库
        Dim ckLi As CheckedListBox
        Dim cmd As SQLCommand
        Dim User As String, PW As String, PW1 As String
        Dim Qx As String
        ckLi = CType(e.Form.Controls("CheckListBox1"), CheckedListBox)
        ' For the first user, rad0, the checklist value must have exactly this length, so that
        ' account cannot lose permissions.
        If Vars.var("用户").split(",")(0) = "rad0" And Len(ckLi.Value) <> 158 Then
            MsgBox("管理员必须拥有所有权限!", MsgBoxStyle.Information, "提示")
            Exit Sub
        End If
        User = e.Form.Controls("TextBox1").value
        PW = e.Form.Controls("TextBox2").value
        PW1 = e.Form.Controls("TextBox3").value
        If User Is Nothing Then
            MsgBox("用户名不能为空!", MsgBoxStyle.Information, "提示")
            Exit Sub
        End If
        If PW Is Nothing Then
            MsgBox("密码不能为空!", MsgBoxStyle.Information, "提示")
            Exit Sub
        End If
        If PW1 <> PW Then
            MsgBox("两次输入的密码不一致,请重新输入!", MsgBoxStyle.Information, "提示")
            e.Form.Controls("TextBox2").value = Nothing
            e.Form.Controls("TextBox3").value = Nothing
            Exit Sub
        End If
        PW = EncryptFunction.EncryptText(PW, "KEY_PLACEHOLDER_1", "SALT_PLACEHOLDER_1")
        QX = EncryptFunction.EncryptText(ckLi.Value & "", "KEY_PLACEHOLDER_2", "SALT_PLACEHOLDER_2")
        cmd = New SQLCommand
        cmd.ConnectionName = "ckgl"
        If Vars.var("用户") <> "" Then
            cmd.CommandText = "UPDATE [权限] SET 名称 = '" & User.Replace("'", "''") & "',密码 = '" & PW & "',权限 = '" & QX & "' WHERE 名称 = '" & Replace(CStr(Vars.var("用户").split(",")(1)), "'", "''") & "'"
            cmd.ExecuteNonQuery()
            Forms("管理").Controls(Vars.var("用户").split(",")(0)).text = User   '修改人员表的用户名称
        Else
            '检查用户是否重名
            cmd.CommandText = "select count(*) from [权限] where 名称 = '" & User.Replace("'", "''") & "'"
            ' A new name is rejected if any row already uses it. The name box is cleared so the
            ' user must type another.
            If cmd.ExecuteScalar > 0 Then
                MsgBox("用户名已存在!", MsgBoxStyle.Information, "提示")
                e.Form.Controls("TextBox1").value = ""
                Exit Sub
            End If
            cmd.CommandText = "Insert Into [权限] (名称,密码,权限) values('" & User.Replace("'", "''") & "','" & PW & "','" & Qx & "')"  'SQL操作语句
            cmd.ExecuteNonQuery()   '执行SQL操作语句
            ' After an insert, CheckBox1 on the 管理 form is flipped to the opposite state.
            Forms("管理").Controls("CheckBox1").Checked = Not Forms("管理").Controls("CheckBox1").Checked

        End If
        Forms("管理").Controls("rad0").Select()

        e.Form.Close()

    End Sub

    ''' <summary>
    ''' Loads children on demand when a node expands. A child's 标题ID is the parent's Name plus
    ''' exactly two characters, because each "_" in LIKE matches one character: node "01" gets
    ''' "0101" and "0102" but not "010101". Each child's own children are also added, so the child
    ''' shows as expandable. Clearing first keeps repeated expansion from adding duplicates.
    ''' </summary>
    Public Sub BeforeExpandNode_0d6cd42a(ByVal e As Foxtable.TreeViewEventArgs)
        Dim tv As TreeView = CType(e.Form.Controls("TreeView1"), TreeView)
        Dim nd As TreeNode = e.Node, cnd As TreeNode
        nd.Nodes.Clear()
        Dim sqlCmd As SQLCommand = New SQLCommand
        sqlCmd.ConnectionName = "ckgl"
        sqlCmd.CommandText = "Select * From [单位树] where 标题ID like '" & Replace(CType(nd, CustomTreeNodeProperty).Name, "'", "''") & "__' "
        Dim dt As DataTable = sqlCmd.ExecuteReader
        Dim rdt As DataTable
        Dim drR As DataRow
        Dim nid, nm As String
        With dt
            For Each dr As DataRow In .DataRows
                nid = CType(dr("标题ID"), String)
                nm = CType(dr("标题"), String)
                cnd = nd.Nodes.Add(nid, nm)
                sqlCmd.CommandText = "Select * From [单位树] where 标题ID like '" & Replace(nid, "'", "''") & "__' "
                rdt = sqlCmd.ExecuteReader
                For Each drR In rdt.DataRows
                    nid = CType(drR("标题ID"), String)
                    nm = CType(drR("标题"), String)
                    cnd.Nodes.Add(nid, nm)
                Next

            Next
        End With
    End Sub
    ''' <summary>
    ''' Hides the tree and puts the chosen node's FullPath into TextBox3. FullPath joins the titles
    ''' of its ancestors and itself with the tree's path separator.
    ''' </summary>
    Public Sub NodeMouseDoubleClick_0d6cd42a(ByVal e As Foxtable.TreeViewEventArgs)
        Dim frm As Form = e.Form
        frm.Controls("TreeView1").Visible = False
        frm.Controls("TextBox3").value = frm.Controls("TreeView1").SelectedNode.FullPath
        frm = Nothing
    End Sub

    Public Sub Leave_0d6cd42a(ByVal e As Foxtable.ControlEventArgs)
        e.Form.Controls("TreeView1").Visible = False
    End Sub

    ''' <summary>
    ''' Opens the 货类树名 form only when the goods-category tree already has a root row; otherwise it
    ''' tells the user to add the root first.
    ''' </summary>
    Public Sub Click_0e11f4ef(ByVal e As Foxtable.ControlEventArgs)
        '用途：查询是否有根节点，没有则先建立根节点
        Dim msgstr As String
        Dim sqlCmd As SQLCommand
        sqlCmd = New SQLCommand
        sqlCmd.ConnectionName = "ckgl"
        sqlCmd.CommandText = "select Count(节点) from [货类树] where 节点 = 0"   'SQL操作语句
        If sqlCmd.ExecuteScalar = 0 Then
            msgstr = "请先增加根节点,再添加子节点!"
            MessageBox.Show(msgstr, "提示")
            Exit Sub

        End If
        Forms("货类树名").Open(Int32.MaxValue, Int32.MaxValue)

    End Sub


End Module
