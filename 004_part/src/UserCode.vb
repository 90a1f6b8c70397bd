' Handles grid events for a transfer table. Editing the product code looks it up through the CKXPE
' procedure on the "ckgl" connection and fills the name, unit, spec and price. Each edit then
' recomputes the row amount and shows the table total in whichever transfer form is open. A cell
' button opens a picker form, and five columns get a locked background style. Text compare makes
' the string tests here ignore case.
Option Compare Text

Public Module UserCode

    Sub AfterEdit(ByVal e As Foxtable.RowColEventArgs)
        '事件调试请把本事件中代码移到【自定义】中执行
        Dim fo As Foxtable.WinForm.Form
        ' The add form is used when open; otherwise the edit form is assumed.
        If GlobalProperties.Forms("调拨加").Opened = True Then
            fo = GlobalProperties.Forms("调拨加")
        Else
            fo = GlobalProperties.Forms("调拨改")
        End If

        If e.Col.Name = "货品编码" Then
            Dim command As New Foxtable.SQLCommand
            command.ConnectionName = "ckgl"
            Dim productCode As String = e.Row("货品编码")
            ' Doubling single quotes keeps the code one string literal in the command.
            command.CommandText = "execute CKXPE '" & Replace(productCode, "'", "''") & "'"
            Dim dt As Foxtable.DataTable = command.ExecuteReader()
            If dt.DataRows.Count <> 0 Then
                e.Row("单号") = fo.Controls("TextBox2").value
                e.Row("品名") = dt.DataRows(0).Item("货品名称")
                e.Row("单位") = dt.DataRows(0).Item("计量单位")
                e.Row("规格") = dt.DataRows(0).Item("规格型号")
                e.Row("单价") = dt.DataRows(0).Item("入库参考价")
            Else
                ' No match: a blank code is silently accepted, a non-blank one is reported and
                ' cleared.
                If e.Row("货品编码") <> "" Then
                    MsgBox("录入的货品编码不存在!", MsgBoxStyle.OkOnly, "提示")
                    e.Row("货品编码") = ""
                End If
            End If

        End If

        ' Runs after any column edit, so changing price or quantity also refreshes the amount,
        ' e.g. 2.5 × 4 = 10.
        e.Row("金额") = e.Row("单价") * e.Row("数量")

        fo.Controls("TextBox4").value = "￥ " & e.Table.Compute("Sum(金额)") & " 元"


    End Sub

    Sub CellButtonClick(ByVal e As Foxtable.RowColEventArgs)

        If e.Col.Name = "货品编码" Then
            e.Cancel = True
            GlobalProperties.Forms("货品选择").Open(Integer.MaxValue, Integer.MaxValue)
        End If

    End Sub

    Sub CurrentChanged(ByVal e As Foxtable.TableEventArgs)

        ' Unlike AfterEdit, the total is only written when either form is actually open.
        If GlobalProperties.Forms("调拨加").Opened = True Or GlobalProperties.Forms("调拨改").Opened = True Then
            Dim fo As Foxtable.WinForm.Form
            If GlobalProperties.Forms("调拨加").Opened = True Then
                fo = GlobalProperties.Forms("调拨加")
            Else
                fo = GlobalProperties.Forms("调拨改")
            End If
            fo.Controls("TextBox4").value = "￥ " & e.Table.Compute("Sum(金额)") & " 元"

        End If

    End Sub

    '发布表格前加锁定背景色


    Sub DrawCell(ByVal e As Foxtable.DrawCellEventArgs)

        If e.Col.Name = "品名" Or e.Col.Name = "规格" Or e.Col.Name = "单位" Or e.Col.Name = "账面数量" Or e.Col.Name = "金额" Then
            e.Style = "锁定底色"
        End If

    End Sub

#Region " 用户代码 "

    '在此处添加自定义代码，修改代码后点击保存按钮即可生效

#End Region

End Module
