Imports System.IO
Imports System.Drawing
Imports Foxtable.WinForm

''' <summary>Backup, restore, initialize, period-end, the ribbon and leaving the program.</summary>
Public Class SystemTests
    ''' <summary>
    ''' The refusal each protected ribbon item shows to a user without the right, compared whole
    ''' against Ribbon's result.
    ''' </summary>
    Private Shared ReadOnly Refused As String() = {"无操作权限,请联系管理员!"}

    ''' <summary>
    ''' Names are appended to ProjectPath directly, as with storage.db below, so it ends in a
    ''' separator.
    ''' </summary>
    Private Shared Function StartAsAdmin() As String
        ProjectHost.Start()
        Login("管理员", "admin")
        Return GlobalProperties.ProjectPath
    End Function

    Private Shared Function Products() As Long
        Return CLng(Scalar("select count(*) from [库存商品]"))
    End Function

    ''' <summary>
    ''' Adds a product in 默认类别 with a zero stock row in 主仓库, so it is listed like the seeded one.
    ''' </summary>
    Private Shared Sub AddProduct(ByVal code As String)
        Scalar("insert into [库存商品] (货品编码, 货品名称, 货品类型) values (?, ?, '默认类别')", code, "商品" & code)
        Scalar("insert into [库存] (货品编码, 仓库名称, 初始库存, 当前库存) values (?, '主仓库', 0, 0)", code)
    End Sub

    <Fact>
    Public Sub BackupCopiesTheDatabase()
        Dim folder As String = StartAsAdmin()
        Dim bak As String = Path.Combine(folder, "one.bak")
        ' AnsweringFile answers the file dialog with the given path; the backup is a byte-for-byte
        ' copy of storage.db.
        Assert.Equal({"备份完毕!"}, AnsweringFile(Sub() RibbonItem("数据备份").PerformClick(), bak))
        Assert.Equal(File.ReadAllBytes(folder & "storage.db"), File.ReadAllBytes(bak))
    End Sub

    <Fact>
    Public Sub RestoreCopiesTheBackupBack()
        Dim folder As String = StartAsAdmin()
        Dim bak As String = Path.Combine(folder, "one.bak")
        ' The backup is taken before SP900 exists, so restoring it brings the count from 2 back to
        ' 1.
        File.Copy(folder & "storage.db", bak)
        AddProduct("SP900")
        Assert.Equal({"进行数据还原会丢失当前的所有数据,是否进行还原?"}, AnsweringFile(Sub() RibbonItem("数据恢复").PerformClick(), bak, DialogResult.Cancel))
        Assert.Equal(2L, Products())
        Assert.Equal({"进行数据还原会丢失当前的所有数据,是否进行还原?", "数据还原完毕!"}, AnsweringFile(Sub() RibbonItem("数据恢复").PerformClick(), bak))
        Assert.Equal(1L, Products())
        ' After the restore the main window is open again with the reloaded table, and it still
        ' has one MenuStrip, not a second.
        Assert.True(GlobalProperties.Forms("窗口1").Opened)
        Assert.Equal(1, GlobalProperties.Tables("窗口1_Table1").Count)
        Assert.Single(Host.MainWindow.Controls.OfType(Of MenuStrip)())
    End Sub

    <Fact>
    Public Sub InitializeEmptiesTheData()
        Dim folder As String = StartAsAdmin()
        Ribbon("初始化数据")
        ' Button1 stays disabled until CheckBox1 confirms.
        Assert.False(ProjectHost.Control("初始化数据", "Button1").Enabled)
        CType(GlobalProperties.Forms("初始化数据").Controls("CheckBox1"), CheckBox).Checked = True
        Assert.Equal({"初始化数据完毕!"}, Answering(Sub() Click("初始化数据", "Button1")))
        Assert.Equal(0L, Products())
        Assert.Equal(0, GlobalProperties.Tables("窗口1_Table1").Count)
        ' The 管理员 login row survives the reset.
        Assert.Equal(1L, Scalar("select count(*) from [权限] where 名称 = '管理员'"))
        Assert.False(GlobalProperties.Forms("初始化数据").Opened)
        ' With bfwz/Empty.db gone, the same reset fails with a message about a missing system
        ' file.
        File.Delete(Path.Combine(folder, "bfwz", "Empty.db"))
        Ribbon("初始化数据")
        CType(GlobalProperties.Forms("初始化数据").Controls("CheckBox1"), CheckBox).Checked = True
        Assert.Equal({"系统文件缺少或已经被删除,初始化数据失败!"}, Answering(Sub() Click("初始化数据", "Button1")))
    End Sub

    <Fact>
    Public Sub PeriodEndDeletesDocumentsUpToTheDate()
        StartAsAdmin()
        ' Each date gets a slip, a transfer and a stocktake, with one line each: 21 days ago,
        ' today and tomorrow; transfer numbers start with D and stocktake numbers with P.
        For Each d As String() In {New String() {"A1", Today.AddDays(-21).ToString("yyyy-MM-dd")}, New String() {"A2", Today.ToString("yyyy-MM-dd")}, New String() {"A3", Today.AddDays(1).ToString("yyyy-MM-dd")}}
            Scalar("insert into [出入库] (出入库, 日期, 单号) values ('入库', ?, ?)", d(1), d(0))
            Scalar("insert into [出入库明细] (单号, 数量) values (?, 1)", d(0))
            Scalar("insert into [库存调拨] (日期, 单号) values (?, ?)", d(1), "D" & d(0))
            Scalar("insert into [调拨明细] (单号, 数量) values (?, 1)", "D" & d(0))
            Scalar("insert into [库存盘点] (日期, 单号) values (?, ?)", d(1), "P" & d(0))
            Scalar("insert into [盘点明细] (单号, 账面数量) values (?, 1)", "P" & d(0))
        Next
        Ribbon("期末结存")
        ' With the date box unticked, the run is refused and nothing is deleted.
        Assert.Equal({"请选择期末结存日期!"}, Answering(Sub() Click("期末结存", "Button1")))
        Assert.Equal(3L, Scalar("select count(*) from [出入库]"))
        ' Ticking the box keeps the date it shows, today.
        CType(ProjectHost.Control("期末结存", "DateTimePicker1").BaseControl, System.Windows.Forms.DateTimePicker).Checked = True
        Assert.Equal({"操作完毕!"}, Answering(Sub() Click("期末结存", "Button1")))
        For Each t As String In {"出入库", "出入库明细", "库存调拨", "调拨明细", "库存盘点", "盘点明细"}
            ' Stripping D and P leaves the base name, so each table keeps only A3: everything
            ' dated up to and including today was removed.
            Assert.Equal("A3", Scalar("select group_concat(replace(replace(单号, 'D', ''), 'P', '')) from [" & t & "]"))
        Next
        Assert.False(GlobalProperties.Forms("期末结存").Opened)
    End Sub

    <Fact>
    Public Sub RibbonItemsAskForTheirRights()
        ProjectHost.Start()
        AddUser("只看", "pw", "商品信息查看")
        Login("只看", "pw")
        For Each item As String In {"数据备份", "数据恢复", "初始化数据", "期末结存"}
            ' Each of the four items shows the refusal to a user with only 商品信息查看.
            Assert.Equal(Refused, Ribbon(item))
        Next
        Assert.False(GlobalProperties.Forms("初始化数据").Opened Or GlobalProperties.Forms("期末结存").Opened)
    End Sub

    <Fact>
    Public Sub RibbonNavigatesStylesAndTools()
        StartAsAdmin()
        Dim nav As NavBar = GlobalProperties.Forms("窗口1").Controls("NavBar1")
        Dim pages As String() = {"商品信息", "入库管理", "出库管理", "其它单据", "报表图表"}
        ' Each page item selects the NavBar page at its index in this list.
        For i As Integer = pages.Length - 1 To 0 Step -1
            Ribbon(pages(i))
            Assert.Equal(i, nav.SelectedIndex)
        Next
        Dim split As SplitContainer = GlobalProperties.Forms("窗口1").Controls("SplitContainer1")
        ' 导航栏 toggles the navigation panel, Panel1 of SplitContainer1.
        Ribbon("导航栏")
        Assert.True(split.Panel1Collapsed)
        Ribbon("导航栏")
        Assert.False(split.Panel1Collapsed)
        Ribbon("银色风格")
        ' Each style sets VisualStyle, 2 for silver and 0 for blue, and recolours the labels to
        ' match.
        Assert.Equal(2, GlobalProperties.VisualStyle)
        Assert.Equal(Color.FromArgb(227, 231, 236).ToArgb(), ProjectHost.Control("窗口1", "Label23").BackColor.ToArgb())
        Ribbon("蓝色风格")
        Assert.Equal(0, GlobalProperties.VisualStyle)
        Assert.Equal(Color.FromArgb(186, 216, 255).ToArgb(), ProjectHost.Control("窗口1", "Label22").BackColor.ToArgb())
        Assert.Equal(Color.FromArgb(218, 234, 255).ToArgb(), ProjectHost.Control("窗口1", "Label5").BackColor.ToArgb())
        Ribbon("关于")
        Assert.True(GlobalProperties.Forms("关于").Opened)
        ' The calculator and notepad items show no message.
        Assert.Empty(Ribbon("计算器"))
        Assert.Empty(Ribbon("记事本"))
    End Sub

    <Fact>
    Public Sub ContextCommandsSortTheCurrentTable()
        StartAsAdmin()
        AddProduct("SP009")
        AddProduct("SP005")
        Dim tree As TreeView = GlobalProperties.Forms("窗口1").Controls("TreeView1")
        ' With the second top node selected, the list holds all three products.
        tree.SelectedNode = tree.Nodes(1)
        Dim table As Table = GlobalProperties.Tables("窗口1_Table1")
        Assert.Equal(3, table.Count)
        Dim grid As DataGridView = ProjectHost.Control("窗口1", "Table1").BaseControl
        ' The current cell is put in the 货品编码 column, so the context commands sort by it.
        grid.CurrentCell = grid.Rows(1).Cells(grid.Columns.Cast(Of DataGridViewColumn)().Single(Function(c) c.DataPropertyName = "货品编码").Index)
        ' The flag is cleared first, so the assertion shows that the sort set it.
        GlobalProperties.Vars("SysUpdatePrintInfo") = False
        ' 降序 puts SP009 first; 从小到大 below puts SP001 first again.
        grid.ContextMenuStrip.Items.Cast(Of ToolStripItem)().Single(Function(i) i.Text = "降序").PerformClick()
        Assert.Equal(True, GlobalProperties.Vars("SysUpdatePrintInfo"))
        Assert.Equal("SP009", table.Rows(0)("货品编码"))
        grid.ContextMenuStrip.Items.Cast(Of ToolStripItem)().Single(Function(i) i.Text = "从小到大").PerformClick()
        Assert.Equal("SP001", table.Rows(0)("货品编码"))
    End Sub

    ''' <summary>Starts a harmless program under the name foxtable, another program's that the exit items must not end.</summary>
    Private Shared Function FakeHost() As Diagnostics.Process
        ' A fresh temp folder for each call keeps the copies apart.
        Dim folder As String = Path.Combine(Path.GetTempPath(), "fake-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        ' The copy takes the process name foxtable and sleeps for 60 seconds.
        File.Copy("/bin/sleep", Path.Combine(folder, "foxtable"))
        Return Diagnostics.Process.Start(Path.Combine(folder, "foxtable"), "60")
    End Function

    ''' <summary>Shows the 商品 page, where the exit button is, and clicks it.</summary>
    Friend Shared Sub ExitButton()
        CType(GlobalProperties.Forms("窗口1").Controls("TabControl1"), TabControl).SelectedIndex = 0
        Click("窗口1", "Button3")
    End Sub

    <Fact>
    Public Sub ExitEndsThisProgramOnly()
        ProjectHost.Start()
        ' Copies the 管理员 rights to a new user whose password is stored through
        ' EncryptFunction.EncryptText, in the form the login accepts.
        Scalar("insert into [权限] (名称,密码,权限) select 'devuser', ?, 权限 from [权限] where 名称 = '管理员'", EncryptFunction.EncryptText("pw", "KEY_PLACEHOLDER_1", "SALT_PLACEHOLDER_1"))
        ' Login returns the messages shown; none means the login went through.
        Assert.Empty(Login("devuser", "pw"))
        ' devuser only closes the window.
        ExitButton()
        Assert.False(GlobalProperties.Forms("窗口1").Opened)
        ' Any other user's exit ends the program itself, so it runs in a program of its own (ExitDriver), beside another
        ' program named foxtable that must go on.
        For Each item As String In {"button", "退出", "退出系统"}
            Dim fake As Diagnostics.Process = FakeHost()
            Try
                ' Runs this test assembly under mono with the item as its argument, which enters
                ' ExitDriver.Main.
                Dim start As New Diagnostics.ProcessStartInfo("mono", """" & IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Tests.exe") & """ " & item) With {.UseShellExecute = False}
                ' The child uses ProjectHost's display so that its windows can open.
                start.EnvironmentVariables("DISPLAY") = ProjectHost.Display
                Dim program As Diagnostics.Process = Diagnostics.Process.Start(start)
                ' The wait is two minutes at most, and the item name labels any failure.
                Assert.True(program.WaitForExit(120000), item)
                ' 137: ended by SIGKILL, the kill of its own process.
                Assert.Equal(137, program.ExitCode)
                Assert.False(fake.HasExited, item)
            Finally
                ' The fake process is ended whatever the outcome of the check.
                If Not fake.HasExited Then fake.Kill()
            End Try
        Next
    End Sub
End Class

''' <summary>The test assembly run as a program (mono Tests.exe ITEM): opens the project, logs in as 管理员 and leaves
''' through the exit button ("button") or the ribbon item named.</summary>
Public Module ExitDriver
    Public Sub Main(ByVal args As String())
        ProjectHost.Start()
        Login("管理员", "admin")
        If args(0) = "button" Then SystemTests.ExitButton() Else Ribbon(args(0))
        ' This line is reached only if the exit did not end the process; exit code 3 then fails
        ' the test's check for 137.
        Environment.Exit(3)
    End Sub
End Module
