' Handles events for a stock-count table edited inside the "盘点加" or "盘点改" form. Editing 货品编码 looks
' the product up through procedure CKXPE on connection "ckgl" and fills the descriptive columns
' and 账面数量. Editing 调整后数量, 盈 or 亏 recomputes the other two, plus 类型 and 金额. Column totals go to
' the open form's TextBox3, TextBox5 and TextBox4.
Option Compare Text
Imports Foxtable

Public Module UserCode
    Sub AfterEdit(ByVal e As RowColEventArgs)

        Dim f As WinForm.Form
        ' Uses "盘点改" whenever "盘点加" is not open, without checking that "盘点改" is open.
        If GlobalProperties.Forms("盘点加").Opened = True Then
            f = GlobalProperties.Forms("盘点加")
        Else
            f = GlobalProperties.Forms("盘点改")
        End If


        If e.Col.Name = "货品编码" Then
            Dim command As New SQLCommand       '定义定位库对象
            command.ConnectionName = "ckgl" '指定要操作的定位库
            Dim productCode As String = e.Row("货品编码")
            ' Doubling single quotes lets the code sit inside a quoted SQL literal.
            command.CommandText = "execute CKXPE '" & Replace(productCode, "'", "''") & "'"
            Dim dt As DataTable = command.ExecuteReader
            ' Only the first returned row is used. Blanking an unknown code re-enters this
            ' handler, and the empty check then stops a second message.
            If dt.DataRows.Count <> 0 Then
                e.Row("单号") = f.Controls("TextBox2").value
                e.Row("品名") = dt.DataRows(0)("货品名称")
                e.Row("单位") = dt.DataRows(0)("计量单位")
                e.Row("规格") = dt.DataRows(0)("规格型号")
                e.Row("单价") = dt.DataRows(0)("入库参考价")
                e.Row("账面数量") = dt.DataRows(0)("当前库存")
            Else
                If e.Row("货品编码") <> "" Then
                    MsgBox("录入的货品编码不存在!", MsgBoxStyle.OkOnly, "提示")
                    e.Row("货品编码") = ""
                End If

            End If

        End If

        If e.Col.Name = "调整后数量" Then
            ' Example: with 账面数量 10, 调整后数量 7 and 单价 2, 亏 is 3 and 金额 is -6. Equal counts take the
            ' Else branch, giving 类型 "盘亏" with 亏 at 0.
            If e.Row("调整后数量") > e.Row("账面数量") Then
                e.Row("盈") = e.Row("调整后数量") - e.Row("账面数量")
                e.Row("亏") = 0
                e.Row("类型") = "盘盈"
                e.Row("金额") = e.Row("单价") * e.Row("盈")
            Else
                e.Row("盈") = 0
                e.Row("亏") = e.Row("账面数量") - e.Row("调整后数量")
                e.Row("类型") = "盘亏"
                e.Row("金额") = -(e.Row("单价") * e.Row("亏"))
            End If
        End If

        If e.Col.Name = "盈" Then
            ' Direct edits of 盈 or 亏 keep 调整后数量 equal to 账面数量 plus 盈 minus 亏.
            e.Row("调整后数量") = e.Row("账面数量") + e.Row("盈")
            e.Row("亏") = 0
            e.Row("类型") = "盘盈"
            e.Row("金额") = e.Row("单价") * e.Row("盈")

        End If

        If e.Col.Name = "亏" Then
            e.Row("调整后数量") = e.Row("账面数量") - e.Row("亏")
            e.Row("盈") = 0
            e.Row("类型") = "盘亏"
            e.Row("金额") = -(e.Row("单价") * e.Row("亏"))
        End If

        ' Totals are recomputed over the whole table after any edit.
        f.Controls("TextBox3").value = e.Table.Compute("Sum(盈)")
        f.Controls("TextBox5").value = e.Table.Compute("Sum(亏)")
        f.Controls("TextBox4").Value = "￥ " & e.Table.Compute("Sum(金额)") & " 元"

    End Sub

    Sub CellButtonClick(ByVal e As RowColEventArgs)

        If e.Col.Name = "货品编码" Then
            ' Cancelling suppresses the default button action, so only the selection form opens.
            e.Cancel = True
            GlobalProperties.Forms("货品选择").Open(Int32.MaxValue, Int32.MaxValue)
        End If

    End Sub
    Sub CurrentChanged(ByVal e As TableEventArgs)
        ' Totals are refreshed only when one of the two forms is open.
        If GlobalProperties.Forms("盘点加").Opened = True Or GlobalProperties.Forms("盘点改").Opened = True Then
            Dim f As WinForm.Form
            If GlobalProperties.Forms("盘点加").Opened = True Then
                f = GlobalProperties.Forms("盘点加")
            Else
                f = GlobalProperties.Forms("盘点改")
            End If

            f.Controls("TextBox3").value = e.Table.Compute("Sum(盈)")
            f.Controls("TextBox5").value = e.Table.Compute("Sum(亏)")
            f.Controls("TextBox4").Value = "￥ " & e.Table.Compute("Sum(金额)") & " 元"

        End If
    End Sub

    Sub DrawCell(ByVal e As DrawCellEventArgs)
        If e.Col.Name = "品名" Or e.Col.Name = "规格" Or e.Col.Name = "单位" Or e.Col.Name = "账面数量" Or e.Col.Name = "金额" Then
            e.Style = "锁定底色"
        End If

    End Sub


End Module
