' Event handlers for form buttons, each taking the control's event arguments and working on named
' Foxtable tables, forms and the "sqldb" connection. QueryAdvisoryReport is the largest: for the
' current 顾问单位 row and a picked date range, it fills three labels, a monthly chart, two pie charts
' and two server-side cross tables. Most other handlers act on the Current row of a table, so the
' right row must be selected before the button runs. They check required fields, confirm with the
' user, then save, void or delete that row, or open a form. Option Compare Text makes the = and <>
' string tests below case-insensitive.
Option Compare Text

Imports Foxtable

Partial Public Module UserCode

    Public Sub QueryAdvisoryReport(ByVal e As Foxtable.ControlEventArgs)
        ' Both bounds come from the form's pickers; StartDate is inclusive and is reused by every
        ' filter and grouping below.
        Dim StartDate As Date = e.Form.Controls("DateTimePicker1").value
        Dim EndDate As Date = e.Form.Controls("DateTimePicker2").value
        ' Moves the end to midnight after the chosen day so records on the end day count; since
        ' the filters use <, a record starting exactly at that midnight is left out.
        EndDate = EndDate.AddDays(1)
        ' The filter is built by joining the dates into text, so the dates are formatted in the
        ' current culture and parsed back by the expression engine.
        Dim nMinutes As Integer = Tables("顾问单位.工作记录").Compute("Sum(工作时长)", "开始时间>='" & StartDate & "' and 开始时间<'" & EndDate & "'")
        ' 工作时长 is stored in minutes; for example, 150 minutes becomes 2.5 hours.
        Dim nHourse As Double = Round2(nMinutes / 60, 1)
        e.Form.Controls("Label4").text = "工作时长:" & nHourse & "小时"
        ' The fixed fee is read from the current 顾问单位 row, so the report describes whichever unit
        ' is selected.
        Dim RetainFee As Double = Tables("顾问单位").Current("顾问费")
        Dim IncomeFee As Double = Tables("顾问单位.工作记录").Compute("Sum(收费金额)", "开始时间>='" & StartDate & "' and 开始时间<'" & EndDate & "'")
        ' Here + runs before &, so the fees are added before the text is joined: 5000 + 1200 shows
        ' "总费用:6200元".
        e.Form.Controls("Label5").text = "总费用:" & RetainFee + IncomeFee & "元"
        ' A zero-hour range shows 0 rather than dividing by zero; for example, 6200 over 2.5 hours
        ' gives 2480.
        Dim nFeeHourse As Double = If(nHourse = 0, 0, Round2((RetainFee + IncomeFee) / nHourse, 1))

        e.Form.Controls("Label6").text = "工时费:" & nFeeHourse & "元/小时"

        ' Builds an in-memory table 统计 with one row per month, which is the data source for
        ' Chart1.
        Dim ChartTable As New DataTableBuilder("统计")
        ChartTable.AddDef("月份", GetType(Int32), 32)
        ChartTable.AddDef("工作时长", GetType(Double))
        ChartTable.Build(False)
        ' The monthly chart always covers January to December of StartDate's year, whatever
        ' EndDate is.
        Dim nYear As Integer = StartDate.Year
        Dim xDate, yDate As Date
        For i As Integer = 1 To 12
            xDate = New Date(nYear, i, 1)
            ' For example, February 2024 has 29 days, so after the next line yDate is 1 March;
            ' with <, a record at that midnight counts in March alone.
            yDate = New Date(nYear, i, Date.DaysInMonth(nYear, i))
            yDate = yDate.AddDays(1)
            ' The loop adds one row per iteration, so the table ends with 12 rows, keyed 1 to 12.
            With DataTables("统计").AddNew(1)
                .Item("月份") = i
                .Item("工作时长") = Tables("顾问单位.工作记录").Compute("Sum(工作时长)", "开始时间>='" & xDate & "' and 开始时间<'" & yDate & "'")
                ' Converts the month's summed minutes to hours with one decimal, matching the
                ' units of Label4.
                .Item("工作时长") = Round2(.Item("工作时长") / 60, 1)
            End With

        Next

        Dim chart As Foxtable.WinForm.Chart = e.Form.Controls("Chart1")
        chart.VisualEffect = True
        chart.HeaderText = "每月工作时长(小时)"
        chart.DataSource = "统计"

        ' Clearing first means a repeated query replaces the single series instead of stacking
        ' another one.
        chart.SeriesList.Clear()
        Dim xSeries As Foxtable.WinForm.ChartSeries
        xSeries = chart.SeriesList.Add()
        xSeries.X.DataField = "月份"
        xSeries.Y.DataField = "工作时长"
        xSeries.DataLabelText = "{#YVAL}"

        ' Groups the full 工作记录 table, not the related view, so the filter must name the unit
        ' itself. It matches 单位ID to the current 单位编码, with single quotes doubled, and uses the
        ' same date bounds.
        Dim Group1 As New Foxtable.GroupTableBuilder("统计表1", Foxtable.DataTables("工作记录"))
        Group1.Groups.AddDef("事务类型")
        Group1.Totals.AddDef("工作时长", False)
        Group1.Filter = "单位ID='" & Replace(CStr(Tables("顾问单位").Current("单位编码")), "'", "''") & "' and 开始时间>='" & StartDate & "' and 开始时间<'" & EndDate & "'"
        Group1.Build()
        Dim nSumTime1 As Integer
        Dim Table1 As Foxtable.Table
        Table1 = Foxtable.Tables("统计表1")
        ' The grand total in minutes is the denominator for each slice's percentage.
        nSumTime1 = Table1.Compute("Sum(工作时长)")
        chart = e.Form.Controls("Chart2")
        chart.VisualEffect = True
        chart.ChartType = Foxtable.ChartTypeEnum.Pie
        chart.SeriesList.Clear()
        ' Each grouped row becomes its own one-point series, so each 事务类型 is one pie slice. For
        ' example, 90 of 240 minutes gives the text "(1.5小时)" and the label "37.5%".
        For Each xRow As Foxtable.Row In Table1.Rows
            xSeries = chart.SeriesList.Add()
            xSeries.Length = 1
            xSeries.Text = xRow("事务类型") & "(" & Round2(xRow("工作时长") / 60, 1) & "小时)"
            xSeries.Y(0) = xRow("工作时长")
            xSeries.DataLabelText = Math.Round((xRow("工作时长") * 100) / nSumTime1, 2) & "%"
        Next
        chart.LegendVisible = True
        chart.LegendCompass = CompassEnum.South

        ' The same pie construction is repeated, grouped by 业务类型, for Chart3.
        Dim Group3 As New Foxtable.GroupTableBuilder("统计表3", Foxtable.DataTables("工作记录"))
        Group3.Groups.AddDef("业务类型")
        Group3.Totals.AddDef("工作时长", False)
        Group3.Filter = "单位ID='" & Replace(CStr(Tables("顾问单位").Current("单位编码")), "'", "''") & "' and 开始时间>='" & StartDate & "' and 开始时间<'" & EndDate & "'"
        Group3.Build()
        Dim nSumTime3 As Integer
        Dim Table3 As Foxtable.Table
        Table3 = Foxtable.Tables("统计表3")
        nSumTime3 = Table3.Compute("Sum(工作时长)")
        chart = e.Form.Controls("Chart3")
        chart.VisualEffect = True
        chart.ChartType = Foxtable.ChartTypeEnum.Pie
        chart.SeriesList.Clear()
        For Each xRow As Foxtable.Row In Table3.Rows
            xSeries = chart.SeriesList.Add()
            xSeries.Length = 1
            xSeries.Text = xRow("业务类型") & "(" & Round2(xRow("工作时长") / 60, 1) & "小时)"
            xSeries.Y(0) = xRow("工作时长")
            xSeries.DataLabelText = Math.Round((xRow("工作时长") * 100) / nSumTime3, 2) & "%"
        Next
        chart.LegendVisible = True
        chart.LegendCompass = CompassEnum.South

        ' Builds the cross table on the server through "sqldb". It inner-joins 工作记录.单位ID to
        ' 顾问单位.单位编码 and puts 事务类型 in rows and year, then month, of 开始时间 in columns. It also adds
        ' record counts, hours and totals in both directions.
        Dim oSqlGroup As New Foxtable.SQlCrossTableBuilder("统计表2", "工作记录")
        With oSqlGroup
            .ConnectionName = "sqldb"
            .AddTable("工作记录", "单位ID", "顾问单位", "单位编码", Foxtable.JoinModeEnum.Inner)
            .HGroups.AddDef("事务类型")
            .VGroups.AddDef("开始时间", Foxtable.DateGroupEnum.Year, "{0}年")
            .VGroups.AddDef("开始时间", "{0}月")
            .Totals.AddDef("单位ID", Foxtable.AggregateEnum.Count, "数量", False)
            ' The expression converts each record's minutes to hours rounded to one decimal.
            .Totals.AddExp("工作时长", "Round([工作时长]/60,1)", False)
            .HorizontalTotal = True
            .VerticalTotal = True
            .Filter = "单位ID='" & Replace(CStr(Tables("顾问单位").Current("单位编码")), "'", "''") & "' and 开始时间>='" & StartDate & "' and 开始时间<'" & EndDate & "'"
        End With
        ' Binding the built data source replaces what the form's table control showed before.
        Tables("顾问报表_Table1").DataSource = oSqlGroup.BuildDataSource()

        ' Same cross table with rows by 业务类型, bound to the second table control.
        Dim oSqlGroup2 As New Foxtable.SQlCrossTableBuilder("统计表4", "工作记录")
        With oSqlGroup2
            .ConnectionName = "sqldb"
            .AddTable("工作记录", "单位ID", "顾问单位", "单位编码", Foxtable.JoinModeEnum.Inner)
            .HGroups.AddDef("业务类型")
            .VGroups.AddDef("开始时间", Foxtable.DateGroupEnum.Year, "{0}年")
            .VGroups.AddDef("开始时间", "{0}月")
            .Totals.AddDef("单位ID", Foxtable.AggregateEnum.Count, "数量", False)
            .Totals.AddExp("工作时长", "Round([工作时长]/60,1)", False)
            .HorizontalTotal = True
            .VerticalTotal = True
            .Filter = "单位ID='" & Replace(CStr(Tables("顾问单位").Current("单位编码")), "'", "''") & "' and 开始时间>='" & StartDate & "' and 开始时间<'" & EndDate & "'"
        End With
        Tables("顾问报表_Table2").DataSource = oSqlGroup2.BuildDataSource()

    End Sub

    Public Sub SaveConsultation(ByVal e As Foxtable.ControlEventArgs)
        ' The checks run in order and stop at the first empty field, so nothing is saved until all
        ' three are filled.
        If Tables("咨询记录").Current.Item("当事人") = "" Then
            MessageBox.Show("请输入【当事人】")
            Return
        End If

        If Tables("咨询记录").Current.Item("接待律师") = "" Then
            MessageBox.Show("请选择【接待律师】")
            Return
        End If

        If Tables("咨询记录").Current.Item("咨询事项") = "" Then
            MessageBox.Show("请选择【咨询事项】")
            Return
        End If
        ' Only the current row is saved, and the form closes only after a successful pass through
        ' the checks.
        Tables("咨询记录").Current.Save()
        MessageBox.Show("保存成功!")
        e.Form.Close()

    End Sub

    Public Sub SaveLoanCase(ByVal e As Foxtable.ControlEventArgs)
        Dim BusiUnit As String = Tables("顾问单位.贷款案件").Current("贷款方")
        Dim CaseName As String = Tables("顾问单位.贷款案件").Current("案件名称")

        ' Both values are read before either check, then tested in order.
        If BusiUnit = "" Then
            MessageBox.Show("请输入【贷款方】")
            Return
        End If

        If CaseName = "" Then
            MessageBox.Show("请输入【案件名称】")
            Return
        End If

        Tables("顾问单位.贷款案件").Current.Save()
        MessageBox.Show("保存成功!")
        e.Form.Close()

    End Sub

    Public Sub BuildCoverLetterReport(ByVal e As Foxtable.ControlEventArgs)
        Dim Indir As String, OutDir As String

        ' The Word template is read from Attachments and the filled report is written to Reports,
        ' both under the project folder.
        Indir = ProjectPath & "Attachments\所涵.docx"
        OutDir = ProjectPath & "Reports\所涵.doc"
        Dim fm As New Foxtable.WordReport(Tables("律师信息.手续领取表"), Indir, OutDir)
        ' Build must run before Show, so that the output file exists when it is opened.
        fm.Build()
        fm.Show()

    End Sub

    Public Sub CloseConflictSearch(ByVal e As Foxtable.ControlEventArgs)
        e.Form.Close()
    End Sub

    Public Sub VoidPersonalInvoice(ByVal e As Foxtable.ControlEventArgs)
        Dim InvoiceTable As Foxtable.Table = Tables("律师信息.发票记录")
        ' With no invoice selected, the handler returns without asking anything.
        If InvoiceTable.Current Is Nothing Then Return

        Dim xResult As DialogResult = MessageBox.Show("你确定要【作废】当前发票?", "提示", MessageBoxButtons.YesNo, MessageBoxIcon.Question)

        If xResult = Windows.Forms.DialogResult.Yes Then
            Dim CurrentRow As Foxtable.Row = InvoiceTable.Current
            ' Voiding marks the status and keeps the row, saving it at once rather than deleting
            ' it.
            CurrentRow("状态") = "作废"
            CurrentRow.Save()
            MessageBox.Show("已作废!")
        End If

    End Sub

    Public Sub DeletePersonalAccountEntry(ByVal e As Foxtable.ControlEventArgs)
        Dim Btable As Foxtable.Table = Tables("律师信息.律师个人户")
        If Btable.Current Is Nothing Then Return
        Dim xResult As DialogResult = MessageBox.Show("你确定要【删除】当前数据?", "提示", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
        If xResult = Windows.Forms.DialogResult.Yes Then
            Dim CurrentRow As Foxtable.Row = Btable.Current
            ' The status is checked only after the user confirms, so a recorded entry is refused
            ' even after a "Yes".
            If CurrentRow.Item("状态") = "已处理" Then
                MessageBox.Show("已记账,不能删除")
                Return
            End If
            CurrentRow.Delete()
        End If
    End Sub

    Public Sub AddWorkflowTemplate(ByVal e As Foxtable.ControlEventArgs)
        ' The row is added before the editor opens, so the new row is current when 模板编辑 shows.
        Foxtable.Tables("工作流程模板").AddNew()
        Foxtable.Forms("模板编辑").Open()
    End Sub

    Public Sub AddMatterType(ByVal e As Foxtable.ControlEventArgs)
        Foxtable.Tables("事务类型").AddNew()
    End Sub

    Public Sub OpenIncomeExpenseManagement(ByVal e As Foxtable.ControlEventArgs)
        Foxtable.Forms("收支管理").Open()
        Foxtable.MainTable = Foxtable.Tables("收支记录")
    End Sub

    Public Sub CancelWorkRecordEdit(ByVal e As Foxtable.ControlEventArgs)
        Dim CurrentRow1 As Foxtable.Row
        CurrentRow1 = Foxtable.Tables("顾问单位.工作记录").Current
        ' Reject drops the unsaved edits to the current work record before the form closes.
        CurrentRow1.Reject()
        e.Form.Close()

    End Sub

    Public Sub SaveCaseColumnLayout(ByVal e As Foxtable.ControlEventArgs)
        Dim BackStr As String
        BackStr = Foxtable.Tables("案件信息").GetColVisibleWidth()
        ' False overwrites setcol.txt, so only the latest visible-column layout is kept.
        Foxtable.FileSys.WriteAllText(ProjectPath & "setcol.txt", BackStr, False)
        MessageBox.Show("列位置已保存!")
    End Sub

    Public Sub AddEditedClientContract(ByVal e As Foxtable.ControlEventArgs)
        Foxtable.Tables("顾问单位.顾问合同").AddNew()
    End Sub

    Public Sub OpenInvoiceCaseSelection(ByVal e As Foxtable.ControlEventArgs)
        Foxtable.Forms("案件选择").Open()
    End Sub

    Public Sub ChangeUser(ByVal e As Foxtable.ControlEventArgs)
        Dim UserName As String, Pwd As String, UserGroup As String, Userid As String, UserCName As String
        UserName = e.Form.Controls("UserName").Value
        UserGroup = e.Form.Controls("UserGroup").Value
        Pwd = e.Form.Controls("PassWord").Value
        Userid = e.Form.Controls("userid").Value
        UserCName = e.Form.Controls("name").Value

        Dim xCmd As New Foxtable.SQLCommand
        Dim TitleParts As String() = e.Form.Text.Split("-"c)
        ' The old user name is the last "-"-separated part of the form title; for example, a title
        ' ending in "-admin" gives "admin".
        Dim OldUserName As String = TitleParts(TitleParts.Length - 1)
        ' The old name and old group together pick the row that the UPDATE changes.
        Dim OldGroup As String = e.Form.Controls("TextBox1").text

        xCmd.ConnectionName = "sqldb"

        If UserName = "" OrElse UserGroup = "" Then
            MessageBox.Show("请输入用户名和用户分组!", "提示", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If

        If Userid = "" Then
            MessageBox.Show("请选择律师编号!", "提示", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If

        ' The duplicate check runs only when the name changed. Under Option Compare Text, a change
        ' of case alone counts as unchanged and skips the check.
        If UserName <> OldUserName Then
            xCmd.CommandText = "Select Count(*) From {Users} Where Name = '" & Replace(UserName, "'", "''") & "'"
            If xCmd.ExecuteScalar > 0 Then
                MessageBox.Show("修改用户失败,存在同名用户!", "提示", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit Sub
            End If
        End If


        ' All five columns are rewritten in one statement, with single quotes doubled in each text
        ' value and the password passed through EncryptText.
        xCmd.CommandText = "Update {Users} Set [Name] = '" & Replace(UserName, "'", "''") & "',[Group] = '" & Replace(UserGroup, "'", "''")
        xCmd.CommandText &= "', [Password] = '" & EncryptText(Pwd, "YOUR_ENCRYPTION_KEY", "YOUR_ENCRYPTION_KEY") & "',[userid]='" & Replace(Userid, "'", "''") & "',[username]='" & Replace(UserCName, "'", "''") & "' Where [Name]= '" & Replace(OldUserName, "'", "''") & "' and [Group]='" & Replace(OldGroup, "'", "''") & "'"

        ' Success requires exactly one matched row; on any other count the form stays open and
        ' shows a failure message.
        If xCmd.ExecuteNonQuery = 1 Then
            ' If the user management form is open, its tree is rebuilt from a fresh read of
            ' {Users}, grouped by Group and then Name.
            If Forms("用户管理").Opened Then
                Dim xTable As Foxtable.DataTable
                xCmd.CommandText = "SELECT  * From {Users}"
                xTable = xCmd.ExecuteReader(False)
                Dim UserTree As Foxtable.WinForm.TreeView = Forms("用户管理").Controls("TreeView1")
                UserTree.BuildTree(xTable, "Group|Name", "", "")
            End If

            e.Form.Close()
        Else
            MessageBox.Show("更改用户失败!", "提示", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If

    End Sub

    Public Sub OpenUserLawyerSelection(ByVal e As Foxtable.ControlEventArgs)
        Foxtable.Forms("律师选择").Open()
    End Sub

    Public Sub SearchLawyers(ByVal e As Foxtable.ControlEventArgs)
        Dim strTemp As String = e.Form.Controls("TextBox1").text
        ' Non-empty text loads only lawyers whose 姓名 contains it; empty text clears the filter and
        ' reloads every row.
        If strTemp <> "" Then
            DataTables("律师信息").LoadFilter = "姓名 like '%" & Replace(strTemp, "'", "''") & "%'"
            DataTables("律师信息").Load(True, Nothing)
        Else
            DataTables("律师信息").LoadFilter = ""
            DataTables("律师信息").Load(True, Nothing)
        End If
    End Sub

    Public Sub SaveFirmAccounts(ByVal e As Foxtable.ControlEventArgs)
        Dim xRow As Foxtable.DataRow
        ' Every row is checked before any save, so one empty 账户编号 cancels saving the whole table.
        For Each xRow In DataTables("律所账户").DataRows
            If xRow("账户编号") = "" Then
                MessageBox.Show("账户编号不允许为空!")
                Exit Sub
            End If
        Next
        DataTables("律所账户").Save()
        MessageBox.Show("保存成功!")

    End Sub

    Public Sub ShowCaseCauseChart(ByVal e As Foxtable.ControlEventArgs)
        Dim nYear As Integer = e.Form.Controls("NumericComboBox2").value
        ' Selects the cases whose 受理日期 falls in the chosen year, running the query through the
        ' project function GetOuterDataTable.
        Dim strSql As String = "select * from 案件信息 where Year(受理日期)=" & nYear
        Dim Dt As Foxtable.DataTable = Functions.Execute("GetOuterDataTable", "sqldb", strSql)
        ' The output name 统计表1 is also used by QueryAdvisoryReport, so the table built by the last
        ' handler to run is the one under that name.
        Dim Group As New Foxtable.GroupTableBuilder("统计表1", Dt)
        Group.Groups.AddDef("案由分类")
        ' Counts 当事人 per 案由分类 into a column named 数量, which the bar series uses for its Y values.
        Group.Totals.AddDef("当事人", Foxtable.AggregateEnum.Count, "数量", False)
        Group.Build()
        Dim Chart As Foxtable.WinForm.Chart
        Dim xSeries As Foxtable.WinForm.ChartSeries
        Chart = e.Form.Controls("Chart4")
        Chart.DataSource = "统计表1"
        Chart.ChartType = Foxtable.ChartTypeEnum.Bar

        Chart.SeriesList.Clear()
        xSeries = Chart.SeriesList.Add()

        xSeries.Length = 10
        xSeries.X.DataField = "案由分类"
        xSeries.Y.DataField = "数量"
        xSeries.DataLabelText = "{#YVAL}"
        Chart.VisualEffect = True
    End Sub

End Module
