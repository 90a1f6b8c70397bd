' Event handlers for Foxtable forms in a stock-management project, working on the database
' connection named "ckgl" and on Foxtable tables and views. They fill a user form with the stored
' name, the decrypted password and the permissions; filter two list tables by period; and fill
' read-only detail forms for transfer and stocktaking records from the current row of a list
' table. They also keep per-name document prefixes, purge records up to a date, and toggle
' editing. State is shared through Vars.Var: "用户" holds comma-separated text whose field 1 is the
' user name and field 0 is compared with "rad0". The detail loaders set "str101", "表" and "str1".
Option Compare Text
Imports Foxtable


Partial Public Module UserCode

    Public Sub AfterLoad_2b6461de(ByVal e As Foxtable.FormEventArgs)
        ' An empty "用户" leaves all fields blank; otherwise only field 1 of the comma-separated
        ' value is used as the name.
        If Vars.Var("用户") <> "" Then
            e.Form.Controls("TextBox1").value = Vars.Var("用户").split(",")(1)
            '密码
            Dim cmd As New SQLCommand
            cmd.ConnectionName = "ckgl"
            cmd.CommandText = "select 密码 From [权限] where 名称 = '" & Replace(Vars.Var("用户").split(",")(1), "'", "''") & "'"
            Dim password As String = cmd.ExecuteScalar()
            '解密
            password = EncryptFunction.DecryptText(password, "KEY_PLACEHOLDER_1", "SALT_PLACEHOLDER_1")
            e.Form.Controls("TextBox2").value = password
            ' Both boxes get the same decrypted text, so they start out equal.
            e.Form.Controls("TextBox3").value = password
            '权限'
            cmd.CommandText = "Select 权限 From [权限] Where 名称 = '" & Replace(Vars.Var("用户").split(",")(1), "'", "''") & "'"
            Dim permissions As String = cmd.ExecuteScalar()

            '解密
            permissions = EncryptFunction.DecryptText(permissions, "KEY_PLACEHOLDER_2", "SALT_PLACEHOLDER_2")
            Dim clb As Foxtable.WinForm.CheckedListBox = e.Form.Controls("CheckListBox1")
            ' The decrypted permission text is assigned directly as the list's value.
            clb.Value = permissions

        End If
    End Sub

    Public Sub TextChanged_2c40dd4b(ByVal e As Foxtable.ControlEventArgs)
        Dim tbl As Table = Tables("窗口1_Table6")
        ' Under Option Compare Text these matches ignore case; any other text leaves the current
        ' filter unchanged.
        Select Case e.Sender.Text
            Case "全部"
                tbl.Filter = "[序号] > 0"
            Case "近10笔"
                ' This keeps the rows numbered 1 to 10.
                tbl.Filter = "[序号] <= 10"
            Case "近一月"
                ' The date is quoted into the filter, so "近一月" keeps rows dated on or after the
                ' same day one month back from today.
                tbl.Filter = "[日期] >= '" & Today.AddMonths(-1) & "'"
            Case "近三月"
                tbl.Filter = "[日期] >= '" & Today.AddMonths(-3) & "'"
            Case "近一年"
                tbl.Filter = "[日期] >= '" & Today.AddYears(-1) & "'"
            Case "近三年"
                tbl.Filter = "[日期] >= '" & Today.AddYears(-3) & "'"
        End Select
    End Sub

    Public Sub AfterLoad_2e222391(ByVal e As Foxtable.FormEventArgs)
        Vars.Var("str101") = e.Form.Name
        ' The view table is stored in Vars.Var("表") and the form name in "str101".
        Vars.Var("表") = Tables("查询表.调拨明细")
        Tables("查询表.调拨明细").OpenView("dp1")
        Dim fr As Foxtable.WinForm.Form = e.Form
        Dim ta As Table = Tables("窗口1_Table6")
        ' The form relies on a current row in the list table; with no selection, ro is Nothing and
        ' the reads below fail.
        Dim ro As Row = ta.Current
        Vars.Var("str1") = ro("单号")
        DataTables("调拨明细").LoadFilter = "[单号] = '" & Vars.Var("str1") & "'"
        ' Only the detail rows whose 单号 matches the selected record are loaded.
        DataTables("调拨明细").Load(True)
        ' The two lists are paired by position: the n-th control gets the n-th column, e.g.
        ' ComboBox4 gets 目的仓库. Both lists must keep the same count and order.
        Dim controlNames As String = "DateTimePicker1,TextBox2,ComboBox2,ComboBox4,ComboBox3,TextBox1"
        Dim columnNames As String = "日期,单号,原仓库,目的仓库,经办人,商品摘要"
        Dim n As Integer
        For Each str As String In controlNames.Split(","c)
            fr.Controls(str).Value = ro(columnNames.Split(","c)(n))
            n = n + 1
        Next
        Tables("查询表.调拨明细").AllowEdit = False
        ' The 金额 total of the loaded rows is shown with a ￥ prefix.
        fr.Controls("TextBox4").value = "￥ " & Tables("查询表.调拨明细").Compute("Sum(金额)")
        fr = Nothing
    End Sub

    Public Sub SelectedIndexChanged_3093de03(ByVal e As Foxtable.ControlEventArgs)
        Dim SQLcm As SQLCommand = New SQLCommand
        SQLcm.ConnectionName = "ckgl"
        ' Index 1 opens the settings view with only the 入库 and 出库 rows; index 4 moves ListBox1 to
        ' its second entry.
        Select Case CInt(e.Sender.SelectedIndex)
            Case 1
                Tables("查询表.设置").OpenView("sz")
                DataTables("设置").LoadFilter = "[方向] in ('入库','出库')"
                DataTables("设置").Load()
            Case 4
                e.Form.Controls("ListBox1").SelectedIndex = 1
        End Select
    End Sub

    Public Sub Click_30c90bb5(ByVal e As Foxtable.ControlEventArgs)
        e.Form.Controls("TextBox1").Select()
    End Sub

    Public Sub Click_33ba83ee(ByVal e As Foxtable.ControlEventArgs)
        e.Form.Close()
    End Sub

    Public Sub AfterLoad_357b2d62(ByVal e As Foxtable.FormEventArgs)
        Vars.Var("str101") = e.Form.Name
        Vars.Var("表") = Tables("查询表.盘点明细")
        Tables("查询表.盘点明细").OpenView("pd1")
        Dim fr As Foxtable.WinForm.Form = e.Form
        Dim ta As Table = Tables("窗口1_Table5")
        Dim ro As Row = ta.Current
        Vars.Var("str1") = ro("单号")
        DataTables("盘点明细").LoadFilter = "[单号] = '" & Vars.Var("str1") & "'"
        DataTables("盘点明细").Load(True)
        ' There are five controls paired with five columns by position, as in the transfer form.
        Dim controlNames As String = "DateTimePicker1,TextBox2,ComboBox2,ComboBox3,TextBox1"
        Dim columnNames As String = "日期,单号,仓库名称,经办人,备注"
        Dim n As Integer = 0
        For Each str As String In controlNames.Split(","c)
            fr.Controls(str).Value = ro(columnNames.Split(","c)(n))
            n = n + 1
        Next
        Tables("查询表.盘点明细").AllowEdit = False
        ' The 盈 and 亏 totals are summed separately over the loaded rows.
        fr.Controls("TextBox3").value = Tables("查询表.盘点明细").Compute("Sum(盈)")
        fr.Controls("TextBox5").value = Tables("查询表.盘点明细").Compute("Sum(亏)")
        fr.Controls("TextBox4").value = "￥ " & Tables("查询表.盘点明细").Compute("Sum(金额)")
        fr = Nothing
    End Sub

    Public Sub Click_35eb79af(ByVal e As Foxtable.ControlEventArgs)
        Dim cb As Foxtable.WinForm.CheckBox = e.Form.Controls("CheckBox1")
        ' Deletion needs CheckBox1 ticked and an OK confirmation; otherwise the box flashes red
        ' twice.
        If cb.Checked Then
            If MsgBox("确定删除选定记录?", MsgBoxStyle.OkCancel + MsgBoxStyle.Information, "提示") = MsgBoxResult.Ok Then
                Tables("查询表.往来单位").Current.Delete()
            End If
        Else
            cb.ForeColor = Color.Red
            ' DoEvents repaints each colour before Sleep blocks the UI thread, so the flash lasts
            ' about 900 ms.
            Application.DoEvents()
            System.Threading.Thread.Sleep(300)
            cb.ForeColor = Color.Black
            Application.DoEvents()
            System.Threading.Thread.Sleep(300)
            cb.ForeColor = Color.Red
            Application.DoEvents()
            System.Threading.Thread.Sleep(300)
            cb.ForeColor = Color.Black
        End If
    End Sub

    Public Sub TextChanged_37a2702c(ByVal e As Foxtable.ControlEventArgs)
        Dim tbl As Table = Tables("窗口1_Table5")
        Select Case e.Sender.Text
            Case "全部"
                tbl.Filter = "[序号] > 0"
            Case "近10笔"
                tbl.Filter = "[序号] <= 10"
            Case "近一月"
                tbl.Filter = "[日期] >= '" & Today.AddMonths(-1) & "'"
            Case "近三月"
                tbl.Filter = "[日期] >= '" & Today.AddMonths(-3) & "'"
            Case "近一年"
                tbl.Filter = "[日期] >= '" & Today.AddYears(-1) & "'"
            Case "近三年"
                tbl.Filter = "[日期] >= '" & Today.AddYears(-3) & "'"
        End Select
    End Sub

    Public Sub Validating_37f73a77(ByVal e As Foxtable.ControlEventArgs)
        ' When field 0 of "用户" is "rad0", the name is forced back to 管理员.
        If Vars.Var("用户").split(",")(0) = "rad0" And e.Form.Controls("TextBox1").value <> "管理员" Then
            MsgBox("第一个用户名必须是""管理员""!", MsgBoxStyle.Information, "提示")
            e.Form.Controls("TextBox1").value = "管理员"
        End If
    End Sub

    Public Sub Click_3aa6a739(ByVal e As Foxtable.ControlEventArgs)
        Dim DateTimePicker1 As Foxtable.WinForm.DateTimePicker = e.Form.Controls("DateTimePicker1")
        If DateTimePicker1.Value Is Nothing Then
            MsgBox("请选择期末结存日期!", MsgBoxStyle.Information, "提示")
            Return
        End If
        Dim headerTables As String = "出入库,库存盘点,库存调拨"
        Dim detailTables As String = "出入库明细,盘点明细,调拨明细"
        Dim cmd As New SQLCommand
        cmd.ConnectionName = "ckgl"
        Dim n As Integer = 0
        For Each str As String In headerTables.Split(","c)
            ' Detail rows are deleted before their headers because the subquery finds the 单号
            ' values in the header table. Reversing the order would leave the details behind.
            ' Tables are paired by position, e.g. 库存盘点 with 盘点明细.
            cmd.CommandText = "DELETE FROM [" & detailTables.Split(","c)(n) & "] WHERE 单号 IN (SELECT 单号 FROM " & str & " WHERE 日期 <= #" & DateTimePicker1.Value & "#)"
            cmd.ExecuteNonQuery()
            ' Header rows dated on or before the picked date are removed, with the date written as
            ' a #-delimited literal.
            cmd.CommandText = "DELETE FROM [" & str & "] WHERE 日期 <= #" & DateTimePicker1.Value & "#"
            cmd.ExecuteNonQuery()
            n = n + 1
        Next
        MsgBox("操作完毕!", MsgBoxStyle.Information, "提示")
        e.Form.Close()
    End Sub

    Public Sub SelectedIndexChanged_3d02d74e(ByVal e As Foxtable.ControlEventArgs)
        Dim SQLcm As SQLCommand = New SQLCommand
        SQLcm.ConnectionName = "ckgl"
        Dim str, str1 As String
        str1 = e.Form.Controls("ListBox1").value.Trim
        Dim tb As Foxtable.WinForm.TextBox = e.Form.Controls("TextBox5")
        Dim local As Foxtable.WinForm.Label = e.Form.Controls("Label7")
        ' Entries containing "－" neither save nor load prefixes.
        If Not str1.Contains("－") Then
            Dim ta As Foxtable.DataTable
            ' Label7 still names the previously selected entry, so its prefixes are replaced: old
            ' rows are deleted, then each TextBox5 line is inserted as one row.
            SQLcm.CommandText = "DELETE from [设置] where 名称 = '" & Replace(local.Text, "'", "''") & "'"
            SQLcm.ExecuteNonQuery()
            For i As Integer = 0 To tb.Lines.Length - 1
                SQLcm.CommandText = "Insert Into [设置] (名称,单据前缀) Values('" & Replace(local.Text, "'", "''") & "','" & Replace(tb.Lines(i), "'", "''") & "')"
                SQLcm.ExecuteNonQuery()
            Next
            ' The label now tracks the new name, so the next change saves under it.
            local.Text = str1
            SQLcm.CommandText = "Select 单据前缀 from [设置] where 名称 = '" & Replace(str1, "'", "''") & "'"
            ta = SQLcm.ExecuteReader()
            For Each tr As Foxtable.DataRow In ta.DataRows
                ' Each prefix is followed by CR LF; the last one is trimmed below, so saving adds no empty row.
                str = str & tr("单据前缀") & Chr(13) & Chr(10)
            Next
            ' With no rows, str is Nothing; the & "" turns it into an empty string before
            ' trimming.
            tb.Value = (str & "").TrimEnd(Chr(13), Chr(10))
        End If
    End Sub

    Public Sub CheckedChanged_3e5e1259(ByVal e As Foxtable.ControlEventArgs)
        Dim str As String = "DateTimePicker1,ComboBox4,TextBox2,ComboBox2,ComboBox5,TextBox3,ComboBox3,TextBox1,Button1,Button2,Button3"
        Dim bl As Boolean = e.Form.Controls("CheckBox1").Checked
        For Each strr As String In str.Split(","c)
            ' One checkbox enables or disables the listed controls and the editing of the 出入库明细
            ' view together.
            e.Form.Controls(strr).Enabled = bl
        Next
        Tables("查询表.出入库明细").AllowEdit = bl
    End Sub

End Module
