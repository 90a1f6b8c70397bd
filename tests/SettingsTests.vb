''' <summary>Master data and settings: warehouses, staff, partner units, company information, settings, trees, slip types.</summary>
Public Class SettingsTests
    ''' <summary>
    ''' CheckBox1 is the box these tests toggle on most forms, hence the default.
    ''' </summary>
    Private Shared Function Box(ByVal form As String, Optional ByVal name As String = "CheckBox1") As Foxtable.WinForm.CheckBox
        Return ProjectHost.Control(form, name)
    End Function

    Private Shared Function Tree(ByVal name As String) As Foxtable.WinForm.TreeView
        Return ProjectHost.Control("参数设置", name)
    End Function

    ''' <summary>
    ''' Binds positional ? parameters in argument order, like Steps.Scalar, but returns the first
    ''' column of every row as text, in the order the query gives.
    ''' </summary>
    Private Shared Function Column(ByVal sql As String, ParamArray ByVal values As Object()) As String()
        Dim cmd As New SQLCommand With {.ConnectionName = "ckgl", .CommandText = sql}
        For Each v As Object In values
            cmd.Parameters.Add("?", v)
        Next
        Dim result As Foxtable.DataTable = cmd.ExecuteReader()
        Return result.DataRows.Select(Function(r) CStr(r(result.DataCols(0)))).ToArray()
    End Function

    Private Shared Sub StartAsAdmin()
        ProjectHost.Start()
        Login("管理员", "admin")
    End Sub

    ''' <summary>Every ribbon item of the master-data forms, both places: refused without 企业信息, opens its form with it.</summary>
    <Fact>
    Public Sub RibbonItemsNeedTheRight()
        ' Each pair is ribbon text and the form it opens; every form is reachable from two items.
        Dim items As String(,) = {{"仓库信息", "仓库信息"}, {"仓库", "仓库信息"}, {"员工信息", "员工信息"}, {"员工", "员工信息"}, {"往来单位", "往来单位"}, {"单位", "往来单位"}, {"企业信息", "企业信息"}, {"企业", "企业信息"}, {"参数设置", "参数设置"}, {"参数", "参数设置"}}
        ProjectHost.Start()
        ' This user holds only 商品信息查看, which none of these items accept.
        AddUser("只导出", "pw", "商品信息查看")
        Login("只导出", "pw")
        For i As Integer = 0 To items.GetLength(0) - 1
            Assert.Equal({"无操作权限,请联系管理员!"}, Ribbon(items(i, 0)))
            Assert.False(GlobalProperties.Forms(items(i, 1)).Opened)
        Next
        ' 登录 shows the login form again, so the administrator can log in without restarting.
        Ribbon("登录")
        Login("管理员", "admin")
        For i As Integer = 0 To items.GetLength(0) - 1
            Assert.Empty(Ribbon(items(i, 0)))
            Assert.True(GlobalProperties.Forms(items(i, 1)).Opened, items(i, 0))
            ' Closing each form means the next Opened check sees only what its own item did.
            GlobalProperties.Forms(items(i, 1)).Close()
        Next
    End Sub

    <Fact>
    Public Sub Warehouses()
        StartAsAdmin()
        Ribbon("仓库信息")
        Dim t As Table = GlobalProperties.Tables("查询表.仓库信息")
        Assert.Equal(2, t.Count)
        ' The list is read-only until CheckBox1 is ticked, and Button1 adds no row while it is.
        Assert.False(t.AllowEdit)
        Click("仓库信息", "Button1")
        Assert.Equal(2, t.Count)
        Box("仓库信息").Checked = True
        Assert.Equal("浏览", Box("仓库信息").Text)
        Assert.True(t.AllowEdit)
        Click("仓库信息", "Button1")
        t.Current("库名") = "三号仓"
        Click("仓库信息", "Button3")
        Assert.Equal({"主仓库", "分仓库", "三号仓"}, Column("select 库名 from [仓库信息]"))
        ' Row 1 is 分仓库. Its delete asks for confirmation, and closing then asks to save; the OK
        ' answer saves the deletion.
        t.Position = 1
        Assert.Equal({"确定删除选定记录?"}, Answering(Sub() Click("仓库信息", "Button2")))
        Assert.Equal({"已修改记录,是否保存?"}, Answering(Sub() Click("仓库信息", "Button4")))
        Assert.False(GlobalProperties.Forms("仓库信息").Opened)
        Assert.Equal({"主仓库", "三号仓"}, Column("select 库名 from [仓库信息]"))
        ' Reopening the same copy builds 窗口1 again from the database, so TreeView1's first node
        ' shows the saved warehouses in table order.
        Host.Shutdown()
        Host.Open(GlobalProperties.ProjectPath)
        Dim byWarehouse As Foxtable.WinForm.TreeNode = CType(ProjectHost.Control("窗口1", "TreeView1"), Foxtable.WinForm.TreeView).Nodes(0)
        Assert.Equal({"主仓库", "三号仓"}, {byWarehouse.Nodes(0).Text, byWarehouse.Nodes(1).Text})
    End Sub

    <Fact>
    Public Sub Staff()
        StartAsAdmin()
        Ribbon("员工信息")
        Dim t As Table = GlobalProperties.Tables("查询表.员工信息")
        ' With editing off, Button2 shows no confirmation and deletes nothing.
        Assert.Empty(Answering(Sub() Click("员工信息", "Button2")))
        Assert.Equal(1, t.Count)
        Box("员工信息").Checked = True
        Click("员工信息", "Button1")
        t.Current("姓名") = "李四"
        t.Current("部门") = "仓储部"
        ' Cancel on the save prompt keeps the form open and leaves the database untouched.
        Assert.Equal({"已修改记录,是否保存?"}, Answering(Sub() Click("员工信息", "Button4"), DialogResult.Cancel))
        Assert.True(GlobalProperties.Forms("员工信息").Opened)
        Assert.Equal({"张三"}, Column("select 姓名 from [员工信息]"))
        Answering(Sub() Click("员工信息", "Button4"))
        Assert.False(GlobalProperties.Forms("员工信息").Opened)
        ' Answering OK saves the pending row with its department and closes the form.
        Assert.Equal({"仓储部"}, Column("select 部门 from [员工信息] where 姓名 = ?", "李四"))
        Ribbon("员工")
        Assert.Equal(2, t.Count)
    End Sub

    <Fact>
    Public Sub PartnerUnits()
        StartAsAdmin()
        Ribbon("往来单位")
        Dim t As Table = GlobalProperties.Tables("查询表.往来单位")
        Click("往来单位", "Button1")
        Assert.Equal(2, t.Count)
        Box("往来单位").Checked = True
        ' Ticking the edit box also expands the split container's second panel.
        Assert.False(CType(ProjectHost.Control("往来单位", "SplitContainer1"), Foxtable.WinForm.SplitContainer).Panel2Collapsed)
        Click("往来单位", "Button1")
        t.Current("单位名称") = "新客户"
        t.Current("单位类型") = "往来单位\客户"
        t.Position = 0
        Answering(Sub() Click("往来单位", "Button2"))
        Click("往来单位", "Button3")
        ' Button3 saved already, so closing asks nothing, and the form's table is emptied on
        ' close.
        Assert.Empty(Answering(Sub() Click("往来单位", "Button4")))
        Assert.Equal(0, t.Count)
        Assert.Equal({"示例客户", "新客户"}, Column("select 单位名称 from [往来单位]"))
        Ribbon("单位")
        ' Reopening through the short item reloads the two saved units.
        Assert.Equal(2, t.Count)
    End Sub

    <Fact>
    Public Sub CompanyInformation()
        StartAsAdmin()
        Ribbon("企业信息")
        Assert.Equal("", ProjectHost.Control("企业信息", "TextBox1").Text)
        Type("企业信息", "TextBox1", "华东贸易")
        ' The apostrophe checks that a quote character is stored and read back intact.
        Type("企业信息", "TextBox6", "o'brien.com")
        Click("企业信息", "Button1")
        Click("企业信息", "Button2")
        Assert.False(GlobalProperties.Forms("企业信息").Opened)
        Ribbon("企业")
        Assert.Equal("华东贸易", ProjectHost.Control("企业信息", "TextBox1").Text)
        Assert.Equal("o'brien.com", ProjectHost.Control("企业信息", "TextBox6").Text)
        ' The seven fields are stored as rows under 企业信息 in ord order: TextBox1 first, TextBox6
        ' sixth, and blank fields as empty strings.
        Assert.Equal({"华东贸易", "", "", "", "", "o'brien.com", ""}, Column("select 单据前缀 from [设置] where 名称 = '企业信息' order by ord"))
    End Sub

    <Fact>
    Public Sub SettingsAreSavedAndNumbersFollowThem()
        StartAsAdmin()
        Ribbon("参数设置")
        Assert.Equal({"yyyyMMdd", "000", "PD", "DB"}, {"TextBox1", "TextBox2", "TextBox3", "TextBox4"}.Select(Function(n) ProjectHost.Control("参数设置", n).Text).ToArray())
        Assert.True(Box("参数设置").Checked)
        ' The lower-case pattern is saved as yyyyMMdd, as the query below expects.
        Type("参数设置", "TextBox1", "yyyymmdd")
        Type("参数设置", "TextBox2", "0000")
        Type("参数设置", "TextBox4", "TR")
        Type("参数设置", "NumericComboBox1", "5")
        Type("参数设置", "NumericComboBox2", "3")
        Box("参数设置").Checked = False
        Dim oldMain As Form = Host.MainWindow
        ' OK on the apply prompt builds a new main window, not the old instance.
        Assert.Equal({"参数已更改,是否现在更新生效?"}, Answering(Sub() Click("参数设置", "Button1")))
        Assert.False(GlobalProperties.Forms("参数设置").Opened)
        Assert.NotSame(oldMain, Host.MainWindow)
        Assert.True(GlobalProperties.Forms("窗口1").Opened)
        ' What the slip, transfer and stocktake numbering reads.
        Assert.Equal({"yyyyMMdd"}, Column("select 单据前缀 From [设置] where 名称 = '单号规则' and 方向 = '1'"))
        Assert.Equal({"0000"}, Column("select 单据前缀 From [设置] where 名称 = '单号规则' and 方向 = '2'"))
        Assert.Equal({"TR"}, Column("select 单据前缀 From [设置] where 方向 = '调拨'"))
        ' The unticked box is stored as the text False.
        Assert.Equal({"False"}, Column("select 单据前缀 From [设置] where 名称 = '全局参数' and 方向 = '生成单号'"))
        Ribbon("参数")
        Assert.Equal("5", ProjectHost.Control("参数设置", "NumericComboBox1").Text)
        Assert.Equal("3", ProjectHost.Control("参数设置", "NumericComboBox2").Text)
        Assert.False(Box("参数设置").Checked)
    End Sub

    ''' <summary>Unit tree (TreeView1, 单位树) and goods category tree (TreeView2, 货类树): the same steps through their own handlers.</summary>
    <Theory>
    <InlineData("TreeView1", 2, 6, "单位树名", "单位改", "单位树", "往来单位")>
    <InlineData("TreeView2", 3, 10, "货类树名", "货类改", "货类树", "默认类别")>
    Public Sub CategoryTree(ByVal treeName As String, ByVal page As Integer, ByVal firstButton As Integer, ByVal nameForm As String, ByVal renameForm As String, ByVal table As String, ByVal seedRoot As String)
        ' button(0) to button(3) are add root, add child, rename and delete. For TreeView1 these
        ' are Button6–Button9, and for TreeView2 Button10–Button13.
        Dim button As Func(Of Integer, String) = Function(i) "Button" & (firstButton + i)
        StartAsAdmin()
        Ribbon("参数设置")
        CType(ProjectHost.Control("参数设置", "TabControl1"), Foxtable.WinForm.TabControl).SelectedIndex = page
        Dim tv As Foxtable.WinForm.TreeView = Tree(treeName)
        tv.SelectedNode = tv.Nodes(0)
        ' Deleting the seeded root asks for confirmation by its name, then leaves the tree empty.
        Assert.Equal({"确认删除类型:" & seedRoot & " ?"}, Answering(Sub() Click("参数设置", button(3))))
        Assert.Equal(0, tv.Nodes.Count)
        ' With the tree empty, delete shows nothing; add child is refused, and its name form is
        ' not opened.
        Assert.Empty(Answering(Sub() Click("参数设置", button(3))))
        Assert.Equal({"请先增加根节点,再添加子节点!"}, Answering(Sub() Click("参数设置", button(1))))
        Assert.False(GlobalProperties.Forms(nameForm).Opened)
        Click("参数设置", button(0))
        ' With CheckBox1 ticked, the name form stays open after Button1 for another entry.
        ' Unticked, it closes.
        Box(nameForm).Checked = True
        Type(nameForm, "TextBox1", "甲类")
        Click(nameForm, "Button1")
        Assert.True(GlobalProperties.Forms(nameForm).Opened)
        Box(nameForm).Checked = False
        Type(nameForm, "TextBox1", "乙类")
        Click(nameForm, "Button1")
        Assert.False(GlobalProperties.Forms(nameForm).Opened)
        Assert.Equal("节", GlobalProperties.Vars("str100"))
        tv.SelectedNode = tv.Nodes(0)
        Click("参数设置", button(1))
        Type(nameForm, "TextBox1", "华东")
        Click(nameForm, "Button1")
        tv.SelectedNode = tv.Nodes(0).Nodes(0)
        Click("参数设置", button(2))
        Assert.Equal("华东", ProjectHost.Control(renameForm, "TextBox1").Text)
        Type(renameForm, "TextBox1", "华南")
        Click(renameForm, "Button1")
        Assert.Equal("华南", tv.Nodes(0).Nodes(0).Text)
        ' IDs take two digits per level: roots 01 and 02, child 0101 under 01. 节点 is 0 for a root
        ' and 1 for a child, and the rename reached the database.
        Assert.Equal({"01 甲类 0", "0101 华南 1", "02 乙类 0"}, Column("select 标题ID || ' ' || 标题 || ' ' || 节点 from [" & table & "] order by 标题ID"))
    End Sub

    <Fact>
    Public Sub SlipTypesAndValueLists()
        StartAsAdmin()
        Ribbon("参数设置")
        Dim tabs As Foxtable.WinForm.TabControl = ProjectHost.Control("参数设置", "TabControl1")
        tabs.SelectedIndex = 1
        Dim t As Table = GlobalProperties.Tables("查询表.设置")
        ' Seven slip types are seeded.
        Assert.Equal(7, t.Count)
        t.Position = 1
        ' Button4 moves the current row up and Button5 moves it down.
        Click("参数设置", "Button4")
        Assert.Equal({"生产入库", "采购入库"}, {t.Rows(0)("名称"), t.Rows(1)("名称")})
        t.Position = 0
        Click("参数设置", "Button5")
        Assert.Equal({"采购入库", "生产入库"}, {t.Rows(0)("名称"), t.Rows(1)("名称")})
        Click("参数设置", "Button2")
        t.Position = t.FindRow("[名称] is null")
        ' Button2 added a row with no name, and moving is refused while any name is empty.
        Assert.Equal({"名称字段存在为空的记录,请更正!"}, Answering(Sub() Click("参数设置", "Button4")))
        t.Current("名称") = "借用出库"
        t.Current("方向") = "出库"
        t.Current("单据前缀") = "JY"
        t.Position = t.FindRow("[名称] = '领用出库'")
        Assert.Equal({"确认删除当前记录?"}, Answering(Sub() Click("参数设置", "Button3")))
        tabs.SelectedIndex = 4
        Assert.Equal("个" & vbCrLf & "件" & vbCrLf & "箱", ProjectHost.Control("参数设置", "TextBox5").Text)
        Type("参数设置", "TextBox5", "个" & vbCrLf & "台")
        Dim lists As Foxtable.WinForm.ListBox = ProjectHost.Control("参数设置", "ListBox1")
        lists.SelectedIndex = 2
        ' Switching ListBox1 shows the other list and keeps the edited units, which return on
        ' switching back.
        Assert.Equal("标准", ProjectHost.Control("参数设置", "TextBox5").Text)
        lists.SelectedIndex = 1
        Assert.Equal("个" & vbCrLf & "台", ProjectHost.Control("参数设置", "TextBox5").Text)
        Click("参数设置", "Button14")
        ' Button14 stores each line of a list as its own row.
        Assert.Equal({"个", "台"}, Column("select 单据前缀 from [设置] where 名称 = '计量单位'"))
        Assert.Equal({"标准"}, Column("select 单据前缀 from [设置] where 名称 = '规格型号'"))
        ' ord is not renumbered: 领用出库's place is left empty and 借用出库 takes 8.
        Assert.Equal({"采购入库 1", "生产入库 2", "销售退货 3", "领用还回 4", "销售出库 5", "采购退货 6", "借用出库 8"}, Column("select 名称 || ' ' || ord from [设置] where 方向 in ('入库','出库') order by ord"))
        ' With no slip type left there is nothing to delete.
        Scalar("delete from [设置] where 方向 in ('入库','出库')")
        Ribbon("参数设置")
        CType(ProjectHost.Control("参数设置", "TabControl1"), Foxtable.WinForm.TabControl).SelectedIndex = 1
        Assert.Equal(0, t.Count)
        ' With no slip types left, the delete button shows no message.
        Assert.Empty(Answering(Sub() Click("参数设置", "Button3")))
    End Sub
End Class
