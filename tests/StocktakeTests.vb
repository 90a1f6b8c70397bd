Imports System.Drawing
Imports Foxtable.WinForm

''' <summary>
''' UI tests of the stocktake page and its add and edit forms: Seed writes stocktakes straight into
''' the tables, and the tests check the computed gain, loss, type and amount, the totals, the
''' numbering, the stock changes and the Excel export.
''' </summary>
Public Class StocktakeTests
    Private Shared Function Text(ByVal form As String, ByVal name As String) As String
        Return ProjectHost.Control(form, name).Text
    End Function

    ''' <summary>
    ''' Seeds a 主仓库 stocktake with one SP001 line of book quantity 5 at 10: a gain of 2 gives 7
    ''' after adjustment, type 盘盈 and amount 20.
    ''' </summary>
    Private Shared Sub Seed(ByVal number As String, ByVal day As String, ByVal gain As Integer)
        Scalar("insert into [库存盘点] (日期,单号,仓库名称,经办人,备注) values (?,?,'主仓库','张三','')", day, number)
        Scalar("insert into [盘点明细] (单号,货品编码,品名,单价,账面数量,调整后数量,盈,亏,类型,金额) values (?,'SP001','示例商品',10,5,?,?,0,'盘盈',?)", number, 5 + gain, gain, gain * 10)
    End Sub

    ''' <summary>
    ''' Only the 主仓库 row of CKKC is read.
    ''' </summary>
    Private Shared Function Stock(ByVal code As String) As Object
        Return Scalar("select 当前库存 from CKKC where 仓库 = '主仓库' and 货品编码 = ?", code)
    End Function

    <Fact>
    Public Sub ListStocktakes()
        ProjectHost.Start()
        Seed("PD1", Date.Today.AddYears(-2).ToString("yyyy-MM-dd"), 1)
        Seed("PD2", Date.Today.ToString("yyyy-MM-dd"), 2)
        Login("管理员", "admin")
        Click("窗口1", "Button27")
        ' Button27 switches to the stocktake page, index 5, and loads Table5.
        Assert.Equal(5, CType(GlobalProperties.Forms("窗口1").Controls("TabControl1"), TabControl).SelectedIndex)
        Dim t As Table = GlobalProperties.Tables("窗口1_Table5")
        ' Newest first with 序号 from 1: PD2 carries its gain of 2 and its amount of 20.
        Assert.Equal(New Object() {"PD2", 1L, 2.0, 20.0}, {t.Rows(0)("单号"), t.Rows(0)("序号"), t.Rows(0)("盘盈"), t.Rows(0)("总金额")})
        Assert.Equal(New Object() {"PD1", 2L}, {t.Rows(1)("单号"), t.Rows(1)("序号")})
        ' PD1 is two years old, so the last year leaves only PD2.
        Type("窗口1", "ComboBox4", "近一年")
        Assert.Equal(1, t.Count)
        Type("窗口1", "ComboBox4", "全部")
        Assert.Equal(2, t.Count)
        ' 近10笔 shows the ten newest of eleven.
        For i As Integer = 3 To 11
            Seed("PD" & i, Date.Today.ToString("yyyy-MM-dd"), 1)
        Next
        ' The page is opened again so the list picks up the nine new rows, eleven in all, of which
        ' PD1 is the oldest.
        Click("窗口1", "Button27")
        Type("窗口1", "ComboBox4", "近10笔")
        Assert.Equal(10, t.Count)
        Assert.DoesNotContain("PD1", Enumerable.Range(0, t.Count).Select(Function(i) CStr(t.Rows(i)("单号"))))
        ' The page asks for the transfer view right, as the code checks it.
        AddUser("只看盘点", "pw", "商品信息查看,盘点信息查看")
        Ribbon("登录")
        Login("只看盘点", "pw")
        Assert.Equal({"无查看权限,请联系管理员!"}, Answering(Sub() Click("窗口1", "Button27")))
        Assert.False(ProjectHost.Control("窗口1", "Table5").Visible)
    End Sub

    <Fact>
    Public Sub AddStocktake()
        ProjectHost.Start()
        ' SP002 costs 5 and has 4 in 主仓库; SP001 gets 10, which becomes its book quantity on the
        ' new line.
        Scalar("insert into [库存商品] (货品编码,计量单位,货品名称,规格型号,入库参考价) values ('SP002','箱','第二商品','大',5)")
        Scalar("insert into [库存] (货品编码,仓库名称,初始库存) values ('SP002','主仓库',4)")
        Scalar("update [库存] set 初始库存 = 10 where 货品编码 = 'SP001'")
        Login("管理员", "admin")
        Click("窗口1", "Button27")
        Click("窗口1", "Button22")
        Dim today As String = Date.Today.ToString("yyyyMMdd")
        Assert.Equal("PD" & today & "001", Text("盘点加", "TextBox2"))
        Dim lines As Table = GlobalProperties.Tables("查询表.盘点明细")
        Click("盘点加", "Button2")
        ' TypeCell returns the messages shown while typing; the unknown code is refused and
        ' cleared.
        Assert.Equal({"录入的货品编码不存在!"}, TransferTests.TypeCell("盘点加", "货品编码", "NOPE"))
        Assert.Equal("", lines.Current("货品编码"))
        TransferTests.TypeCell("盘点加", "货品编码", "SP001")
        Assert.Equal(New Object() {"PD" & today & "001", "示例商品", 10.0, 10.0}, {lines.Current("单号"), lines.Current("品名"), lines.Current("单价"), lines.Current("账面数量")})
        ' An adjusted 12 against a book quantity of 10 is a gain of 2, so the type is 盘盈 and the
        ' amount is 2 × 10 = 20.
        TransferTests.TypeCell("盘点加", "调整后数量", "12")
        Assert.Equal(New Object() {2.0, 0.0, "盘盈", 20.0}, {lines.Current("盈"), lines.Current("亏"), lines.Current("类型"), lines.Current("金额")})
        ' Typing the gain instead works backwards: 10 + 1 = 11.
        TransferTests.TypeCell("盘点加", "盈", "1")
        Assert.Equal(11.0, lines.Current("调整后数量"))
        ' Painted gives the back colour of row 0's book-quantity cell, which is grey.
        Assert.Equal(Color.Gainsboro.ToArgb(), TransferTests.Painted("盘点加", "账面数量", 0).ToArgb())
        ' The second line comes through the picker: the cell button opens it, a double click fills the line.
        Click("盘点加", "Button2")
        TransferTests.ClickCellButton("盘点加", "货品编码", 1)
        Dim picker As TreeView = GlobalProperties.Forms("货品选择").Controls("TreeView1")
        picker.SelectedNode = picker.Nodes(0).Nodes(0)
        Dim found As Table = GlobalProperties.Tables("货品选择_Table1")
        found.Position = found.FindRow("[货品编码] = 'SP002'")
        Dim g As DataGridView = ProjectHost.Control("货品选择", "Table1").BaseControl
        ' The double click goes to the row FindRow found for SP002, as with the slip picker.
        g.GetType().GetMethod("OnCellDoubleClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(g, {New DataGridViewCellEventArgs(1, found.Position)})
        Assert.False(GlobalProperties.Forms("货品选择").Opened)
        Assert.Equal(New Object() {"SP002", 4.0}, {lines.Current("货品编码"), lines.Current("账面数量")})
        ' A loss of 3 from 4 leaves 1, type 盘亏, amount −3 × 5 = −15.
        TransferTests.TypeCell("盘点加", "亏", "3")
        Assert.Equal(New Object() {1.0, "盘亏", -15.0}, {lines.Current("调整后数量"), lines.Current("类型"), lines.Current("金额")})
        ' The boxes sum the lines: gain 1, loss 3, and 10 − 15 = −5 as the total amount.
        Assert.Equal({"1", "3", "￥ -5 元"}, {Text("盘点加", "TextBox3"), Text("盘点加", "TextBox5"), Text("盘点加", "TextBox4")})
        Click("盘点加", "Button2")
        ' A third line is added and then deleted on the confirmation's default answer, leaving
        ' two.
        Answering(Sub() Click("盘点加", "Button3"))
        Assert.Equal(2, lines.Count)
        Assert.Equal({"请选择仓库!"}, Answering(Sub() Click("盘点加", "Button1")))
        ' The refused save writes no stocktake.
        Assert.Equal(0L, Scalar("select count(*) from [库存盘点]"))
        Type("盘点加", "ComboBox2", "主仓库")
        Type("盘点加", "ComboBox3", "张三")
        TransferTests.Check("盘点加", "CheckBox1", True)
        Assert.Empty(Answering(Sub() Click("盘点加", "Button1")))
        Assert.Equal(2L, Scalar("select count(*) from [盘点明细] where 单号 = ?", "PD" & today & "001"))
        ' After the save the form stays open on the next number, 002, and the main list shows the
        ' new stocktake.
        Assert.Equal("PD" & today & "002", Text("盘点加", "TextBox2"))
        Assert.Equal(1, GlobalProperties.Tables("窗口1_Table5").Count)
        ' The gain raises and the loss lowers the stock, and both show in the history.
        Assert.Equal(New Object() {11.0, 1.0}, {Stock("SP001"), Stock("SP002")})
        ' CYMX lists one history entry per line, with its type.
        Assert.Equal("盘盈,盘亏", Scalar("select group_concat(类型) from CYMX where 单号 = ?", "PD" & today & "001"))
        Click("盘点加", "Button5")
        Assert.False(GlobalProperties.Forms("盘点加").Opened)
    End Sub

    ''' <summary>
    ''' Editing a stocktake: the form opens on the newest one, pages between stocktakes, recomputes
    ''' a line once editing is on, and saves in place.
    ''' </summary>
    <Fact>
    Public Sub EditStocktake()
        ProjectHost.Start()
        Seed("PD1", "2024-01-01", 1)
        Seed("PD2", "2024-02-01", 2)
        Login("管理员", "admin")
        Click("窗口1", "Button27")
        Click("窗口1", "Button23")
        Dim lines As Table = GlobalProperties.Tables("查询表.盘点明细")
        ' PD2 shows its warehouse, gain 2, loss 0 and total 20.
        Assert.Equal({"PD2", "主仓库", "2", "0", "￥ 20"}, {Text("盘点改", "TextBox2"), Text("盘点改", "ComboBox2"), Text("盘点改", "TextBox3"), Text("盘点改", "TextBox5"), Text("盘点改", "TextBox4")})
        Click("盘点改", "Button5")
        Assert.Equal("PD1", Text("盘点改", "TextBox2"))
        Click("盘点改", "Button4")
        Assert.Equal(New Object() {"PD2", 2.0}, {Text("盘点改", "TextBox2"), lines.Current("盈")})
        TransferTests.Check("盘点改", "CheckBox1", True)
        ' Ticking CheckBox1 makes the detail table editable.
        Assert.True(lines.AllowEdit)
        ' 4 against the book 5 turns the gain of 2 into a loss of 1, so the total becomes −1 × 10
        ' = −10.
        TransferTests.TypeCell("盘点改", "调整后数量", "4")
        Assert.Equal({"0", "1", "￥ -10 元"}, {Text("盘点改", "TextBox3"), Text("盘点改", "TextBox5"), Text("盘点改", "TextBox4")})
        Type("盘点改", "ComboBox2", "")
        Assert.Equal({"请选择仓库!"}, Answering(Sub() Click("盘点改", "Button1")))
        Type("盘点改", "ComboBox2", "分仓库")
        Type("盘点改", "TextBox1", "复盘")
        Assert.Empty(Answering(Sub() Click("盘点改", "Button1")))
        Assert.False(GlobalProperties.Forms("盘点改").Opened)
        ' The save updates PD2 in place: there are still two stocktakes.
        Assert.Equal(2L, Scalar("select count(*) from [库存盘点]"))
        Assert.Equal("分仓库,复盘", Scalar("select 仓库名称 || ',' || 备注 from [库存盘点] where 单号 = 'PD2'"))
        Assert.Equal("盘亏", Scalar("select 类型 from [盘点明细] where 单号 = 'PD2'"))
        Assert.Equal(1.0, Stock("SP001"))
    End Sub

    ''' <summary>
    ''' Deleting a stocktake: cancel keeps both, and on confirmation the selected one goes with its
    ''' lines while the list renumbers.
    ''' </summary>
    <Fact>
    Public Sub DeleteStocktake()
        ProjectHost.Start()
        Seed("PD1", "2024-01-01", 1)
        Seed("PD2", "2024-02-01", 2)
        Login("管理员", "admin")
        Click("窗口1", "Button27")
        Dim t As Table = GlobalProperties.Tables("窗口1_Table5")
        Assert.Equal({"确认删除选中的记录?"}, Answering(Sub() Click("窗口1", "Button24"), DialogResult.Cancel))
        Assert.Equal(2L, Scalar("select count(*) from [库存盘点]"))
        ' The list is newest first, so position 1 is PD1.
        t.Position = 1
        Answering(Sub() Click("窗口1", "Button24"))
        Assert.Equal(0L, Scalar("select count(*) from [盘点明细] where 单号 = 'PD1'"))
        Assert.Equal(0L, Scalar("select count(*) from [库存盘点] where 单号 = 'PD1'"))
        Assert.Equal(New Object() {"PD2", 1L}, {t.Rows(0)("单号"), t.Rows(0)("序号")})
        ' A new stocktake's number follows the highest record, not the count: PD2 took the second number.
        Click("窗口1", "Button22")
        Assert.Equal("PD" & Date.Today.ToString("yyyyMMdd") & "003", Text("盘点加", "TextBox2"))
    End Sub

    ''' <summary>
    ''' Exporting a stocktake: the add form refuses an empty table and a missing template, and the
    ''' edit form writes Reports/库存盘点单.xls.
    ''' </summary>
    <Fact>
    Public Sub ExportStocktake()
        ProjectHost.Start()
        Seed("PD1", "2024-02-01", 2)
        Login("管理员", "admin")
        Click("窗口1", "Button27")
        Click("窗口1", "Button22")
        Assert.Equal({"当前表无有记录!"}, Answering(Sub() Click("盘点加", "Button4")))
        Dim template As String = GlobalProperties.ProjectPath & "Attachments/库存盘点单.xls"
        ' The template is moved aside for one click and moved back, since the export below needs
        ' it.
        IO.File.Move(template, template & ".bak")
        Assert.Equal({"找不到""库存盘点单.xls""模板!"}, Answering(Sub() Click("盘点加", "Button4")))
        IO.File.Move(template & ".bak", template)
        Click("盘点加", "Button5")
        Click("窗口1", "Button23")
        Assert.Empty(Answering(Sub() Click("盘点改", "Button6")))
        Using f As New IO.FileStream(GlobalProperties.ProjectPath & "Reports/库存盘点单.xls", IO.FileMode.Open)
            Dim sheet As NPOI.SS.UserModel.ISheet = New NPOI.HSSF.UserModel.HSSFWorkbook(f).GetSheetAt(0)
            ' Row 2 names the warehouse, row 4 holds the line with the gain in cell 7 and the type
            ' in cell 9, and row 5 holds the total.
            Assert.Equal("仓库：主仓库", sheet.GetRow(2).GetCell(0).StringCellValue)
            Assert.Equal(New Object() {"SP001", 2.0, "盘盈"}, {sheet.GetRow(4).GetCell(0).StringCellValue, sheet.GetRow(4).GetCell(7).NumericCellValue, sheet.GetRow(4).GetCell(9).StringCellValue})
            Assert.Equal("金额合计：￥ 20", sheet.GetRow(5).GetCell(0).StringCellValue)
        End Using
    End Sub
End Class
