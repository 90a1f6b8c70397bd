' Event handlers for a stock-keeping form set that read settings and lists from the "ckgl"
' connection. They fill combo boxes on mouse entry, build document numbers, delete or renumber
' detail rows, step through stocktake records, and export a transfer slip through an Excel
' template. Document numbers join three parts, all taken from the 单据前缀 column of [设置]: a prefix,
' the date formatted with a date pattern, and a sequence formatted with a sequence pattern.
' Handlers share state through Vars: "str100" picks the combo list, "str1" holds the stocktake
' number being shown, and AfterLoad stores the form name and detail table.
Option Compare Text
Imports Foxtable
Imports Foxtable.GlobalProperties

Partial Public Module UserCode

    ''' <summary>
    ''' Runs four settings lookups on one command, then one search of [出入库], and writes TextBox2
    ''' only when the flag reads "True". Because of Option Compare Text, "true" also matches.
    ''' </summary>
    Public Sub ValueChanged_9c3d39a6(ByVal e As Foxtable.ControlEventArgs)
        
        
        Dim C1 As New Foxtable.SQLCommand
         C1.ConnectionName = "ckgl"
            
          Dim Cbo4 As Foxtable.WinForm.ComboBox
            Cbo4 = e.Form.Controls("ComboBox4")
        C1.CommandText = "select 单据前缀 From [设置] where 名称 = '全局参数' and 方向 = '生成单号'"
        
        Dim autoNumber As String = C1.ExecuteScalar
        
           ' The prefix is the first [设置] row whose 名称 equals the ComboBox4 value, with no 方向
           ' filter. Appending "" turns a null value into an empty string, and doubled quotes keep
           ' the literal intact.
           C1.CommandText = "select 单据前缀 From [设置] where 名称 = '" & Replace(Cbo4.Value & "", "'", "''") & "'"
        
        Dim prefix As String = C1.ExecuteScalar
    
        C1.CommandText = "select 单据前缀 From [设置] where 名称 = '单号规则' and 方向 = '1'"
        
        Dim datePattern As String = C1.ExecuteScalar
        C1.CommandText = "select 单据前缀 From [设置] where 名称 = '单号规则' and 方向 = '2'"

        Dim seqPattern As String = C1.ExecuteScalar
        
        
         ' The sequence follows the highest existing 出入库 number that contains prefix plus date
         ' part anywhere, since the pattern has % on both sides.
         C1.CommandText = "select IIF(ISNULL(MAX(单号)),'',MAX(单号)) From [出入库] where 单号 like '%" & Replace(prefix & "", "'", "''") & Format(e.Form.Controls("DateTimePicker1").value, datePattern) & "%'"
        
        ' The IIF returns '' when nothing matches, so Right and Val give 0 and the sequence starts
        ' at 1. For example, seqPattern "000" gives "001".
        Dim maxNumber As String = C1.ExecuteScalar
        
        If autoNumber = "True" Then
            ' Example: highest number ending in 004 with seqPattern = "000" gives a sequence part of "005".
            e.Form.Controls("TextBox2").value = prefix & Format(e.Form.Controls("DateTimePicker1").value, datePattern) & Format(Val(Right(maxNumber, Len(seqPattern))) + 1, seqPattern)
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds ComboBox4 each time the mouse enters it, so rows added to [设置] show up without
    ''' reopening the form. Clearing first stops items from piling up across entries.
    ''' </summary>
    Public Sub MouseEnter_9c3d39a6(ByVal e As Foxtable.ControlEventArgs)
    
        Dim C1 As New Foxtable.SQLCommand
        C1.ConnectionName = "ckgl"


        C1.CommandText = "Select 名称 From [设置] where 方向 = '" & Replace(Vars.Var("str100") & "", "'", "''") & "' " & "ORDER BY ord"


    Dim D1 As Foxtable.DataTable = C1.ExecuteReader

    Dim Cbo As Foxtable.WinForm.ComboBox
    Cbo = e.Form.Controls("ComboBox4")
    Cbo.Items.Clear()

    For Each D As Foxtable.DataRow In D1.DataRows

      Cbo.Items.Add(D("名称"))

    Next
    
    End Sub


    ''' <summary>
    ''' Position is -1 when no detail row is selected, which leads to the prompt. Otherwise the
    ''' current row is deleted only after the user presses OK.
    ''' </summary>
    Public Sub Click_9c8f6b9c(ByVal e As Foxtable.ControlEventArgs)
    	If Tables("查询表.调拨明细").Position >= 0 Then
		If MsgBox("确认删除选中的货品?", MsgBoxStyle.Information + MsgBoxStyle.OkCancel ,"提示") = MsgBoxResult.Ok Then   
	
		 Tables("查询表.调拨明细").Current.Delete
            		
	    		    
   	 	End If
    	Else
    	MsgBox("请选定删除记录!",MsgBoxStyle.Information + MsgBoxStyle.OkOnly ,"提示")
    End If
    
    End Sub
    
    
    ''' <summary>
    ''' Needs the template in the project's Attachments folder and at least one detail row. The
    ''' filled copy is written to the Reports folder, overwriting any earlier one, and then opened
    ''' with Process.
    ''' </summary>
    Public Sub Click_9cc9f7f5(ByVal e As Foxtable.ControlEventArgs)
        Dim bkName As String = Foxtable.GlobalProperties.ProjectPath & "Attachments\" & "货品调拨单.xls"
        If Foxtable.GlobalProperties.FileSys.FileExists(bkName) Then
            If Foxtable.GlobalProperties.Tables("查询表.调拨明细").Count > 0 Then
                If e.Form.Controls("CheckBox2").Checked Then
                    ' Selects column 0 from the first row to the last row of the detail table.
                    Foxtable.GlobalProperties.Tables("查询表.调拨明细").Select(0, 0, Foxtable.GlobalProperties.Tables("查询表.调拨明细").Rows.Count - 1, 0)
                End If
                Dim bk As New Foxtable.XLS.Book(bkName)
                Dim MarkName As String = "日期,单号,调入仓库,调出仓库,经办人,备注,金额合计"
                Dim MarkCell As String = "DateTimePicker1,TextBox2,ComboBox4,ComboBox2,ComboBox3,TextBox1,TextBox4"
                Dim i As Integer
                ' MarkName and MarkCell are matched by position: the i-th mark name receives the
                ' i-th control's value. Both lists must keep the same order and length, seven
                ' entries each.
                For Each C As String In MarkCell.Split(",")
                    bk.Marks.Add(MarkName.Split(",")(i), e.Form.Controls(C).Value)
                    i = i + 1
                Next
                bk.Build()
                bk.Save(Foxtable.GlobalProperties.ProjectPath & "Reports\" & "货品调拨单.xls")
                
                Dim P As New Foxtable.Process
                P.File = Foxtable.GlobalProperties.ProjectPath & "Reports\" & "货品调拨单.xls"
                P.Start()
            Else
              MsgBox("当前表无有记录!", MsgBoxStyle.Information, "提示")
            End If
        Else
            MsgBox("找不到""货品调拨单.xls""模板!", MsgBoxStyle.Information, "提示")
        End If
    End Sub
    
    ''' <summary>
    ''' Moves to the previous stocktake record and exits when already on the first row. It then
    ''' reloads that record's details and copies its header fields into the form.
    ''' </summary>
    Public Sub Click_9d009f9a(ByVal e As Foxtable.ControlEventArgs)
      
      	Dim C As New Foxtable.SQLCommand
		C.ConnectionName = "ckgl"
    
    With e.Form
      	      
         With Tables("窗口1_Table5")
             If .Position = 0 Then Exit Sub
             .Position = .Position - 1
             Dim SRow As Row = .Current
             Vars.Var("str1") = SRow("单号")
            
            

           With Tables("查询表.盘点明细")
           	.Focus    
             ' Count is read once, so removing row 0 that many times takes away every row that was
             ' there when the loop began.
             For i As Integer = 0 To .Count - 1
                .Rows.Remove(0)
             Next
                    
             Dim i1 As Integer = 0
             ' The filter uses the number saved in Vars("str1"), with single quotes doubled.
             DataTables("盘点明细").LoadFilter = "[单号] = '" & Replace(Vars.Var("str1") & "", "'", "''") & "'"
             DataTables("盘点明细").Load(True)  
         
             Dim markCell As String = "DateTimePicker1,TextBox2,ComboBox2,ComboBox3,TextBox1"
             Dim markName As String = "日期,单号,仓库名称,经办人,备注"
             Dim F As String
             ' markCell and markName are matched by position. Each control gets the field of the
             ' same index from the chosen header row.
             For Each F In markCell.Split(",")
               e.Form.Controls(F).Value = SRow(markName.Split(",")(i1))
                i1 += 1
             Next
             
           End With 
    End With
    End With

    End Sub
    
    
    ''' <summary>
    ''' Blanks the ten listed controls by setting each Value to an empty string.
    ''' </summary>
    Public Sub Click_9d746dd1(ByVal e As Foxtable.ControlEventArgs)
        Dim markCell As String = "DateTimePicker1,DateTimePicker2,TextBox4,ComboBox4,ComboBox3,ComboBox5,ComboBox6,TextBox3,TextBox1,TextBox2"
        For Each C As String In markCell.Split(",")
            e.Form.Controls(C).Value = ""
        Next
    End Sub
    
    ''' <summary>
    ''' Puts today's date back when the value is cleared. The second change event that this
    ''' assignment triggers finds a value and leaves it alone.
    ''' </summary>
    Public Sub ValueChanged_9e46679b(ByVal e As Foxtable.ControlEventArgs)
           If  e.Sender.value Is Nothing Then
          
           e.Sender.value = Today()
       End If    
       
 
   
    End Sub
    
    Public Sub Click_9f14bb5e(ByVal e As Foxtable.ControlEventArgs)
        ' Writes pending changes in 仓库信息 back to its data source.
        Foxtable.GlobalProperties.DataTables("仓库信息").Save()
    End Sub
    ''' <summary>
    ''' Rebuilds ComboBox3 from the non-empty employee names on each mouse entry.
    ''' </summary>
    Public Sub MouseEnter_9fc43fba(ByVal e As Foxtable.ControlEventArgs)
       
           Dim C1 As New Foxtable.SQLCommand
    C1.ConnectionName = "ckgl"

 

   
    C1.CommandText = "Select 姓名 From [员工信息] where 姓名 <> ''" 

    Dim D1 As Foxtable.DataTable = C1.ExecuteReader

    Dim Cbo As Foxtable.WinForm.ComboBox
    Cbo = e.Form.Controls("ComboBox3")
    Cbo.Items.Clear()

    For Each D As Foxtable.DataRow In D1.DataRows

        Cbo.Items.Add(D("姓名"))

    Next

    End Sub

    ''' <summary>
    ''' Does the same as MouseEnter_9c3d39a6: it refills ComboBox4 from the [设置] rows whose 方向
    ''' equals Vars("str100").
    ''' </summary>
    Public Sub MouseEnter_a068fe89(ByVal e As Foxtable.ControlEventArgs)
        

        Dim C1 As New Foxtable.SQLCommand
        C1.ConnectionName = "ckgl"
        
        
        C1.CommandText = "Select 名称 From [设置] where 方向 = '" & Replace(Vars.Var("str100") & "", "'", "''") & "' " & "ORDER BY ord"
                   
 
          
          Dim D1 As Foxtable.DataTable = C1.ExecuteReader
    
          Dim Cbo As Foxtable.WinForm.ComboBox
          Cbo = e.Form.Controls("ComboBox4")
          Cbo.Items.Clear()
    
        For Each D As Foxtable.DataRow In D1.DataRows
            
          Cbo.Items.Add(D("名称"))
        
        Next

       
    End Sub

    ''' <summary>
    ''' Fills the history grid for the current product over the period chosen in ComboBox1; any
    ''' other text leaves the command empty. With no current product it does nothing.
    ''' </summary>
    Public Sub TextChanged_a10481a7(ByVal e As Foxtable.ControlEventArgs)
        With Tables("窗口1_Table1")
            Dim R As Row = .Current
            If R Is Nothing Then Exit Sub
            With Tables("窗口1_Table2")
                

                Dim SQL As New Foxtable.SQLCommand
					SQL.ConnectionName = "ckgl"
				
	
				Dim cbo As Foxtable.WinForm.ComboBox
				cbo = e.Form.Controls("ComboBox1")

               
            
				Select Case cbo.Text
					Case "全部"
						' CYMXA takes a start date and a product code. "全部" passes 1900-1-1 as the
						' earliest start date.
						SQL.CommandText = "execute CYMXA '1900-1-1','" & Replace(R("货品编码") & "", "'", "''") & "'"
					Case "近6笔"
						' CYMXB takes only the product code.
						SQL.CommandText = "execute CYMXB '" & Replace(R("货品编码") & "", "'", "''") & "'"									
					Case "近一月"
						' The computed date is turned into text in the current culture's format
						' inside the quoted literal.
						SQL.CommandText = "execute CYMXA '" & Today().AddMonths(-1) & "','" & Replace(R("货品编码") & "", "'", "''") & "'"
					Case "近三月"
						SQL.CommandText = "execute CYMXA '" & Today().AddMonths(-3) & "','" & Replace(R("货品编码") & "", "'", "''") & "'"
					Case "近一年"
						SQL.CommandText = "execute CYMXA '" & Today().AddYears(-1) & "','" & Replace(R("货品编码") & "", "'", "''") & "'"
					Case "近三年"
						SQL.CommandText = "execute CYMXA '" & Today().AddYears(-3) & "','" & Replace(R("货品编码") & "", "'", "''") & "'"
				End Select
			
				' Sorting by 日期 comes before numbering, so 序号 follows the displayed order. For
				' example, three rows get "1", "2" and "3".
				.DataSource = SQL.ExecuteReader
				.Sort = "日期"

				Dim i As Integer
				Dim R1 As Row
				For i = 1 To .Count
					R1 = .Rows(i - 1)
					R1("序号") = "" & i
				Next
				.AutoSizeCols(2)

			End With
		End With

    End Sub
    
    Public Sub Click_a299a07e(ByVal e As Foxtable.ControlEventArgs)
    	' Closes the form and then resets Vars("开关") to 0.
    	e.Form.Close()
    	Vars.Var("开关") = 0
    End Sub
    
    
    ''' <summary>
    ''' Copies the TextBox2 text into 单号 of every row of 查询表.调拨明细, so all detail rows carry the
    ''' current header number.
    ''' </summary>
    Public Sub TextChanged_a2af7d0d(ByVal e As Foxtable.ControlEventArgs)
    	 With Tables("查询表.调拨明细")           	
       		 	
          	 For i As Integer = 0 To .Rows.Count - 1
              
               .Rows(i)("单号") = e.Form.Controls("TextBox2").value
             Next          
          
    	End With
    End Sub
    
    
    ''' <summary>
    ''' Works like Click_9c8f6b9c but on 查询表.出入库明细.
    ''' </summary>
    Public Sub Click_a5a316f6(ByVal e As Foxtable.ControlEventArgs)
    	If Tables("查询表.出入库明细").Position >= 0 Then
		If MsgBox("确认删除选中的货品?", MsgBoxStyle.Information + MsgBoxStyle.OkCancel ,"提示") = MsgBoxResult.Ok Then   
	
		 Tables("查询表.出入库明细").Current.Delete
            		
	    		    
   	 	End If
    	Else
    	MsgBox("请选定删除记录!",MsgBoxStyle.Information + MsgBoxStyle.OkOnly ,"提示")
    End If
    
    End Sub

    ''' <summary>
    ''' Opens view pd1 on the stocktake details and publishes the form name and table through Vars.
    ''' It sets the date to today and fills TextBox2 only when the number flag reads "True".
    ''' </summary>
    Public Sub AfterLoad_a7b1f39a(ByVal e As Foxtable.FormEventArgs)
    With Tables("查询表.盘点明细")
        .AllowEdit = True
        .OpenView("pd1")
    End With
        
		Vars.Var("str101") = e.Form.Name	
		Vars.Var("表") = Tables("查询表.盘点明细")
    
   		Dim C As New Foxtable.SQLCommand
		C.ConnectionName = "ckgl"
		
		e.Form.Controls("DateTimePicker1").value = Today()
		
		
        C.CommandText = "select 单据前缀 From [设置] where 名称 = '全局参数' and 方向 = '生成单号'"
	

		Dim autoNumber As String = C.ExecuteScalar
		
		
		
		If autoNumber = "True" Then

  		' The prefix comes from the first [设置] row whose 方向 is '盘点'.
  		C.CommandText = "select 单据前缀 From [设置] where 方向 = '盘点'"

        Dim prefix As String = C.ExecuteScalar
    
        C.CommandText = "select 单据前缀 From [设置] where 名称 = '单号规则' and 方向 = '1'"

        Dim datePattern As String = C.ExecuteScalar
        C.CommandText = "select 单据前缀 From [设置] where 名称 = '单号规则' and 方向 = '2'"

        Dim seqPattern As String = C.ExecuteScalar
        ' Unlike slips, the stocktake sequence follows the highest ID of all 库存盘点 rows, not only
        ' those with the same prefix and date.
        C.CommandText = "select IIF(ISNULL(MAX(_Identify)),0,MAX(_Identify)) From [库存盘点]"

        Dim maxId As String = C.ExecuteScalar

        ' maxId is text that VB turns into a number for the addition. For example, "41" with
        ' seqPattern "0000" gives "0042".
        e.Form.Controls("TextBox2").value = prefix & Format(e.Form.Controls("DateTimePicker1").value, datePattern) & Format(maxId + 1, seqPattern)	
	
	
	End If
           
    End Sub
    ''' <summary>
    ''' Moves to the next stocktake record and exits on the last row. On an empty table, Position -1
    ''' equals Count - 1, so it exits too.
    ''' </summary>
    Public Sub Click_a85ee90d(ByVal e As Foxtable.ControlEventArgs)
      
      	Dim C As New Foxtable.SQLCommand
		C.ConnectionName = "ckgl"
    
    With e.Form
      	      
         With Tables("窗口1_Table5")
             If .Position = .Count - 1 Then Exit Sub
             .Position = .Position + 1
             Dim SRow As Row = .Current
             Vars.Var("str1") = SRow("单号")
            
            

           With Tables("查询表.盘点明细")
           	.Focus    
             For i As Integer = 0 To .Count - 1
                .Rows.Remove(0)
             Next
                    
             Dim i1 As Integer = 0
             DataTables("盘点明细").LoadFilter = "[单号] = '" & Replace(Vars.Var("str1") & "", "'", "''") & "'"
             DataTables("盘点明细").Load(True)  
         
             Dim markCell As String = "DateTimePicker1,TextBox2,ComboBox2,ComboBox3,TextBox1"
             Dim markName As String = "日期,单号,仓库名称,经办人,备注"
             Dim F As String
             For Each F In markCell.Split(",")
               e.Form.Controls(F).Value = SRow(markName.Split(",")(i1))
                i1 += 1
             Next
             
           End With 
    End With
    End With

    End Sub
    ''' <summary>
    ''' Deletes the selected node of TreeView2 of form 参数设置; with none selected it does nothing.
    ''' </summary>
    Public Sub Click_a97f2df6(ByVal e As Foxtable.ControlEventArgs)
		Dim TV2 As Foxtable.WinForm.TreeView = Forms("参数设置").Controls("TreeView2")
		Dim Node As Foxtable.WinForm.TreeNode = TV2.SelectedNode
		If Node Is Nothing Then Exit Sub
		If MsgBox("确认删除类型:" & Node.Text & " ?", MsgBoxStyle.Information + MsgBoxStyle.OkCancel ,"提示") <> MsgBoxResult.Ok Then
			Exit Sub
		End If
		' The node leaves the tree before the table delete runs.
		Node.Remove
		Dim SQL As New Foxtable.SQLCommand
		SQL.ConnectionName = "ckgl"
		' The LIKE pattern removes every row whose 标题ID begins with the node's Name. For example,
		' "01" removes "01" and "0103".
		SQL.CommandText = "DELETE * FROM [货类树] WHERE 标题ID like '" & Replace(Node.Name & "", "'", "''") & "%'"
		SQL.ExecuteNonQuery
    End Sub
    ''' <summary>
    ''' Rebuilds ComboBox5 from the 单位名称 of units whose 单位类型 is not empty, on each mouse entry.
    ''' </summary>
    Public Sub MouseEnter_aa251be8(ByVal e As Foxtable.ControlEventArgs)

    Dim C1 As New Foxtable.SQLCommand
    C1.ConnectionName = "ckgl"

 
    C1.CommandText = "Select 单位名称 From [往来单位] where 单位类型 <> ''"

    Dim D1 As Foxtable.DataTable = C1.ExecuteReader

    Dim Cbo As Foxtable.WinForm.ComboBox
    Cbo = e.Form.Controls("ComboBox5")
    Cbo.Items.Clear()

    For Each D As Foxtable.DataRow In D1.DataRows

        Cbo.Items.Add(D("单位名称"))

    Next

   
    End Sub

End Module
