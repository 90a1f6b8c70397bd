' Event handlers for Foxtable forms that work against the "ckgl" SQL connection. They fill grids
' from stored procedures and renumber them, refill combo boxes and two-level tree views when the
' mouse enters a control, save settings rows, fill an Excel template for a report, and step
' through or delete documents by 单号. Several handlers allow an action only when the shared
' Vars("权限") string contains a permission name. Vars("用户"), ("str1"), ("str100") and ("开关") carry
' state between handlers and forms. Option Compare Text makes = and Like comparisons on strings
' ignore case.
Option Compare Text

Imports System.IO
Imports Foxtable
Imports System.Threading

Partial Public Module UserCode

#Region "----用户自定义----"
    ''' <summary>
    ''' Switches to tab 5 and fills Table5 from stored procedure KCPD before checking the "调拨信息查看"
    ''' permission, so the grid is loaded first and hidden only when that permission is absent.
    ''' </summary>
    Sub Click_7499362c(ByVal e As Foxtable.ControlEventArgs)
        e.Form.Controls("TabControl1").SelectedIndex = 5

        Dim com As New SQLCommand
        com.ConnectionName = "ckgl"
        com.CommandText = "execute KCPD"
        Dim dt As Table = GlobalProperties.Tables("窗口1_Table5")
        dt.DataSource = com.ExecuteReader
        ' Writes 1-based row numbers as text: with three rows, 序号 becomes "1", "2" and "3", and i
        ' - 1 turns each into a 0-based row index.
        For i As Integer = 1 To dt.Count
            Dim rx As Row = dt.Rows(i - 1)
            rx.Item("序号") = "" & i
        Next
        dt.AutoSizeCols(2)

        ' Contains is a plain substring test, so any 权限 value that includes this text passes.
        If GlobalProperties.Vars.var("权限").Contains("调拨信息查看") = False Then
            e.Form.Controls("Table5").Visible = False
            MsgBox("无查看权限,请联系管理员!", MsgBoxStyle.Information, "提示")
        End If

    End Sub

    ''' <summary>
    ''' When checked, appends a blank row to the 往来单位 query table. When unchecked, flashes the
    ''' caption red and black twice, for about 900 ms in all.
    ''' </summary>
    Sub Click_75c07f15(ByVal e As Foxtable.ControlEventArgs)
        Dim ck As WinForm.CheckBox = e.Form.Controls("CheckBox1")
        If ck.Checked = True Then
            GlobalProperties.Tables("查询表.往来单位").Rows.AddNew()
        Else
            ck.ForeColor = System.Drawing.Color.Red
            ' DoEvents lets each colour paint before Sleep blocks the UI thread. Without it, only
            ' the final colour would show.
            System.Windows.Forms.Application.DoEvents()
            System.Threading.Thread.Sleep(300)
            ck.ForeColor = System.Drawing.Color.Black
            System.Windows.Forms.Application.DoEvents()
            System.Threading.Thread.Sleep(300)
            ck.ForeColor = System.Drawing.Color.Red
            System.Windows.Forms.Application.DoEvents()
            System.Threading.Thread.Sleep(300)
            ck.ForeColor = System.Drawing.Color.Black
        End If
    End Sub

    ''' <summary>
    ''' Writes seven settings into [设置] rows keyed by 名称 and 方向, reloads the local 设置 table, offers
    ''' to reopen 窗口1 so it uses the new values, then closes this form.
    ''' </summary>
    Sub Click_7607b983(ByVal e As Foxtable.ControlEventArgs)
        With e.Form
            ' Only lower-case "mm" is raised: "RKmm" becomes "RKMM".
            Dim prefixIn As String = .Controls("TextBox1").value.Replace("mm", "MM")
            Dim prefixOut As String = .Controls("TextBox2").value
            Dim prefixStocktake As String = .Controls("TextBox3").value
            Dim prefixTransfer As String = .Controls("TextBox4").value
            Dim upperWarning As Integer = .Controls("NumericComboBox1").value
            Dim lowerWarning As Integer = .Controls("NumericComboBox2").value
            ' The Checked Boolean is stored as the string "True" or "False".
            Dim autoNumber As String = .Controls("CheckBox1").Checked

            Dim com As New SQLCommand
            com.ConnectionName = "ckgl"
            ' Doubling single quotes keeps a prefix such as O'K inside its SQL literal as 'O''K'.
            com.CommandText = "UPDATE [设置] SET 单据前缀 = '" & Replace(prefixIn, "'", "''") & "' WHERE 名称 = '单号规则' And 方向 = '1'"
            com.ExecuteNonQuery()
            com.CommandText = "UPDATE [设置] SET 单据前缀 = '" & Replace(prefixOut, "'", "''") & "' WHERE 名称 = '单号规则' And 方向 = '2'"
            com.ExecuteNonQuery()
            com.CommandText = "UPDATE [设置] SET 单据前缀 = '" & Replace(prefixStocktake, "'", "''") & "' WHERE 名称 = '单号规则' And 方向 = '盘点'"
            com.ExecuteNonQuery()
            com.CommandText = "UPDATE [设置] SET 单据前缀 = '" & Replace(prefixTransfer, "'", "''") & "' WHERE 名称 = '单号规则' And 方向 = '调拨'"
            com.ExecuteNonQuery()
            ' The two warning limits are Integers, so they go into the same 单据前缀 column without
            ' quotes.
            com.CommandText = "UPDATE [设置] SET 单据前缀 = " & upperWarning & " WHERE 名称 = '全局参数' And 方向 = '上限预警'"
            com.ExecuteNonQuery()
            com.CommandText = "UPDATE [设置] SET 单据前缀 = " & lowerWarning & " WHERE 名称 = '全局参数' And 方向 = '下限预警'"
            com.ExecuteNonQuery()
            com.CommandText = "UPDATE [设置] SET 单据前缀 = '" & Replace(autoNumber, "'", "''") & "' WHERE 名称 = '全局参数' And 方向 = '生成单号'"
            com.ExecuteNonQuery()

        End With

        ' Load(True) re-reads 设置, so later reads in the client see the rows just updated.
        GlobalProperties.DataTables("设置").Load(True)

        If MsgBox("参数已更改,是否现在更新生效?", MsgBoxStyle.Information + MsgBoxStyle.OkCancel, "提示") = MsgBoxResult.Ok Then
            ' Closing and reopening 窗口1 rebuilds it with the new settings. Cancel leaves the open
            ' window on its old values.
            GlobalProperties.Forms("窗口1").Close()
            GlobalProperties.Forms("窗口1").Open()
        End If

        e.Form.Close()
    End Sub

    ''' <summary>
    ''' Runs on every mouse entry and rebuilds ComboBox4 from each 单位名称 whose 单位类型 is not empty.
    ''' Clear comes first so repeated entries don't stack duplicates.
    ''' </summary>
    Sub MouseEnter_7826a955(ByVal e As Foxtable.ControlEventArgs)
        Dim s As New SQLCommand
        s.ConnectionName = "ckgl"
        s.CommandText = "Select 单位名称 From [往来单位] where 单位类型 <> ''"
        Dim dt As DataTable = s.ExecuteReader
        Dim cbx As WinForm.ComboBox = e.Form.Controls("ComboBox4")
        cbx.Items.Clear()

        For Each r As DataRow In dt.DataRows
            cbx.Items.Add(r.Item("单位名称"))
        Next

    End Sub

    ''' <summary>
    ''' Same pattern as the unit list, filling ComboBox6 with non-empty names from 员工信息.
    ''' </summary>
    Sub MouseEnter_782ed6b1(ByVal e As Foxtable.ControlEventArgs)
        Dim s As New SQLCommand
        s.ConnectionName = "ckgl"
        s.CommandText = "Select 姓名 From [员工信息] where 姓名 <> ''"
        Dim dt As DataTable = s.ExecuteReader
        Dim cbx As WinForm.ComboBox = e.Form.Controls("ComboBox6")
        cbx.Items.Clear()

        For Each r As DataRow In dt.DataRows
            cbx.Items.Add(r.Item("姓名"))
        Next
    End Sub

    ''' <summary>
    ''' Needs the template file and at least one 盘点明细 row. Otherwise it shows the matching message
    ''' and builds nothing.
    ''' </summary>
    Sub Click_7894405c(ByVal e As Foxtable.ControlEventArgs)
        If GlobalProperties.FileSys.FileExists(GlobalProperties.ProjectPath & "Attachments\库存盘点单.xls") Then
            If GlobalProperties.Tables("查询表.盘点明细").Count > 0 Then

                If e.Form.Controls("CheckBox2").Checked Then
                    ' Selects from row 0, column 0 to the last row, column 0, which is the whole
                    ' first column.
                    GlobalProperties.Tables("查询表.盘点明细").Select(0, 0, GlobalProperties.Tables("查询表.盘点明细").Rows.Count - 1, 0)
                End If

                Dim book As New XLS.Book(GlobalProperties.ProjectPath & "Attachments\库存盘点单.xls")
                dim i as Integer
                ' Pairs control names with mark names by position: i starts at 0, so TextBox2
                ' feeds 单号 and TextBox4 feeds 金额合计. Both lists must keep the same length and
                ' order.
                For Each s As String In "DateTimePicker1,TextBox2,ComboBox2,ComboBox3,TextBox1,TextBox4".Split(",")
                    book.Marks.Add("日期,单号,仓库,经办人,备注,金额合计".Split(",")(i), e.Form.Controls(s).Value)
                    i +=1
                Next
                ' Build fills the marks. The result is saved to a fixed file under Reports,
                ' replacing any earlier one, and opened with Process.
                book.Build()
                book.Save(GlobalProperties.ProjectPath & "Reports\库存盘点单.xls")
                Dim p As New Process
                p.File = GlobalProperties.ProjectPath & "Reports\库存盘点单.xls"
                p.Start()
            Else
                MsgBox("当前表无有记录!", MsgBoxStyle.Information, "提示")
            End if
        Else
            MsgBox("找不到""库存盘点单.xls""模板!", MsgBoxStyle.Information, "提示")
        End If
    End Sub

    ''' <summary>
    ''' Shows TreeView1, gives it focus, and clears the value of the clicked control.
    ''' </summary>
    Sub Click_78eb601a(ByVal e As Foxtable.ControlEventArgs)
        e.Form.Controls("TreeView1").Visible = True
        e.Form.Controls("TreeView1").Select()
        e.Sender.value = ""
    End Sub

    ''' <summary>
    ''' Builds the tree only while it has no nodes, so only the first mouse entry queries 货类树. A
    ''' two-character 标题ID is a top-level node. A child's ID is its parent's ID plus exactly two
    ''' characters: "01" takes "0101" but not "01011".
    ''' </summary>
    Sub MouseEnter_78eb601a(ByVal e As Foxtable.ControlEventArgs)
        Dim t As WinForm.TreeView = e.Form.Controls("TreeView1")
        If t.Nodes.Count > 0 Then
        Else
            Dim com As New SQLCommand
            com.ConnectionName = "ckgl"
            t.Nodes.Clear()

            com.CommandText = "Select * From [货类树] where 标题ID like '__' "
            Dim dt As DataTable = com.ExecuteReader
            For Each r As DataRow In dt.DataRows
                Dim ID As String = r.Item("标题ID")
                Dim Text As String = r.Item("标题")
                Dim TN As WinForm.TreeNode = t.Nodes.Add(ID, Text)
                com.CommandText = "Select * From [货类树] where 标题ID like '" & Replace(ID, "'", "''") & "__' "
                dt = com.ExecuteReader
                For Each r1 As DataRow In dt.DataRows
                    ID = r1.Item("标题ID")
                    Text = r1.Item("标题")
                    TN.Nodes.Add(ID, Text)
                    com.CommandText = "Select * From [货类树] where 标题ID like '" & Replace(ID, "'", "''") & "__' "
                    dt = com.ExecuteReader
                Next
            Next
        End If
    End Sub

    ''' <summary>
    ''' Count is read once when the loop starts, so removing row 0 that many times empties the 调拨明细
    ''' query table before the form closes.
    ''' </summary>
    Sub Click_7a8d6ea7(ByVal e As Foxtable.ControlEventArgs)
        Dim dt As Table = GlobalProperties.Tables("查询表.调拨明细")
        dt.Focus()
        For i As Integer = 0 To dt.Count - 1
            dt.Rows.Remove(0)
        Next
        e.Form.Close()
    End Sub

    ''' <summary>
    ''' Creates one button-style radio button per 权限 row, five to a line, in 80×70 cells inside
    ''' Panel1 of 管理. index runs across all lines, so the names rad0, rad1 and so on follow the
    ''' DataRows order.
    ''' </summary>
    Sub AfterLoad_7b20edf6(ByVal e As Foxtable.FormEventArgs)

        Dim s As New SQLCommand
        s.ConnectionName = "ckgl"
        s.CommandText = "select 名称 From [权限]"
        Dim dt As DataTable = s.ExecuteReader
        dim i As Integer = dt.DataRows.Count
        dim index As Integer
        For m As Integer = 0 To Math.Ceiling(i / 5) - 1
            For n As Integer = 0 To IIf(m = Math.Ceiling(i / 5) - 1 And i Mod 5 <> 0, i mod 5 - 1, 4)
                Dim rad As WinForm.RadioButton = GlobalProperties.Forms("管理").CreateControl("rad" & index, ControlTypeEnum.RadioButton)
                rad.Text = dt.DataRows(index).Item("名称")
                rad.Left = 2 + n * 80
                rad.Top = m * 70
                rad.Width = 80
                rad.Height = 70
                rad.TextAlign = System.Drawing.ContentAlignment.BottomCenter
                rad.ImageFile = GlobalProperties.ProjectPath & "Images\ne.ico"
                rad.ImageAlign = System.Drawing.ContentAlignment.TopCenter
                rad.TextImageRelation = Windows.Forms.TextImageRelation.ImageAboveText
                rad.Appearance = Windows.Forms.Appearance.Button
                GlobalProperties.Forms("管理").Controls("Panel1").AddControl(rad)
                index = index + 1
            Next
        Next
        e.Form.Controls("rad0").Select()

    End Sub

    ''' <summary>
    ''' Closing the form resets Vars("用户") to "管理员", whatever button was chosen.
    ''' </summary>
    Sub BeforeClose_7b20edf6(ByVal e As Foxtable.FormEventArgs)
        GlobalProperties.Vars.var("用户") = "管理员"
    End Sub

    ''' <summary>
    ''' Reacts only to senders whose name contains "rad". It stores "radN,caption" in Vars("用户") and
    ''' shows the caption in TextBox1.
    ''' </summary>
    Sub Click_7b20edf6(ByVal e As Foxtable.ControlEventArgs)
        If e.Sender.name.Contains("rad") Then
            GlobalProperties.Vars.var("用户") = e.Sender.name & "," & e.Sender.text
            e.Form.Controls("TextBox1").value = e.Sender.text
        End If
    End Sub

    ''' <summary>
    ''' Requires "出库信息添加". It opens 出入库改 only when Table1 has rows; an empty grid does nothing, with
    ''' no message.
    ''' </summary>
    Sub Click_7b96aca1(ByVal e As Foxtable.ControlEventArgs)
        If GlobalProperties.Vars.var("权限").Contains("出库信息添加") = False Then
            MsgBox("无操作权限,请联系管理员!", MsgBoxStyle.Information, "提示")
            Exit Sub
        End If
        Dim dt As Table = GlobalProperties.Tables("窗口1_Table1")
        If dt.Count = 0 Then
        Else
            GlobalProperties.Forms("出入库改").Open

        End If
    End Sub

    Sub Click_7bd6416c(ByVal e As Foxtable.ControlEventArgs)
        e.Form.Controls("TreeView1").Visible = True
        e.Form.Controls("TreeView1").Select()
        e.Sender.value = ""
    End Sub

    ''' <summary>
    ''' Same lazy two-level build as the goods tree, but over 单位树. It also sets Vars("开关") to 1 once
    ''' the tree is built.
    ''' </summary>
    Sub MouseEnter_7bd6416c(ByVal e As Foxtable.ControlEventArgs)
        Dim t As WinForm.TreeView = e.Form.Controls("TreeView1")
        If t.Nodes.Count > 0 Then
        Else
            Dim com As New SQLCommand
            com.ConnectionName = "ckgl"
            t.Nodes.Clear()

            com.CommandText = "Select * From [单位树] where 标题ID like '__' "
            Dim dt As DataTable = com.ExecuteReader
            For Each r As DataRow In dt.DataRows
                Dim ID As String = r.Item("标题ID")
                Dim Text As String = r.Item("标题")
                Dim TN As WinForm.TreeNode = t.Nodes.Add(ID, Text)
                com.CommandText = "Select * From [单位树] where 标题ID like '" & Replace(ID, "'", "''") & "__' "
                dt = com.ExecuteReader
                For Each r1 As DataRow In dt.DataRows
                    ID = r1.Item("标题ID")
                    Text = r1.Item("标题")
                    TN.Nodes.Add(ID, Text)
                    com.CommandText = "Select * From [单位树] where 标题ID like '" & Replace(ID, "'", "''") & "__' "
                    dt = com.ExecuteReader
                Next
            Next
            GlobalProperties.Vars.var("开关") = 1
        End If
    End Sub

    ''' <summary>
    ''' Steps to the next document, in Table3 when str100 is "入库" and in Table4 otherwise. It
    ''' reloads that document's 出入库明细 rows and copies eight header fields into the form.
    ''' </summary>
    Sub Click_7bdfc999(ByVal e As Foxtable.ControlEventArgs)
        Dim com As New SQLCommand
        com.ConnectionName = "ckgl"
        Dim s As String
        If GlobalProperties.Vars.var("str100") = "入库" Then
            s = "Table3"
        Else
            s = "Table4"
        End If
        With e.Form
            Dim dx As Table = GlobalProperties.Tables("窗口1_" & s)
            ' Position is 0-based. On the last row the handler exits and changes nothing.
            If dx.Position = dx.Count - 1 Then Exit Sub
            dx.Position += 1
            Dim rx As Row = dx.Current
            GlobalProperties.Vars.var("str1") = rx("单号")
            Dim dt As Table = GlobalProperties.Tables("查询表.出入库明细")
            dt.Focus()
            Dim i As Integer
            ' Empties the query table before the filtered reload refills it.
            For i = 0 To dt.Count - 1
                dt.Rows.Remove(0)
            Next
            ' Resets i so it can index the field list below from 0.
            i = 0
            ' Appending "" turns a null 单号 into an empty string before quotes are doubled.
            GlobalProperties.DataTables("出入库明细").LoadFilter = "[单号] = '" & Replace(GlobalProperties.Vars.var("str1") & "", "'", "''") & "'"
            GlobalProperties.DataTables("出入库明细").Load(True)
            ' Controls and row fields pair by position, for example ComboBox5 with 对方单位.
            for each s1 As String in "DateTimePicker1,ComboBox4,TextBox2,ComboBox2,ComboBox5,TextBox3,ComboBox3,TextBox1".Split(",")
                .Controls(s1).Value = rx("日期,类型,单号,仓库名称,对方单位,部门,经办人,备注".Split(",")(i))
                i += 1
            Next

        End With
    End Sub

    ''' <summary>
    ''' Hides Panel4.
    ''' </summary>
    Sub Click_7da2edec(ByVal e As Foxtable.ControlEventArgs)
        e.Form.Controls("Panel4").Visible = False
    End Sub

    ''' <summary>
    ''' Needs "调拨信息添加" and a confirmation. It deletes the current 单号 from 库存调拨 and then from 调拨明细 as
    ''' two separate statements, then refills Table6 from KCTP and renumbers 序号.
    ''' </summary>
    Sub Click_7fb24ed8(ByVal e As Foxtable.ControlEventArgs)
        If GlobalProperties.Vars.var("权限").Contains("调拨信息添加") = False Then
            MsgBox("无操作权限,请联系管理员!", MsgBoxStyle.Information, "提示")
        Else
            Dim dt As Table = GlobalProperties.Tables("窗口1_Table6")
            If dt.Count > 0 Then
                If MsgBox("确认删除选中的记录?", MsgBoxStyle.Information + MsgBoxStyle.OkCancel, "提示") = MsgBoxResult.Ok Then
                    Dim r As Row = dt.Current
                    Dim com As New SQLCommand
                    com.ConnectionName = "ckgl"
                    com.CommandText = "DELETE FROM [库存调拨] WHERE 单号 = '" & Replace(r("单号") & "", "'", "''") & "'"
                    com.ExecuteNonQuery()
                    com.CommandText = "DELETE FROM [调拨明细] WHERE 单号 = '" & Replace(r("单号") & "", "'", "''") & "'"
                    com.ExecuteNonQuery()

                    com.CommandText = "execute KCTP"
                    dt.DataSource = com.ExecuteReader
                    For i As Integer = 1 To dt.Count
                        Dim rx As Row = dt.Rows(i - 1)
                        rx.Item("序号") = "" & i
                    Next
                    dt.AutoSizeCols(2)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Adds a 库存 row with TextBox2 as 货品编码. Only a Nothing value is rejected with the message.
    ''' </summary>
    Sub Click_802659f2(ByVal e As Foxtable.ControlEventArgs)

        With e.Form
            If .Controls("TextBox2").Value IsNot Nothing Then
                Dim rx As Row = GlobalProperties.Tables("查询表.库存").AddNew
                rx.Item("货品编码") = .Controls("TextBox2").Value
            Else
                MsgBox("货品编码不能为空!", MsgBoxStyle.Information, "提示")
            End If

        End With
    End Sub

#End Region


End Module
