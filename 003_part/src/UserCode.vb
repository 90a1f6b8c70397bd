' Refreshes 窗口1's detail grid from the ckgl connection when the current row of its first table
' changes, and gates a double-click that opens 库存商品改. CurrentChanged reads the selected 货品编码,
' picks a stored procedure from ComboBox1's text, binds the result to the second table and
' renumbers it.
Option Compare Text
'在此代码文件中编写公共函数和公共变量(可以添加新的代码文件输入更多代码)。如：
Imports Foxtable
Imports Foxtable.CustomWindow
Imports Foxtable.WinForm


Public Module UserCode


    Public Sub CurrentChanged(ByVal e As Foxtable.TableEventArgs)
        Dim SQL As New SQLCommand

        SQL.ConnectionName = "ckgl"
        Dim tb1 As Table
        Dim tb2 As Table
        tb1 = GlobalProperties.Tables("窗口1_Table1")
        tb2 = GlobalProperties.Tables("窗口1_Table2")
        If tb1.Count > 0 Then
            Dim dr1 As Foxtable.Row
            dr1 = tb1.Current
            Dim productCode As String
            productCode = dr1("货品编码")
            ' Doubling single quotes keeps a code such as A'1 inside its quoted literal as 'A''1'.
            productCode = Replace(productCode, "'", "''")
            Dim cb As Foxtable.WinForm.ComboBox
            cb = GlobalProperties.Forms("窗口1").Controls("ComboBox1")
            ' 近6笔 passes only the code to CYMXB; every other choice passes a start date to CYMXA,
            ' with 全部 using 1900-1-1 as an early lower bound.
            Select Case cb.Text
                Case "全部"
                    SQL.CommandText = "execute CYMXA '" & "1900-1-1" & "','" & productCode & "'"
                Case "近6笔"
                    SQL.CommandText = "execute CYMXB '" & productCode & "'"
                Case "近一月"
                    SQL.CommandText = "execute CYMXA '" & Today.AddMonths(-1) & "','" & productCode & "'"
                Case "近三月"
                    SQL.CommandText = "execute CYMXA '" & Today.AddMonths(-3) & "','" & productCode & "'"
                Case "近一年"
                    SQL.CommandText = "execute CYMXA '" & Today.AddYears(-1) & "','" & productCode & "'"
                Case "近三年"
                    SQL.CommandText = "execute CYMXA '" & Today.AddYears(-3) & "','" & productCode & "'"
            End Select
        Else
            ' With no rows in the first table, CYMXA receives an empty product code.
            SQL.CommandText = "execute CYMXA '" & "1900-1-1" & "','" & "" & "'"
        End If
        tb2.DataSource = SQL.ExecuteReader()

        ' Rows are zero-based, so row 0 gets 序号 "1", stored as text.
        For i As Integer = 1 To tb2.Count
            Dim dr As Row
            dr = tb2.Rows(i - 1)
            dr("序号") = "" & i
        Next
        tb2.AutoSizeCols(2)
    End Sub

    Public Sub DoubleClick(ByVal e As Foxtable.RowColEventArgs)
        ' The permission text must contain 商品添加.
        If GlobalProperties.Vars("权限").Contains("商品添加") = False Then
            MsgBox("无操作权限,请联系管理员!", MsgBoxStyle.Information, "提示")
            Exit Sub
        End If
        If e.Table.Count = 0 Then
            Exit Sub
        Else
            GlobalProperties.Forms("库存商品改").Open()
        End If
    End Sub

End Module
