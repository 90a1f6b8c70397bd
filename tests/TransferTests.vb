Imports System.Drawing
Imports Foxtable.WinForm

Public Class TransferTests
    ''' <summary>
    ''' Computed once when the class is first used; the add form builds its default number from
    ''' today's date in this form, so "DB" &amp; TodayText &amp; "001" is the first number of the
    ''' day.
    ''' </summary>
    Private Shared ReadOnly TodayText As String = Date.Today.ToString("yyyyMMdd")

    ''' <summary>The grid of a form's Table1.</summary>
    Friend Shared Function Grid(ByVal form As String) As DataGridView
        ' Unwraps the Foxtable control to the WinForms DataGridView beneath it, so tests can drive
        ' editing, clicks and painting directly on the grid.
        Return CType(ProjectHost.Control(form, "Table1").BaseControl, DataGridView)
    End Function

    ''' <summary>Types into a cell of the grid's current row, as a user does; returns the messages shown.</summary>
    Friend Shared Function TypeCell(ByVal form As String, ByVal column As String, ByVal text As String) As List(Of String)
        Dim g As DataGridView = Grid(form)
        ' The row comes from the BindingSource position, so the edited cell is on the row the
        ' bound table treats as current, not on whatever row the grid has highlighted.
        g.CurrentCell = g.Rows(CType(g.DataSource, BindingSource).Position).Cells(column)
        g.BeginEdit(True)
        ' EditingControl exists only after BeginEdit, so this must follow it.
        g.EditingControl.Text = text
        ' The typed value is committed only at EndEdit, so the project's validation handlers run
        ' inside Answering, and their messages are collected there rather than when the text is
        ' set.
        Return Answering(Sub() g.EndEdit())
    End Function

    ''' <summary>Clicks the cell button of a grid cell.</summary>
    Friend Shared Sub ClickCellButton(ByVal form As String, ByVal column As String, ByVal row As Integer)
        Dim g As DataGridView = Grid(form)
        Dim c As Integer = g.Columns(column).Index
        ' The click point is 5 pixels in from the right edge and 5 down from the top of the cell,
        ' so a 100-pixel column is clicked at x = 95, in the cell's right end.
        Dim args As New DataGridViewCellMouseEventArgs(c, row, g.Columns(c).Width - 5, 5, New MouseEventArgs(MouseButtons.Left, 1, 0, 0, 0))
        ' OnCellMouseClick is protected, so it is reached by reflection; this raises
        ' CellMouseClick as a real left click would, without needing the grid on screen.
        g.GetType().GetMethod("OnCellMouseClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(g, {args})
    End Sub

    ''' <summary>The colour the grid paints in the middle-right of a cell.</summary>
    Friend Shared Function Painted(ByVal form As String, ByVal column As String, ByVal row As Integer) As Color
        Dim g As DataGridView = Grid(form)
        Using bmp As New Bitmap(g.Width, g.Height)
            ' The whole grid is rendered off screen, so the colour sampled is what the grid's own
            ' painting produces, including any custom cell backgrounds.
            g.DrawToBitmap(bmp, New Rectangle(0, 0, g.Width, g.Height))
            Dim r As Rectangle = g.GetCellDisplayRectangle(g.Columns(column).Index, row, False)
            ' Samples 4 pixels left of the right edge at mid-height; for a cell with Right 200,
            ' Top 40 and Height 22 that is (196, 51). The row must be displayed, or the rectangle
            ' is empty and the point falls outside the bitmap.
            Return bmp.GetPixel(r.Right - 4, r.Top + r.Height \ 2)
        End Using
    End Function

    Friend Shared Sub Check(ByVal form As String, ByVal name As String, ByVal value As Boolean)
        CType(GlobalProperties.Forms(form).Controls(name), CheckBox).Checked = value
    End Sub

    Private Shared Sub Seed(ByVal number As String, ByVal day As String, ByVal quantity As Integer)
        ' Parameters bind in order, so the date comes before the number; both warehouses and the
        ' operator are fixed for every seeded transfer.
        Scalar("insert into [库存调拨] (日期,单号,原仓库,目的仓库,经办人,商品摘要) values (?,?,'主仓库','分仓库','张三','')", day, number)
        ' One line of SP001 at unit price 10 whose amount is quantity × 10, so a quantity of 2
        ' gives 20, the 总金额 that ListTransfers expects.
        Scalar("insert into [调拨明细] (单号,货品编码,品名,单价,数量,金额) values (?,'SP001','示例商品',10,?,?)", number, quantity, quantity * 10)
    End Sub

    Private Shared Function Stock(ByVal warehouse As String) As Object
        ' Returned as Object so assertions compare against the value as the database reports it.
        Return Scalar("select 当前库存 from CKKC where 仓库 = ? and 货品编码 = 'SP001'", warehouse)
    End Function

    <Fact>
    Public Sub ListTransfers()
        ProjectHost.Start()
        ' Dated two years back so that the 近一月 filter later drops DB1 and keeps only DB2.
        Seed("DB1", Date.Today.AddYears(-2).ToString("yyyy-MM-dd"), 1)
        Seed("DB2", Date.Today.ToString("yyyy-MM-dd"), 2)
        Login("管理员", "admin")
        ' Button26 opens the transfer list, which is tab page 3 of TabControl1.
        Click("窗口1", "Button26")
        Assert.Equal(3, CType(GlobalProperties.Forms("窗口1").Controls("TabControl1"), TabControl).SelectedIndex)
        Dim t As Table = GlobalProperties.Tables("窗口1_Table6")
        ' The list is newest first, and 序号 counts rows from 1 as Long values.
        Assert.Equal({"DB2", "DB1"}, {t.Rows(0)("单号"), t.Rows(1)("单号")})
        Assert.Equal(New Object() {1L, 2L}, {t.Rows(0)("序号"), t.Rows(1)("序号")})
        ' The total is the sum of the line amounts: DB2 has one line of 2 × 10.
        Assert.Equal(20.0, t.Rows(0)("总金额"))
        Type("窗口1", "ComboBox5", "近一月")
        Assert.Equal(1, t.Count)
        Type("窗口1", "ComboBox5", "全部")
        Assert.Equal(2, t.Count)
        ' A user without the view right sees the message and no list, by the button or the page.
        AddUser("只看商品", "pw", "商品信息查看")
        Ribbon("登录")
        Login("只看商品", "pw")
        ' The button and the navigation bar both lead to the page, so each route is checked for
        ' the same refusal.
        Assert.Equal({"无查看权限,请联系管理员!"}, Answering(Sub() Click("窗口1", "Button26")))
        Assert.False(ProjectHost.Control("窗口1", "Table6").Visible)
        Assert.Equal({"无查看权限,请联系管理员!"}, Answering(Sub() CType(GlobalProperties.Forms("窗口1").Controls("NavBar1"), NavBar).SelectedIndex = 3))
        ' The rows loaded by the administrator stay in the table; the refusal hides the grid
        ' without reloading it.
        Assert.Equal(2, t.Count)
    End Sub

    <Fact>
    Public Sub AddTransfer()
        ProjectHost.Start()
        ' Every item starts with stock 10, so moving 3 should leave 7 in 主仓库 and 3 in 分仓库.
        Scalar("update [库存] set 初始库存 = 10")
        Login("管理员", "admin")
        Click("窗口1", "Button26")
        Click("窗口1", "Button18")
        Assert.Equal("DB" & TodayText & "001", ProjectHost.Control("调拨加", "TextBox2").Text)
        ' Changing the date rebuilds the number from the picked date, keeping the sequence 001.
        ProjectHost.Control("调拨加", "DateTimePicker1").Value = #2024-03-05#
        Assert.Equal("DB20240305001", ProjectHost.Control("调拨加", "TextBox2").Text)
        Click("调拨加", "Button2")
        ' An unknown code is refused with a message, and the cell is emptied, as the next check
        ' shows.
        Assert.Equal({"录入的货品编码不存在!"}, TypeCell("调拨加", "货品编码", "NOPE"))
        Dim lines As Table = GlobalProperties.Tables("查询表.调拨明细")
        Assert.Equal("", lines.Current("货品编码"))
        ' A known code fills the line's number, name, unit and specification from the item, with
        ' no message.
        Assert.Empty(TypeCell("调拨加", "货品编码", "SP001"))
        Assert.Equal({"DB20240305001", "示例商品", "个", "标准"}, {lines.Current("单号"), lines.Current("品名"), lines.Current("单位"), lines.Current("规格")})
        TypeCell("调拨加", "数量", "3")
        ' The amount is quantity × unit price: 3 × 10 = 30, and the total box shows the same sum.
        Assert.Equal(30.0, lines.Current("金额"))
        Assert.Equal("￥ 30 元", ProjectHost.Control("调拨加", "TextBox4").Text)
        ' Cells filled from the item are painted Gainsboro, while the quantity cell, which the
        ' user types, is not.
        Assert.Equal(Color.Gainsboro.ToArgb(), Painted("调拨加", "品名", 0).ToArgb())
        Assert.NotEqual(Color.Gainsboro.ToArgb(), Painted("调拨加", "数量", 0).ToArgb())
        ' The button in the 货品编码 cell opens the item chooser form.
        ClickCellButton("调拨加", "货品编码", 0)
        Assert.True(GlobalProperties.Forms("货品选择").Opened)
        GlobalProperties.Forms("货品选择").Close()
        Click("调拨加", "Button2")
        Assert.Equal(2, lines.Count)
        ' Button3 removes the current line once the confirmation is answered with the default,
        ' leaving one line.
        Answering(Sub() Click("调拨加", "Button3"))
        Assert.Equal(1, lines.Count)
        ' A new date renumbers the header and its lines.
        ProjectHost.Control("调拨加", "DateTimePicker1").Value = #2024-03-06#
        Assert.Equal("DB20240306001", lines.Current("单号"))
        Type("调拨加", "ComboBox2", "主仓库")
        Type("调拨加", "ComboBox4", "主仓库")
        Type("调拨加", "ComboBox3", "张三")
        ' Identical source and destination warehouses are refused before anything is written to
        ' the header table.
        Assert.Equal({"调入仓库和调出仓库不能相同!"}, Answering(Sub() Click("调拨加", "Button1")))
        Assert.Equal(0L, Scalar("select count(*) from [库存调拨]"))
        Type("调拨加", "ComboBox4", "分仓库")
        Check("调拨加", "CheckBox1", True)
        ' With CheckBox1 checked, a save leaves the form open, empties the lines and moves to
        ' today's next number, 002.
        Assert.Empty(Answering(Sub() Click("调拨加", "Button1")))
        Assert.Equal("分仓库", Scalar("select 目的仓库 from [库存调拨] where 单号 = 'DB20240306001'"))
        Assert.Equal(3.0, Scalar("select 数量 from [调拨明细] where 单号 = 'DB20240306001'"))
        Assert.Equal("DB" & TodayText & "002", ProjectHost.Control("调拨加", "TextBox2").Text)
        Assert.Equal(0, lines.Count)
        Assert.Equal(1, GlobalProperties.Tables("窗口1_Table6").Count)
        ' The transfer moves stock from 主仓库 to 分仓库 and shows in the history.
        Assert.Equal(New Object() {7.0, 3.0}, {Stock("主仓库"), Stock("分仓库")})
        ' The transfer writes two history rows under its number: the issue from the source, then
        ' the receipt at the destination.
        Assert.Equal("调拨出库,调拨入库", Scalar("select group_concat(类型) from CYMX where 单号 = 'DB20240306001'"))
        Click("调拨加", "Button5")
        Assert.False(GlobalProperties.Forms("调拨加").Opened)
    End Sub

    <Fact>
    Public Sub EditTransfer()
        ProjectHost.Start()
        Seed("DB1", "2024-01-01", 1)
        Seed("DB2", "2024-02-01", 2)
        ' DB2 gets a second line, so its total is 20 + 30 = 50.
        Scalar("insert into [调拨明细] (单号,货品编码,品名,单价,数量,金额) values ('DB2','SP001','示例商品',10,3,30)")
        Login("管理员", "admin")
        Click("窗口1", "Button26")
        ' Button19 opens the edit form on the current list row, DB2, since the list is newest
        ' first.
        Click("窗口1", "Button19")
        Dim lines As Table = GlobalProperties.Tables("查询表.调拨明细")
        Assert.Equal({"DB2", "分仓库"}, {ProjectHost.Control("调拨改", "TextBox2").Text, ProjectHost.Control("调拨改", "ComboBox4").Text})
        Assert.Equal(#2024-02-01#, ProjectHost.Control("调拨改", "DateTimePicker1").Value)
        Assert.Equal(2, lines.Count)
        ' The total shown on loading has no "元" suffix, while the one after an edit has it, so
        ' both formats are asserted as they appear.
        Assert.Equal("￥ 50", ProjectHost.Control("调拨改", "TextBox4").Text)
        ' Lines stay read-only until CheckBox1 is checked.
        Assert.False(lines.AllowEdit)
        ' Button5 and Button4 step to the older and newer transfer, each time reloading the header
        ' fields and the lines.
        Click("调拨改", "Button5")
        Assert.Equal("DB1", ProjectHost.Control("调拨改", "TextBox2").Text)
        Assert.Equal(1, lines.Count)
        Click("调拨改", "Button4")
        Assert.Equal("DB2", ProjectHost.Control("调拨改", "TextBox2").Text)
        Assert.Equal(2, lines.Count)
        Check("调拨改", "CheckBox1", True)
        Assert.True(lines.AllowEdit)
        ' The current line goes from 2 to 5, so the total is 5 × 10 + 30 = 80 and the saved
        ' quantities add up to 5 + 3 = 8.
        TypeCell("调拨改", "数量", "5")
        Assert.Equal("￥ 80 元", ProjectHost.Control("调拨改", "TextBox4").Text)
        Type("调拨改", "ComboBox4", "")
        ' An empty destination is refused before saving.
        Assert.Equal({"请选择调入仓库!"}, Answering(Sub() Click("调拨改", "Button1")))
        Type("调拨改", "ComboBox4", "主仓库")
        Type("调拨改", "ComboBox2", "分仓库")
        Assert.Empty(Answering(Sub() Click("调拨改", "Button1")))
        Assert.False(GlobalProperties.Forms("调拨改").Opened)
        Assert.Equal(2L, Scalar("select count(*) from [库存调拨]"))
        Assert.Equal("主仓库", Scalar("select 目的仓库 from [库存调拨] where 单号 = 'DB2'"))
        Assert.Equal(8.0, Scalar("select sum(数量) from [调拨明细] where 单号 = 'DB2'"))
        ' Saving closes the form and refreshes the list, so the first row shows the new total.
        Assert.Equal(80.0, GlobalProperties.Tables("窗口1_Table6").Rows(0)("总金额"))
    End Sub

    <Fact>
    Public Sub DeleteTransfer()
        ProjectHost.Start()
        Seed("DB1", "2024-01-01", 1)
        Seed("DB2", "2024-02-01", 2)
        Login("管理员", "admin")
        Click("窗口1", "Button26")
        Dim t As Table = GlobalProperties.Tables("窗口1_Table6")
        ' Position 1 is DB1, the older transfer.
        t.Position = 1
        ' Cancelling the confirmation leaves both transfers in place.
        Assert.Equal({"确认删除选中的记录?"}, Answering(Sub() Click("窗口1", "Button20"), DialogResult.Cancel))
        Assert.Equal(2, t.Count)
        ' Confirming with the default answer deletes both the header and its lines.
        Answering(Sub() Click("窗口1", "Button20"))
        Assert.Equal(0L, Scalar("select count(*) from [调拨明细] where 单号 = 'DB1'"))
        Assert.Equal(0L, Scalar("select count(*) from [库存调拨] where 单号 = 'DB1'"))
        Assert.Equal(1, t.Count)
        ' 序号 is numbered again from 1 after the delete.
        Assert.Equal(New Object() {"DB2", 1L}, {t.Rows(0)("单号"), t.Rows(0)("序号")})
        ' A new transfer's number follows the highest record, not the count: DB2 took the second number.
        Click("窗口1", "Button18")
        Assert.Equal("DB" & TodayText & "003", ProjectHost.Control("调拨加", "TextBox2").Text)
    End Sub

    <Fact>
    Public Sub ExportTransfer()
        ProjectHost.Start()
        Seed("DB1", "2024-02-01", 2)
        Scalar("insert into [调拨明细] (单号,货品编码,品名,单价,数量,金额) values ('DB1','SP001','示例商品',10,3,30)")
        Login("管理员", "admin")
        Click("窗口1", "Button26")
        Click("窗口1", "Button18")
        ' Exporting from the add form with no lines gives a message instead of a file.
        Assert.Equal({"当前表无有记录!"}, Answering(Sub() Click("调拨加", "Button4")))
        Click("调拨加", "Button5")
        Click("窗口1", "Button19")
        Check("调拨改", "CheckBox2", True)
        Dim template As String = GlobalProperties.ProjectPath & "Attachments/货品调拨单.xls"
        ' The template is renamed so the export finds it missing, then restored before the export
        ' that should succeed.
        IO.File.Move(template, template & ".bak")
        Assert.Equal({"找不到""货品调拨单.xls""模板!"}, Answering(Sub() Click("调拨改", "Button6")))
        IO.File.Move(template & ".bak", template)
        Assert.Empty(Answering(Sub() Click("调拨改", "Button6")))
        ' The report is written under Reports with the template's file name, and it is read back
        ' with NPOI as an .xls workbook.
        Using f As New IO.FileStream(GlobalProperties.ProjectPath & "Reports/货品调拨单.xls", IO.FileMode.Open)
            Dim sheet As NPOI.SS.UserModel.ISheet = New NPOI.HSSF.UserModel.HSSFWorkbook(f).GetSheetAt(0)
            Assert.Equal("单号：DB1", sheet.GetRow(1).GetCell(0).StringCellValue)
            Assert.Equal("调出仓库：主仓库", sheet.GetRow(2).GetCell(0).StringCellValue)
            ' Rows 4 and 5 hold the two lines, the second with amount 30, and row 6 holds the
            ' total, 20 + 30 = 50.
            Assert.Equal({"SP001", "SP001"}, {sheet.GetRow(4).GetCell(0).StringCellValue, sheet.GetRow(5).GetCell(0).StringCellValue})
            Assert.Equal(30.0, sheet.GetRow(5).GetCell(6).NumericCellValue)
            Assert.Equal("金额合计：￥ 50", sheet.GetRow(6).GetCell(0).StringCellValue)
        End Using
    End Sub
End Class
