' Event handlers for several warehouse forms. They share the "ckgl" SQL connection and a [设置]
' table in which the 单据前缀 column holds every setting, looked up by 名称 and 方向. They fill a settings
' form and two category trees, generate document numbers, fill Excel templates from form controls,
' insert transfer records, and toggle edit modes and rows on query tables. Option Compare Text
' makes string tests case-insensitive, so a stored "true" still matches "True".
Option Compare Text
Imports Foxtable
Imports Foxtable.WinForm

Partial Public Module UserCode

    ''' <summary>
    ''' Copies the document-number rules and global warning limits from [设置] into the settings
    ''' form's controls. It then rebuilds two trees, one from [单位树] and one from [货类树], from their
    ''' ID prefixes.
    ''' </summary>
    Public Sub AfterLoad_aaa815d0(ByVal e As FormEventArgs)
        Dim s As New SQLCommand
        s.ConnectionName = "ckgl"
        Dim Form As Form = e.Form
        s.CommandText = "Select 单据前缀 From [设置] WHERE 名称 = '单号规则' And 方向 = '1'"
        Form.Controls("TextBox1").value = s.ExecuteScalar
        s.CommandText = "Select 单据前缀 From [设置] WHERE 名称 = '单号规则' And 方向 = '2'"
        Form.Controls("TextBox2").value = s.ExecuteScalar
        s.CommandText = "Select 单据前缀 From [设置] WHERE 名称 = '单号规则' And 方向 = '盘点'"
        Form.Controls("TextBox3").value = s.ExecuteScalar
        s.CommandText = "Select 单据前缀 From [设置] WHERE 名称 = '单号规则' And 方向 = '调拨'"
        Form.Controls("TextBox4").value = s.ExecuteScalar
        s.CommandText = "Select 单据前缀 From [设置] WHERE 名称 = '全局参数' And 方向 = '上限预警'"
        ' Val turns the stored text into a number; text that does not start with digits gives 0.
        Form.Controls("NumericComboBox1").value = Val(s.ExecuteScalar)
        s.CommandText = "Select 单据前缀 From [设置] WHERE 名称 = '全局参数' And 方向 = '下限预警'"
        Form.Controls("NumericComboBox2").value = Val(s.ExecuteScalar)
        s.CommandText = "Select 单据前缀 From [设置] WHERE 名称 = '全局参数' And 方向 = '生成单号'"
        Form.Controls("CheckBox1").Checked = (s.ExecuteScalar = "True")
        Form = Nothing

        Dim t As WinForm.TreeView = e.Form.Controls("TreeView1")
        t.Nodes.Clear()
        ' Top-level rows have two-character IDs, each _ matching one character.
        s.CommandText = "Select * From [单位树] where 标题ID like '__' "
        Dim dt As DataTable = s.ExecuteReader
        For Each drTop As DataRow In dt.DataRows '循环节点
            Dim parentId As String = drTop("标题ID")
            Dim parentTitle As String = drTop("标题")
            Dim n As WinForm.TreeNode = t.Nodes.Add(parentId, parentTitle)
            ' A child's ID is its parent's ID plus two characters: parent "01" matches "0101" and
            ' "0102" but not "01" or "010101". Single quotes are doubled so the ID stays inside
            ' the SQL literal.
            s.CommandText = "Select * From [单位树] where 标题ID like '" & Replace(parentId, "'", "''") & "__' "
            ' Reassigning dt does not upset the outer loop, because For Each read dt.DataRows once
            ' when it began.
            dt = s.ExecuteReader
            For Each dr As DataRow In dt.DataRows
                Dim childId As String = dr("标题ID")
                Dim childTitle As String = dr("标题")
                n.Nodes.Add(childId, childTitle)
                s.CommandText = "Select * From [单位树] where 标题ID like '" & Replace(childId, "'", "''") & "__' "
                dt = s.ExecuteReader
            Next dr
        Next drTop

        t = e.Form.Controls("TreeView2")
        t.Nodes.Clear()
        s.CommandText = "Select * From [货类树] where 标题ID like '__' "
        dt = s.ExecuteReader
        For Each drTop As DataRow In dt.DataRows '循环节点
            Dim parentId As String = drTop("标题ID")
            Dim parentTitle As String = drTop("标题")
            Dim n As WinForm.TreeNode = t.Nodes.Add(parentId, parentTitle)
            s.CommandText = "Select * From [货类树] where 标题ID like '" & Replace(parentId, "'", "''") & "__' "
            dt = s.ExecuteReader
            For Each dr As DataRow In dt.DataRows '循环子节点
                Dim childId As String = dr("标题ID")
                Dim childTitle As String = dr("标题")
                n.Nodes.Add(childId, childTitle)
                s.CommandText = "Select * From [货类树] where 标题ID like '" & Replace(childId, "'", "''") & "__' "
                dt = s.ExecuteReader
            Next dr
        Next drTop
    End Sub

    ''' <summary>
    ''' Only users whose 权限 variable contains "Excel" get here. The handler shows or hides Panel4
    ''' and refills CheckListBox1 with every column of the 窗口1_Table4 table, all checked.
    ''' </summary>
    Public Sub Click_af621891(ByVal e As ControlEventArgs)
        If Vars("权限").Contains("Excel") = False Then
            MsgBox("无操作权限,请联系管理员!", vbInformation, "提示")
            Exit Sub
        End If

        ' The shared str4 variable holds the table suffix, which is then used to build the name
        ' "窗口1_Table4".
        Vars("str4") = "Table4"
        Dim t As Table = Tables("窗口1_" & Vars("str4"))
        Dim p4 As Panel = e.Form.Controls("Panel4")

        If t.DataTable.DataRows.Count > 0 Then
            p4.Visible = Not p4.Visible
            ' c tracks the index of the item just added, so SetItemChecked ticks that same item.
            Dim c As Integer = 0
            Dim c1 As CheckedListBox = e.Form.Controls("CheckListBox1")
            c1.Items.Clear()
            For Each col As DataCol In t.DataTable.DataCols
                c1.Items.Add(col.Name)
                c1.SetItemChecked(c, True)
                c = c + 1
            Next col
        Else
            MsgBox("表中无有数据!", vbInformation, "提示")
        End If
    End Sub

    ''' <summary>
    ''' When checked, 员工信息 becomes editable and the editor pane opens. The button caption is set to
    ''' the mode that the next click returns to.
    ''' </summary>
    Public Sub CheckedChanged_b0d1172d(ByVal e As ControlEventArgs)
        If e.Sender.Checked = True Then
            e.Sender.text = "浏览"
            Tables("查询表.员工信息").AllowEdit = True
            e.Form.Controls("SplitContainer1").Panel2Collapsed = False
        Else
            e.Sender.text = "编辑"
            Tables("查询表.员工信息").AllowEdit = False
            e.Form.Controls("SplitContainer1").Panel2Collapsed = True
        End If
    End Sub

    ''' <summary>
    ''' Fills an empty date with today, then builds a new count number when the global 生成单号 flag is
    ''' "True".
    ''' </summary>
    Public Sub ValueChanged_b17549e0(ByVal e As ControlEventArgs)
        If e.Sender.value Is Nothing Then
            e.Sender.value = Today
        End If
        Dim s As New SQLCommand
        s.ConnectionName = "ckgl"
        Dim r, prefix, datePattern, seqPattern, maxId As String
        s.CommandText = "select 单据前缀 From [设置] where 名称 = '全局参数' and 方向 = '生成单号'"
        r = s.ExecuteScalar
        If r = "True" Then
            ' This lookup filters only on 方向, so it takes the prefix of whichever row has 方向 =
            ' '盘点'.
            s.CommandText = "select 单据前缀 From [设置] where 方向 = '盘点'"
            prefix = s.ExecuteScalar
            s.CommandText = "select 单据前缀 From [设置] where 名称 = '单号规则' and 方向 = '1'"
            datePattern = s.ExecuteScalar
            s.CommandText = "select 单据前缀 From [设置] where 名称 = '单号规则' and 方向 = '2'"
            seqPattern = s.ExecuteScalar
            s.CommandText = "select IIF(ISNULL(MAX(_Identify)),0,MAX(_Identify)) From [库存盘点]"
            maxId = s.ExecuteScalar
            ' The number is the count prefix, then the picker date in the pattern from rule 1,
            ' then the highest row ID plus one in the pattern from rule 2. For example, highest
            ' ID 41 with pattern "000" gives "042". maxId arrives as text and VB converts it for the
            ' addition.
            e.Form.Controls("TextBox2").value = prefix & Format(e.Form.Controls("DateTimePicker1").value, datePattern) & Format(maxId + 1, seqPattern)
        End If
    End Sub

    ''' <summary>
    ''' Fills the transfer-slip template with the form's header values, saves a copy under Reports
    ''' and opens it. Both the template and at least one detail row must exist.
    ''' </summary>
    Public Sub Click_b23efe58(ByVal e As ControlEventArgs)
        If FileSys.FileExists(ProjectPath & "Attachments\货品调拨单.xls") Then
            If Tables("查询表.调拨明细").Count > 0 Then
                If e.Form.Controls("CheckBox2").Checked = True Then
                    ' Selects column 0 from the first row to the last, covering every row of the
                    ' detail table.
                    Tables("查询表.调拨明细").Select(0, 0, Tables("查询表.调拨明细").Rows.Count - 1, 0)
                End If
                Dim b1 As New XLS.Book(ProjectPath & "Attachments\货品调拨单.xls")
                Dim i As Integer = 0
                Dim s As String = "日期,单号,调入仓库,调出仓库,经办人,备注,金额合计"
                ' Control names and mark names are paired by position. The third control,
                ' ComboBox4, fills mark 调入仓库, so both lists must keep the same order and length
                ' (seven).
                For Each a As String In "DateTimePicker1,TextBox2,ComboBox4,ComboBox2,ComboBox3,TextBox1,TextBox4".Split(",")
                    b1.Marks.Add(s.Split(",")(i), e.Form.Controls(a).Value)
                    i = i + 1
                Next a
                b1.Build()
                b1.Save(ProjectPath & "Reports\货品调拨单.xls")
                Dim p As New Process
                p.File = ProjectPath & "Reports\货品调拨单.xls"
                p.Start()
            Else
                MsgBox("当前表无有记录!", vbInformation, "提示")
            End If
        Else
            MsgBox("找不到""货品调拨单.xls""模板!", vbInformation, "提示")
        End If
    End Sub

    ''' <summary>
    ''' Reloads the ComboBox3 list of non-blank employee names each time the pointer enters it, so
    ''' names added elsewhere appear without reopening the form.
    ''' </summary>
    Public Sub MouseEnter_b30e2518(ByVal e As ControlEventArgs)
        Dim s As New SQLCommand
        Dim dt As DataTable
        s.ConnectionName = "ckgl"
        Dim c3 As WinForm.ComboBox = e.Form.Controls("ComboBox3")
        s.CommandText = "Select 姓名 From [员工信息] where 姓名 <> ''"
        dt = s.ExecuteReader
        c3.Items.Clear()
        For Each dr As DataRow In dt.DataRows
            c3.Items.Add(dr("姓名"))
        Next
    End Sub

    ''' <summary>
    ''' Applies CheckBox1's state to the Enabled property of each named control and to editing of
    ''' 查询表.库存, turning the whole group on or off together.
    ''' </summary>
    Public Sub Click_b3fadb5e(ByVal e As ControlEventArgs)
        Dim b As Boolean
        Dim s As String = "TextBox1|TextBox2|TextBox3|TextBox11|ComboBox2|ComboBox3|ComboBox4|Button1|Button2|Button3"
        s = s & "|NumericComboBox1|NumericComboBox2|NumericComboBox3|NumericComboBox4"
        b = e.Form.Controls("CheckBox1").Checked
        For Each ss As String In s.Split("|")
            e.Form.Controls(ss).Enabled = b
        Next
        Tables("查询表.库存").AllowEdit = b
    End Sub

    Public Sub Click_b5e790b7(ByVal e As ControlEventArgs)
        Dim s_model As String
        ' The shared str100 variable picks the template: "出库" gives the issue slip, and any other
        ' value gives the purchase receipt.
        If Vars("str100") = "出库" Then
            s_model = "领用出库单.xls"
        Else
            s_model = "采购入库单.xls"
        End If
        If FileSys.FileExists(ProjectPath & "Attachments\" & s_model) Then
            If Tables("查询表.出入库明细").Count > 0 Then
                If e.Form.Controls("CheckBox2").Checked = True Then
                    Tables("查询表.出入库明细").Select(0, 0, Tables("查询表.出入库明细").Rows.Count - 1, 0)
                End If
                Dim b As New XLS.Book(ProjectPath & "Attachments\" & s_model)
                Dim i As Integer = 0
                Dim s As String = "日期,单号,仓库,对方单位,部门,类型,经办人,备注,金额合计"
                ' Nine controls pair by position with the nine mark names above. ComboBox5 fills
                ' 对方单位, for example.
                For Each a As String In "DateTimePicker1,TextBox2,ComboBox2,ComboBox5,TextBox3,ComboBox4,ComboBox3,TextBox1,TextBox4".Split(",")
                    b.Marks.Add(s.Split(",")(i), e.Form.Controls(a).Value)
                    i = i + 1
                Next a
                b.Build()
                b.Save(ProjectPath & "Reports\" & s_model)
                Dim p As New Process
                p.File = ProjectPath & "Reports\" & s_model
                p.Start()
            Else
                MsgBox("当前表无有记录!", vbInformation, "提示")
            End If
        Else
            MsgBox("找不到""" & s_model & """模板!", vbInformation, "提示")
        End If

    End Sub

    ''' <summary>
    ''' Only one warehouse message shows at a time. A record is inserted only when both warehouses
    ''' are chosen and differ.
    ''' </summary>
    Public Sub Click_b78736bb(ByVal e As ControlEventArgs)
        '调拨单明细账
        Dim s As New SQLCommand
        s.ConnectionName = "ckgl"

        With e.Form
            If .Controls("ComboBox2").Value Is Nothing Then
                MsgBox("请选择调出仓库!", vbInformation, "提示")
                .Controls("ComboBox2").Select()
            ElseIf .Controls("ComboBox4").Value Is Nothing Then
                MsgBox("请选择调入仓库!", vbInformation, "提示")
                .Controls("ComboBox4").Select()
            ElseIf .Controls("ComboBox4").Value = .Controls("ComboBox2").Value Then
                MsgBox("调入仓库和调出仓库不能相同!", vbInformation, "提示")
                .Controls("ComboBox4").Select()
            Else
                Dim a, ss, sa As String
                a = "DateTimePicker1,TextBox2,ComboBox2,ComboBox4,ComboBox3,TextBox1"
                ss = "Insert Into [库存调拨] (日期,单号,原仓库,目的仓库,经办人,商品摘要) "
                ss = ss & " Values ('@$0','@$1','@$2','@$3','@$4','@$5')"
                ' c starts at 0, so the six controls fill @$0 to @$5 in order. CStr turns a
                ' Nothing value into "", and doubled quotes keep values inside their literals.
                Dim c As Integer
                For Each sa In a.Split(",")
                    ss = ss.Replace("@$" & c, Replace(CStr(.Controls(sa).Value), "'", "''"))
                    c = c + 1
                Next

                s.CommandText = ss
                s.ExecuteNonQuery()
                ' Reloads only the transfer details whose 关联 is blank.
                DataTables("调拨明细").LoadFilter = "[关联] = ''"
                DataTables("调拨明细").Load(True)

                ' When CheckBox1 is checked, the form stays open for the next transfer: the fields
                ' are cleared and, if numbering is on, a fresh number is generated. Otherwise the
                ' form closes.
                If .Controls("CheckBox1").Checked = True Then
                    For Each sa In a.Split(",")
                        .Controls(sa).Value = ""
                    Next

                    s.CommandText = "select 单据前缀 From [设置] where 名称 = '全局参数' and 方向 = '生成单号'"
                    Dim r As String = s.ExecuteScalar
                    If r = "True" Then
                        s.CommandText = "select 单据前缀 From [设置] where 方向 = '调拨'"
                        Dim prefix As String = s.ExecuteScalar
                        s.CommandText = "select 单据前缀 From [设置] where 名称 = '单号规则' and 方向 = '1'"
                        Dim datePattern As String = s.ExecuteScalar
                        s.CommandText = "select 单据前缀 From [设置] where 名称 = '单号规则' and 方向 = '2'"
                        Dim seqPattern As String = s.ExecuteScalar
                        s.CommandText = "select IIF(ISNULL(MAX(_Identify)),0,MAX(_Identify)) From [库存调拨]"
                        Dim maxId As String = s.ExecuteScalar

                        ' Same scheme as the count number, but the highest ID comes from 库存调拨. The
                        ' new number is the one after the row just inserted.
                        .Controls("TextBox2").value = prefix & Format(.Controls("DateTimePicker1").value, datePattern) & Format(maxId + 1, seqPattern)
                    End If

                Else
                    .Close()
                End If
            End If
        End With

        '生成序号
        s.CommandText = "execute KCTP"
        ' This step sits outside the With block, so it runs in every branch, including after a
        ' validation message or after the form has closed.
        Dim t As Table = Tables("窗口1_Table6")
        t.DataSource = s.ExecuteReader()
        Dim r1 As Row
        ' Numbers the rows from 1 as text. Row index i - 1 gets "i", so the first row gets "1".
        For i As Integer = 1 To t.Count
            r1 = t.Rows(i - 1)
            r1("序号") = "" & i
        Next
        t.AutoSizeCols(2)
    End Sub

    Public Sub Click_b7cff5c4(ByVal e As ControlEventArgs)
        ' Position is below 0 when no row is current. In that case the user is asked to pick one,
        ' and nothing is deleted without confirmation.
        If Tables("查询表.库存").Position >= 0 Then
            If MsgBox("确认删除选中的仓库?", vbOKCancel + vbInformation, "提示") = vbOK Then
                Tables("查询表.库存").Current.Delete()
            End If
        Else
            MsgBox("请选定删除记录!", vbInformation, "提示")
        End If
    End Sub

End Module
