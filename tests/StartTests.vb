''' <summary>
''' Starting the project returns 窗口1 with the login form open over it; the user list offers 管理员, and
''' the products table is loaded, numbered from 1 in 序号, with the grid bound to every row.
''' </summary>
Public Class StartTests
    <Fact>
    Public Sub StartOpensLoginOverMainWindow()
        Dim main As Form = ProjectHost.Start()
        Assert.Equal("窗口1", main.Text)
        Assert.True(GlobalProperties.Forms("登陆").Opened)
        Dim users As Foxtable.WinForm.ComboBox = GlobalProperties.Forms("登陆").Controls("ComboBox1")
        Assert.Contains("管理员", users.ComboList.Split("|"c))
        Dim products As Table = GlobalProperties.Tables("窗口1_Table1")
        Assert.True(products.Count > 0)
        Assert.Equal("1", CStr(products.Rows(0)("序号")))
        Dim grid As DataGridView = ProjectHost.Control("窗口1", "Table1").BaseControl
        Assert.Equal(products.Count, CType(grid.DataSource, BindingSource).Count)
    End Sub
End Class
