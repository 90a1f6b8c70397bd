' Event handlers for a Foxtable form. A toggle switches editing of the warehouse query table and
' the SplitContainer1 lower panel, and selecting items in CheckListBox2 redraws Chart1 with the
' stock of those items from the "ckgl" connection.
Imports System.Drawing
Imports Foxtable

Partial Public Module UserCode

    Public Sub CheckedChanged_51d43720(ByVal e As Foxtable.ControlEventArgs)
        ' Checked allows editing and shows Panel2. Unchecked disallows editing and collapses
        ' Panel2, and the caption changes with each state.
        If e.Sender.Checked Then
            e.Sender.text = "浏览"
            GlobalProperties.Tables("查询表.仓库信息").AllowEdit = True
            e.Form.Controls("SplitContainer1").Panel2Collapsed = False
        Else
            e.Sender.text = "编辑"
            GlobalProperties.Tables("查询表.仓库信息").AllowEdit = False
            e.Form.Controls("SplitContainer1").Panel2Collapsed = True

        End If
    End Sub
    Public Sub SelectedIndexChanged_523a427c(ByVal e As Foxtable.ControlEventArgs)
        Dim clb As Foxtable.WinForm.CheckedListBox
        clb = e.Form.Controls("CheckListBox2")
        ' Selection changes that happen while the list lacks focus are ignored, so the chart is
        ' left unchanged.
        If clb.Focused = True Then
            Dim cmd As New Foxtable.SQLCommand
            cmd.ConnectionName = "ckgl"
            Dim cht As Foxtable.WinForm.Chart
            cht = GlobalProperties.Forms("窗口1").Controls("Chart1")
            cht.SeriesList.Clear()
            cht.ChartType = Foxtable.ChartTypeEnum.Line
            cht.VisualEffect = True
            Dim s As Foxtable.WinForm.ChartSeries
            s = cht.SeriesList.Add
            cht.AxisY.Min = -100
            cht.AxisY.Major = 50
            cht.HeaderText = "库存示意图"
            cht.HeaderFont = New Font("宋体", 15, FontStyle.Bold)
            s.DataLabelConnected = True
            cht.LegendVisible = True
            s.Text = "商品"
            cht.LegendCompass = Foxtable.CompassEnum.West
            ' Value is a comma-separated list. Single quotes are doubled first, then each comma
            ' becomes "','", so A,B becomes in ('A','B').
            cmd.CommandText = "select 货品编码,当前库存 From CKXP where 货品编码 in ('" & clb.Value.Replace("'", "''").Replace(",", "','") & "')"
            cht.DataTable = cmd.ExecuteReader
            s.X.DataField = "货品编码"
            s.Y.DataField = "当前库存"
            s.TooltipText = "X = {#XVAL}, Y = {#YVAL}"
            s.DataLabelText = "{#YVAL}"
            s.DataLabelForeColor = Color.Blue
        End If
    End Sub
    Public Sub Leave_523a427c(ByVal e As Foxtable.ControlEventArgs)
        e.Form.Controls("CheckListBox2").Visible = False
    End Sub
    Public Sub Click_525a6971(ByVal e As Foxtable.ControlEventArgs)
        GlobalProperties.Tables("查询表.出入库明细").AddNew()
    End Sub
    Public Sub Click_5309a62d(ByVal e As Foxtable.ControlEventArgs)
        ' Clears the user variable before the 权限 form opens.
        GlobalProperties.Vars("用户") = ""
        GlobalProperties.Forms("权限").Open()
    End Sub
End Module
