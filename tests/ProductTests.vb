Imports Foxtable.WinForm

''' <summary>
''' Tests for the product screens. Each test rebuilds the same data with StartWithProducts, then
''' drives the UI as a user would. The helpers do the driving: Pick selects a tree node, Fire calls
''' a control's protected On* event method by reflection, and Type, Click and Answering stand in for
''' keyboard, mouse and message boxes. Results are checked through Column, which reads a bound
''' table's rows as strings, and through direct SQL with Scalar. The expected numbers all follow
''' from the seeded movements: SP002 has 9 in stock overall, 5 in 主仓库 and 4 in 分仓库.
''' </summary>
Public Class ProductTests
    ''' <summary>
    ''' Name of the main form that every test opens; the Main, "..." lookups below all refer to it.
    ''' </summary>
    Private Shared ReadOnly Main As String = "窗口1"

    ''' <summary>Starts, logs in as 管理员, shows the 商品 tab (the start leaves 图表 up) and adds two products, stock in both warehouses and movements of each kind.</summary>
    Private Shared Sub StartWithProducts()
        ProjectHost.Start()
        Login("管理员", "admin")
        CType(ProjectHost.Control(Main, "TabControl1"), TabControl).SelectedIndex = 0
        ' SP002 has an upper limit of 8, and its stock of 9 goes over it. SP003 has a lower limit
        ' of 5, and its stock of 0 falls under it. These two products are what the 智能提醒 warning
        ' nodes return.
        Scalar("insert into 库存商品 (货品编码,货品名称,货品类型,库存上限,库存下限) values ('SP002','螺丝','其它',8,0), ('SP003','电阻','默认类别\电子',0,5)")
        Scalar("insert into 库存 (货品编码,仓库名称,初始库存) values ('SP002','主仓库',3), ('SP002','分仓库',2)")
        ' RK1 is dated 10 days ago and CK1 100 days ago, so a one-month filter keeps RK1 and drops
        ' CK1.
        Scalar("insert into 出入库 (出入库,日期,单号,仓库名称) values ('入库',?,'RK1','主仓库'), ('出库',?,'CK1','主仓库')", Today.AddDays(-10), Today.AddDays(-100))
        Scalar("insert into 出入库明细 (单号,货品编码,数量) values ('RK1','SP002',6), ('CK1','SP002',1)")
        ' This transfer moves 2 units from 主仓库 to 分仓库, so SP002's total is unchanged. 分仓库 ends at
        ' 2+2=4 and 主仓库 at 3+6-1-2-1=5.
        Scalar("insert into 库存调拨 (日期,单号,原仓库,目的仓库) values (?,'DB1','主仓库','分仓库')", Today.AddDays(-5))
        Scalar("insert into 调拨明细 (单号,货品编码,数量) values ('DB1','SP002',2)")
        Scalar("insert into 库存盘点 (日期,单号,仓库名称) values (?,'PD1','主仓库')", Today.AddDays(-3))
        Scalar("insert into 盘点明细 (单号,货品编码,亏) values ('PD1','SP002',1)")
        ' 按仓库 is picked after the inserts, so the product list is loaded with the seeded rows in
        ' place.
        Pick("按仓库")
    End Sub

    ''' <summary>Selects the node of 窗口1.TreeView1 with that path, as a click does.</summary>
    Private Shared Sub Pick(ByVal path As String)
        ' The tree is searched depth-first over every node, and the last node whose FullPath
        ' equals the path wins. If no node matches, the selection is cleared.
        Dim tree As TreeView = ProjectHost.Control(Main, "TreeView1")
        Dim found As TreeNode = Nothing
        Dim walk As Action(Of TreeNodeCollection) = Nothing
        walk = Sub(nodes)
                   For i As Integer = 0 To nodes.Count - 1
                       If nodes(i).FullPath = path Then found = nodes(i)
                       walk(nodes(i).Nodes)
                   Next
               End Sub
        walk(tree.Nodes)
        ' Clearing the selection first means that picking the node that is already selected still
        ' counts as a new selection.
        tree.SelectedNode = Nothing
        tree.SelectedNode = found
    End Sub

    Private Shared Function Column(ByVal table As String, ByVal name As String) As String()
        Dim t As Table = GlobalProperties.Tables(table)
        ' Every row's field is converted with CStr, so the assertions compare text such as "9"
        ' rather than numbers.
        Return Enumerable.Range(0, t.Count).Select(Function(i) CStr(t.Rows(i)(name))).ToArray()
    End Function

    Private Shared Sub SelectProduct(ByVal code As String)
        Dim t As Table = GlobalProperties.Tables("窗口1_Table1")
        ' The product's index in the code column becomes the row position. A code that is not
        ' listed gives -1.
        t.Position = Array.IndexOf(Column("窗口1_Table1", "货品编码"), code)
    End Sub

    Private Shared Function Dialog(ByVal form As String, ByVal control As String) As Object
        Return ProjectHost.Control(form, control).Value
    End Function

    ''' <summary>
    ''' 分仓库 shows only its own stock of 4. 默认类别 also lists SP003, whose type 默认类别\电子 sits below it.
    ''' </summary>
    <Fact>
    Public Sub BrowseProducts()
        StartWithProducts()
        Assert.Equal({"SP001", "SP002", "SP003"}, Column("窗口1_Table1", "货品编码"))
        Assert.Equal({"1", "2", "3"}, Column("窗口1_Table1", "序号"))
        Assert.Equal({"0", "9", "0"}, Column("窗口1_Table1", "当前库存"))
        Pick("按仓库\分仓库")
        Assert.Equal({"SP002"}, Column("窗口1_Table1", "货品编码"))
        Assert.Equal({"4"}, Column("窗口1_Table1", "当前库存"))
        Pick("按类型\默认类别")
        Assert.Equal({"SP001", "SP003"}, Column("窗口1_Table1", "货品编码"))
        Pick("智能提醒\库存上限预警")
        Assert.Equal({"SP002"}, Column("窗口1_Table1", "货品编码"))
        Pick("智能提醒\库存下限预警")
        Assert.Equal({"SP003"}, Column("窗口1_Table1", "货品编码"))
        Assert.Empty(Column("窗口1_Table2", "单号"))
        Pick("按仓库")
        SelectProduct("SP002")
        ' SP002's movements are listed by date, oldest first: CK1, RK1, then DB1 twice because the
        ' transfer gives an out row and an in row, then PD1.
        Assert.Equal({"CK1", "RK1", "DB1", "DB1", "PD1"}, Column("窗口1_Table2", "单号"))
        Assert.Equal({"1", "2", "3", "4", "5"}, Column("窗口1_Table2", "序号"))
        Type(Main, "ComboBox1", "近一月")
        ' 近一月 drops only CK1, which is 100 days old.
        Assert.Equal({"RK1", "DB1", "DB1", "PD1"}, Column("窗口1_Table2", "单号"))
        SelectProduct("SP001")
        Assert.Empty(Column("窗口1_Table2", "单号"))
        Dim split As SplitContainer = ProjectHost.Control(Main, "SplitContainer2")
        ' Button2 toggles the lower panel; a second click brings it back.
        Click(Main, "Button2")
        Assert.True(split.Panel2Collapsed)
        Click(Main, "Button2")
        Assert.False(split.Panel2Collapsed)
    End Sub

    ''' <summary>Raises a WinForms event of a control on an open form, as the mouse or keyboard does (e.g. OnClick, OnMouseEnter).</summary>
    Private Shared Sub Fire(ByVal form As String, ByVal name As String, ByVal method As String, Optional ByVal e As EventArgs = Nothing)
        ' The event is raised on the underlying WinForms control, because the On* methods are
        ' members of that control.
        Dim c As System.Windows.Forms.Control = ProjectHost.Control(form, name).BaseControl
        e = If(e, EventArgs.Empty)
        ' The method is looked up by the runtime type of e, so e must match the parameter type
        ' exactly. Examples are CancelEventArgs for OnValidating and DataGridViewCellEventArgs for
        ' OnCellDoubleClick. If no method matches, GetMethod gives Nothing and Invoke throws.
        c.GetType().GetMethod(method, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance, Nothing, {e.GetType()}, Nothing).Invoke(c, {e})
    End Sub

    ''' <summary>Opens the category tree of a picker form and double-clicks its first node.</summary>
    Private Shared Sub PickCategory(ByVal form As String, ByVal loader As String, ByVal method As String)
        ' Mouse-enter followed by a click on the loader control is what makes the category tree
        ' appear.
        Fire(form, loader, "OnMouseEnter")
        Fire(form, loader, "OnClick")
        Dim tree As TreeView = ProjectHost.Control(form, "TreeView1")
        Assert.True(tree.Visible)
        tree.SelectedNode = tree.Nodes(0)
        ' OnDoubleClick takes plain EventArgs. OnNodeMouseDoubleClick needs
        ' TreeNodeMouseClickEventArgs, built here from the WinForms node under the wrapper: a left
        ' button, two clicks, at 0,0.
        Fire(form, "TreeView1", method, If(method = "OnDoubleClick", Nothing, New System.Windows.Forms.TreeNodeMouseClickEventArgs(CType(tree.BaseControl, System.Windows.Forms.TreeView).Nodes(0), MouseButtons.Left, 2, 0, 0)))
        Assert.False(tree.Visible)
    End Sub

    <Fact>
    Public Sub QuickFilter()
        StartWithProducts()
        Dim box As TextBox = ProjectHost.Control(Main, "TextBox1")
        ' Entering the box clears its hint text.
        Fire(Main, "TextBox1", "OnEnter")
        Assert.Equal("", box.Text)
        Type(Main, "TextBox1", "螺")
        Assert.Equal({"SP002"}, Column("窗口1_Table1", "货品编码"))
        ' The filter matches both names and codes, ignoring case, since "sp003" finds SP003.
        Type(Main, "TextBox1", "sp003")
        Assert.Equal({"SP003"}, Column("窗口1_Table1", "货品编码"))
        ' Typing the hint text itself leaves the previous filter in place.
        Type(Main, "TextBox1", "输入编码或名称查询")
        Assert.Equal({"SP003"}, Column("窗口1_Table1", "货品编码"))
        Fire(Main, "Label6", "OnMouseEnter")
        Assert.Equal(Drawing.Color.LightSteelBlue, ProjectHost.Control(Main, "Label6").BackColor)
        Fire(Main, "Label6", "OnMouseLeave")
        Assert.Equal(Drawing.Color.Transparent, ProjectHost.Control(Main, "Label6").BackColor)
        ' Clicking Label6 removes the filter and all three products return.
        Fire(Main, "Label6", "OnClick")
        Assert.Equal(3, Column("窗口1_Table1", "货品编码").Length)
        ' Leaving the empty box puts the hint text back.
        Fire(Main, "TextBox1", "OnLeave")
        Assert.Equal("输入编码或名称查询", box.Text)
    End Sub

    <Fact>
    Public Sub SearchProducts()
        StartWithProducts()
        Pick("查找")
        Const F As String = "货品查找"
        Assert.True(GlobalProperties.Forms(F).Opened)
        PickCategory(F, "TextBox3", "OnNodeMouseDoubleClick")
        Assert.Equal("默认类别", Dialog(F, "TextBox3"))
        Click(F, "Button1")
        Assert.Equal({"SP001", "SP003"}, Column("窗口1_Table1", "货品编码"))
        Click(F, "Button2")
        Assert.Null(Dialog(F, "TextBox3"))
        ' The warehouse list is filled when the mouse enters the combo.
        Fire(F, "ComboBox2", "OnMouseEnter")
        Assert.Equal("主仓库|分仓库", CType(ProjectHost.Control(F, "ComboBox2"), ComboBox).ComboList)
        Type(F, "ComboBox2", "分仓库")
        Click(F, "Button1")
        Assert.Equal({"SP002"}, Column("窗口1_Table1", "货品编码"))
        Click(F, "Button2")
        ' "无" with 1 selects SP001 and SP003, the two products that have no stock.
        Type(F, "ComboBox5", "无")
        Type(F, "NumericComboBox1", "1")
        Click(F, "Button1")
        Assert.Equal({"SP001", "SP003"}, Column("窗口1_Table1", "货品编码"))
        Click(F, "Button2")
        Type(F, "ComboBox6", "有")
        Type(F, "NumericComboBox2", "6")
        Click(F, "Button1")
        Assert.Equal({"SP002"}, Column("窗口1_Table1", "货品编码"))
        Click(F, "Button2")
        ' The "<" operator with 9 keeps the products below SP002's total of 9.
        Type(F, "ComboBox4", "<")
        Type(F, "NumericComboBox3", "9")
        Click(F, "Button1")
        Assert.Equal({"SP001", "SP003"}, Column("窗口1_Table1", "货品编码"))
        ' A quantity with no operator picked asks for that quantity.
        Type(F, "ComboBox4", "")
        Type(F, "NumericComboBox3", "9")
        Click(F, "Button1")
        Assert.Equal({"SP002"}, Column("窗口1_Table1", "货品编码"))
        Click(F, "Button4")
        Assert.False(GlobalProperties.Forms(F).Opened)
    End Sub

    <Fact>
    Public Sub AddProduct()
        StartWithProducts()
        Const F As String = "库存商品加"
        ' The extra warehouse is added before the form opens, so the warehouse column lists it
        ' third.
        Scalar("insert into 仓库信息 (库名) values ('三号库')")
        Click(Main, "Button5")
        Assert.Equal({"货品编码不能为空!"}, Answering(Sub() Click(F, "Button3")))
        Type(F, "TextBox2", "SP002")
        ' A duplicate code is rejected while the field is being validated, and the field is
        ' cleared.
        Assert.Equal({"货品编码已存在,请更正!"}, Answering(Sub() Fire(F, "TextBox2", "OnValidating", New System.ComponentModel.CancelEventArgs)))
        Assert.Null(Dialog(F, "TextBox2"))
        Type(F, "TextBox2", "SP010")
        Type(F, "TextBox1", "垫片")
        PickCategory(F, "Button1", "OnDoubleClick")
        Assert.Equal("默认类别", Dialog(F, "TextBox3"))
        Fire(F, "ComboBox3", "OnMouseEnter")
        Assert.Equal("个|件|箱", CType(ProjectHost.Control(F, "ComboBox3"), ComboBox).ComboList)
        Type(F, "ComboBox3", "件")
        Type(F, "NumericComboBox1", "20")
        Dim stock As Table = GlobalProperties.Tables("查询表.库存")
        ' Each Button4 click adds a stock row. The first row gets 三号库 and an initial stock of 7
        ' before the second row is added.
        Click(F, "Button4")
        Dim grid As DataGridView = ProjectHost.Control(F, "Table1").BaseControl
        Dim warehouses As DataGridViewComboBoxColumn = grid.Columns("仓库名称")
        Assert.Equal({"主仓库", "分仓库", "三号库"}, warehouses.Items.Cast(Of String)())
        grid.Rows(0).Cells("仓库名称").Value = warehouses.Items(2)
        stock.Current("初始库存") = 7
        Click(F, "Button4")
        Assert.Equal(2, stock.Count)
        ' Button5 removes a stock row once its confirmation is answered.
        Answering(Sub() Click(F, "Button5"))
        Assert.Equal(1, stock.Count)
        ' With CheckBox1 checked, saving keeps the form open and resets it for the next product.
        CType(ProjectHost.Control(F, "CheckBox1"), CheckBox).Checked = True
        Assert.Empty(Answering(Sub() Click(F, "Button3")))
        Assert.True(GlobalProperties.Forms(F).Opened)
        Assert.Null(Dialog(F, "TextBox2"))
        Assert.Equal(0, stock.Count)
        ' The upper limit of 20 is stored, and the lower limit, left untouched, is stored as 0.
        Assert.Equal("垫片|默认类别|件|20.0|0.0", Scalar("select 货品名称||'|'||货品类型||'|'||计量单位||'|'||库存上限||'|'||库存下限 from 库存商品 where 货品编码 = 'SP010'"))
        Assert.Equal("三号库|7.0", Scalar("select group_concat(仓库名称||'|'||初始库存) from 库存 where 货品编码 = 'SP010'"))
        Assert.Equal({"SP001", "SP002", "SP003", "SP010"}, Column("窗口1_Table1", "货品编码"))
        ' The new product is fourth, and its only stock is the 7 set in 三号库.
        Assert.Equal("7", Column("窗口1_Table1", "当前库存")(3))
        CType(ProjectHost.Control(F, "CheckBox1"), CheckBox).Checked = False
        Type(F, "TextBox2", "SP011")
        Answering(Sub() Click(F, "Button3"))
        Assert.False(GlobalProperties.Forms(F).Opened)
        Assert.Equal("SP011", Column("窗口1_Table1", "货品编码")(4))
    End Sub

    <Fact>
    Public Sub EditProduct()
        StartWithProducts()
        Const F As String = "库存商品改"
        ' This user has only 商品信息查看 rights, so double-clicking a row reports missing permission
        ' and does not open the edit form.
        AddUser("查看员", "pw", "商品信息查看")
        Ribbon("登录")
        Login("查看员", "pw")
        Dim grid As DataGridView = ProjectHost.Control(Main, "Table1").BaseControl
        Assert.Equal({"无操作权限,请联系管理员!"}, Answering(Sub() Fire(Main, "Table1", "OnCellDoubleClick", New DataGridViewCellEventArgs(0, 1))))
        Assert.False(GlobalProperties.Forms(F).Opened)
        Ribbon("登录")
        Login("管理员", "admin")
        SelectProduct("SP002")
        ' Row 1 of the grid is SP002, the second product.
        Fire(Main, "Table1", "OnCellDoubleClick", New DataGridViewCellEventArgs(0, 1))
        Assert.Equal({"SP002", "螺丝", "8", "0"}, {Dialog(F, "TextBox2"), Dialog(F, "TextBox1"), Dialog(F, "NumericComboBox1"), Dialog(F, "NumericComboBox2")}.Select(Function(v) CStr(v)).ToArray())
        Assert.Equal({"主仓库|5", "分仓库|4"}, Column("查询表.库存", "仓库名称").Zip(Column("查询表.库存", "当前库存"), Function(a, b) a & "|" & b).ToArray())
        Assert.False(ProjectHost.Control(F, "TextBox1").Enabled)
        ' The name box stays disabled until CheckBox1 is clicked.
        Fire(F, "CheckBox1", "OnClick")
        Assert.True(ProjectHost.Control(F, "TextBox1").Enabled)
        ' Button6 moves the form to the next product, SP003, which has no stock rows. Button5
        ' moves back.
        Click(F, "Button6")
        Assert.Equal("SP003", Dialog(F, "TextBox2"))
        Assert.Equal(0, GlobalProperties.Tables("查询表.库存").Count)
        Click(F, "Button5")
        Assert.Equal("SP002", Dialog(F, "TextBox2"))
        Type(F, "TextBox1", "大螺丝")
        GlobalProperties.Tables("查询表.库存").Rows(1)("初始库存") = 10
        Click(F, "Button4")
        Assert.False(GlobalProperties.Forms(F).Opened)
        Assert.Equal("大螺丝|8.0|0.0", Scalar("select 货品名称||'|'||库存上限||'|'||库存下限 from 库存商品 where 货品编码 = 'SP002'"))
        Assert.Equal("主仓库|3.0,分仓库|10.0", Scalar("select group_concat(仓库名称||'|'||初始库存) from 库存 where 货品编码 = 'SP002'"))
        ' Raising 分仓库's initial stock from 2 to 10 lifts the total from 9 to 17.
        Assert.Equal("17", Column("窗口1_Table1", "当前库存")(1))
    End Sub

    <Fact>
    Public Sub DeleteProduct()
        StartWithProducts()
        SelectProduct("SP002")
        ' Answering with Cancel keeps the product. Scalar returns count(*) as a Long, hence 1L.
        Assert.Equal({"确认删除选中的商品及所有相关信息?"}, Answering(Sub() Click(Main, "Button7"), DialogResult.Cancel))
        Assert.Equal(1L, Scalar("select count(*) from 库存商品 where 货品编码 = 'SP002'"))
        Answering(Sub() Click(Main, "Button7"))
        ' Deleting also removes the product's rows in CYMX and 库存, so the three counts add up to
        ' 0.
        Assert.Equal(0L, Scalar("select (select count(*) from 库存商品 where 货品编码 = 'SP002') + (select count(*) from CYMX where 货品编码 = 'SP002') + (select count(*) from 库存 where 货品编码 = 'SP002')"))
        Assert.Equal({"SP001", "SP003"}, Column("窗口1_Table1", "货品编码"))
        ' 序号 is renumbered after the delete.
        Assert.Equal({"1", "2"}, Column("窗口1_Table1", "序号"))
    End Sub
End Class
