Imports Foxtable.WinForm

''' <summary>
''' End-to-end tests of the inbound and outbound slip forms, driven through their controls by form
''' and control name; each test starts the project, logs in, and checks message boxes, bound tables
''' and database values.
''' </summary>
Public Class SlipTests
    <Fact>
    Public Sub AddSlip()
        ProjectHost.Start()
        Login("管理员", "admin")
        Dim nav As NavBar = GlobalProperties.Forms("窗口1").Controls("NavBar1")
        ' Index 1 is the 入库管理 page, in the order the ribbon test walks; its Button10 opens 出入库加.
        nav.SelectedIndex = 1
        Click("窗口1", "Button10")
        Dim f As Form = GlobalProperties.Forms("出入库加")
        Type("出入库加", "ComboBox2", "主仓库")
        ' Answering returns the texts of the message boxes shown during the action; here a
        ' warehouse chosen without an inbound type is refused.
        Assert.Equal({"请选择入库类型!"}, Answering(Sub() Click("出入库加", "Button1")))
        Dim types As ComboBox = f.Controls("ComboBox4")
        ' The MouseEnter handler is raised by hand before the type list is read.
        Host.Dispatch(f, "2983a5c0", "MouseEnter", New Foxtable.ControlEventArgs With {.Form = f})
        Assert.Equal("采购入库|生产入库|销售退货|领用还回", types.ComboList)
        types.SelectedIndex = 0
        Dim no As String = ProjectHost.Control("出入库加", "TextBox2").Text
        ' The number is the type's prefix, CG for 采购入库, then today as yyyyMMdd, then a three-digit
        ' sequence that is 001 on a day with no slips.
        Assert.Equal("CG" & Today.ToString("yyyyMMdd") & "001", no)
        Click("出入库加", "Button2")
        Click("出入库加", "Button2")
        Dim lines As Table = GlobalProperties.Tables("查询表.出入库明细")
        ' Of the two lines added, the confirmation's default answer deletes the current one.
        Assert.Equal({"确认删除选中的货品?"}, Answering(Sub() Click("出入库加", "Button3")))
        Assert.Equal(1, lines.Count)
        TransferTests.ClickCellButton("出入库加", "货品编码", 0)
        Dim picker As TreeView = GlobalProperties.Forms("货品选择").Controls("TreeView1")
        ' The first category is picked. The filter zz then matches nothing, and Button2 brings the
        ' one product back.
        picker.SelectedNode = picker.Nodes(0).Nodes(0)
        Dim products As Table = GlobalProperties.Tables("货品选择_Table1")
        Type("货品选择", "TextBox1", "zz")
        Assert.Equal(0, products.Count)
        Click("货品选择", "Button2")
        Assert.Equal(1, products.Count)
        Dim grid As DataGridView = ProjectHost.Control("货品选择", "Table1").BaseControl
        ' OnCellDoubleClick is protected, so reflection calls it to stand in for a double click on
        ' row 0; that closes the picker and fills the current line.
        grid.GetType().GetMethod("OnCellDoubleClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(grid, {New DataGridViewCellEventArgs(1, 0)})
        Assert.False(GlobalProperties.Forms("货品选择").Opened)
        Assert.Equal({no, "SP001"}, {lines.Current("单号"), lines.Current("货品编码")})
        TransferTests.TypeCell("出入库加", "数量", "5")
        ' 金额 is quantity times unit price: 5 × 10 = 50.
        Assert.Equal(50.0, lines.Current("金额"))
        ' A typed code is looked up: an unknown one is refused, a known one fills the line and its slip number.
        Click("出入库加", "Button2")
        Assert.Equal({"录入的货品编码不存在!"}, TransferTests.TypeCell("出入库加", "货品编码", "NOPE"))
        Assert.Equal("", lines.Current("货品编码"))
        Assert.Empty(TransferTests.TypeCell("出入库加", "货品编码", "SP001"))
        Assert.Equal({no, "示例商品", "个"}, {lines.Current("单号"), lines.Current("品名"), lines.Current("单位")})
        TransferTests.TypeCell("出入库加", "数量", "2")
        ' Both lines add up: 50 plus 2 × 10 gives 70.
        Assert.Equal("￥ 70 元", f.Controls("TextBox4").Text)
        Assert.Empty(Answering(Sub() Click("出入库加", "Button1")))
        Assert.False(f.Opened)
        ' The saved slip's total is read back by the number generated above.
        Assert.Equal(70.0, Scalar("select 总金额 from XPCKA where 单号 = ?", no))
        ' The main list joins the slip's product names with commas, so two lines of one product
        ' give the name twice.
        Assert.Equal("示例商品,示例商品", GlobalProperties.Tables("窗口1_Table3").Rows(0)("商品名称"))
        Assert.Equal(7.0, Scalar("select 当前库存 from CKXP where 货品编码 = 'SP001'"))
        ' The next number follows the day's highest, not the day's count: with 001 gone and 002 kept, it is 003.
        Scalar("update [出入库] set 单号 = ? where 单号 = ?", "CG" & Today.ToString("yyyyMMdd") & "002", no)
        Click("窗口1", "Button10")
        Host.Dispatch(f, "2983a5c0", "MouseEnter", New Foxtable.ControlEventArgs With {.Form = f})
        ' Picking the type is what produces the number, so it is picked again.
        CType(f.Controls("ComboBox4"), ComboBox).SelectedIndex = 0
        Assert.Equal("CG" & Today.ToString("yyyyMMdd") & "003", ProjectHost.Control("出入库加", "TextBox2").Text)
    End Sub

    ''' <summary>
    ''' Editing an inbound slip: the form opens on the current slip, pages between slips, adds a
    ''' line and saves under another warehouse.
    ''' </summary>
    <Fact>
    Public Sub EditSlip()
        ProjectHost.Start()
        ' At 10 each, RK1 totals 10 and RK2 totals 30.
        Slip("RK1", "入库", "2024-01-01", 1)
        Slip("RK2", "入库", Today.ToString("yyyy-MM-dd"), 3)
        Login("管理员", "admin")
        Dim nav As NavBar = GlobalProperties.Forms("窗口1").Controls("NavBar1")
        nav.SelectedIndex = 1
        ' Closing 单位树名 sets str100 to 节; 修改入库 still opens an inbound slip.
        GlobalProperties.Forms("单位树名").Open()
        GlobalProperties.Forms("单位树名").Close()
        ' The list is newest first, so Button11 opens RK2; Button6 and Button5 then step to RK1
        ' and back.
        Click("窗口1", "Button11")
        Dim f As Form = GlobalProperties.Forms("出入库改")
        Assert.Equal({"商品入库单-修改", "RK2", "主仓库", "￥ 30"}, {f.Text, f.Controls("TextBox2").Text, f.Controls("ComboBox2").Text, f.Controls("TextBox4").Text})
        Click("出入库改", "Button6")
        Assert.Equal({"RK1", "￥ 10 元"}, {f.Controls("TextBox2").Text, f.Controls("TextBox4").Text})
        Click("出入库改", "Button5")
        Assert.Equal("RK2", f.Controls("TextBox2").Text)
        Dim lines As Table = GlobalProperties.Tables("查询表.出入库明细")
        Assert.Equal(1, lines.Count)
        CType(f.Controls("CheckBox1"), CheckBox).Checked = True
        Click("出入库改", "Button2")
        ' The picker's Button1 fills the current line of the current table, so the detail table is
        ' focused first.
        lines.Focus()
        Assert.Same(lines, GlobalProperties.CurrentTable)
        GlobalProperties.Forms("货品选择").Open()
        Dim picker As TreeView = GlobalProperties.Forms("货品选择").Controls("TreeView1")
        picker.SelectedNode = picker.Nodes(0).Nodes(0)
        Click("货品选择", "Button1")
        Assert.Equal("SP001", lines.Current("货品编码"))
        ' Two more at 10 raise the total from 30 to 50, as read back after the save.
        lines.Current("数量") = 2
        Type("出入库改", "ComboBox2", "")
        Assert.Equal({"请选择仓库!"}, Answering(Sub() Click("出入库改", "Button4")))
        Type("出入库改", "ComboBox2", "分仓库")
        Assert.Empty(Answering(Sub() Click("出入库改", "Button4")))
        Assert.Equal(50.0, Scalar("select 总金额 from XPCKA where 单号 = 'RK2' and 仓库名称 = '分仓库'"))
        Assert.Equal(2, GlobalProperties.Tables("窗口1_Table3").Count)
    End Sub

    ''' <summary>
    ''' Listing, filtering and finding slips, after a view-only user is turned away from the inbound
    ''' page.
    ''' </summary>
    <Fact>
    Public Sub ListFilterAndFindSlips()
        ProjectHost.Start()
        Slip("RK1", "入库", "2024-01-01", 1)
        ' RK2 is 生产入库 and RK1 is the default 采购入库, so the type filter and the date filter each
        ' keep a different slip.
        Slip("RK2", "入库", Today.ToString("yyyy-MM-dd"), 3, "生产入库")
        LoginWith("出库信息查看")
        Dim nav As NavBar = GlobalProperties.Forms("窗口1").Controls("NavBar1")
        ' With only the outbound view right, the inbound page is refused and its list stays
        ' hidden.
        Assert.Equal({"无查看权限,请联系管理员!"}, Answering(Sub() nav.SelectedIndex = 1))
        Assert.False(ProjectHost.Control("窗口1", "Table3").Visible)
        Ribbon("登录")
        Login("管理员", "admin")
        nav.SelectedIndex = 2
        nav.SelectedIndex = 1
        Dim list As Table = GlobalProperties.Tables("窗口1_Table3")
        ' 序号 counts from 1 in list order, newest first.
        Assert.Equal({"1", "RK2", "2", "RK1"}, {CStr(list.Rows(0)("序号")), list.Rows(0)("单号"), CStr(list.Rows(1)("序号")), list.Rows(1)("单号")})
        Dim types As TreeView = GlobalProperties.Forms("窗口1").Controls("TreeView2")
        types.SelectedNode = types.Nodes(0).Nodes(0)
        Assert.Equal("RK1", list.Rows(0)("单号"))
        Assert.Equal(1, list.Count)
        ' The period replaces the type filter: only RK2 falls within the last month.
        Type("窗口1", "ComboBox2", "近一月")
        Assert.Equal("RK2", list.Rows(0)("单号"))
        Assert.Equal(1, list.Count)
        ' The second top node opens the find form, which labels the partner field 供应商 here.
        types.SelectedNode = types.Nodes(1)
        Dim find As Form = GlobalProperties.Forms("出入库查找")
        Assert.Equal("供应商", find.Controls("Label3").Text)
        Click("出入库查找", "Button3")
        Dim picker As TreeView = GlobalProperties.Forms("货品选择").Controls("TreeView1")
        picker.SelectedNode = picker.Nodes(0).Nodes(0)
        Click("货品选择", "Button1")
        Assert.Equal({"SP001", "示例商品"}, {find.Controls("TextBox1").Text, find.Controls("TextBox2").Text})
        find.Controls("DateTimePicker1").Value = Today
        Click("出入库查找", "Button1")
        Assert.Equal("RK2", list.Rows(0)("单号"))
        Assert.Equal(1, list.Count)
        ' After Button2 the search no longer holds to today, and TextBox4 with CheckBox1 ticked
        ' finds only RK1.
        Click("出入库查找", "Button2")
        Type("出入库查找", "TextBox4", "1")
        CType(find.Controls("CheckBox1"), CheckBox).Checked = True
        Click("出入库查找", "Button1")
        Assert.Equal("RK1", list.Rows(0)("单号"))
        Assert.Equal(1, list.Count)
    End Sub

    ''' <summary>
    ''' Deleting an outbound slip: refused without the right, kept on cancel, and removed with its
    ''' lines on confirmation.
    ''' </summary>
    <Fact>
    Public Sub DeleteSlip()
        ProjectHost.Start()
        Slip("CK1", "出库", "2024-01-01", 1)
        Slip("CK2", "出库", "2024-02-01", 2)
        LoginWith("出库信息查看")
        Dim nav As NavBar = GlobalProperties.Forms("窗口1").Controls("NavBar1")
        nav.SelectedIndex = 2
        Assert.Equal({"无操作权限,请联系管理员!"}, Answering(Sub() Click("窗口1", "Button16")))
        Ribbon("登录")
        Login("管理员", "admin")
        Assert.Equal({"确认删除选中的记录?"}, Answering(Sub() Click("窗口1", "Button16"), DialogResult.Cancel))
        Assert.Equal(2L, Scalar("select count(*) from [出入库]"))
        ' The current row is the newest slip, CK2, so it goes from both tables and CK1 is left.
        Answering(Sub() Click("窗口1", "Button16"))
        Assert.Equal({"CK1", "CK1"}, {Scalar("select group_concat(单号) from [出入库]"), Scalar("select group_concat(单号) from [出入库明细]")})
        Assert.Equal("CK1", GlobalProperties.Tables("窗口1_Table4").Rows(0)("单号"))
        Assert.Equal(1, GlobalProperties.Tables("窗口1_Table4").Count)
    End Sub

    ''' <summary>
    ''' Exporting slips to Excel, and the message shown when a type's template is absent.
    ''' </summary>
    <Fact>
    Public Sub ExportSlip()
        ProjectHost.Start()
        Slip("RK1", "入库", "2024-01-01", 3)
        Login("管理员", "admin")
        Dim nav As NavBar = GlobalProperties.Forms("窗口1").Controls("NavBar1")
        nav.SelectedIndex = 1
        Click("窗口1", "Button10")
        ' The new slip has no lines, so Button4 reports an empty table.
        Assert.Equal({"当前表无有记录!"}, Answering(Sub() Click("出入库加", "Button4")))
        Click("出入库加", "Button5")
        Click("窗口1", "Button11")
        Assert.Empty(Answering(Sub() Click("出入库改", "Button7")))
        Dim sheet As NPOI.SS.UserModel.ISheet
        Using file As New IO.FileStream(GlobalProperties.ProjectPath & "Reports/采购入库单.xls", IO.FileMode.Open)
            sheet = New NPOI.HSSF.UserModel.HSSFWorkbook(file).GetSheetAt(0)
        End Using
        ' Row 1 holds the date and number, row 4 the first line and row 5 the total.
        Assert.Equal({"2024-01-01", "RK1", "SP001", "￥ 30"}, {sheet.GetRow(1).GetCell(1).StringCellValue, sheet.GetRow(1).GetCell(3).StringCellValue, sheet.GetRow(4).GetCell(0).StringCellValue, sheet.GetRow(5).GetCell(1).StringCellValue})
        Assert.Equal(30.0, sheet.GetRow(4).GetCell(6).NumericCellValue)
        Click("出入库改", "Button8")
        ' The template of the default outbound type is deleted, so the outbound export below has
        ' none to use.
        IO.File.Delete(GlobalProperties.ProjectPath & "Attachments/领用出库单.xls")
        nav.SelectedIndex = 2
        GlobalProperties.Forms("单位树名").Open()
        GlobalProperties.Forms("单位树名").Close()
        Click("窗口1", "Button14")
        Assert.Equal("商品出库单-添加", GlobalProperties.Forms("出入库加").Text)
        Assert.Equal({"找不到""领用出库单.xls""模板!"}, Answering(Sub() Click("出入库加", "Button4")))
    End Sub

    ''' <summary>Adds a user with only these rights and logs in as that user.</summary>
    Private Shared Sub LoginWith(ByVal rights As String)
        AddUser("只看", "pw", rights)
        Login("只看", "pw")
    End Sub

    ''' <summary>
    ''' Seeds a 主仓库 slip with one SP001 line at 10, so 金额 is 10 × quantity (for example, 3 gives
    ''' 30); without a kind, 入库 slips are 采购入库 and all others are 领用出库.
    ''' </summary>
    Private Shared Sub Slip(ByVal no As String, ByVal direction As String, ByVal day As String, ByVal quantity As Integer, Optional ByVal kind As String = Nothing)
        Scalar("insert into [出入库] (出入库,日期,类型,单号,仓库名称,供应单位) values (?,?,?,?,'主仓库','示例供应商')", direction, day, If(kind, If(direction = "入库", "采购入库", "领用出库")), no)
        Scalar("insert into [出入库明细] (单号,货品编码,品名,单价,数量,金额) values (?,'SP001','示例商品',10,?,?)", no, quantity, 10 * quantity)
    End Sub
End Class
