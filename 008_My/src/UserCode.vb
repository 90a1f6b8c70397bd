' Sets up shared variables at load, supplies the outer data source's connection string, and opens
' the 登陆 form after the project opens.
Option Compare Text
Option Explicit On
Imports Foxtable

Module UserCode
    Public Sub BeforeConnectOuterDataSource(ByVal e As BeforeConnectOuterDataSourceEventArgs)
        ' ProjectPath is joined to the file name without a separator, so it must already end with
        ' one.
        e.ConnectionString = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & e.ProjectPath & "storage.db;Persist Security Info=False;Jet OLEDB:Database password=YOUR_DB_PASSWORD"
    End Sub

    '工程开始载入时发生
    Public Sub Initialize()
        Vars.Add("str1", GetType(String))
        Vars.Add("str2", GetType(String))
        Vars.Add("str3", GetType(String))
        Vars.Add("str4", GetType(String))
        Vars.Add("str100", GetType(String))
        Vars.Add("str101", GetType(String))
        Vars.Add("权限", GetType(String))
        Vars.Add("用户", GetType(String))
        Vars.Add("int100", GetType(Integer))
        Vars.Add("int101", GetType(Integer))
        ' Only this variable is given an initial value, 0.
        Vars.Add("开关", GetType(Integer), 0)
        Vars.Add("表", GetType(Table))
    End Sub

    '工程打开后事件
    Public Sub AfterOpenProject()
        Forms("登陆").Open()
    End Sub
End Module
