Imports Foxtable.WinForm

Public Class SlipTests
    <Fact>
    Public Sub AddSlip()
        ProjectHost.Start()
        Login("管理员", "admin")
        Dim nav As NavBar = GlobalProperties.Forms("窗口1").Controls("NavBar1")
        nav.SelectedIndex = 1
        Click("窗口1", "Button10")
        Assert.True(GlobalProperties.Forms("出入库加").Opened)
        Dim f As Form = GlobalProperties.Forms("出入库加")
        Dim types As ComboBox = f.Controls("ComboBox4")
        Host.Dispatch(f, "2983a5c0", "MouseEnter", New Foxtable.ControlEventArgs With {.Form = f})
        Assert.Equal("采购入库|生产入库|销售退货|领用还回", types.ComboList)
        types.SelectedIndex = 0
        Dim no As String = ProjectHost.Control("出入库加", "TextBox2").Text
        Assert.Equal("CG" & Today.ToString("yyyyMMdd") & "001", no)
        Click("出入库加", "Button2")
        Dim lines As Table = GlobalProperties.Tables("查询表.出入库明细")
        Assert.Equal(1, lines.Count)
        GlobalProperties.Forms("货品选择").Open()
        Dim picker As TreeView = GlobalProperties.Forms("货品选择").Controls("TreeView1")
        picker.SelectedNode = picker.Nodes(0).Nodes(0)
        Dim products As Table = GlobalProperties.Tables("货品选择_Table1")
        Assert.Equal(1, products.Count)
        Dim grid As DataGridView = ProjectHost.Control("货品选择", "Table1").BaseControl
        grid.GetType().GetMethod("OnCellDoubleClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(grid, {New DataGridViewCellEventArgs(1, 0)})
        Assert.False(GlobalProperties.Forms("货品选择").Opened)
        Assert.Equal("SP001", lines.Current("货品编码"))
        lines.Current("数量") = 5
        Assert.Equal(50.0, lines.Current("金额"))
        Type("出入库加", "ComboBox2", "主仓库")
        Assert.Empty(Answering(Sub() Click("出入库加", "Button1")))
        Assert.Equal(50.0, Scalar("select 总金额 from XPCKA where 单号 = ?", no))
        Assert.Equal(1, GlobalProperties.Tables("窗口1_Table3").Count)
        Assert.Equal(5.0, Scalar("select 当前库存 from CKXP where 货品编码 = 'SP001'"))
    End Sub
End Class
