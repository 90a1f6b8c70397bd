Imports Foxtable.WinForm

Public Class ProductTests
    Private Shared ReadOnly Main As String = "窗口1"

    ''' <summary>Starts, logs in as 管理员 and adds two products, stock in both warehouses and movements of each kind.</summary>
    Private Shared Sub StartWithProducts()
        ProjectHost.Start()
        Login("管理员", "admin")
        CType(ProjectHost.Control(Main, "TabControl1"), TabControl).SelectedIndex = 0
        Scalar("insert into 库存商品 (货品编码,货品名称,货品类型,库存上限,库存下限) values ('SP002','螺丝','其它',8,0), ('SP003','电阻','默认类别\电子',0,5)")
        Scalar("insert into 库存 (货品编码,仓库名称,初始库存) values ('SP002','主仓库',3), ('SP002','分仓库',2)")
        Scalar("insert into 出入库 (出入库,日期,单号,仓库名称) values ('入库',?,'RK1','主仓库'), ('出库',?,'CK1','主仓库')", Today.AddDays(-10), Today.AddDays(-100))
        Scalar("insert into 出入库明细 (单号,货品编码,数量) values ('RK1','SP002',6), ('CK1','SP002',1)")
        Scalar("insert into 库存调拨 (日期,单号,原仓库,目的仓库) values (?,'DB1','主仓库','分仓库')", Today.AddDays(-5))
        Scalar("insert into 调拨明细 (单号,货品编码,数量) values ('DB1','SP002',2)")
        Scalar("insert into 库存盘点 (日期,单号,仓库名称) values (?,'PD1','主仓库')", Today.AddDays(-3))
        Scalar("insert into 盘点明细 (单号,货品编码,亏) values ('PD1','SP002',1)")
        Pick("按仓库")
    End Sub

    ''' <summary>Selects the node of 窗口1.TreeView1 with that path, as a click does.</summary>
    Private Shared Sub Pick(ByVal path As String)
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
        tree.SelectedNode = Nothing
        tree.SelectedNode = found
    End Sub

    Private Shared Function Column(ByVal table As String, ByVal name As String) As String()
        Dim t As Table = GlobalProperties.Tables(table)
        Return Enumerable.Range(0, t.Count).Select(Function(i) CStr(t.Rows(i)(name))).ToArray()
    End Function

    Private Shared Sub SelectProduct(ByVal code As String)
        Dim t As Table = GlobalProperties.Tables("窗口1_Table1")
        t.Position = Array.IndexOf(Column("窗口1_Table1", "货品编码"), code)
    End Sub

    Private Shared Function Dialog(ByVal form As String, ByVal control As String) As Object
        Return ProjectHost.Control(form, control).Value
    End Function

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
        Assert.Equal({"CK1", "RK1", "DB1", "DB1", "PD1"}, Column("窗口1_Table2", "单号"))
        Assert.Equal({"1", "2", "3", "4", "5"}, Column("窗口1_Table2", "序号"))
        Type(Main, "ComboBox1", "近一月")
        Assert.Equal({"RK1", "DB1", "DB1", "PD1"}, Column("窗口1_Table2", "单号"))
        SelectProduct("SP001")
        Assert.Empty(Column("窗口1_Table2", "单号"))
        Dim split As SplitContainer = ProjectHost.Control(Main, "SplitContainer2")
        Click(Main, "Button2")
        Assert.True(split.Panel2Collapsed)
        Click(Main, "Button2")
        Assert.False(split.Panel2Collapsed)
    End Sub
End Class
