' Handles three form events against the "ckgl" connection. Selecting a tree node resets every node
' icon, marks the chosen one, and either leaves report mode or shows the report tab. In report
' mode it binds a placeholder table and stores the report's SQL text in the shared variable
' "str2". A field validator rejects product codes already in 库存商品. A button moves the current row
' of 查询表.设置 up one place by rewriting its "ord" values and re-sorting.
Option Compare Text

Imports Foxtable

Partial Public Module UserCode

    #Region "表格控件事件"

    ''' <summary>
    ''' Runs after a tree node is selected. Report nodes are those whose path starts with "报表". For
    ''' those it switches tab, sets labels, may move the selection deeper, and puts a SQL template
    ''' into Vars("str2"). Any other node goes to tab 4 and closes 报表查找.
    ''' </summary>
    Sub AfterSelectNode_531fa769(ByVal e As Foxtable.TreeViewEventArgs)

        Dim n As Integer
        Dim ii As Integer
        Dim iii As Integer
        ' The Exit For tests fix which nodes get reset. For n = 0, only Nodes(0) and
        ' Nodes(0).Nodes(0) are reset. For n = 1, children 0 to 6 are reset. Children 1 to 3 also
        ' reset grandchildren 0 and 1, and children 4 to 6 reset grandchildren 0 to 2. The tree
        ' must have at least these nodes, or the indexing fails.
        For n = 0 To 1
            e.Sender.Nodes(n).IconFile = "Next.ico"
            For ii = 0 To 6
                If n = 0 And ii > 0 Then Exit For
                e.Sender.Nodes(n).Nodes(ii).IconFile = "Next.ico"
                For iii = 0 To 2
                    If ii < 4 And iii > 1 Then Exit For
                    If ii > 0 Then
                        e.Sender.Nodes(n).Nodes(ii).Nodes(iii).IconFile = "Next.ico"
                    End If
                Next
            Next
        Next


        ' Set after the reset loop, so only the selected node keeps this icon.
        e.Node.IconFile = "Accept.ico"
        
        Dim sq As New Foxtable.SQLCommand

        sq.ConnectionName = "ckgl"
        
        Dim fullPath As String
        fullPath = e.Node.FullPath 
        
        Dim i As Integer 
        Dim ss As String
        Dim nodeName As String 
        Dim display As Boolean 
        ' The backslash count gives the node's depth in FullPath. For example, with A\B\C, i = 2
        ' and nodeName = C. A node text containing a backslash would shift this.
        i = Len(fullPath) - Len(fullPath.Replace("\", ""))
        If i = 0 Then 

            ss = ""
        Else 
            
            ' For a root node there is no parent segment, so ss stays empty.
            ss =  fullPath.Split("\"c)(i - 1)
        End If
        
        nodeName = fullPath.Split("\"c)(i)
        
        ' Only paths under the "报表" root count as report nodes. Every other path takes the False
        ' branch.
        display = fullPath.StartsWith("报表")
        
        Select Case display
            Case False 
            
                ' Leaving report mode shows tab index 4 and closes the 报表查找 form.
                e.Form.Controls("TabControl1").SelectedIndex = 4
                
                GlobalProperties.Forms("报表查找").Close()
            Case True 

                '表格控件显示----显示'TreeView1.GroupBox'
                e.Form.Controls("TabControl1").SelectedIndex = 6
                ' The three controls are filled before the selection may be redirected below. They
                ' therefore show the clicked node's text, even when that is a category or the
                ' root.
                e.Form.Controls("Label22").text = "   " & nodeName
                e.Form.Controls("TextBox8").value = nodeName
                e.Form.Controls("TextBox6").value = "第[PageNo]页,共[PageCount]页"
                
                ' A level-1 category other than 仓库汇总表 has its selection moved to its first child,
                ' so a category shows its first report.
                If e.Node.Level = 1 And nodeName <> "仓库汇总表" Then 
                    
                    e.Sender.SelectedNode = e.Node.Nodes(0)
                    
                End If    
                
                ' Selecting the report root moves the selection to the first report under its
                ' second child.
                If e.Node.Level = 0 Then 
                    
                    e.Sender.SelectedNode = (e.Sender.nodes(1).nodes(0))
                    
                End If                   
                
                ' Returns one column, [^v^], holding an empty string for each 查询表 row where 关联 is
                ' false. Table7 is rebound to this result before the report-specific SQL is
                ' chosen.
                sq.CommandText = "Select '' as [^v^] from [查询表] where 关联=false"

                Dim tb1 As Table = GlobalProperties.Tables("窗口1_Table7")
                                
                tb1.DataSource = sq.ExecuteReader

                ' Each case only stores SQL text in Vars("str2"). The marker @#$ sits in each
                ' WHERE clause, just before GROUP BY, ORDER BY or the closing bracket. The text is
                ' not valid SQL until that marker is replaced. A node name matching no case leaves
                ' "str2" unchanged.
                Select Case nodeName
                 
                    Case "仓库汇总表" 
                        
                        e.Form.Controls("Label22").text = "   仓库汇总 (笔数按商品明细数计)"

                        ' Builds one row per warehouse in 仓库信息 from correlated subqueries on CYMX.
                        ' Transfer and stock-count totals add both directions: one 调拨入库 plus two
                        ' 调拨出库 gives 本期调拨_笔数 = 3. 商品种类 counts distinct warehouse and product pairs
                        ' found in CKKC.
                        Dim strSql As String = "SELECT '0' AS 序号, 库名, (SELECT COUNT(*) FROM (SELECT DISTINCT 库名,货品编码 FROM CKKC,仓库信息 WHERE 仓库 = 库名) WHERE 库名 = W.库名) AS 商品种类, (SELECT COUNT(*) FROM CYMX AS M WHERE 方向='入库' AND 仓库 = W.库名 @#$) AS 本期入库_笔数, (SELECT SUM(金额) FROM CYMX AS M WHERE 方向='入库' AND 仓库 = W.库名 @#$) AS 本期入库_金额, (SELECT COUNT(*) FROM CYMX AS M WHERE 方向='出库' AND 仓库 = W.库名 @#$) AS 本期出库_笔数, (SELECT Round(SUM(金额),2) FROM CYMX AS M WHERE 方向='出库' AND 仓库 = W.库名 @#$) AS 本期出库_金额, (SELECT COUNT(*) FROM CYMX AS M WHERE 仓库 = W.库名 AND (类型='调拨入库' OR 类型='调拨出库') @#$) AS 本期调拨_笔数, (SELECT COUNT(*) FROM CYMX AS M WHERE 仓库 = W.库名 AND 类型='调拨入库' @#$) AS 本期调拨_调入笔数, (SELECT COUNT(*) FROM CYMX AS M WHERE 仓库 = W.库名 AND 类型='调拨出库' @#$) AS 本期调拨_调出笔数, Round((SELECT SUM(金额) FROM CYMX AS M WHERE 仓库 = W.库名 AND (类型='调拨入库' OR 类型='调拨出库') @#$),2) AS 本期调拨_金额, (SELECT COUNT(*) FROM CYMX AS M WHERE 仓库 = W.库名 AND (类型='盘盈' OR 类型='盘亏') @#$) AS 本期盘点_笔数, (SELECT COUNT(*) FROM CYMX AS M WHERE 仓库 = W.库名 AND 类型='盘盈' @#$) AS 本期盘点_盘盈笔数, (SELECT COUNT(*) FROM CYMX AS M WHERE 仓库 = W.库名 AND 类型='盘亏' @#$) AS 本期盘点_盘亏笔数, Round((SELECT SUM(金额) FROM CYMX AS M WHERE 仓库 = W.库名 AND (类型='盘盈' OR 类型='盘亏') @#$),2) AS 本期盘点_金额, '' AS 备注 FROM 仓库信息 AS W"
                        GlobalProperties.Vars.Var("str2") = strSql

                    Case "入库汇总表" 

                        ' Leaves out 调拨入库 and 盘盈, so only external receipts are summed. The INNER
                        ' JOIN drops any code missing from 库存商品. The detail report below uses a
                        ' LEFT JOIN, so it keeps such rows with blank names.
                        Dim strSql As String = "SELECT '0' AS 序号,M.货品编码, N.货品名称, N.规格型号, N.计量单位, 数量,金额,笔数,备注 FROM (SELECT 货品编码,SUM(入库数量) AS 数量,Round(SUM(金额),2) AS 金额,COUNT(*) AS 笔数 FROM CYMX AS M WHERE 方向='入库' AND 类型 NOT IN ('调拨入库','盘盈') @#$ GROUP BY 货品编码) AS M INNER JOIN 库存商品 AS N ON M.货品编码=N.货品编码 ORDER BY M.货品编码"
                        GlobalProperties.Vars.Var("str2") = strSql        
                        
                    Case "入库明细表" 
                        
                        Dim strSql As String = "SELECT M.序号, M.日期, M.类型, M.货品编码, N.货品名称, N.规格型号, N.计量单位, M.入库数量, M.单价, M.金额, N.备注 FROM CYMX AS M LEFT JOIN 库存商品 AS N ON M.货品编码=N.货品编码 WHERE 方向='入库' AND 类型 NOT IN ('调拨入库','盘盈') @#$ ORDER BY 日期"
                        GlobalProperties.Vars.Var("str2") = strSql

                    Case "出库汇总表" 
                    
                        
                        ' Mirrors the receipt summary for issues, leaving out 调拨出库 and 盘亏.
                        Dim strSql As String = "SELECT '0' AS 序号,M.货品编码, N.货品名称, N.规格型号, N.计量单位, 数量,金额,笔数,备注 FROM (SELECT 货品编码,SUM(出库数量) AS 数量,Round(SUM(金额),2) AS 金额,COUNT(*) AS 笔数 FROM CYMX AS M WHERE 方向='出库' AND 类型 NOT IN ('调拨出库','盘亏') @#$ GROUP BY 货品编码) AS M INNER JOIN 库存商品 AS N ON M.货品编码=N.货品编码 ORDER BY M.货品编码"
                        GlobalProperties.Vars.Var("str2") = strSql          
        
                    Case "出库明细表" 
                    
                        
                        Dim strSql As String = "SELECT M.序号, M.日期, M.类型, M.货品编码, N.货品名称, N.规格型号, N.计量单位, M.出库数量, M.单价, M.金额, N.备注 FROM CYMX AS M LEFT JOIN 库存商品 AS N ON M.货品编码=N.货品编码 WHERE 方向='出库' AND 类型 NOT IN ('调拨出库','盘亏') @#$ ORDER BY 日期"
                        GlobalProperties.Vars.Var("str2") = strSql 
                        
                    Case "采购汇总表" 
                    
                        
                        ' Builds one row per distinct supplier and product pair with purchases or
                        ' returns. IIF(ISNULL(...)) treats a missing side as 0. For example, 10
                        ' purchased and no returns gives 退货_数量 null and 合计数量 10.
                        Dim strSql As String = "SELECT '0' AS 序号, 供应商, 货品编码, 货品名称, 规格型号, 计量单位, 采购_数量, 采购_金额, 退货_数量, 退货_金额, IIF(ISNULL(采购_数量),0,采购_数量)-IIF(ISNULL(退货_数量),0,退货_数量) AS 合计数量, IIF(ISNULL(采购_金额),0,采购_金额)-IIF(ISNULL(退货_金额),0,退货_金额) AS 合计金额, '' AS 备注 FROM (SELECT DISTINCT M.货品编码,M.供应单位 AS 供应商,N.货品名称,N.规格型号,N.计量单位, (SELECT SUM(入库数量) FROM CYMX AS T WHERE T.货品编码=M.货品编码 AND T.类型='采购入库' AND T.供应单位=M.供应单位 @#$) AS 采购_数量,(SELECT SUM(金额) FROM CYMX AS T WHERE T.货品编码=M.货品编码 AND T.类型='采购入库' AND T.供应单位=M.供应单位 @#$) AS 采购_金额,(SELECT SUM(出库数量) FROM CYMX AS T WHERE T.货品编码=M.货品编码 AND T.类型='采购退货' AND T.供应单位=M.供应单位 @#$) AS 退货_数量,(SELECT SUM(金额) FROM CYMX AS T WHERE T.货品编码=M.货品编码 AND T.类型='采购退货' AND T.供应单位=M.供应单位 @#$) AS 退货_金额 FROM CYMX AS M LEFT JOIN 库存商品 AS N ON M.货品编码=N.货品编码 WHERE M.类型 IN ('采购入库','采购退货') @#$) AS M ORDER BY 供应商, 货品编码"
                        GlobalProperties.Vars.Var("str2") = strSql 
                        
                    Case "采购明细表" 
                    
                        
                        ' Each movement fills either 入库数量 or 出库数量. VAL of both, added together,
                        ' gives the quantity whichever column was used.
                        Dim strSql As String = "SELECT M.序号, M.日期, M.类型, 供应单位 AS 供应商, M.货品编码, N.货品名称, N.规格型号, N.计量单位, VAL(M.入库数量)+VAL(M.出库数量) AS 数量, M.单价, M.金额, N.备注 FROM CYMX AS M LEFT JOIN 库存商品 AS N ON M.货品编码=N.货品编码 WHERE 类型 IN ('采购入库','采购退货') @#$ ORDER BY 日期, 类型"
                        GlobalProperties.Vars.Var("str2") = strSql                         
                                
                    Case "客户销售汇总表"         

                        ' The customer comes from the same 供应单位 column the purchase report uses
                        ' for suppliers. Sales are issues and returns are receipts, the reverse of
                        ' purchases.
                        Dim strSql As String = "SELECT '0' AS 序号, 供应商 AS 客户, 货品编码, 货品名称, 规格型号, 计量单位, 销售_数量, 销售_金额, 退货_数量, 退货_金额, IIF(ISNULL(销售_数量),0,销售_数量)-IIF(ISNULL(退货_数量),0,退货_数量) AS 合计数量, IIF(ISNULL(销售_金额),0,销售_金额)-IIF(ISNULL(退货_金额),0,退货_金额) AS 合计金额, '' AS 备注 FROM (SELECT DISTINCT M.货品编码,M.供应单位 AS 供应商,N.货品名称,N.规格型号,N.计量单位, (SELECT SUM(出库数量) FROM CYMX AS T WHERE T.货品编码=M.货品编码 AND T.类型='销售出库' AND T.供应单位=M.供应单位 @#$) AS 销售_数量,(SELECT SUM(金额) FROM CYMX AS T WHERE T.货品编码=M.货品编码 AND T.类型='销售出库' AND T.供应单位=M.供应单位 @#$) AS 销售_金额,(SELECT SUM(入库数量) FROM CYMX AS T WHERE T.货品编码=M.货品编码 AND T.类型='销售退货' AND T.供应单位=M.供应单位  @#$) AS 退货_数量,(SELECT SUM(金额) FROM CYMX AS T WHERE T.货品编码=M.货品编码 AND T.类型='销售退货' AND T.供应单位=M.供应单位 @#$) AS 退货_金额 FROM CYMX AS M LEFT JOIN 库存商品 AS N ON M.货品编码=N.货品编码 WHERE M.类型 IN ('销售出库','销售退货') @#$) AS M ORDER BY 供应商, 货品编码"
                        GlobalProperties.Vars.Var("str2") = strSql                         
                        
                    Case "商品销售汇总表" 
                        
                        ' Same as the customer summary, but grouped only by product, so all
                        ' customers are merged.
                        Dim strSql As String = "SELECT '0' AS 序号, 货品编码, 货品名称, 规格型号, 计量单位, 销售_数量, 销售_金额, 退货_数量, 退货_金额, IIF(ISNULL(销售_数量),0,销售_数量)-IIF(ISNULL(退货_数量),0,退货_数量) AS 合计数量, IIF(ISNULL(销售_金额),0,销售_金额)-IIF(ISNULL(退货_金额),0,退货_金额) AS 合计金额, '' AS 备注 FROM (SELECT DISTINCT M.货品编码,N.货品名称,N.规格型号,N.计量单位, (SELECT SUM(出库数量) FROM CYMX AS T WHERE T.货品编码=M.货品编码 AND T.类型='销售出库' @#$) AS 销售_数量,(SELECT SUM(金额) FROM CYMX AS T WHERE T.货品编码=M.货品编码 AND T.类型='销售出库' @#$) AS 销售_金额,(SELECT SUM(入库数量) FROM CYMX AS T WHERE T.货品编码=M.货品编码 AND T.类型='销售退货' @#$) AS 退货_数量,(SELECT SUM(金额) FROM CYMX AS T WHERE T.货品编码=M.货品编码 AND T.类型='销售退货' @#$) AS 退货_金额 FROM CYMX AS M LEFT JOIN 库存商品 AS N ON M.货品编码=N.货品编码 WHERE M.类型 IN ('销售出库','销售退货') @#$) AS M ORDER BY 货品编码"
                        GlobalProperties.Vars.Var("str2") = strSql                     
            
                    Case "销售明细表" 
                        
                        Dim strSql As String = "SELECT M.序号, M.日期, M.类型, 供应单位 AS 客户, M.货品编码, N.货品名称, N.规格型号, N.计量单位, VAL(M.入库数量)+VAL(M.出库数量) AS 数量, M.单价, M.金额, N.备注 FROM CYMX AS M LEFT JOIN 库存商品 AS N ON M.货品编码=N.货品编码 WHERE 类型 IN ('销售出库','销售退货') @#$ ORDER BY 日期, 类型"
                        GlobalProperties.Vars.Var("str2") = strSql 
                        
                        
                    Case "部门生产汇总表"         

                        ' Totals 生产入库 per department and product. The INNER JOIN drops products
                        ' missing from 库存商品.
                        Dim strSql As String = "SELECT '0' AS 序号, M.部门, M.货品编码, 货品名称, 规格型号, 计量单位, 数量, 金额, '' AS 备注 FROM (SELECT 部门,货品编码,SUM(入库数量) AS 数量,Round(SUM(金额),2) AS 金额 FROM CYMX AS M WHERE 类型 ='生产入库' @#$ GROUP BY 部门,货品编码) AS M INNER JOIN 库存商品 AS N ON M.货品编码=N.货品编码 ORDER BY M.部门,M.货品编码"
                        GlobalProperties.Vars.Var("str2") = strSql  
                        
                    Case "商品生产汇总表"         

                        Dim strSql As String = "SELECT '0' AS 序号, M.货品编码, 货品名称, 规格型号, 计量单位, 数量, 金额, '' AS 备注 FROM (SELECT 货品编码,SUM(入库数量) AS 数量,Round(SUM(金额),2) AS 金额 FROM CYMX AS M WHERE 类型 ='生产入库' @#$ GROUP BY 货品编码) AS M INNER JOIN 库存商品 AS N ON M.货品编码=N.货品编码 ORDER BY M.货品编码"
                        GlobalProperties.Vars.Var("str2") = strSql    
                        
                    Case "生产明细表"         

                        Dim strSql As String = "SELECT M.序号, M.日期, M.部门, M.货品编码, N.货品名称, N.规格型号, N.计量单位, VAL(M.入库数量) AS 数量, M.单价, M.金额, N.备注 FROM CYMX AS M LEFT JOIN 库存商品 AS N ON M.货品编码=N.货品编码 WHERE 类型='生产入库' @#$ ORDER BY 日期, 部门, M.货品编码"
                        GlobalProperties.Vars.Var("str2") = strSql        
                        
                    Case "部门领用汇总表"         

                        ' 领用出库 is an issue and 领用还回 a receipt. The net figure is issued minus
                        ' returned, rounded to 2 places.
                        Dim strSql As String = "SELECT '0' AS 序号, 部门, 货品编码, 货品名称, 规格型号, 计量单位, 领用_数量, 领用_金额, 退回_数量, 退回_金额, IIF(ISNULL(领用_数量),0,领用_数量)-IIF(ISNULL(退回_数量),0,退回_数量) AS 合计数量, Round(IIF(ISNULL(领用_金额),0,领用_金额)-IIF(ISNULL(退回_金额),0,退回_金额),2) AS 合计金额, '' AS 备注 FROM (SELECT DISTINCT M.货品编码,M.部门,N.货品名称,N.规格型号,N.计量单位, (SELECT SUM(入库数量) FROM CYMX AS T WHERE T.货品编码=M.货品编码 AND T.类型='领用还回' AND T.部门=M.部门 @#$) AS 退回_数量,(SELECT SUM(金额) FROM CYMX AS T WHERE T.货品编码=M.货品编码 AND T.类型='领用还回' AND T.部门=M.部门 @#$) AS 退回_金额,(SELECT SUM(出库数量) FROM CYMX AS T WHERE T.货品编码=M.货品编码 AND T.类型='领用出库' AND T.部门=M.部门 @#$) AS 领用_数量,(SELECT SUM(金额) FROM CYMX AS T WHERE T.货品编码=M.货品编码 AND T.类型='领用出库' AND T.部门=M.部门 @#$) AS 领用_金额 FROM CYMX AS M LEFT JOIN 库存商品 AS N ON M.货品编码=N.货品编码 WHERE M.类型 IN ('领用还回','领用出库') @#$) AS M ORDER BY 部门, 货品编码"
                        GlobalProperties.Vars.Var("str2") = strSql
                        
                    Case "物品领用汇总表"         

                        Dim strSql As String = "SELECT '0' AS 序号, 货品编码, 货品名称, 规格型号, 计量单位, 领用_数量, 领用_金额, 退回_数量, 退回_金额, IIF(ISNULL(领用_数量),0,领用_数量)-IIF(ISNULL(退回_数量),0,退回_数量) AS 合计数量, Round(IIF(ISNULL(领用_金额),0,领用_金额)-IIF(ISNULL(退回_金额),0,退回_金额),2) AS 合计金额, '' AS 备注 FROM (SELECT DISTINCT M.货品编码,N.货品名称,N.规格型号,N.计量单位, (SELECT SUM(入库数量) FROM CYMX AS T WHERE T.货品编码=M.货品编码 AND T.类型='领用还回' @#$) AS 退回_数量,(SELECT SUM(金额) FROM CYMX AS T WHERE T.货品编码=M.货品编码 AND T.类型='领用还回' @#$) AS 退回_金额,(SELECT SUM(出库数量) FROM CYMX AS T WHERE T.货品编码=M.货品编码 AND T.类型='领用出库' @#$) AS 领用_数量,(SELECT SUM(金额) FROM CYMX AS T WHERE T.货品编码=M.货品编码 AND T.类型='领用出库' @#$) AS 领用_金额 FROM CYMX AS M LEFT JOIN 库存商品 AS N ON M.货品编码=N.货品编码 WHERE M.类型 IN ('领用还回','领用出库') @#$) AS M ORDER BY 货品编码"
                        GlobalProperties.Vars.Var("str2") = strSql

                    Case "领用明细表"         

                        Dim strSql As String = "SELECT M.序号, M.日期, M.类型, M.部门, M.货品编码, N.货品名称, N.规格型号, N.计量单位, VAL(M.入库数量)+VAL(M.出库数量) AS 数量, M.单价, M.金额, N.备注 FROM CYMX AS M LEFT JOIN 库存商品 AS N ON M.货品编码=N.货品编码 WHERE 类型 IN ('领用还回','领用出库') @#$ ORDER BY 日期, 类型, 部门, M.货品编码"
                        GlobalProperties.Vars.Var("str2") = strSql
                        
                End Select        
                                  
                tb1.AutoSizeCols(2)    
            
                ' With the box checked, 报表查找 is reopened after every report selection.
                If e.Form.Controls("CheckBox4").Checked Then 
                    '浮动
            
                    GlobalProperties.Forms("报表查找").Open()
                End If 
           

        End Select

    End Sub

    ''' <summary>
    ''' Rejects a product code that already exists in 库存商品, then shows a message and clears the
    ''' field. Appending "" turns a null value into an empty string. Doubling single quotes keeps a
    ''' code such as A'1 from breaking the string literal.
    ''' </summary>
    Sub Validating_5490bb9d(ByVal e As Foxtable.ControlEventArgs)
        
        Dim sq As New Foxtable.SQLCommand

        sq.ConnectionName = "ckgl"

        sq.CommandText = "Select COUNT(货品编码) From [库存商品] Where 货品编码 = '" & Replace(e.Sender.value & "", "'", "''") & "'"

        If sq.ExecuteScalar > 0 Then
            MsgBox("货品编码已存在,请更正!", MsgBoxStyle.Information + MsgBoxStyle.OkOnly, "提示")
            e.Sender.value = ""
            Exit Sub
        End If 

    End Sub

    ''' <summary>
    ''' Moves the current row of 查询表.设置 up one place. It gives the current row ord − 1 and the row
    ''' above it the current row's old ord, then sorts by ord. With A at ord 3 and B at ord 4,
    ''' selecting B makes B 3 and A 4. The swap assumes adjacent rows have consecutive ord values.
    ''' </summary>
    Sub Click_54e8d78b(ByVal e As Foxtable.ControlEventArgs)

        Dim tb As Table = GlobalProperties.Tables("查询表.设置")
        Dim i1, i2 As Integer 
        Dim y1, y2 As String

        ' The first row has nothing above it to swap with.
        If tb.Position = 0 Then
            Exit Sub
        End If              
        
        i1 = tb.Item(tb.Position, "ord")
        y1 = tb.Item(tb.Position, "名称")                               
        y2 = tb.Item(tb.Position - 1, "名称")   
        
        ' Rows are located by 名称 below, so an empty name cannot be used to find its row.
        If y1 = "" Or y2 = "" Then 

            MsgBox("名称字段存在为空的记录,请更正!", MsgBoxStyle.Information, "提示")
            Exit Sub

        End If
        
        ' FindRow returns the first match, so 名称 must be unique for the right rows to be changed.
        i2 = tb.FindRow ("[名称] = '" & y1.Replace("'", "''") & "'")            
        tb.Item(i2, "ord") = i1 - 1

        i2 = tb.FindRow ("[名称] = '" & y2.Replace("'", "''") & "'")            
        tb.Item(i2, "ord") = i1

        ' Re-finds the moved row and makes it current before the table is sorted by ord.
        i2 = tb.FindRow ("[名称] = '" & y1.Replace("'", "''") & "'")            
        tb.Position = i2
        
        tb.Sort = "ord"

    End Sub

    #End Region

End Module
