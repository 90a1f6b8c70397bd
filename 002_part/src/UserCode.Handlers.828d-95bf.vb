' Event handlers for the stocktaking, stock-movement and export forms. They check permissions,
' save stocktaking headers over the "ckgl" connection, clear or refill form controls, build a
' two-level category tree on demand, and export a table to an Excel workbook with merged
' multi-level headers. Forms pass state to each other only through the global Vars collection:
' "权限" gates adding, "str101" records which form opened the product picker, "str4" names the table
' to export and "str100" selects which settings fill a combo box. Each database handler creates
' its own SQLCommand, so no command state is shared between handlers. Option Compare Text makes
' every string comparison here case-insensitive, including the "True" test for numbering and the
' header comparisons in the export.
Option Compare Text

Imports Foxtable.GlobalProperties

Partial Public Module UserCode

    ''' <summary>
    ''' 单击'新增'按钮时发生
    ''' </summary>
    Public Sub Click_828daf26(ByVal e As Foxtable.ControlEventArgs) '新增
        '-----------------------------------------------------------------------------------------
        '说明：当前所在的行对象可以通过e.Form.Table.DataRow获取
        '-----------------------------------------------------------------------------------------
        '在此处添加代码
        If Vars("权限").Contains("盘点信息添加") = False Then
            ' The add form opens only when the permission value contains "盘点信息添加"; otherwise only
            ' this notice is shown.
            MsgBox("无操作权限,请联系管理员!", MsgBoxStyle.Information, "提示")
        Else
            Forms("盘点加").Open()
        End If
    End Sub

    ''' <summary>
    ''' 单击'保存'按钮时发生
    ''' </summary>
    Public Sub Click_82ed6974(ByVal e As Foxtable.ControlEventArgs) '保存
        '-----------------------------------------------------------------------------------------
        '说明：当前所在的行对象可以通过e.Form.Table.DataRow获取
        '-----------------------------------------------------------------------------------------
        '在此处添加代码
        Dim sqlcommand1 As New Foxtable.SQLCommand
        ' Every query in this handler, including the insert, the scalar lookups and the final
        ' refresh, runs on this one command.
        sqlcommand1.ConnectionName = "ckgl"
        ' i starts at 0, so the parameters are named @p0 to @p4; it is reused later as the row
        ' counter for 序号.
        Dim i As Integer
        Dim str, sql, autoNumber, t, s, prefix, datePattern, seqPattern, maxId As String
        Dim f As Foxtable.WinForm.Form = e.Form
        ' A warehouse is required. With none chosen nothing is inserted, focus returns to the
        ' combo box, and only the list refresh at the end still runs.
        If f.Controls("ComboBox2").Value Is Nothing Then
            MsgBox("请选择仓库!", MsgBoxStyle.Information, "提示")
            f.Controls("ComboBox2").Select()
        Else
            '开始保存
            str = "DateTimePicker1,TextBox2,ComboBox2,ComboBox3,TextBox1"
            ' The placeholders are positional, so the order of the controls in str must match this
            ' column list: date, number, warehouse, handler, remark. Reordering either list moves
            ' values into the wrong columns.
            sql = "Insert Into [库存盘点] (日期,单号,仓库名称,经办人,备注) "
            sql = sql & " Values (?,?,?,?,?)"
            For Each s In str.Split(","c)
                ' Prefixing "" turns a Nothing value into an empty string, so every parameter is
                ' passed as text.
                sqlcommand1.Parameters.Add("@p" & i, "" & f.Controls(s).Value)
                i = i + 1
            Next
            sqlcommand1.CommandText = sql
            sqlcommand1.ExecuteNonQuery()
            ' The same command runs the lookups below, so the insert's parameters are removed
            ' before they run.
            sqlcommand1.Parameters.Clear()
            ' Reloads 盘点明细 with only the rows whose 关联 is empty.
            DataTables("盘点明细").LoadFilter = "[关联] = ''"
            DataTables("盘点明细").Load()
            '清空输入框
            If f.Controls("CheckBox1").Checked Then
                ' With CheckBox1 checked the form stays open for another entry: all five inputs
                ' are emptied and, when numbering is on, a new 单号 is proposed. Unchecked, the form
                ' closes instead.
                For Each t In str.Split(","c)
                    f.Controls(t).Value = ""
                Next
                '设置单号
                sqlcommand1.CommandText = "select 单据前缀 From [设置] where 名称 = '全局参数' and 方向 = '生成单号'"
                ' Numbering is on only when the stored value equals "True"; under Option Compare
                ' Text "true" also matches. If the query finds no row, the comparison is false and
                ' TextBox2 stays empty.
                autoNumber = sqlcommand1.ExecuteScalar()
                If autoNumber = "True" Then
                    sqlcommand1.CommandText = "select 单据前缀 From [设置] where 方向 = '盘点'"
                    prefix = sqlcommand1.ExecuteScalar()
                    sqlcommand1.CommandText = "select 单据前缀 From [设置] where 名称 = '单号规则' and 方向 = '1'"
                    datePattern = sqlcommand1.ExecuteScalar()
                    sqlcommand1.CommandText = "select 单据前缀 From [设置] where 名称 = '单号规则' and 方向 = '2'"
                    seqPattern = sqlcommand1.ExecuteScalar()
                    ' When the table has no rows, IIF/ISNULL turns the missing maximum into 0, so
                    ' the first sequence value is 1.
                    sqlcommand1.CommandText = "select IIF(ISNULL(MAX(_Identify)),0,MAX(_Identify)) From [库存盘点]"
                    maxId = sqlcommand1.ExecuteScalar()
                    ' The number is the prefix, then the date in datePattern, then the highest row ID
                    ' plus one in seqPattern. For example, a highest ID of "41" with pattern "000"
                    ' gives "042".
                    f.Controls("TextBox2").value = prefix & Format(f.Controls("DateTimePicker1").value, datePattern) & Format(maxId + 1, seqPattern)
                End If
            Else
                ' When "continue" is unchecked, the form closes, but the list refresh below still
                ' runs.
                f.Close()
            End If
        End If
        ' Only the local reference is released. The refresh that follows runs on every path
        ' through this handler.
        f = Nothing
        ' The result of the stored procedure KCPD replaces the data source of 窗口1_Table5.
        sqlcommand1.CommandText = "execute KCPD"
        With Tables("窗口1_Table5")
            .DataSource = sqlcommand1.ExecuteReader
            For i = 1 To .Count
                ' 序号 is rewritten as text from 1 to Count on each refresh, for example "1", "2"
                ' and "3" for three rows.
                .Rows(i - 1)("序号") = "" & i
            Next
            .AutoSizeCols(2)
        End With

    End Sub

    ''' <summary>
    ''' 单击'筛选'按钮时发生
    ''' </summary>
    Public Sub Click_835e3ebb(ByVal e As Foxtable.ControlEventArgs) '筛选
        '-----------------------------------------------------------------------------------------
        '说明：当前所在的行对象可以通过e.Form.Table.DataRow获取
        '-----------------------------------------------------------------------------------------
        '在此处添加代码
        Dim s As String
        ' Assigning "" empties each of the ten filter inputs. No query runs here.
        Dim str As String = "DateTimePicker1,DateTimePicker2,TextBox4,ComboBox4,ComboBox2,ComboBox5,ComboBox6,TextBox3,TextBox1,TextBox2"
        For Each s In str.Split(","c)
            e.Form.Controls(s).Value = ""
        Next
    End Sub

    ''' <summary>
    ''' 单击'新增'按钮时发生
    ''' </summary>
    Public Sub Click_854d65af(ByVal e As Foxtable.ControlEventArgs) '新增
        '-----------------------------------------------------------------------------------------
        '说明：当前所在的行对象可以通过e.Form.Table.DataRow获取
        '-----------------------------------------------------------------------------------------
        '在此处添加代码
        Dim f As Foxtable.WinForm.CheckBox
        f = e.Form.Controls("CheckBox1")
        ' CheckBox1 gates adding: a new 员工信息 row is added only while it is checked.
        If f.Checked Then
            Tables("查询表.员工信息").Rows.AddNew()
        Else
            ' Otherwise the checkbox text flashes red and black twice over about 900 ms. DoEvents
            ' before each Sleep lets the colour repaint, because Sleep blocks the UI thread.
            f.ForeColor = Color.Red
            Application.DoEvents()
            Threading.Thread.Sleep(300)
            f.ForeColor = Color.Black
            Application.DoEvents()
            Threading.Thread.Sleep(300)
            f.ForeColor = Color.Red
            Application.DoEvents()
            Threading.Thread.Sleep(300)
            f.ForeColor = Color.Black
        End If
    End Sub

    ''' <summary>
    ''' 单击'删除'按钮时发生
    ''' </summary>
    Public Sub Click_862ab8e3(ByVal e As Foxtable.ControlEventArgs) '删除
        '-----------------------------------------------------------------------------------------
        '说明：当前所在的行对象可以通过e.Form.Table.DataRow获取
        '-----------------------------------------------------------------------------------------
        '在此处添加代码
        '-----------------------------------------------------------------------------------------
        If Tables("查询表.出入库明细").Position >= 0 Then
            If MsgBox("确认删除选中的货品?", MsgBoxStyle.Information + MsgBoxStyle.OkCancel, "提示") = MsgBoxResult.Ok Then
                ' Only the current row is deleted, and only after the user clicks OK.
                Tables("查询表.出入库明细").Current.Delete()
            End If
        Else
            MsgBox("请选定删除记录!", MsgBoxStyle.Information, "提示")
        End If
    End Sub

    ''' <summary>
    ''' 单击'选择'按钮时发生
    ''' </summary>
    Public Sub Click_86ba2e73(ByVal e As Foxtable.ControlEventArgs) '选择
        '-----------------------------------------------------------------------------------------
        '说明：当前所在的行对象可以通过e.Form.Table.DataRow获取
        '-----------------------------------------------------------------------------------------
        '在此处添加代码
        '-----------------------------------------------------------------------------------------
        Vars("str101") = e.Form.Name
        ' The opening form's name is stored in Vars("str101") before Open, so code in 货品选择 can
        ' already read it while the picker loads.
        Forms("货品选择").Open()
    End Sub

    ''' <summary>
    ''' 单击'清除选择'按钮时发生
    ''' </summary>
    Public Sub Click_86e325a6(ByVal e As Foxtable.ControlEventArgs) '清除选择
        '-----------------------------------------------------------------------------------------
        '说明：当前所在的行对象可以通过e.Form.Table.DataRow获取
        '-----------------------------------------------------------------------------------------
        '在此处添加代码
        '-----------------------------------------------------------------------------------------
        Dim list As Foxtable.WinForm.CheckedListBox
        list = e.Form.Controls("CheckListBox1")
        ' Unchecks every item by index. An empty list runs the loop zero times.
        For i As Integer = 0 To list.Items.Count - 1
            list.SetItemChecked(i, False)
        Next i
    End Sub

    ''' <summary>
    ''' 单击窗体上的'关闭'按钮时发生
    ''' </summary>
    Public Sub Click_87daa1af(ByVal e As Foxtable.ControlEventArgs) '关闭
        '-----------------------------------------------------------------------------------------
        '说明：当前所在的行对象可以通过e.Form.Table.DataRow获取
        '-----------------------------------------------------------------------------------------
        '在此处添加代码
        '-----------------------------------------------------------------------------------------
        e.Form.Close()
    End Sub

    ''' <summary>
    ''' 单击'货品'按钮时发生
    ''' </summary>
    Public Sub Click_88ff26a0(ByVal e As Foxtable.ControlEventArgs) '货品
        '-----------------------------------------------------------------------------------------
        '说明：当前所在的行对象可以通过e.Form.Table.DataRow获取
        '-----------------------------------------------------------------------------------------
        '在此处添加代码
        '-----------------------------------------------------------------------------------------
        e.Form.Controls("TreeView1").Visible = True
        ' Shows the tree, gives it focus and empties TextBox3.
        e.Form.Controls("TreeView1").Select
        e.Form.Controls("TextBox3").value = ""
    End Sub

    ''' <summary>
    ''' 树节点在展开前
    ''' </summary> 
    ''' <remarks>
    ''' 当控件事件委托模板中的参数e的Form为非复用窗体时，才可用e.Form访问当前窗体
    ''' </remarks>
    Public Sub BeforeExpandNode_8a859850(ByVal e As Foxtable.TreeViewEventArgs)
        '-----------------------------------------------------------------------------------------
        '说明：Form为非复用窗体时，可用e.Form访问当前窗体
        '当前节点以及当前行对象可以分别通过e.Node以及e.Form.Table.DataRow获取
        '-----------------------------------------------------------------------------------------
        '在此处添加代码
        Dim mytr As Foxtable.WinForm.TreeView
        mytr = e.Form.Controls("TreeView2")
        Dim Node As Foxtable.WinForm.TreeNode = e.Node
        Dim n, key As String
        ' The children are cleared before rebuilding, so expanding the same node again does not
        ' duplicate them.
        Node.Nodes.Clear()
        '绑定层数据源
        Dim sql As New Foxtable.SQLCommand
        sql.ConnectionName = "ckgl"

        ' In LIKE, each "_" matches exactly one character, so this finds IDs that are the parent's
        ' ID plus two characters: parent "01" matches "0102" but not "010203". Two levels are
        ' loaded per expansion.
        sql.CommandText = "Select * From [货类树] where 标题ID like '" & Node.Name & "__' "
        Dim dsLevel2 As Foxtable.DataTable = sql.ExecuteReader
        Dim dr, drSon As Foxtable.DataRow
        For Each dr In dsLevel2.DataRows
            key = dr("标题ID")
            n = dr("标题")
            Dim child As Foxtable.WinForm.TreeNode = Node.Nodes.Add(key, n)
            ' One extra query runs for each child to attach its own children, so children already
            ' carry their sub-nodes when shown.
            sql.CommandText = "Select * From [货类树] where 标题ID like '" & key & "__' "
            Dim dsLevel3 As Foxtable.DataTable = sql.ExecuteReader
            '绑定子项数据
            For Each drSon In dsLevel3.DataRows
                key = drSon("标题ID")
                n = drSon("标题")
                child.Nodes.Add(key, n)
            Next
        Next
    End Sub

    ''' <summary>
    ''' 单击'取消'按钮时发生
    ''' </summary>
    Public Sub Click_91384377(ByVal e As Foxtable.ControlEventArgs) '取消
        '-----------------------------------------------------------------------------------------
        '说明：当前所在的行对象可以通过e.Form.Table.DataRow获取
        '-----------------------------------------------------------------------------------------
        '在此处添加代码
        e.Form.Close()
    End Sub

    ''' <summary>
    ''' 当鼠标进入控件区域时发生
    ''' </summary>
    Public Sub MouseEnter_92ab0baa(ByVal e As Foxtable.ControlEventArgs)
        '-----------------------------------------------------------------------------------------
        '说明：当前所在的行对象可以通过e.Form.Table.DataRow获取
        '-----------------------------------------------------------------------------------------
        '在此处添加代码
        Dim sqlcommand1 As New Foxtable.SQLCommand
        ' The warehouse list is re-read every time the pointer enters, and Items is cleared first
        ' so entries are not duplicated. Rows with an empty 库名 are left out.
        sqlcommand1.ConnectionName = "ckgl"
        Dim sql As String
        sql = "Select 库名 From [仓库信息] where 库名 <> ''"
        sqlcommand1.CommandText = sql
        Dim datatable2 As Foxtable.DataTable
        datatable2 = sqlcommand1.ExecuteReader
        Dim combobox3 As Foxtable.WinForm.ComboBox
        combobox3 = e.Form.Controls("ComboBox3")
        Dim dr As Foxtable.DataRow
        combobox3.Items.Clear()
        For Each dr In datatable2.DataRows
            combobox3.Items.Add(dr("库名"))
        Next
    End Sub

    ''' <summary>
    ''' 单击'新增'按钮时发生
    ''' </summary>
    Public Sub Click_92ce7781(ByVal e As Foxtable.ControlEventArgs) '新增
        '-----------------------------------------------------------------------------------------
        '说明：当前所在的行对象可以通过e.Form.Table.DataRow获取
        '-----------------------------------------------------------------------------------------
        '在此处添加代码
        '-----------------------------------------------------------------------------------------
        Tables("查询表.出入库明细").AddNew()
    End Sub

    ''' <summary>
    ''' 单击'导出Excel表'按钮时发生
    ''' </summary>
    Public Sub Click_9383bf27(ByVal e As Foxtable.ControlEventArgs) '导出Excel表
        '-----------------------------------------------------------------------------------------
        '说明：当前所在的行对象可以通过e.Form.Table.DataRow获取
        '-----------------------------------------------------------------------------------------
        '在此处添加代码
        Dim combobox1 As Foxtable.WinForm.NumericComboBox = e.Form.Controls("NumericComboBox1")
        Dim list As Foxtable.WinForm.CheckedListBox = e.Form.Controls("CheckListBox1")
        Dim rdocheck As Foxtable.WinForm.RadioButton = e.Form.Controls("RadioButton1")
        Dim t As Foxtable.Table
        ' The exported table name is "窗口1_" plus Vars("str4"); for example "Table5" gives
        ' "窗口1_Table5".
        t = Tables("窗口1_" & Vars("str4"))
        Dim color1 As Foxtable.WinForm.ColorLabel = e.Form.Controls("ColorLabel1")
        Dim color2 As Foxtable.WinForm.ColorLabel = e.Form.Controls("ColorLabel2")

        ' The count of merge columns may not exceed the number of data columns.
        If combobox1.Value > t.DataTable.DataCols.Count Then
            MsgBox("合并列数不能大于表列数!", MsgBoxStyle.Information, "提示")
            Exit Sub
        End If

        Dim dt As Foxtable.DataTable
        dt = t.DataTable
        ' The blank row acts as a sentinel. Its differing value closes the last real group of
        ' equal cells so that group is merged. Its own sheet row is removed before saving.
        dt.AddNew(1) '添加一行空行
        Dim RowHeight1 As Integer = e.Form.Controls("NumericComboBox2").value
        Dim RowHeight2 As Integer = e.Form.Controls("NumericComboBox3").value
        Dim itm, lastitm As String
        Dim m, i, mrow, part, MaxSCount, MaxACount, charCode, headerWidth As Integer
        Dim strSplit, s, aSplit, last As String
        Dim last1, last2 As Integer
        Dim prevHeaders As String
        ' Ten underscores split into empty parts, so the first column finds no header text to
        ' match and never merges leftward.
        prevHeaders = "__________"
        Dim dlg As New SaveFileDialog
        '设置
        dlg.Filter = "Excel文件|*.xls"
        dlg.InitialDirectory = ProjectPath

        If dlg.ShowDialog() = Windows.Forms.DialogResult.OK Then
            Dim book As New Foxtable.XLS.Book
            Dim sheet As Foxtable.XLS.Sheet
            Dim Sou1style, Tg1style As Foxtable.XLS.Style
            sheet = book.Sheets(0)
            ' Sou1style is used for data cells and Tg1style for header cells. Both get thin
            ' borders in ColorLabel2's colour with the same alignment, and headers are also filled
            ' with ColorLabel1's colour.
            Sou1style = book.NewStyle
            Tg1style = book.NewStyle
            Sou1style.BorderTop = 1
            Sou1style.BorderBottom = 1
            Sou1style.BorderLeft = 1
            Sou1style.BorderRight = 1
            Sou1style.BorderColorTop = color2.Color
            Sou1style.BorderColorBottom = color2.Color
            Sou1style.BorderColorLeft = color2.Color
            Sou1style.BorderColorRight = color2.Color
            Sou1style.AlignHorz = 2
            Sou1style.AlignVert = 1

            Tg1style.BorderTop = 1
            Tg1style.BorderBottom = 1
            Tg1style.BorderLeft = 1
            Tg1style.BorderRight = 1
            Tg1style.BorderColorTop = color2.Color
            Tg1style.BorderColorBottom = color2.Color
            Tg1style.BorderColorLeft = color2.Color
            Tg1style.BorderColorRight = color2.Color
            Tg1style.AlignHorz = 2
            Tg1style.AlignVert = 1
            Tg1style.BackColor = color1.Color
            '循环每个TABLE的列获得最大号数
            For Each col As Foxtable.DataCol In dt.DataCols
                strSplit = strSplit & "," & col.Name
                MaxSCount = Math.Max(MaxSCount, col.Name.Split("_").Length - 1)
            Next
            '循环每一列
            For Each col As Foxtable.DataCol In dt.DataCols
                ' m is both the column index and the CheckListBox1 item index, so the list items
                ' must follow the column order. An unchecked column keeps its sheet column but
                ' gets width 0.
                If list.GetItemChecked(m) Then   '-------------如果这一列被选中的话
                    ' The padding yields empty parts for header levels that a shorter name does
                    ' not have.
                    aSplit = col.Name & "__________"
                    ' Estimates the display width of only the top header level: ASCII characters
                    ' count 1 and others count 2. For example "入库" counts 4 and "Qty" counts 3.
                    ' Non-ASCII Asc values, including negative ones, fall into the width-2 branch.
                    For i = 1 To Len(aSplit.Split("_")(0)) '最后名字里是否有汉语
                        charCode = Asc(Mid(aSplit, i, 1))
                        If charCode >= 0 And charCode < 128 Then
                            headerWidth = headerWidth + 1
                        Else
                            headerWidth = headerWidth + 2
                        End If
                    Next

                    MaxACount = Math.Max(MaxACount, headerWidth)
                    ' Header level i is written to sheet row i, from row 0 down to MaxSCount.
                    For i = 0 To MaxSCount   '以最大号数循环
                        '-----------设置行可见区域
                        If RowHeight1 > 0 Then
                            sheet.Rows(i).Height = RowHeight1 '设置行可见高度
                        End If
                        sheet(i, m).Value = aSplit.Split("_")(i)
                        sheet(i, m).Style = Tg1style
                        ' prevHeaders begins with the previous column's padded name, so this compares
                        ' header level i with the same level of the column to the left. A
                        ' non-empty match merges across; the span is how often that text occurs in
                        ' strSplit. For example, "入库_数量" followed by "入库_金额" merges "入库" over two
                        ' columns.
                        If (prevHeaders.Split("_")(i) = aSplit.Split("_")(i) And prevHeaders.Split("_")(i) <> "") And m < dt.DataCols.Count And (m < 2 OrElse sheet(i, m - 2).Value <> aSplit.Split("_")(i)) Then
                            ' strSplit holds every column name, checked or not, so the merge span
                            ' also covers zero-width unchecked columns that share the text.
                            s = strSplit.Replace(aSplit.Split("_")(i), "@")
                            ' The span is found by replacing the text with "@" in the comma-joined
                            ' names and counting the removed characters. Because this matches
                            ' substrings, the text can also be counted inside longer names. Only the
                            ' group's second column merges, where the group starts.
                            sheet.MergeCell(i, m - 1, 1, Len(s) - Len(s.Replace("@", ""))) '以最大号数限定合并数
                        End If
                    Next
                    ' Data rows start at MaxSCount + 1, just below the header rows.
                    last1 = MaxSCount
                    For Each row As Foxtable.DataRow In dt.DataRows '列的内容写入
                        ' last2 uses the same width estimate per cell and is reset after each row,
                        ' so MaxACount ends as the widest cell or header.
                        last = row(col)
                        For i = 1 To Len(last)
                            charCode = Asc(Mid(last, i, 1))
                            If charCode >= 0 And charCode < 128 Then
                                last2 = last2 + 1
                            Else
                                last2 = last2 + 2
                            End If
                        Next

                        MaxACount = Math.Max(MaxACount, last2) '获取最大长度
                        '------ ------写入内容--- ------

                        last1 = last1 + 1
                        sheet(last1, m).Value = last
                        sheet(last1, m).Style = Sou1style '设置边框
                        '判断是否方向是行 
                        itm = ""
                        ' When RadioButton1 is checked and m > 1, the comparison key joins sheet
                        ' columns 1 to m of this row, so a cell merges vertically only where the
                        ' columns to its left also match. Column 0 is not included.
                        If m > 1 And rdocheck.Checked Then
                            For i = 1 To m
                                itm = itm & sheet(last1, i).Value
                            Next
                            last = itm
                        End If

                        '----------列合并---------
                        '默认开始列   
                        'MaxSCount   ------循环了几次  -------标题行
                        '如果循环次数小于选中列,相连的行有相同内容就合并列
                        If m <= combobox1.Value Then
                            ' A group ends when the value changes or on the last data row. Example
                            ' for values A, A and then the blank sentinel: the second A only
                            ' raises part to 2, and the blank closes the group with
                            ' MergeCell(start row, m, 2, 1). Groups of "" or "0" are never merged.
                            If lastitm <> last OrElse last1 - MaxSCount = dt.DataRows.Count Then
                                If lastitm = last Then
                                    part = part + 1 ' 内容是相同的计数
                                End If
                                If part <> 0 Then
                                    If lastitm <> "" AndAlso lastitm <> "0" Then '空写行,就是空行,不合并
                                        '合并----(开始行号,列号,合并行数,合并列数)
                                        sheet.MergeCell(mrow, m, part, 1)
                                    End If
                                End If
                                lastitm = last
                                mrow = last1
                                part = 1
                            Else
                                part = part + 1
                            End If
                        End If
                        '-----------设置行可见区域
                        If RowHeight2 > 0 Then
                            sheet.Rows(last1).Height = RowHeight2 '设置行可见高度
                        End If
                        last2 = 0
                    Next
                    ' A name with fewer levels leaves the bottom header cell empty. Its last
                    ' header cell is then merged down to header row MaxSCount.
                    If sheet(MaxSCount, m).Value = "" Then
                        ' Example: with MaxSCount 1, the name "备注" splits into one part, so its
                        ' header merges from row 0 over 1 + 2 − 1 = 2 rows.
                        sheet.MergeCell(col.Name.Split("_").Length - 1, m, MaxSCount + 2 - col.Name.Split("_").Length, 1)
                    End If
                    ' The column width is the widest estimated character count times 9.3.
                    sheet.Cols(m).Width = MaxACount * 9.3
                Else
                    ' Width 0 hides an unchecked column while keeping sheet column indexes aligned
                    ' with table column indexes.
                    sheet.Cols(m).Width = 0
                End If
                ' Prepending puts the latest aSplit at the start of prevHeaders. For an unchecked
                ' column aSplit is not reassigned, so the previous checked column's name repeats.
                prevHeaders = aSplit & prevHeaders '缓存表头的值
                MaxACount = 0
                headerWidth = 0
                m = m + 1
            Next
            ' last1 ends on the sheet row of the blank sentinel row, which is removed here.
            sheet.Rows.RemoveAt(last1)
            ' The filter hides rows whose 序号 is not above 0, including the blank row added for the
            ' export.
            t.Filter = "[序号] > 0"
            Dim file As String = dlg.FileName
            book.Save(file)
            ' The saved workbook is opened with its associated program only if the user clicks OK.
            If MsgBox("导出完成!是否打开导出的Excel文件?", MsgBoxStyle.Information + MsgBoxStyle.OkCancel, "提示") = MsgBoxResult.Ok Then
                Dim p As New Foxtable.Process
                p.File = file
                p.Start()
            End If
        Else
            ' Without a file the blank row added above is taken out again.
            dt.DataRows(dt.DataRows.Count - 1).Delete()
        End If
    End Sub

    ''' <summary>
    ''' 当鼠标进入控件区域时发生
    ''' </summary>
    Public Sub MouseEnter_94456d72(ByVal e As Foxtable.ControlEventArgs)
        '-----------------------------------------------------------------------------------------
        '说明：当前所在的行对象可以通过e.Form.Table.DataRow获取
        '-----------------------------------------------------------------------------------------
        '在此处添加代码
        Dim sqlcommand1 As New Foxtable.SQLCommand
        sqlcommand1.ConnectionName = "ckgl"
        Dim sql As String
        ' Only settings whose 方向 equals Vars("str100") are listed, in ord order. "" & turns a
        ' missing value into an empty string.
        sql = "Select 名称 From [设置] where 方向 = ? ORDER BY ord"
        sqlcommand1.Parameters.Add("@方向", "" & Vars("str100"))
        sqlcommand1.CommandText = sql
        Dim datatable2 As Foxtable.DataTable
        datatable2 = sqlcommand1.ExecuteReader
        Dim combobox4 As Foxtable.WinForm.ComboBox
        combobox4 = e.Form.Controls("ComboBox4")
        Dim dr As Foxtable.DataRow
        combobox4.Items.Clear()
        For Each dr In datatable2.DataRows
            combobox4.Items.Add(dr("名称"))
        Next
    End Sub

    ''' <summary>
    ''' 当鼠标进入控件区域时发生
    ''' </summary>
    Public Sub MouseEnter_95628d23(ByVal e As Foxtable.ControlEventArgs)
        '-----------------------------------------------------------------------------------------
        '说明：当前所在的行对象可以通过e.Form.Table.DataRow获取
        '-----------------------------------------------------------------------------------------
        '在此处添加代码
        Dim sqlcommand1 As New Foxtable.SQLCommand
        sqlcommand1.ConnectionName = "ckgl"
        Dim sql As String
        sql = "Select 库名 From [仓库信息] where 库名 <> ''"
        sqlcommand1.CommandText = sql
        Dim datatable2 As Foxtable.DataTable
        datatable2 = sqlcommand1.ExecuteReader
        Dim combobox3 As Foxtable.WinForm.ComboBox
        ' Despite the variable name, this fills ComboBox2 with the same warehouse list used for
        ' ComboBox3 above.
        combobox3 = e.Form.Controls("ComboBox2")
        Dim dr As Foxtable.DataRow
        combobox3.Items.Clear()
        For Each dr In datatable2.DataRows
            combobox3.Items.Add(dr("库名"))
        Next
    End Sub

    ''' <summary>
    ''' 单击'返回'按钮时发生
    ''' </summary>
    Public Sub Click_95bfe8d5(ByVal e As Foxtable.ControlEventArgs) '返回
        '-----------------------------------------------------------------------------------------
        '说明：当前所在的行对象可以通过e.Form.Table.DataRow获取
        '-----------------------------------------------------------------------------------------
        '在此处添加代码
        '-----------------------------------------------------------------------------------------
        Dim i As Integer
        With Tables("查询表.盘点明细")
            .Focus()
            ' Count is read once when the loop starts. Removing index 0 that many times empties
            ' the table, because each removal moves the next row to index 0.
            For i = 0 To .Count - 1
                .Rows.Remove(0)
            Next
        End With
        e.Form.Close()
    End Sub

End Module
