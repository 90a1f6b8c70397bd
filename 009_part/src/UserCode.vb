Option Compare Text

' The table events of 出入库明细 on the slip forms 出入库加 and 出入库改, as 004_part gives them to 调拨明细.
Public Module UserCode

    ''' <summary>The open slip form: 出入库加, or else 出入库改.</summary>
    Private Function 单据窗口() As Foxtable.WinForm.Form
        If GlobalProperties.Forms("出入库加").Opened = True Then Return GlobalProperties.Forms("出入库加")
        Return GlobalProperties.Forms("出入库改")
    End Function

    Sub AfterEdit(ByVal e As Foxtable.RowColEventArgs)
        Dim fo As Foxtable.WinForm.Form = 单据窗口()

        If e.Col.Name = "货品编码" Then
            Dim command As New Foxtable.SQLCommand
            command.ConnectionName = "ckgl"
            Dim productCode As String = e.Row("货品编码")
            command.CommandText = "execute CKXPE '" & Replace(productCode, "'", "''") & "'"
            Dim dt As Foxtable.DataTable = command.ExecuteReader()
            If dt.DataRows.Count <> 0 Then
                e.Row("单号") = fo.Controls("TextBox2").value
                e.Row("品名") = dt.DataRows(0).Item("货品名称")
                e.Row("单位") = dt.DataRows(0).Item("计量单位")
                e.Row("规格") = dt.DataRows(0).Item("规格型号")
                e.Row("单价") = dt.DataRows(0).Item("入库参考价")
            ElseIf e.Row("货品编码") <> "" Then
                MsgBox("录入的货品编码不存在!", MsgBoxStyle.OkOnly, "提示")
                e.Row("货品编码") = ""
            End If
        End If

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
        ' The total is written only while one of the two slip forms is open.
        If GlobalProperties.Forms("出入库加").Opened = True Or GlobalProperties.Forms("出入库改").Opened = True Then
            单据窗口().Controls("TextBox4").value = "￥ " & e.Table.Compute("Sum(金额)") & " 元"
        End If
    End Sub

End Module
