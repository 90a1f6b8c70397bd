' Copies the double-clicked goods row into the form named by Vars "str101": its code and name into
' that form's search boxes, or its goods fields into the current row of the table held in Vars
' "表". It then closes 货品选择.
Option Compare Text
Imports Foxtable

Public Module UserCode

    '双击明细数据时执行此方法
    '由于权限原因，禁止在此使用[Foxtable.Application.CurrentInput]
    '若要在此访问窗体或控件，请使用[Forms]对象，详细请参考帮助
    '请不要修改这一行上面的代码================================
    Sub DoubleClick(ByVal e As Foxtable.RowColEventArgs)
        Dim t As Table = e.Table
        Dim r1 As Row = t.Current
        ' With no rows, nothing is copied and the form stays open.
        If t.Count <> 0 Then
            If Vars.Var("str101") = "出入库查找" Or Vars.Var("str101") = "报表查找" Then
                Forms(Vars.Var("str101")).Controls("TextBox1").value = r1("货品编码")
                Forms(Vars.Var("str101")).Controls("TextBox2").value = r1("货品名称")

            Else
                Dim r As Foxtable.Row = Vars.Var("表").Current
                ' The order number comes from the calling form's TextBox2.
                r("单号") = Forms(Vars.Var("str101")).Controls("TextBox2").value
                r("货品编码") = r1("货品编码")
                r("品名") = r1("货品名称")
                r("单位") = r1("计量单位")
                r("规格") = r1("规格型号")
                r("单价") = r1("入库参考价")
                ' Only the 盘点明细 table also takes current stock as 账面数量.
                If Vars.Var("表").name = "查询表.盘点明细" Then r("账面数量") = r1("当前库存")
            End If
            Forms("货品选择").Close()
        End If

    End Sub

End Module
