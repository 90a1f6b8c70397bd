Imports System.IO

Public Class ReportTests
    ''' <summary>Starts, puts in a second product, eight slips, a transfer and a stocktake, and logs in with the rights given.</summary>
    Private Shared Sub StartWithSlips(Optional ByVal rights As String = Nothing)
        ' Each test starts from a fresh copy of the project. The second product, the extra staff
        ' row and every slip, transfer and stocktake below are the data all expected figures in
        ' this class are computed from.
        ProjectHost.Start()
        Scalar("insert into 库存商品 (货品编码,货品名称,规格型号,计量单位) values ('SP002','第二商品','标准','件')")
        Scalar("insert into 员工信息 (姓名) values ('李四')")
        ' Trailing arguments are triples of code, quantity and price, so RK1 writes SP001 10×5=50
        ' and SP002 4×2.5=10.
        Slip("RK1", "入库", "2024-01-05", "采购入库", "主仓库", "示例供应商", "", "张三", "SP001", 10, 5, "SP002", 4, 2.5)
        Slip("RK2", "入库", "2024-02-10", "采购入库", "分仓库", "示例供应商", "", "李四", "SP001", 6, 5)
        Slip("CK1", "出库", "2024-01-20", "采购退货", "主仓库", "示例供应商", "", "张三", "SP001", 2, 5)
        Slip("CK2", "出库", "2024-02-15", "销售出库", "主仓库", "示例客户", "", "张三", "SP001", 3, 12)
        Slip("RK3", "入库", "2024-02-16", "销售退货", "主仓库", "示例客户", "", "张三", "SP001", 1, 12)
        Slip("RK4", "入库", "2024-03-01", "生产入库", "主仓库", "", "车间", "张三", "SP002", 5, 4)
        Slip("CK3", "出库", "2024-03-02", "领用出库", "主仓库", "", "车间", "张三", "SP002", 2, 4)
        Slip("RK5", "入库", "2024-03-03", "领用还回", "主仓库", "", "车间", "张三", "SP002", 1, 4)
        ' The transfer moves 2 of SP001 at 5 (amount 10) from 主仓库 to 分仓库. The stocktake raises
        ' SP002 at 分仓库 from 5 to 6, a gain of 1 worth 2.5.
        Scalar("insert into 库存调拨 (日期,单号,原仓库,目的仓库,经办人) values (?,'DB1','主仓库','分仓库','张三')", #2024-03-05#)
        Scalar("insert into 调拨明细 (单号,货品编码,单价,数量,金额) values ('DB1','SP001',5,2,10)")
        Scalar("insert into 库存盘点 (日期,单号,仓库名称,经办人) values (?,'PD1','分仓库','张三')", #2024-03-06#)
        Scalar("insert into 盘点明细 (单号,货品编码,单价,账面数量,调整后数量,盈,亏,类型,金额) values ('PD1','SP002',2.5,5,6,1,0,'盘盈',2.5)")
        ' With no rights given, the built-in administrator logs in; otherwise a user holding only
        ' those rights is added and logs in.
        If rights Is Nothing Then
            Login("管理员", "admin")
        Else
            AddUser("u1", "pw", rights)
            Login("u1", "pw")
        End If
    End Sub

    ''' <summary>A slip: its head and its lines (code, quantity, price), each line's amount their product.</summary>
    Private Shared Sub Slip(ByVal no As String, ByVal way As String, ByVal day As Date, ByVal kind As String, ByVal store As String, ByVal partner As String, ByVal dept As String, ByVal staff As String, ParamArray ByVal lines As Object())
        Scalar("insert into 出入库 (出入库,日期,类型,单号,仓库名称,供应单位,部门,经办人) values (?,?,?,?,?,?,?,?)", way, day, kind, no, store, partner, dept, staff)
        ' Lines are read three at a time, so an array whose length is not a multiple of three
        ' fails on the index. The amount is quantity times price, multiplied late bound from
        ' Object.
        For i As Integer = 0 To lines.Length - 1 Step 3
            Scalar("insert into 出入库明细 (单号,货品编码,单价,数量,金额) values (?,?,?,?,?)", no, lines(i), lines(i + 2), lines(i + 1), lines(i + 1) * lines(i + 2))
        Next
    End Sub

    ''' <summary>Opens page 报表图表, floats 报表查找 and selects the report's node in TreeView4.</summary>
    Private Shared Sub Choose(ByVal report As String)
        ' Page 4 of the navigation bar holds the report tree, and ticking CheckBox4 is what floats
        ' 报表查找, whose Button1 Run clicks.
        W("NavBar1").SelectedIndex = 4
        W("CheckBox4").Checked = True
        Dim tree As TreeView = ProjectHost.Control("窗口1", "TreeView4").BaseControl
        Dim all As Func(Of TreeNodeCollection, IEnumerable(Of TreeNode)) = Nothing
        ' all flattens the tree depth-first, each node followed by its descendants, so a report at
        ' any depth is found. Single throws if the name is missing or appears twice.
        all = Function(nodes) nodes.Cast(Of TreeNode)().SelectMany(Function(n) {n}.Concat(all(n.Nodes)))
        tree.SelectedNode = all(tree.Nodes).Single(Function(n) n.Text = report)
    End Sub

    ''' <summary>A control of an open form, late bound.</summary>
    Private Shared Function W(ByVal name As String, Optional ByVal form As String = "窗口1") As Object
        Return ProjectHost.Control(form, name)
    End Function

    ''' <summary>Runs the chosen report with 报表查找's conditions; returns each row's cells of the columns (a,b) joined with |.</summary>
    Private Shared Function Run(Optional ByVal columns As String = "序号") As String()
        Click("报表查找", "Button1")
        Dim t As Table = GlobalProperties.Tables("窗口1_Table7")
        ' Each name in the comma list gives one cell and rows keep table order. An empty cell
        ' shows as nothing between bars, as in 示例供应商|SP002|4||4|10.
        Return Enumerable.Range(0, t.Count).Select(Function(i) String.Join("|", columns.Split(","c).Select(Function(c) CStr(t.Rows(i)(c))))).ToArray()
    End Function

    <Fact>
    Public Sub EveryReportGivesItsFigures()
        StartWithSlips()
        Choose("仓库汇总表")
        Assert.True(GlobalProperties.Forms("报表查找").Opened)
        Assert.Equal(6, W("TabControl1").SelectedIndex)
        ' 主仓库 in: RK1's two lines, RK3, RK4 and RK5, 50+10+12+20+4=96 over 5 lines. Out: CK1–CK3
        ' give 10+36+8, plus the transfer's 10, so 64 over 4. 分仓库 in: RK2 30, plus transfer 10,
        ' plus gain 2.5, so 42.5 over 3.
        Assert.Equal({"1|主仓库|2|5|96|4|64|1|0|1|10|0|", "2|分仓库|2|3|42.5|0||1|1|0|10|1|2.5"}, Run("序号,库名,商品种类,本期入库_笔数,本期入库_金额,本期出库_笔数,本期出库_金额,本期调拨_笔数,本期调拨_调入笔数,本期调拨_调出笔数,本期调拨_金额,本期盘点_盘盈笔数,本期盘点_金额"))
        ' Each entry reads report;columns;rows. For example, 入库汇总表 SP001 is 10+6+1=17 worth
        ' 50+30+12=92, and the transfer and stocktake stay out of it.
        For Each line As String In {
                "入库汇总表;货品编码,数量,金额,笔数;SP001|17|92|3;SP002|10|34|3",
                "入库明细表;类型,货品编码,入库数量;采购入库|SP001|10;采购入库|SP002|4;采购入库|SP001|6;销售退货|SP001|1;生产入库|SP002|5;领用还回|SP002|1",
                "出库汇总表;货品编码,数量,金额,笔数;SP001|5|46|2;SP002|2|8|1",
                "出库明细表;类型,货品编码,出库数量;采购退货|SP001|2;销售出库|SP001|3;领用出库|SP002|2",
                "采购汇总表;供应商,货品编码,采购_数量,退货_数量,合计数量,合计金额;示例供应商|SP001|16|2|14|70;示例供应商|SP002|4||4|10",
                "采购明细表;类型,货品编码,数量,金额;采购入库|SP001|10|50;采购入库|SP002|4|10;采购退货|SP001|2|10;采购入库|SP001|6|30",
                "客户销售汇总表;客户,货品编码,销售_数量,退货_数量,合计数量,合计金额;示例客户|SP001|3|1|2|24",
                "商品销售汇总表;货品编码,合计数量,合计金额;SP001|2|24",
                "销售明细表;类型,客户,数量;销售出库|示例客户|3;销售退货|示例客户|1",
                "部门生产汇总表;部门,货品编码,数量,金额;车间|SP002|5|20",
                "商品生产汇总表;货品编码,货品名称,数量,金额;SP002|第二商品|5|20",
                "生产明细表;部门,货品编码,数量;车间|SP002|5",
                "部门领用汇总表;部门,货品编码,领用_数量,退回_数量,合计数量,合计金额;车间|SP002|2|1|1|4",
                "物品领用汇总表;货品编码,领用_数量,退回_数量,合计数量;SP002|2|1|1",
                "领用明细表;类型,部门,数量;领用出库|车间|2;领用还回|车间|1"}
            Dim report As String() = line.Split(";"c)
            Choose(report(0))
            Assert.Equal(report.Skip(2).ToArray(), Run(report(1)))
        Next
    End Sub

    <Fact>
    Public Sub ConditionsNarrowAReport()
        StartWithSlips()
        Choose("入库明细表")
        W("DateTimePicker1", "报表查找").Value = #2024-02-01#
        W("DateTimePicker2", "报表查找").Value = #2024-02-16#
        ' Both ends are inclusive: RK2 on 02-10 and RK3 on the end day 02-16 are listed, while
        ' RK1, RK4 and RK5 fall outside.
        Assert.Equal({"采购入库|6", "销售退货|1"}, Run("类型,入库数量"))
        Type("报表查找", "ComboBox3", "主仓库")
        ' RK2 was taken in at 分仓库, so only RK3 is left.
        Assert.Equal({"销售退货|1"}, Run("类型,入库数量"))
        ' Each case is control=value pairs, then its expected rows after the semicolon. Button2
        ' clears earlier conditions: the first case finds RK2 although 主仓库 had just excluded it.
        ' An empty expectation splits to no rows.
        For Each c As String In {"ComboBox4=采购入库,ComboBox6=李四;采购入库|6", "ComboBox5=示例客户;销售退货|1", "TextBox3=车间;生产入库|5,领用还回|1", "TextBox4=K;"}
            Click("报表查找", "Button2")
            For Each kv As String In c.Split(";"c)(0).Split(","c)
                Type("报表查找", kv.Split("="c)(0), kv.Split("="c)(1))
            Next
            Assert.Equal(c.Split(";"c)(1).Split({","c}, StringSplitOptions.RemoveEmptyEntries), Run("类型,入库数量"))
        Next
        W("CheckBox1", "报表查找").Checked = True
        ' Ticking CheckBox1 gives all six in-slip lines, although TextBox4 still holds K from the
        ' last case.
        Assert.Equal(6, Run("类型").Length)
        Click("报表查找", "Button2")
        Choose("入库汇总表")
        Type("报表查找", "TextBox1", "SP002")
        ' SP002 in is 4+5+1=10, worth 10+20+4=34, over three lines.
        Assert.Equal({"SP002|10|34|3"}, Run("货品编码,数量,金额,笔数"))
        ' A product picked in 报表查找 narrows the reports that join 库存商品, 明细 and 汇总 alike.
        Choose("入库明细表")
        Click("报表查找", "Button3")
        Dim picker As Foxtable.WinForm.TreeView = GlobalProperties.Forms("货品选择").Controls("TreeView1")
        ' The first child of the first category node is the seeded product; Button1 of 货品选择 writes
        ' its code and name back into 报表查找.
        picker.SelectedNode = picker.Nodes(0).Nodes(0)
        Click("货品选择", "Button1")
        Assert.Equal({"SP001", "示例商品"}, {W("TextBox1", "报表查找").Text, W("TextBox2", "报表查找").Text})
        ' These are SP001's three in-lines, 10, 6 and 1, from every date, since Button2 had
        ' cleared the date range.
        Assert.Equal({"采购入库|10", "采购入库|6", "销售退货|1"}, Run("类型,入库数量"))
        Choose("采购汇总表")
        Assert.Equal({"示例供应商|SP001|16|2|14|70"}, Run("供应商,货品编码,采购_数量,退货_数量,合计数量,合计金额"))
        Click("报表查找", "Button2")
        Choose("仓库汇总表")
        W("DateTimePicker1", "报表查找").Value = #2024-03-01#
        ' From 03-01 on: 主仓库 in is RK4's 20 plus RK5's 4, and 分仓库 is the transfer's 10 plus the
        ' gain's 2.5, each over two lines.
        Assert.Equal({"主仓库|24|2|1|0", "分仓库|12.5|2|1|1"}, Run("库名,本期入库_金额,本期入库_笔数,本期调拨_笔数,本期盘点_盘盈笔数"))
        Click("报表查找", "Button6")
        Assert.False(GlobalProperties.Forms("报表查找").Opened)
    End Sub

    <Fact>
    Public Sub ReportsRefusedWithoutTheirRight()
        StartWithSlips("商品信息查看,Excel")
        Assert.Contains("无查看权限,请联系管理员!", Answering(Sub() W("NavBar1").SelectedIndex = 4))
        ' The refused page is not kept: the bar goes back to index 3.
        Assert.Equal(3, W("NavBar1").SelectedIndex)
    End Sub

    <Fact>
    Public Sub StockChartDrawsTheTickedProductsAndSavesItsPicture()
        StartWithSlips()
        Dim chart As Foxtable.WinForm.Chart = ProjectHost.Control("窗口1", "Chart1")
        Host.MainWindow.Activate()
        Application.DoEvents()
        ' Runs the window's MouseUp handler directly, at (5,5). It shows CheckListBox2 with both
        ' products ticked.
        Host.Dispatch(GlobalProperties.Forms("窗口1"), "f8841cc4", "MouseUp", New Foxtable.ControlMouseEventArgs With {.Form = GlobalProperties.Forms("窗口1"), .X = 5, .Y = 5})
        Dim list As Foxtable.WinForm.CheckedListBox = ProjectHost.Control("窗口1", "CheckListBox2")
        Assert.True(list.Visible)
        Assert.Equal("SP001,SP002", list.Value)
        list.SetItemChecked(0, False)
        list.Focus()
        list.SelectedIndex = 1
        ' Only the ticked SP002 is charted. Its stock is 4+5+1 in, 2 out, plus the gain of 1,
        ' which is 9.
        Assert.Equal({"SP002|9"}, chart.DataTable.DataRows.Select(Function(r) r("货品编码") & "|" & r("当前库存")).ToArray())
        ProjectHost.Control("窗口1", "Button29").Select()
        ' Moving focus to another control hides the list again.
        Assert.False(list.Visible)
        Dim inverted As Boolean = chart.Inverted
        ' The chart's DoubleClick handler flips Inverted.
        Host.Dispatch(GlobalProperties.Forms("窗口1"), "46c2e312", "DoubleClick", New Foxtable.ControlEventArgs With {.Form = GlobalProperties.Forms("窗口1"), .Sender = chart})
        Assert.NotEqual(inverted, chart.Inverted)
        Click("窗口1", "Button28")
        Dim file As String = Path.Combine(GlobalProperties.ProjectPath, "Reports", "chart.png")
        ' Cancelling the save dialog writes no file.
        AnsweringFile(Sub() Click("窗口1", "Button29"), Nothing)
        Assert.False(IO.File.Exists(file))
        AnsweringFile(Sub() Click("窗口1", "Button29"), file)
        Using picture As New Drawing.Bitmap(file)
            Assert.Equal(chart.BaseControl.Size, picture.Size)
            ' Every pixel is scanned, so the test only needs SteelBlue somewhere in the saved
            ' picture.
            Assert.Contains(Drawing.Color.SteelBlue.ToArgb(), Enumerable.Range(0, picture.Width).SelectMany(Function(x) Enumerable.Range(0, picture.Height).Select(Function(y) picture.GetPixel(x, y).ToArgb())))
        End Using
    End Sub

    <Fact>
    Public Sub ChooseTheColumnsOfEachList()
        StartWithSlips("入库信息查看")
        W("NavBar1").SelectedIndex = 1
        ' A user with only 入库信息查看 is refused Button13, and the column panel stays closed.
        Assert.Equal({"无操作权限,请联系管理员!"}, Answering(Sub() Click("窗口1", "Button13")))
        Assert.False(W("Panel4").Visible)
        StartWithSlips()
        W("TabControl1").SelectedIndex = 6
        ' Table7 is empty before any report has run, so Button30 only reports that.
        Assert.Equal({"表中无有数据!"}, Answering(Sub() Click("窗口1", "Button30")))
        W("NavBar1").SelectedIndex = 1
        ' Each entry is nav page, button and table. Page 3 has two lists; Button27 is clicked
        ' before Button25 for Table5.
        For Each page As String In {"0 Button8 Table1", "1 Button13 Table3", "2 Button17 Table4", "3 Button21 Table6", "3 Button25 Table5", "4 Button30 Table7"}
            Dim p As String() = page.Split(" "c)
            W("NavBar1").SelectedIndex = CInt(p(0))
            If p(2) = "Table5" Then Click("窗口1", "Button27")
            ' Table7 needs rows, so a report is run first.
            If p(2) = "Table7" Then Choose("仓库汇总表") : Run()
            Click("窗口1", p(1))
            Assert.True(W("Panel4").Visible)
            Assert.Equal(p(2), GlobalProperties.Vars("str4"))
            ' CheckListBox1's value lists every column of the table in its own order.
            Assert.Equal(String.Join(",", GlobalProperties.Tables("窗口1_" & p(2)).DataTable.DataCols.Select(Function(c) c.Name)), W("CheckListBox1").Value)
            Click("窗口1", "Button33")
            Assert.False(W("Panel4").Visible)
        Next
    End Sub

    <Fact>
    Public Sub PrintPreviewWritesTheListAsAPage()
        StartWithSlips()
        Choose("采购汇总表")
        Run()
        Click("窗口1", "Button30")
        Type("窗口1", "TextBox2", "示例公司")
        Type("窗口1", "TextBox5", "制单: 张三")
        Dim reports As String = Path.Combine(GlobalProperties.ProjectPath, "Reports")
        Type("窗口1", "NumericComboBox1", "99")
        ' A merge count above the column count is refused, and no html page is written.
        Assert.Equal({"合并列数不能大于表列数!"}, Answering(Sub() Click("窗口1", "Button31")))
        Assert.Empty(Directory.GetFiles(reports, "*.html"))
        Type("窗口1", "NumericComboBox1", "2")
        W("ColorLabel2").Color = Drawing.Color.Red
        Click("窗口1", "Button31")
        Dim html As String = IO.File.ReadAllText(Directory.GetFiles(reports, "*.html").Single())
        Assert.Contains(">采购汇总表</div>", html)
        Assert.Contains(">示例公司</td>", html)
        ' The two-column span comes from NumericComboBox2's value of 2, and each border takes
        ' ColorLabel2's colour. The supplier cell spans its two product rows.
        Assert.Contains("<td colspan=""2"" style=""border:1px solid Red;"">采购</td>", html)
        Assert.Contains("<td rowspan=""2"" style=""border:1px solid Red;"">示例供应商</td>", html)
        Assert.Contains(">第1页,共1页</td>", html)
        ' Each column's runs of equal cells start afresh: 采购_金额 merges its first two 4s, though 采购_数量 ends in a 4.
        Slip("RK6", "入库", "2024-03-10", "采购入库", "主仓库", "乙供应商", "", "张三", "SP001", 2, 2, "SP002", 1, 4)
        Choose("采购汇总表")
        Assert.Equal({"2|4", "1|4", "16|80", "4|10"}, Run("采购_数量,采购_金额"))
        Type("窗口1", "NumericComboBox1", "7")
        Click("窗口1", "Button31")
        ' The second page is taken as the file whose name sorts last.
        html = IO.File.ReadAllText(Directory.GetFiles(reports, "*.html").Max())
        Assert.Contains("<td rowspan=""2"" style=""border:1px solid Red;"">4</td>", html)
    End Sub

    <Fact>
    Public Sub ExportAListToExcel()
        StartWithSlips()
        Choose("采购汇总表")
        Run()
        Click("窗口1", "Button30")
        ' Unticking item 12 hides column 12 in the sheet.
        W("CheckListBox1").SetItemChecked(12, False)
        Type("窗口1", "NumericComboBox1", "99")
        Assert.Equal({"合并列数不能大于表列数!"}, Answering(Sub() Click("窗口1", "Button32")))
        Type("窗口1", "NumericComboBox1", "2")
        ' The first-row height comes out at 22.5 points, three quarters of the 30 typed here.
        Type("窗口1", "NumericComboBox2", "30")
        Dim file As String = Path.Combine(GlobalProperties.ProjectPath, "Reports", "list.xls")
        ' Answering OK opens the file through xdg-open, which Start has left with no display.
        Assert.Equal({"导出完成!是否打开导出的Excel文件?"}, AnsweringFile(Sub() Click("窗口1", "Button32"), file))
        Assert.Equal(2, GlobalProperties.Tables("窗口1_Table7").Count)
        Using stream As New FileStream(file, FileMode.Open, FileAccess.Read)
            Dim sheet As NPOI.SS.UserModel.ISheet = New NPOI.HSSF.UserModel.HSSFWorkbook(stream).GetSheetAt(0)
            Dim merged As String() = Enumerable.Range(0, sheet.NumMergedRegions).Select(Function(i) sheet.GetMergedRegion(i).FormatAsString()).ToArray()
            ' Rows 0 and 1 are the two header rows, with 采购 over 数量 in column G; data starts at
            ' row 2.
            Assert.Equal({"采购", "数量", "示例供应商", "SP002"}, {sheet.GetRow(0).GetCell(6).StringCellValue, sheet.GetRow(1).GetCell(6).StringCellValue, sheet.GetRow(2).GetCell(1).StringCellValue, sheet.GetRow(3).GetCell(2).StringCellValue})
            Assert.Contains("G1:H1", merged)
            Assert.Contains("A1:A2", merged)
            ' A1:A2 is a single header over both header rows; B3:B4 is the supplier over its two
            ' product rows.
            Assert.Contains("B3:B4", merged)
            Assert.Equal(3, sheet.LastRowNum)
            Assert.Equal(22.5F, sheet.GetRow(0).HeightInPoints)
            Assert.True(sheet.IsColumnHidden(12))
        End Using
        ' The export leaves the list filtered; the next report shows its own rows.
        Choose("入库汇总表")
        ' The export leaves no filter behind, so both products appear.
        Assert.Equal({"SP001", "SP002"}, Run("货品编码"))
        ' A cancelled export leaves the list as it was.
        Assert.Empty(AnsweringFile(Sub() Click("窗口1", "Button32"), Nothing))
        Assert.Equal(2, GlobalProperties.Tables("窗口1_Table7").Count)
        ' Both the view and the underlying rows still count 2 after a cancelled export.
        Assert.Equal(2, GlobalProperties.Tables("窗口1_Table7").DataTable.DataRows.Count)
        ' A top header over four columns is merged once, over those four.
        Choose("仓库汇总表")
        Run()
        ' The panel is closed and reopened, so that it lists 仓库汇总表's columns.
        Click("窗口1", "Button33")
        Click("窗口1", "Button30")
        file = Path.Combine(GlobalProperties.ProjectPath, "Reports", "stores.xls")
        AnsweringFile(Sub() Click("窗口1", "Button32"), file)
        Using stream As New FileStream(file, FileMode.Open, FileAccess.Read)
            Dim sheet As NPOI.SS.UserModel.ISheet = New NPOI.HSSF.UserModel.HSSFWorkbook(stream).GetSheetAt(0)
            ' Only regions ending on row 1 are kept, leaving the top header groups and dropping
            ' two-row headers such as A1:A2.
            Dim merged As String() = Enumerable.Range(0, sheet.NumMergedRegions).Select(Function(i) sheet.GetMergedRegion(i).FormatAsString()).Where(Function(m) m.EndsWith("1")).ToArray()
            ' Sorting by length, then text, fixes the order. The two-column groups and the
            ' four-column ones each come out as one region.
            Assert.Equal({"D1:E1", "F1:G1", "H1:K1", "L1:O1"}, merged.OrderBy(Function(m) m.Length).ThenBy(Function(m) m).ToArray())
        End Using
    End Sub
End Class
