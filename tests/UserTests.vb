Imports Foxtable.WinForm

Public Class UserTests
    ''' <summary>
    ''' The length of the decrypted rights string that the administrator holds; the tests compare
    ''' lengths to check for the full set of rights.
    ''' </summary>
    Private Const AllRights As Integer = 158

    Private Shared Function Rights(ByVal user As String) As String
        ' Rights are stored encrypted in [权限].权限 and decrypted here with fixed key and salt
        ' strings, so tests can compare the plain comma-separated list.
        Return EncryptFunction.DecryptText(CStr(Scalar("select 权限 from [权限] where 名称 = ?", user)), "KEY_PLACEHOLDER_2", "SALT_PLACEHOLDER_2")
    End Function

    Private Shared Function Users() As CheckedListBox
        ' The control returned by Forms is converted implicitly to CheckedListBox.
        Return GlobalProperties.Forms("权限").Controls("CheckListBox1")
    End Function

    ''' <summary>Starts, logs in as 管理员 and opens 管理 from the ribbon.</summary>
    Private Shared Sub OpenManage()
        ProjectHost.Start()
        Login("管理员", "admin")
        Ribbon("用户管理")
    End Sub

    <Fact>
    Public Sub RightPasswordLogsIn()
        ProjectHost.Start()
        ' Login returns the messages shown, so an empty result means the login succeeded.
        Assert.Empty(Login("管理员", "admin"))
        Assert.False(GlobalProperties.Forms("登陆").Opened)
        Assert.Equal("管理员", GlobalProperties.Vars("用户"))
        ' A successful login puts the user's full rights string in the 权限 variable.
        Assert.Equal(AllRights, CStr(GlobalProperties.Vars("权限")).Length)
        Assert.Contains("操作员:  管理员", GlobalProperties.RibbonMenu.StatusBar.Message1)
        Assert.Same(GlobalProperties.Tables("查询表"), GlobalProperties.MainTable)
        Assert.True(GlobalProperties.MyTimers("计划1").Enabled)
        Assert.True(ProjectHost.Control("窗口1", "Table1").Visible)
    End Sub

    <Fact>
    Public Sub LoginRefusals()
        ProjectHost.Start()
        Assert.Equal({"密码不正确!"}, Login("管理员", "wrong"))
        Assert.True(GlobalProperties.Forms("登陆").Opened)
        AddUser("空权限", "pw", "")
        ' A user with no rights is refused at login, and the login form stays open with the user
        ' variable left empty.
        Assert.Equal({"无操作权限,请联系管理员!"}, Login("空权限", "pw"))
        Assert.True(GlobalProperties.Forms("登陆").Opened)
        Assert.Equal("", GlobalProperties.Vars("用户"))
        AddUser("只导出", "pw", "Excel")
        ' Export-only rights pass login but give no view right, so both grids stay hidden.
        Assert.Equal({"无查看权限,请联系管理员!"}, Login("只导出", "pw"))
        Assert.False(ProjectHost.Control("窗口1", "Table1").Visible)
        Assert.False(ProjectHost.Control("窗口1", "Table2").Visible)
    End Sub

    <Fact>
    Public Sub RibbonLogsInAgain()
        ProjectHost.Start()
        Login("管理员", "admin")
        Ribbon("切换用户")
        ' Switching user stores "user01" in the user variable and reopens the login form.
        Assert.Equal("user01", GlobalProperties.Vars("用户"))
        Assert.True(GlobalProperties.Forms("登陆").Opened)
        ' Button2 closes the login form, and the ribbon's 登录 command opens it again.
        Click("登陆", "Button2")
        Ribbon("登录")
        Assert.True(GlobalProperties.Forms("登陆").Opened)
    End Sub

    <Fact>
    Public Sub ManageUsers()
        ProjectHost.Start()
        AddUser("只导出", "pw", "Excel")
        Login("只导出", "pw")
        ' Without the user-management right, the ribbon command shows a refusal and 管理 stays
        ' closed.
        Assert.Equal({"无操作权限,请联系管理员!"}, Ribbon("用户管理"))
        Assert.False(GlobalProperties.Forms("管理").Opened)
        ' Five more users, so 管理 has buttons rad0 for the administrator, rad1 for 只导出 and rad2 to
        ' rad6 for u1 to u5.
        For i As Integer = 1 To 5
            AddUser("u" & i, "pw", "Excel")
        Next
        Ribbon("登录")
        Login("管理员", "admin")
        Ribbon("用户管理")
        Dim rad6 As RadioButton = GlobalProperties.Forms("管理").Controls("rad6")
        Assert.Equal("u5", rad6.Text)
        Assert.Equal({2 + 80, 70}, {rad6.Left, rad6.Top})
        SelectUser(1)
        Assert.Equal("只导出", GlobalProperties.Forms("管理").Controls("TextBox1").Value)
        ' Selecting a user stores "radN,name" in the user variable; Button4 restores the logged-in
        ' name.
        Assert.Equal("rad1,只导出", GlobalProperties.Vars("用户"))
        Click("管理", "Button4")
        Assert.Equal("管理员", GlobalProperties.Vars("用户"))
    End Sub

    <Fact>
    Public Sub AddUserThenLogIn()
        OpenManage()
        Click("管理", "Button1")
        Assert.Equal("", Users().Value)
        Type("权限", "TextBox1", "新人")
        Type("权限", "TextBox2", "pw1")
        Type("权限", "TextBox3", "pw1")
        ' Items 4 and 5 are saved as their texts joined by commas in list order.
        Users().SetItemChecked(4, True)
        Users().SetItemChecked(5, True)
        Assert.Empty(Answering(Sub() Click("权限", "Button1")))
        Assert.False(GlobalProperties.Forms("权限").Opened)
        Assert.Equal("商品信息查看,商品添加", Rights("新人"))
        Assert.Equal("新人", GlobalProperties.Forms("管理").Controls("rad1").Text)
        Ribbon("登录")
        Assert.Empty(Login("新人", "pw1"))
        Assert.Equal("商品信息查看,商品添加", GlobalProperties.Vars("权限"))
    End Sub

    <Fact>
    Public Sub AddUserRefusals()
        OpenManage()
        Click("管理", "Button1")
        Assert.Equal({"用户名不能为空!"}, Answering(Sub() Click("权限", "Button1")))
        Type("权限", "TextBox1", "新人")
        Assert.Equal({"密码不能为空!"}, Answering(Sub() Click("权限", "Button1")))
        Type("权限", "TextBox2", "a")
        Type("权限", "TextBox3", "b")
        Assert.Equal({"两次输入的密码不一致,请重新输入!"}, Answering(Sub() Click("权限", "Button1")))
        ' A password mismatch clears the first password box.
        Assert.Equal("", ProjectHost.Control("权限", "TextBox2").Text)
        Type("权限", "TextBox1", "管理员")
        Type("权限", "TextBox2", "a")
        Type("权限", "TextBox3", "a")
        Assert.Equal({"用户名已存在!"}, Answering(Sub() Click("权限", "Button1")))
        ' The refusals add nothing, so only the administrator's row remains.
        Assert.Equal(1L, Scalar("select count(*) from [权限]"))
    End Sub

    <Fact>
    Public Sub PresetAllAndNoneButtons()
        OpenManage()
        Click("管理", "Button1")
        ' Button3 checks every item and Button4 clears them all; Button2 applies a preset that
        ' checks items 4 and 6 among items 2 to 6.
        Click("权限", "Button3")
        Assert.Equal(AllRights, CStr(Users().Value).Length)
        Click("权限", "Button4")
        Assert.Equal("", Users().Value)
        Click("权限", "Button2")
        Assert.Equal({False, False, True, False, True}, {Users().GetItemChecked(2), Users().GetItemChecked(3), Users().GetItemChecked(4), Users().GetItemChecked(5), Users().GetItemChecked(6)})
    End Sub

    <Fact>
    Public Sub EditUser()
        AddUserFixture()
        ' Button2 needs a selected user.
        Assert.Equal({"请选择用户!"}, Answering(Sub() Click("管理", "Button2")))
        SelectUser(1)
        Click("管理", "Button2")
        ' The edit form shows the stored password in both boxes.
        Assert.Equal("pw", ProjectHost.Control("权限", "TextBox2").Text)
        Assert.Equal("pw", ProjectHost.Control("权限", "TextBox3").Text)
        Assert.Equal("Excel", Users().Value)
        Type("权限", "TextBox1", "改名")
        Users().SetItemChecked(5, True)
        Answering(Sub() Click("权限", "Button1"))
        Assert.Equal("Excel,商品添加", Rights("改名"))
        Assert.Equal("改名", GlobalProperties.Forms("管理").Controls("rad1").Text)
        SelectUser(0)
        Click("管理", "Button2")
        Assert.Equal(AllRights, CStr(Users().Value).Length)
        Type("权限", "TextBox1", "别名")
        ' The name box's Validating handler is dispatched directly through Host; renaming the
        ' first user is refused, and its name is put back.
        Assert.Equal({"第一个用户名必须是""管理员""!"}, Answering(Sub() Host.Dispatch(GlobalProperties.Forms("权限"), "37f73a77", "Validating", New Foxtable.ControlEventArgs With {.Form = GlobalProperties.Forms("权限")})))
        Assert.Equal("管理员", ProjectHost.Control("权限", "TextBox1").Text)
        Users().SetItemChecked(0, False)
        ' Unchecking any item is refused for the administrator when saving.
        Assert.Equal({"管理员必须拥有所有权限!"}, Answering(Sub() Click("权限", "Button1")))
    End Sub

    <Fact>
    Public Sub DeleteUser()
        AddUserFixture()
        SelectUser(0)
        ' The first user, at index 0, cannot be deleted.
        Assert.Equal({"第一个用户不能删除!"}, Answering(Sub() Click("管理", "Button3")))
        SelectUser(1)
        Assert.Equal({"确定删除用户:只导出"}, Answering(Sub() Click("管理", "Button3"), DialogResult.Cancel))
        Assert.Equal(2L, Scalar("select count(*) from [权限]"))
        Answering(Sub() Click("管理", "Button3"))
        Assert.Equal(1L, Scalar("select count(*) from [权限]"))
        ' Deleting removes the user's button from 管理, so looking it up throws.
        Assert.Throws(Of KeyNotFoundException)(Function() GlobalProperties.Forms("管理").Controls("rad1"))
        Assert.Equal("", ProjectHost.Control("管理", "TextBox1").Text)
    End Sub

    Private Shared Sub AddUserFixture()
        ProjectHost.Start()
        AddUser("只导出", "pw", "Excel")
        Login("管理员", "admin")
        Ribbon("用户管理")
    End Sub

    ''' <summary>Clicks the user's button on 管理, as a mouse click does.</summary>
    Private Shared Sub SelectUser(ByVal index As Integer)
        Dim rad As RadioButton = GlobalProperties.Forms("管理").Controls("rad" & index)
        ' OnClick is protected, so reflection raises the radio button's Click event as a mouse
        ' click would.
        rad.BaseControl.GetType().GetMethod("OnClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(rad.BaseControl, {EventArgs.Empty})
    End Sub
End Class
