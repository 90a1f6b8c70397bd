' Event handlers for a warehouse application's forms, each wired to one control or form event and
' working through shared state instead of calling each other. They read setup values from the 设置
' table over the "ckgl" connection, fill query tables and combo boxes, and build slip numbers from
' a prefix, a date pattern and a sequence pattern. GlobalProperties.Vars carries values between
' forms. str100 picks which 设置 rows list the in/out types, str1 holds the current product code,
' and 权限 holds the decrypted permission text that other handlers check. Option Compare Text makes
' every string "=" comparison here ignore case.
Option Compare Text

Imports Foxtable

Partial Public Module UserCode

    '=========================================
    '= 自动生成单号 =============================
    '=========================================


#Region "库存调拨TextChanged"

    ''' <summary>
    ''' Whenever the slip number text changes, every transfer detail row is restamped with it, so
    ''' the detail rows always carry the header's current number.
    ''' </summary>
    Public Sub TextChanged_1a203db2(ByVal e As Foxtable.ControlEventArgs)
        Dim i As Integer
        Dim table As Table = GlobalProperties.Tables("查询表.调拨明细")
        ' Each row is overwritten, including rows that already had a number.
        For i = 0 To table.Rows.Count - 1
            table.Rows(i)("单号") = e.Form.Controls("TextBox2").value
            '此处可以是数据库字段数据,相对应
        Next
    End Sub
#End Region

#Region "库存调拨Click"

    ''' <summary>
    ''' Empties the transfer detail table and then closes the form, so nothing left in it carries
    ''' over to the next time the form opens.
    ''' </summary>
    Public Sub Click_1b0f1685(ByVal e As Foxtable.ControlEventArgs)

        Dim table As Table
        table = GlobalProperties.Tables("查询表.调拨明细")
        table.Focus()
        Dim i As Integer
        ' The loop bound is read once at the start, and each pass removes whatever row is now
        ' first. With 4 rows it runs 4 times and leaves the table empty.
        For i = 0 To table.Count - 1
            table.Rows.Remove(0)
            '--清空内表
        Next

        e.Form.Close()
    End Sub
#End Region

#Region "库存调拨ValueChanged"

    Public Sub ValueChanged_1bf32e67(ByVal e As Foxtable.ControlEventArgs)
        ' An empty date falls back to today, so the slip number below always has a date to format.
        If e.Sender.value Is Nothing Then
            e.Sender.value = Date.Today
        End If
        Dim command As SQLCommand = New SQLCommand()
        command.ConnectionName = "ckgl"
        command.CommandText = "select 单据前缀 From [设置] where 名称 = '全局参数' and 方向 = '生成单号'"
        Dim autoNumber As String = command.ExecuteScalar()
        ' Numbering runs only when the global 生成单号 setting holds the text "True". Because
        ' comparison ignores case, "true" also matches.
        If autoNumber = "True" Then
            command.CommandText = "select 单据前缀 From [设置] where 方向 = '调拨'"
            Dim prefix As String = command.ExecuteScalar()
            command.CommandText = "select 单据前缀 From [设置] where 名称 = '单号规则' and 方向 = '1'"
            Dim datePattern As String = command.ExecuteScalar()
            command.CommandText = "select 单据前缀 From [设置] where 名称 = '单号规则' and 方向 = '2'"
            Dim seqPattern As String = command.ExecuteScalar()
            ' This takes the highest row ID in 库存调拨, not just rows for the picked date, so the sequence
            ' part never restarts, and a deleted record's number is not given again.
            command.CommandText = "select IIF(ISNULL(MAX(_Identify)),0,MAX(_Identify)) From [库存调拨]"
            Dim maxId As String = command.ExecuteScalar()
            ' The slip number is the prefix, then the date in format datePattern, then the highest ID
            ' plus one in format seqPattern. maxId is a numeric string, and VB converts it for the
            ' addition: with highest ID 5 and seqPattern "000", the tail is Format(6, "000") = "006".
            e.Form.Controls("TextBox2").value = prefix & Format(e.Form.Controls("DateTimePicker1").value, datePattern) & Format(maxId + 1, seqPattern)
        End If
    End Sub
#End Region

    '=========================================
    '= 盘点 ===================================
    '=========================================

#Region "盘点Click窗口2"

    ''' <summary>
    ''' Adds a blank row to the stocktake detail table. TextChanged_2879c141 fills its 单号 the next
    ''' time the slip number changes.
    ''' </summary>
    Public Sub Click_1cd7834b(ByVal e As Foxtable.ControlEventArgs)

        GlobalProperties.Tables("查询表.盘点明细").AddNew()
        '添加新行
    End Sub
#End Region

    '=========================================
    '= 仓库出入库 =============================
    '=========================================

#Region "仓库出入库BeforeClose"

    ''' <summary>
    ''' On close, str100 is reset, so the next fill of ComboBox4 in MouseEnter_2983a5c0 lists the 设置
    ''' rows whose 方向 is that value, not the 出库 types.
    ''' </summary>
    Public Sub BeforeClose_1ce73ebd(ByVal e As Foxtable.FormEventArgs)
        GlobalProperties.Vars.Var("str100") = "节"
    End Sub
#End Region

    '=========================================
    '= 商品信息 ===============================
    '=========================================

#Region "商品信息Click"

    ''' <summary>
    ''' A "previous record" step on the product list: it moves back one row, reloads that product's
    ''' stock per warehouse, and copies the product's fields into the form controls.
    ''' </summary>
    Public Sub Click_203ef242(ByVal e As Foxtable.ControlEventArgs)
        With e.Form

            Dim command As SQLCommand
            Dim table2 As Foxtable.DataTable
            Dim table1 As Table = GlobalProperties.Tables("窗口1_Table1")
            ' Row 0 is the first row, so there is nothing to move back to. Returning here leaves
            ' the stock table and the controls untouched.
            If table1.Position = 0 Then Exit Sub
            table1.Position -= 1
            Dim currow As Foxtable.Row = table1.Current

            ' The product code is kept in str1 for the stored-procedure call and for stamping each
            ' stock row below.
            GlobalProperties.Vars.Var("str1") = currow("货品编码")

            Dim row As Foxtable.DataRow
            Dim rowN As Foxtable.Row
            Dim i As Integer

            Dim table22 As Table = GlobalProperties.Tables("查询表.库存")
            table22.Focus()
            ' Clears the stock table first, so only the newly selected product's stock is shown.
            For i = 0 To table22.Count - 1
                table22.Rows.Remove(0)
                '--清空内表
            Next

            command = New SQLCommand()
            command.ConnectionName = "ckgl"
            ' Runs stored procedure CKKCA with the product code as a quoted text argument. Single
            ' quotes are doubled so a code that contains one stays inside the literal.
            command.CommandText = "execute CKKCA '" & CStr(GlobalProperties.Vars.Var("str1") & "").Replace("'", "''") & "'"

            table2 = command.ExecuteReader()

            ' Each returned row becomes one stock row. The procedure's 仓库 column maps to 仓库名称, and
            ' 货品编码 comes from str1 because the result does not supply it.
            For Each row In table2.DataRows

                rowN = GlobalProperties.Tables("查询表.库存").Rows.AddNew

                rowN("仓库名称") = row("仓库")
                rowN("存放位置") = row("存放位置")
                rowN("初始库存") = row("初始库存")
                rowN("当前库存") = row("当前库存")
                rowN("货品编码") = GlobalProperties.Vars.Var("str1")

                i = i + 1
            Next

            ' The two lists pair by position: the i-th control receives the i-th column of the
            ' current row. Both hold 11 entries, so an entry added to one needs its partner in the
            ' other at the same position.
            Dim stra As String = "TextBox2,TextBox3,ComboBox3,TextBox1,ComboBox2,ComboBox4,TextBox11,NumericComboBox1,NumericComboBox2,NumericComboBox3,NumericComboBox4"
            Dim strb As String = "货品编码,货品类型,计量单位,货品名称,规格型号,生产厂商,备注,库存上限,库存下限,入库参考价,出库参考价"
            i = 0
            Dim c As String
            For Each c In stra.Split(","c)
                .Controls(c).Value = currow(strb.Split(","c)(i))
                i = i + 1
            Next

        End With
    End Sub
#End Region

    '=========================================
    '= 企业 ===================================
    '=========================================

#Region "企业AfterLoad窗口3"

    ''' <summary>
    ''' Fills seven text boxes with the company information from 设置, in ord order: the first row
    ''' goes to TextBox1, the second to TextBox2, and so on.
    ''' </summary>
    Public Sub AfterLoad_216bf3af(ByVal e As Foxtable.FormEventArgs)

        Dim command As SQLCommand
        Dim table As Foxtable.DataTable

        command = New SQLCommand()
        command.ConnectionName = "ckgl"
        command.CommandText = "select 单据前缀 from [设置] where 名称 = '企业信息' ORDER BY ord"
        table = command.ExecuteReader()
        '从数据库中取值。
        Dim row As Foxtable.DataRow
        Dim i As Integer
        For Each row In table.DataRows
            ' The query must return at most seven rows. An eighth row would index past the end of
            ' the control list.
            e.Form.Controls("TextBox1,TextBox2,TextBox3,TextBox4,TextBox5,TextBox6,TextBox7".Split(","c)(i)).Value = row("单据前缀")
            i = i + 1
        Next

    End Sub
#End Region

    '=========================================
    '= 商品选择 ===============================
    '=========================================

#Region "商品选择Click"

    ''' <summary>
    ''' Records which form opened the product picker in str101 before opening 货品选择.
    ''' </summary>
    Public Sub Click_22e4c621(ByVal e As Foxtable.ControlEventArgs)
        GlobalProperties.Vars.Var("str101") = e.Form.Name
        GlobalProperties.Forms("货品选择").Open()
    End Sub
#End Region

    '=========================================
    '= 员工信息 操作员查询 ====================
    '=========================================

#Region "员工信息Click"

    ''' <summary>
    ''' Login check: it loads the stored password and permissions for the chosen name, decrypts
    ''' both, and on a match sets up the main window for that operator.
    ''' </summary>
    Public Sub Click_23153609(ByVal e As Foxtable.ControlEventArgs)

        Dim command As SQLCommand
        command = New SQLCommand()
        command.ConnectionName = "ckgl"
        command.CommandText = "select 密码 From [权限] where 名称 = '" & CStr(e.Form.Controls("ComboBox1").Value & "").Replace("'", "''") & "'"
        ' ExecuteScalar returns the first column of the first row, so if names repeat, only one
        ' account's password is checked.
        Dim pwd1 As String = command.ExecuteScalar()
        '密码取反，动态密码
        pwd1 = EncryptFunction.DecryptText(pwd1, "KEY_PLACEHOLDER_1", "SALT_PLACEHOLDER_1")

        command.CommandText = "select 权限 From [权限] where 名称 = '" & CStr(e.Form.Controls("ComboBox1").Value & "").Replace("'", "''") & "'"
        GlobalProperties.Vars.Var("权限") = EncryptFunction.DecryptText(command.ExecuteScalar(), "KEY_PLACEHOLDER_2", "SALT_PLACEHOLDER_2")
        '权限取反

        If pwd1 = e.Form.Controls("TextBox1").Value And Not pwd1 = "" Then
            ' An empty permission text means the account may log in to nothing, so the window
            ' stays open and no user is set.
            If GlobalProperties.Vars.Var("权限").Length < 1 Then
                MsgBox("无操作权限,请联系管理员!", vbInformation, "提示")
                Exit Sub
            Else
                '只有登录成功后才给变量赋值
                GlobalProperties.Vars.Var("用户") = e.Form.Controls("ComboBox1").Value
                '操作员
                GlobalProperties.QAT.Visible = True
                GlobalProperties.ConfigBar.Visible = True
                GlobalProperties.Tables("查询表").Visible = True
                GlobalProperties.MainTable = GlobalProperties.Tables("查询表")
                '设置主表为查询表
                RibbonMenu.StatusBar.Reset()
                RibbonMenu.StatusBar.Message1 = "  单机版[试用] V1.0                             ||  操作员:  " & GlobalProperties.Vars.Var("用户")
                RibbonMenu.StatusBar.Message2 = ""
                RibbonMenu.StatusBar.Message3 = "                   示例开发组"
                '这行代码设置了状态栏的内容

                e.Form.Close()

                ' Permissions are checked as substrings of the decrypted text. Without 商品信息查看,
                ' both product tables on 窗口1 are hidden, but the login still completes.
                If GlobalProperties.Vars.Var("权限").Contains("商品信息查看") = False Then
                    GlobalProperties.Forms("窗口1").Controls("Table1").Visible = False
                    GlobalProperties.Forms("窗口1").Controls("Table2").Visible = False
                    MsgBox("无查看权限,请联系管理员!", vbInformation, "提示")
                    '无查看权限隐藏表格
                End If
            End If
        Else
            MsgBox("密码不正确!", vbInformation, "提示")
        End If
        '动态密码
        GlobalProperties.MyTimers("计划1").Enabled = True

        GlobalProperties.Forms("窗口1").Controls("TreeView1").Select()
    End Sub
#End Region

    '=========================================
    '= 仓库出入库查看 =========================
    '=========================================

#Region "仓库出入库添加Click"

    ''' <summary>
    ''' Only accounts whose permission text contains 出库信息添加 can open the add form. str100 is set to
    ''' 出库 first, so that form's type list shows outbound types.
    ''' </summary>
    Public Sub Click_25394f2d(ByVal e As Foxtable.ControlEventArgs)

        If GlobalProperties.Vars.Var("权限").Contains("出库信息添加") = False Then
            MsgBox("无操作权限,请联系管理员!", vbInformation, "提示")
        Else
            GlobalProperties.Vars.Var("str100") = "出库"
            GlobalProperties.Forms("出入库加").Open()
        End If
    End Sub
#End Region

    '=========================================
    '= 企业 ===================================
    '=========================================

#Region "企业Click窗口3"

    ''' <summary>
    ''' Prints the chart on 窗口1, whichever form this button belongs to.
    ''' </summary>
    Public Sub Click_25592193(ByVal e As Foxtable.ControlEventArgs)

        Dim chart As Foxtable.WinForm.Chart = GlobalProperties.Forms("窗口1").Controls("Chart1")
        chart.Print(True, True)

    End Sub
#End Region

    '=========================================
    '= FoxTable自定义代码示例
    '=========================================

#Region "系统中默认的窗口1的代码"

    ''' <summary>
    ''' Each click flips the second panel between collapsed and shown.
    ''' </summary>
    Public Sub Click_2598de67(ByVal e As Foxtable.ControlEventArgs)
        Dim splitContainer As Foxtable.WinForm.SplitContainer = e.Form.Controls("SplitContainer2")
        '将结果缩放隐藏 
        splitContainer.Panel2Collapsed = Not splitContainer.Panel2Collapsed
    End Sub
#End Region

    '=========================================
    '= 仓库信息 ===============================
    '=========================================

#Region "仓库信息Click"

    ''' <summary>
    ''' The check box acts as a gate. When it is checked, a new warehouse row is added. When it is
    ''' not, its text blinks red and black to draw attention instead.
    ''' </summary>
    Public Sub Click_25d4379e(ByVal e As Foxtable.ControlEventArgs)

        Dim cbox As Foxtable.WinForm.CheckBox = CType(e.Form.Controls("CheckBox1"), Foxtable.WinForm.CheckBox)
        If cbox.Checked = True Then
            GlobalProperties.Tables("查询表.仓库信息").Rows.AddNew
        Else
            cbox.ForeColor = Color.Red
            ' DoEvents lets the colour change paint before Sleep blocks the UI thread. Three 300
            ' ms pauses keep the form frozen for about 0.9 s.
            Application.DoEvents()
            System.Threading.Thread.Sleep(300)
            cbox.ForeColor = Color.Black
            Application.DoEvents()
            System.Threading.Thread.Sleep(300)
            cbox.ForeColor = Color.Red
            Application.DoEvents()
            System.Threading.Thread.Sleep(300)
            cbox.ForeColor = Color.Black
        End If

    End Sub

#End Region

    '=========================================
    '= 参数设置 货类修改
    '=========================================

#Region "货类参数设置修改按钮"

    ''' <summary>
    ''' Renames the selected goods-category node, first on screen and then in 货类树, matching the row
    ''' by the node's Name as 标题ID.
    ''' </summary>
    Public Sub Click_2630d405(ByVal e As Foxtable.ControlEventArgs)
        Dim treeView As Foxtable.WinForm.TreeView = CType(GlobalProperties.Forms("参数设置").Controls("TreeView2"), Foxtable.WinForm.TreeView)
        Dim selectNode As Foxtable.WinForm.TreeNode = treeView.SelectedNode
        '获取树选中的节点

        Dim Tbox1 As Foxtable.WinForm.TextBox = CType(e.Form.Controls("TextBox1"), Foxtable.WinForm.TextBox)

        ' The node text changes before the database update, so a failed UPDATE would leave the
        ' tree showing a title that was not saved.
        selectNode.Text = Tbox1.Value
        '此行代码实时修改

        Dim command As SQLCommand = New SQLCommand()
        command.ConnectionName = "ckgl"
        command.CommandText = "UPDATE [货类树] SET 标题 = '" & CStr(Tbox1.Value & "").Replace("'", "''") & "' WHERE 标题ID = '" & (selectNode.Name & "").Replace("'", "''") & "'"
        command.ExecuteNonQuery()

        e.Form.Close()
    End Sub
#End Region

    '=========================================
    '= 仓库信息 ===========================
    '=========================================

#Region "仓库信息Click"

    ''' <summary>
    ''' Same check-box gate as the add handler: when it is checked, the current warehouse row is
    ''' deleted after an OK. Otherwise the box blinks.
    ''' </summary>
    Public Sub Click_26ac1189(ByVal e As Foxtable.ControlEventArgs)

        Dim cbox As Foxtable.WinForm.CheckBox = CType(e.Form.Controls("CheckBox1"), Foxtable.WinForm.CheckBox)

        If cbox.Checked = True Then
            If MsgBox("确定删除选定记录?", vbOKCancel Or vbInformation, "提示") = vbOK Then
                GlobalProperties.Tables("查询表.仓库信息").Current.Delete() '删除当前行
            End If
        Else
            cbox.ForeColor = Color.Red
            Application.DoEvents()
            System.Threading.Thread.Sleep(300)
            cbox.ForeColor = Color.Black
            Application.DoEvents()
            System.Threading.Thread.Sleep(300)
            cbox.ForeColor = Color.Red
            Application.DoEvents()
            System.Threading.Thread.Sleep(300)
            cbox.ForeColor = Color.Black
        End If
    End Sub

#End Region

    '=========================================
    '= 经手人 仓库出入库===================
    '=========================================

#Region "经手人MouseEnter帐空计量单位"

    ''' <summary>
    ''' Refills the staff combo box with every non-empty name each time the pointer enters, so newly
    ''' added staff appear without reopening the form.
    ''' </summary>
    Public Sub MouseEnter_26c17a8c(ByVal e As Foxtable.ControlEventArgs)
        Dim command As SQLCommand = New SQLCommand()
        command.ConnectionName = "ckgl"
        command.CommandText = "Select 姓名 From [员工信息] where 姓名 <> ''"
        Dim table As Foxtable.DataTable = command.ExecuteReader()
        Dim cmb As Foxtable.WinForm.ComboBox = CType(e.Form.Controls("ComboBox3"), Foxtable.WinForm.ComboBox)
        ' Without clearing, every hover would append the names again and duplicate them.
        cmb.Items.Clear()
        '必须清除
        Dim row As Foxtable.DataRow
        For Each row In table.DataRows
            cmb.Items.Add(row("姓名"))
        Next
    End Sub
#End Region

    '=========================================
    '= 经手人 经手人/客户选择NEW帐空客户名称==
    '=========================================

#Region "经手人/客户选择MouseEnter帐空客户名称同时间"

    ''' <summary>
    ''' Same refill pattern as the staff list, here listing the names of partner units whose type is
    ''' not empty.
    ''' </summary>
    Public Sub MouseEnter_270af02d(ByVal e As Foxtable.ControlEventArgs)
        Dim command As SQLCommand = New SQLCommand()
        command.ConnectionName = "ckgl"
        command.CommandText = "Select 单位名称 From [往来单位] where 单位类型 <> ''"
        Dim table As Foxtable.DataTable = command.ExecuteReader()
        Dim cmb As Foxtable.WinForm.ComboBox = CType(e.Form.Controls("ComboBox5"), Foxtable.WinForm.ComboBox)
        cmb.Items.Clear()
        '必须清除
        Dim row As Foxtable.DataRow
        For Each row In table.DataRows
            cmb.Items.Add(row("单位名称"))
        Next
    End Sub
#End Region

    '=========================================
    '= 盘点内表单号赋值 ===================
    '=========================================

#Region "盘点内表单号窗口2"

    ''' <summary>
    ''' Stocktake counterpart of TextChanged_1a203db2: every stocktake detail row takes the current
    ''' slip number.
    ''' </summary>
    Public Sub TextChanged_2879c141(ByVal e As Foxtable.ControlEventArgs)
        Dim i As Integer
        Dim table As Table = GlobalProperties.Tables("查询表.盘点明细")
        For i = 0 To table.Rows.Count - 1
            table.Rows(i)("单号") = e.Form.Controls("TextBox2").Value
            '此处可以是数据库字段数据,相对应
        Next
    End Sub
#End Region

    '=========================================
    '= 出入库 仓库出入库====================
    '=========================================

#Region "仓库出入库ValueChanged生成单号"

    ''' <summary>
    ''' Builds an in/out slip number from the type chosen in ComboBox4, so each type has its own
    ''' prefix and its own sequence per date.
    ''' </summary>
    Public Sub ValueChanged_2983a5c0(ByVal e As Foxtable.ControlEventArgs)
        Dim command As SQLCommand = New SQLCommand()
        command.ConnectionName = "ckgl"
        Dim cb As Foxtable.WinForm.ComboBox = e.Form.Controls("ComboBox4")
        command.CommandText = "select 单据前缀 From [设置] where 名称 = '全局参数' and 方向 = '生成单号'"
        Dim autoNumber As String = command.ExecuteScalar()
        ' The chosen type's 名称 is the lookup key. These names come from MouseEnter_2983a5c0, which
        ' fills ComboBox4 from the same 设置 table.
        command.CommandText = "select 单据前缀 From [设置] where 名称 = '" & CStr(cb.Value & "").Replace("'", "''") & "'"
        Dim prefix As String = command.ExecuteScalar()
        command.CommandText = "select 单据前缀 From [设置] where 名称 = '单号规则' and 方向 = '1'"
        Dim datePattern As String = command.ExecuteScalar()
        command.CommandText = "select 单据前缀 From [设置] where 名称 = '单号规则' and 方向 = '2'"
        Dim seqPattern As String = command.ExecuteScalar()
        '后进行自动增加的 得到自动增加的字符串
        command.CommandText = "select IIF(ISNULL(MAX(单号)),'',MAX(单号)) From [出入库] where 单号 like '%" & (prefix _
            & Format(e.Form.Controls("DateTimePicker1").value, datePattern)).Replace("'", "''") & "%'"
        ' The largest existing number containing prefix plus formatted date. No match gives an
        ' empty string, because of the IIF.
        Dim maxNumber As String = command.ExecuteScalar()
        If autoNumber = "True" Then
            ' The last Len(seqPattern) characters of the largest number are read as a number and
            ' increased by one. With seqPattern "000" and a largest number ending in "012", Right
            ' gives "012", Val gives 12, and the tail becomes "013". An empty result gives Val("")
            ' = 0, so the tail is "001".
            e.Form.Controls("TextBox2").Value = prefix & Format(e.Form.Controls("DateTimePicker1").value, datePattern) & Format(Val(Right(maxNumber, Len(seqPattern))) + 1, seqPattern)
        End If
    End Sub
#End Region

#Region "仓库出入库MouseEnter帐空计量单位"
    ''' <summary>
    ''' Lists the type names for the current mode: 设置 rows whose 方向 equals str100, in ord order.
    ''' </summary>
    Public Sub MouseEnter_2983a5c0(ByVal e As Foxtable.ControlEventArgs)
        Dim command As SQLCommand = New SQLCommand()
        command.ConnectionName = "ckgl"
        command.CommandText = "Select 名称 From [设置] where 方向 = '" & CStr(GlobalProperties.Vars.Var("str100") & "").Replace("'", "''") & "' ORDER BY ord"
        Dim table As Foxtable.DataTable = command.ExecuteReader()
        Dim cmb As Foxtable.WinForm.ComboBox = CType(e.Form.Controls("ComboBox4"), Foxtable.WinForm.ComboBox)
        cmb.Items.Clear()
        '必须清除
        Dim row As Foxtable.DataRow
        For Each row In table.DataRows
            cmb.Items.Add(row("名称"))
        Next
    End Sub
#End Region

    '=========================================
    '= 出入库  经手人====================
    '=========================================

#Region "经手人MouseEnter帐空计量单位"
    ''' <summary>
    ''' Same partner-unit list as MouseEnter_270af02d, but written into ComboBox3 of this form.
    ''' </summary>
    Public Sub MouseEnter_29dce72e(ByVal e As Foxtable.ControlEventArgs)
        Dim command As SQLCommand = New SQLCommand()
        command.ConnectionName = "ckgl"
        command.CommandText = "Select 单位名称 From [往来单位] where 单位类型 <> ''"
        Dim table As Foxtable.DataTable = command.ExecuteReader()
        Dim cmb As Foxtable.WinForm.ComboBox = CType(e.Form.Controls("ComboBox3"), Foxtable.WinForm.ComboBox)
        cmb.Items.Clear()
        '必须清除
        Dim row As Foxtable.DataRow
        For Each row In table.DataRows
            cmb.Items.Add(row("单位名称"))
        Next
    End Sub
#End Region

    '=========================================
    '= FoxTable自定义代码示例
    '=========================================

#Region "返回列表视图中的代码"

    ''' <summary>
    ''' Shows the tree view again and gives it focus, returning from another view to the list.
    ''' </summary>
    Public Sub Click_2b440d1b(ByVal e As Foxtable.ControlEventArgs)

        With e.Form
            .Controls("TreeView1").Visible = True
            .Controls("TreeView1").Select()
        End With

    End Sub
#End Region

End Module
