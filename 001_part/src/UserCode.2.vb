' Button, tree and form event handlers for a law-firm management system built on Foxtable,
' gathered in one module. Most handlers work on the current row of a named table: they check
' required fields with message boxes before saving, or ask a Yes/No question before deleting. The
' report handler totals each year's income and expense through the "sqldb" connection, fills an
' in-memory table "综合统计" and binds a chart to it, and another handler builds a SQL cross table
' over a date range. Three export handlers copy a table's column captions and cell values into an
' XLS workbook. Option Compare Text makes string comparisons such as dr("状态") = "已处理" ignore case.
Option Compare Text
Imports Foxtable
Imports 律师事务所管理系统单机版.Public
Imports Foxtable.WinForm
Imports System.Data.SqlClient

Partial Public Module UserCode
#Region "报表"


    Public Sub ShowBusinessReport(ByVal e As Foxtable.FormEventArgs) '按钮单击

        ' Both year pickers start at the current year.
        e.Form.Controls("NumericComboBox1").value = Date.Today.Year
        e.Form.Controls("NumericComboBox2").value = Date.Today.Year
        ' x, y1 and a default to 0, so if the current-year query returns Nothing, the chart row
        ' for this year is still written, with zeros.
        Dim a, x, y1 As Double
        Dim sqlcmd As String
        Dim sqldt As DataTable
        Dim y As Integer '当前年年份
        y = Date.Today.Year
        ' The year is an Integer, so building the SQL text by concatenation only ever inserts
        ' digits here.
        sqlcmd = "select * from 收支记录 where Year(发生日期)=" & y
        sqldt = Functions.Execute("GetOuterDataTable", "sqldb", sqlcmd) ' 获取明细数据表
        If Not sqldt Is Nothing Then
            ' Column sums are divided by 10000 to express them in 万元, the unit shown on the labels
            ' and the Y axis, then passed to Round2 with 2. For example, an income sum of 1234567
            ' becomes 123.4567 before that call.
            x = Round2(sqldt.Compute("sum(收入金额)") / 10000, 2)
            y1 = Round2(sqldt.Compute("sum(支出金额)") / 10000, 2)
            a = x - y1
            e.Form.Controls("Label1").text = "收入: " & x & "万元"
            e.Form.Controls("Label2").text = "支出: " & y1 & "万元"
            e.Form.Controls("Label3").text = "利润: " & a & "万元"

        End If

        '创建DataTableBuilder对象
        Dim btb As New DataTableBuilder("综合统计")
        '添加列和列定义
        btb.AddDef("年份", GetType(Integer))
        btb.AddDef("收入", GetType(Double))
        btb.AddDef("支出", GetType(Double))
        btb.AddDef("利润", GetType(Double))
        '创建内存表
        btb.Build(False)
        Dim NewDataTable As Foxtable.DataTable
        NewDataTable = DataTables("综合统计")

        '添加新行并写入数据
        Dim NewRow As DataRow = NewDataTable.AddNew(1)
        ' The current year is added first and the loop adds earlier years after it, so the table
        ' holds up to six rows, newest first.
        NewRow("年份") = y
        NewRow("收入") = x
        NewRow("支出") = y1
        NewRow("利润") = a

        ' The loop counts down from y-1 to y-5. Unlike the current year, a year whose query
        ' returns Nothing gets no row at all.
        For year As Integer = y - 1 To y - 5 Step -1
            sqlcmd = "select * from 收支记录 where Year(发生日期)=" & year
            sqldt = Functions.Execute("GetOuterDataTable", "sqldb", sqlcmd) ' 获取明细数据表
            If Not sqldt Is Nothing Then
                x = Round2(sqldt.Compute("sum(收入金额)") / 10000, 2)
                y1 = Round2(sqldt.Compute("sum(支出金额)") / 10000, 2)
                a = x - y1
                NewRow = NewDataTable.AddNew(1)
                NewRow("年份") = year
                NewRow("收入") = x
                NewRow("支出") = y1
                NewRow("利润") = a
            End If
        Next


        ' The Table view of the built data supplies the columns that decide which chart series are
        ' created.
        Dim t As Foxtable.Table = Tables("综合统计")
        Dim chartControl As Chart = e.Form.Controls("Chart1") ' 获取控件
        chartControl.DataSource = "综合统计" ' 设置数据源
        Dim series As ChartSeries
        ' 设置图表标题
        chartControl.HeaderText = "经营情况趋势图"
        ' 清空现有的所有Series
        chartControl.SeriesList.Clear()


        ' Every column except 年份 becomes its own series, so 收入, 支出 and 利润 are plotted as three
        ' lines against the year.
        For Each column As Col In t.Cols
            If column.Name <> "年份" Then
                series = chartControl.SeriesList.Add  ' 新建Series
                series.Text = column.Name ' 设置Series的名称
                series.X.DataField = "年份" '只能设置一个
                series.Y.DataField = column.Name
                series.TooltipText = "Y = {#YVAL}"
            End If
        Next

        '设置轴及标题
        chartControl.AxisY.Text = "万元"
        ' 启用图表的视觉效果
        chartControl.VisualEffect = True

        ' 设置显示图例
        chartControl.LegendVisible = True

        ' 设置图例在圖表的右方
        chartControl.LegendCompass = CompassEnum.East
    End Sub
#End Region


#Region "顾问单位"
    ''' <summary>
    ''' An empty search box leaves f as Nothing, which clears the filter and shows all clients. Any
    ''' single quote typed is doubled so it stays inside the LIKE literal.
    ''' </summary>
    Public Sub SearchAdvisoryClients(ByVal e As Foxtable.ControlEventArgs) '按钮单击
        Dim sf As String = e.Form.Controls("TextBox1").text
        Dim f As String
        If sf <> "" Then f = "单位名称 like '%" & Replace(sf, "'", "''") & "%'"
        Tables("顾问单位").Filter = f
    End Sub
#End Region
#Region "律师信息"
    ''' <summary>
    ''' The position moves back one only while the current row is still Detached, that is, new and
    ''' not yet part of the table. Otherwise nothing changes.
    ''' </summary>
    Public Sub PreviousLawyer(ByVal e As ControlEventArgs) '插入前撤销新增
        Dim t As Foxtable.Table = Tables("律师信息")
        If Not t.Current Is Nothing AndAlso t.Current.DataRow.RowState = Foxtable.DataRowState.Detached Then
            t.Position -= 1
        End If
        t = Nothing

    End Sub
#End Region
#Region "收支记录新增"
    Public Sub SaveIncomeExpense(ByVal e As ControlEventArgs) '按钮单击

        ' Checks run in order and stop at the first missing field, so the user sees one message at
        ' a time.
        If Tables("收支记录").Current("收支类型") = "" Then
            MessageBox.Show("请选择【收支类型】")
        ElseIf Tables("收支记录").Current("经办人") = "" Then
            MessageBox.Show("请输入【经办人】")
        ElseIf Tables("收支记录").Current("律所账户") = "" Then
            MessageBox.Show("请输入【律所账户】")
        Else
            ' The amount must be non-null and greater than zero for the chosen direction. A
            ' direction other than 收入 or 支出 skips the amount check.
            If Tables("收支记录").Current("收支方向") = "收入" Then
                If Tables("收支记录").Current.IsNull("收入金额") Then
                    MessageBox.Show("请输入【收入金额】!")
                    Exit Sub
                ElseIf Tables("收支记录").Current("收入金额") <= 0 Then
                    MessageBox.Show("请输入【收入金额】!")
                    Exit Sub
                End If
            ElseIf Tables("收支记录").Current("收支方向") = "支出" Then
                If Tables("收支记录").Current.IsNull("支出金额") Then
                    MessageBox.Show("请输入【支出金额】!")
                    Exit Sub
                ElseIf Tables("收支记录").Current("支出金额") <= 0 Then
                    MessageBox.Show("请输入【支出金额】!")
                    Exit Sub
                End If
            End If

            ' Only the current row is saved, and the form closes afterwards.
            Tables("收支记录").Current.Save()
            MessageBox.Show("保存成功!")
            e.Form.Close()
        End If
    End Sub
#End Region
#Region "收支记录.记账"
    ''' <summary>
    ''' The 已处理 check runs only after the user confirms, so rows already posted to the ledger are
    ''' refused even after a Yes.
    ''' </summary>
    Public Sub DeleteLawyerAccountEntry(ByVal e As ControlEventArgs) '按钮单击

        Dim t As Foxtable.Table = Tables("律师信息.律师个人户")
        If Not t.Current Is Nothing Then
            Dim r = MessageBox.Show("你确定要【删除】当前数据?", "提示", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
            If r = System.Windows.Forms.DialogResult.Yes Then
                Dim dr As Foxtable.Row = t.Current
                If dr("状态") = "已处理" Then
                    MessageBox.Show("已记账,不能删除")
                    Return
                End If
                dr.Delete()
            End If
        End If
    End Sub
#End Region
#Region "刪除律师信息"
    ''' <summary>
    ''' Deletes with no confirmation and does not save, so the deletion stays pending until the
    ''' table is saved elsewhere.
    ''' </summary>
    Public Sub DeleteLawyer(ByVal e As ControlEventArgs) '刪除律师

        Dim t As Foxtable.Table = Tables("律师信息")
        If Not t.Current Is Nothing Then t.Current.Delete()
        t = Nothing

    End Sub
#End Region
#Region "统计师部移动"
    Public Sub MoveCaseColumnLeft(ByVal e As ControlEventArgs) '按钮单击
        ' Moves the grid's current column one place to the left.
        Syscmd.Column.MoveLeft()
    End Sub
#End Region
#Region "案号删除"
    ''' <summary>
    ''' Unlike DeleteLawyer, the deletion is saved at once.
    ''' </summary>
    Public Sub DeleteOpposingParty(ByVal e As ControlEventArgs) '按钮单击
        Dim t As Foxtable.Table = Tables("案件信息.对方当事人信息")
        If Not t.Current Is Nothing Then
            t.Current.Delete()
            Tables("案件信息.对方当事人信息").Save()

        End If
        t = Nothing

    End Sub
#End Region
#Region "事务类型保存"
    ''' <summary>
    ''' Every row is checked before anything is saved, so one blank 类型名称 stops the whole save.
    ''' </summary>
    Public Sub SaveMatterTypes(ByVal e As ControlEventArgs) '按钮单击

        For Each dr As DataRow In DataTables("事务类型").DataRows
            If dr("类型名称") = "" Then
                MessageBox.Show("名称不允许为空!")
                Exit Sub
            End If
        Next
        DataTables("事务类型").Save

        MessageBox.Show("保存成功!")
    End Sub
#End Region
#Region "获取主办律师的案号"
    ''' <summary>
    ''' This runs only while form 案件编辑new is open. It limits the case-number view to the lead lawyer
    ''' of the current case, with the highest case numbers first.
    ''' </summary>
    Public Sub FilterLeadLawyerCaseNumbers(ByVal e As Foxtable.FormEventArgs) '窗体打开后

        If Forms("案件编辑new").Opened Then
            Dim dr As Foxtable.Row = Tables("律师信息.案件信息").Current
            Tables("案号视图").Filter = "律师编号='" & dr("主办律师") & "'"
            Tables("案号视图").Sort = "案件编号 desc"
        End If
    End Sub
#End Region
#Region "发票作废"
    ''' <summary>
    ''' Voiding keeps the invoice row and only sets 状态 to 作废, saving that one row.
    ''' </summary>
    Public Sub VoidLawyerInvoice(ByVal e As ControlEventArgs) '按钮单击

        Dim t As Foxtable.Table = Tables("律师信息.发票记录")
        If Not t.Current Is Nothing Then
            Dim r = MessageBox.Show("你确定要【作废】当前发票?", "提示", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
            If r = System.Windows.Forms.DialogResult.Yes Then
                Dim dr As Foxtable.Row = t.Current
                dr("状态") = "作废"
                dr.Save()
                MessageBox.Show("已作废!")
            End If
        End If
    End Sub
#End Region
#Region "导出"
    ''' <summary>
    ''' Sheet row 0 holds the captions and each data row is written one row lower. Sheet column j
    ''' matches table column j because both loops go through the columns in the same order.
    ''' </summary>
    Public Sub ExportWorkRecords(ByVal e As Foxtable.ControlEventArgs) '按钮单击

        '创建SaveFileDialog对象
        Dim dlg As New SaveFileDialog
        '设置文档类型
        dlg.Filter = "Excel文件|*.xls"
        '显示对话框
        If dlg.ShowDialog = DialogResult.OK Then
            '获取表格对象
            Dim dt As Foxtable.Table = Tables("顾问单位.工作记录")

            '创建XLS工作簿对象，并获取第1个工作表
            Dim book As New Foxtable.XLS.Book
            Dim sheet As Foxtable.XLS.Sheet = book.Sheets(0)

            '创建一个格式
            Dim st As XLS.Style = book.NewStyle

            '输出列标题
            For i As Integer = 0 To dt.Cols.Count - 1
                sheet(0, i).Value = dt.Cols(i).Caption
            Next
            '输出数据
            For i As Integer = 0 To dt.Rows.Count - 1
                For j As Integer = 0 To dt.Cols.Count - 1
                    sheet(i + 1, j).Value = dt.Rows(i)(j)
                Next
            Next

            ' Because the indexes line up, the column index from the table can be reused to give
            ' 开始时间 and 结束时间 a date-only display format in the sheet.
            st.Format = "yyyy-MM-dd"
            sheet.Cols(dt.Cols("开始时间").Index).Style = st
            sheet.Cols(dt.Cols("结束时间").Index).Style = st

            '写入文件
            book.Save(dlg.FileName)

        End If

    End Sub
#End Region
#Region "放弃修改"
    ''' <summary>
    ''' Reject drops unsaved edits to the current client row before the form closes.
    ''' </summary>
    Public Sub CancelAdvisoryClientEdit(ByVal e As Foxtable.ControlEventArgs) '按钮单击

        Dim dr As Foxtable.Row = Tables("顾问单位").Current
        dr.Reject()
        e.Form.Close()

    End Sub
#End Region
#Region "树视图选中"
    ''' <summary>
    ''' Selecting a node unchecks its parent and checks only its direct children, not deeper
    ''' descendants.
    ''' </summary>
    Public Sub SelectGroupPermissionNode(ByVal e As Foxtable.TreeViewEventArgs) '节点选择后

        If e.Node.ParentNode IsNot Nothing Then
            e.Node.ParentNode.Checked = False
        End If
        Dim node As TreeNode
        For Each node In e.Node.Nodes
            node.Checked = True
        Next
    End Sub
#End Region
#Region "导出表1"
    ''' <summary>
    ''' Same export layout as ExportWorkRecords, applied to the report table 顾问报表_Table1, with no
    ''' column formats set.
    ''' </summary>
    Public Sub ExportAdvisoryMatterTypeReport(ByVal e As Foxtable.ControlEventArgs) '按钮单击

        '创建SaveFileDialog对象
        Dim dlg As New SaveFileDialog
        '设置文档类型
        dlg.Filter = "Excel文件|*.xls"
        '显示对话框
        If dlg.ShowDialog = DialogResult.OK Then
            '获取表格对象
            Dim dt As Foxtable.Table = Tables("顾问报表_Table1")

            '创建XLS工作簿对象，并获取第1个工作表
            Dim book As New Foxtable.XLS.Book
            Dim sheet As Foxtable.XLS.Sheet = book.Sheets(0)

            '创建一个格式
            Dim st As XLS.Style = book.NewStyle

            '输出列标题
            For i As Integer = 0 To dt.Cols.Count - 1
                sheet(0, i).Value = dt.Cols(i).Caption
            Next
            '输出数据
            For i As Integer = 0 To dt.Rows.Count - 1
                For j As Integer = 0 To dt.Cols.Count - 1
                    sheet(i + 1, j).Value = dt.Rows(i)(j)

                Next

            Next

            '写入文件
            book.Save(dlg.FileName)

        End If

    End Sub
#End Region


#Region "费用保存"
    ''' <summary>
    ''' Fields are checked in order and the first blank one stops the save.
    ''' </summary>
    Public Sub SaveLawyerFeeEntry(ByVal e As ControlEventArgs) '按钮单击
        Dim dr As Foxtable.Row = Tables("律师信息.律师个人户").Current
        If dr("费用类别") = "" Then
            MessageBox.Show("请输入【费用类别】")
        ElseIf dr("方向") = "" Then
            MessageBox.Show("请输入【方向】")
        ElseIf dr("付款方式") = "" Then
            MessageBox.Show("请输入【付款方式】")
        ElseIf dr("律所账户") = "" Then
            MessageBox.Show("请输入【律所账户】")
        Else
            If dr("方向") = "支出" Then
                ' Expense amounts are always stored as negative. For example, 金额 500 or -500 with
                ' 方向 支出 becomes -500, while income amounts keep their sign.
                dr("金额") = -Math.Abs(dr("金额"))
            End If
            dr.Save()
            ' After the account row, pending commission detail rows are saved and the case
            ' checkboxes are cleared.
            Tables("律师信息.律师个人户.提成明细").Save()
            Tables("律师信息.案件信息").ClearCheckedRows()
            MessageBox.Show("保存成功")
        End If
    End Sub
#End Region
#Region "导出表2"
    ''' <summary>
    ''' Same table, layout and date formatting as ExportWorkRecords.
    ''' </summary>
    Public Sub ExportAdvisoryWorkRecords(ByVal e As Foxtable.ControlEventArgs) '按钮单击

        '创建SaveFileDialog对象
        Dim dlg As New SaveFileDialog
        '设置文档类型
        dlg.Filter = "Excel文件|*.xls"
        '显示对话框
        If dlg.ShowDialog = DialogResult.OK Then
            '获取表格对象
            Dim dt As Foxtable.Table = Tables("顾问单位.工作记录")

            '创建XLS工作簿对象，并获取第1个工作表
            Dim book As New Foxtable.XLS.Book
            Dim sheet As Foxtable.XLS.Sheet = book.Sheets(0)

            '创建一个格式
            Dim st As XLS.Style = book.NewStyle

            '输出列标题
            For i As Integer = 0 To dt.Cols.Count - 1
                sheet(0, i).Value = dt.Cols(i).Caption
            Next
            '输出数据
            For i As Integer = 0 To dt.Rows.Count - 1
                For j As Integer = 0 To dt.Cols.Count - 1
                    sheet(i + 1, j).Value = dt.Rows(i)(j)
                Next
            Next

            st.Format = "yyyy-MM-dd"
            sheet.Cols(dt.Cols("开始时间").Index).Style = st
            sheet.Cols(dt.Cols("结束时间").Index).Style = st

            '写入文件
            book.Save(dlg.FileName)

        End If

    End Sub
#End Region
#Region "保存用户权限"
    Public Sub SaveUserDataPermission(ByVal e As Foxtable.ControlEventArgs) '按钮单击

        Dim tm As TreeView = e.Form.Controls("TreeView1")
        Dim strqx As String
        Dim node As TreeNode
        ' Checked nodes below the root level add their Name followed by "|". Top-level nodes are
        ' left out.
        For Each node In tm.AllNodes
            If node.Checked = True AndAlso node.Level <> 0 Then
                strqx = strqx & node.Name & "|"
            End If
        Next
        ' The trailing separator is removed, so checking nodes A and B gives "A|B". With nothing
        ' checked, strqx stays empty.
        If Not String.IsNullOrEmpty(strqx) Then strqx = strqx.Substring(0, strqx.Length - 1)
        Dim username As String = e.Form.Controls("TextBox1").text
        ' The user name is quote-escaped for the lookup. An existing permission row is updated,
        ' otherwise a new one is added, so each user name ends up with at most one row written
        ' here.
        Dim dr As DataRow = DataTables("userdata").Find("UserName='" & Replace(username, "'", "''") & "'", "", 0)
        If Not dr Is Nothing Then
            dr("dataqx") = strqx
        Else
            dr = DataTables("userdata").AddNew(1)
            dr("UserName") = username
            dr("dataqx") = strqx
        End If
        dr.Save()
        MessageBox.Show("保存成功!")
    End Sub
#End Region
#Region "开启律所账户"
    Public Sub AddFirmAccount(ByVal e As Foxtable.ControlEventArgs) '按钮单击

        ' Adds a blank row to the 律所账户 table for the user to fill in.
        Tables("律所账户").AddNew()

    End Sub
#End Region
#Region "案件信息.删除案件"
    ''' <summary>
    ''' Deletes after confirmation but does not save the table.
    ''' </summary>
    Public Sub DeleteLawyerCase(ByVal e As Foxtable.ControlEventArgs) '按钮单击

        Dim t As Foxtable.Table = Tables("律师信息.案件信息")
        If Not t.Current Is Nothing Then
            Dim r = MessageBox.Show("你确定要【删除】当前案件?", "提示", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
            If r = System.Windows.Forms.DialogResult.Yes Then
                Dim dr As Foxtable.Row = t.Current
                dr.Delete()
            End If
        End If
    End Sub
#End Region
    Public Sub DeleteIncomeExpenseType(ByVal e As ControlEventArgs) '刪除收支类型
        Dim t As Foxtable.Table = Tables("收支类型")
        ' Both the delete and the save belong to the single-line If, so nothing is saved when
        ' there is no current row.
        If Not t.Current Is Nothing Then t.Current.Delete() : DataTables("收支类型").Save()
        t = Nothing
    End Sub

    Public Sub OpenFirmAccounts(ByVal e As ControlEventArgs) '开户行

        ' Opens the 律所账户 form.
        Forms("律所账户").Open()

    End Sub

#Region "取消修改"
    ''' <summary>
    ''' Discards unsaved edits to the current procedure row, then closes the form.
    ''' </summary>
    Public Sub CancelProcedureEdit(ByVal e As Foxtable.ControlEventArgs) '按钮单击
        Dim dr As Foxtable.Row = Tables("律师信息.手续领取表").Current
        dr.Reject()
        e.Form.Close()


    End Sub
#End Region
#Region "统计表1数据查询"
    Public Sub QueryIncomeExpenseByType(ByVal e As ControlEventArgs) '按钮单击
        Dim d1, d2 As Date
        d1 = e.Form.Controls("DateTimePicker1").value
        d2 = e.Form.Controls("DateTimePicker2").value
        ' Builds a cross table with one row per 收支类型 and columns grouped by year and then month.
        ' Each cell sums 收入金额 and 支出金额, and row and column totals are added.
        Dim bt As New SQlCrossTableBuilder("统计表1", "收支记录")
        bt.ConnectionName = "sqldb"
        bt.VGroups.AddDef("收支类型")
        bt.HGroups.AddDef("发生日期", DateGroupEnum.Year, "年")
        bt.HGroups.AddDef("发生日期", "月")
        bt.Totals.AddDef("收入金额", False)
        bt.Totals.AddDef("支出金额", False)
        bt.HorizontalTotal = True
        bt.VerticalTotal = True
        ' The two picker dates go straight into a #…# date filter, which limits the cross table to
        ' that range, both ends included.
        bt.Filter = "发生日期>=#" & d1 & "# and 发生日期<=#" & d2 & "#"

        ' The generated data replaces the data source of the grid 收支统计1_Table1.
        Tables("收支统计1_Table1").DataSource = bt.BuildDataSource()
    End Sub
#End Region

    Public Sub MoveCaseColumnRight(ByVal e As ControlEventArgs) '按钮单击
        ' Moves the grid's current column one place to the right, the counterpart of
        ' MoveCaseColumnLeft.
        Syscmd.Column.MoveRight()
    End Sub


End Module
