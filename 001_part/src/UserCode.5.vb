' Event handlers for Foxtable forms and controls, each a standalone Public Sub that reads the
' current row or form controls and acts on the global Tables, DataTables and Forms collections.
' Most handlers follow one of a few paths: check the required fields of a current row and then
' save it; open another form; load or filter a table from control values; or pull statistics over
' the sqldb connection into grid data sources and pie charts. The handlers share no module state.
' They expect the named tables, forms and controls to exist, and several expect a current row to
' be selected. Option Compare Text makes every string comparison below ignore case.
Option Compare Text
Imports Foxtable
Imports System.Windows.Forms
Partial Public Module UserCode


    Public Sub SaveAcceptingAuthorities(ByVal e As Foxtable.ControlEventArgs)
        Dim dr1 As DataRow
        ' Every loaded row is checked before anything is saved, so a single blank 名称 stops the
        ' whole save and nothing is written.
        For Each dr1 In DataTables("受理机关").DataRows
            If dr1.Item("名称") = "" Then
                MessageBox.Show("名称不允许为空!")

                Exit Sub
            End If
        Next

        DataTables("受理机关").Save()
        MessageBox.Show("保存成功!")
    End Sub


    Public Sub LoadUnsettledCases(ByVal e As Foxtable.FormEventArgs)
        ' The case list is reloaded only while one of the two accounting forms is open; otherwise
        ' the loaded rows stay as they are and only the sort below is applied.
        If Forms("律师收支记账").Opened Or Forms("律师开票").Opened Then
            Dim sfilter As String
            Dim r As Row
            r = Tables("律师信息").Current
            ' The filter is built by concatenating the current lawyer's 律师编号, so this line needs a
            ' current row in 律师信息.
            sfilter = "主办律师 = '" & r.Item("律师编号") & "' and 结算状态='未结算'"

            DataTables("案件视图").LoadFilter = sfilter
            DataTables("案件视图").Load()
        End If
        Tables("案件选择_Table1").Sort = "案件编号 desc"
    End Sub


    Public Sub SaveSalesLead(ByVal e As Foxtable.ControlEventArgs)

        Dim r As Row
        r = Tables("销售机会").Current

        ' The checks stop at the first missing field, so the user sees one message at a time, and
        ' the form closes only after the row has been saved.
        If r.Item("客户名称") = "" Or r.IsNull("客户名称") Then
            MessageBox.Show("请输入【客户名称】")
        ElseIf r.Item("联系电话") = "" Or r.IsNull("联系电话") Then
            MessageBox.Show("请输入【联系电话】")
        ElseIf r.Item("销售人员") = "" Or r.IsNull("销售人员") Then
            MessageBox.Show("请输入【销售人员】")
        ElseIf r.Item("销售阶段") = "" Or r.IsNull("销售阶段") Then
            MessageBox.Show("请输入【销售阶段】")
        Else

            r.Save()
            MessageBox.Show("保存成功!")
            e.Form.Close()
        End If

    End Sub


    Public Sub FirstLawyer(ByVal e As Foxtable.ControlEventArgs)
        With Tables("律师信息")
            ' The grid jumps to the first row only when the current row has no pending edits, so
            ' an unsaved new or modified row is not moved away from.
            If .Current IsNot Nothing AndAlso .Current.DataRow.RowState = Foxtable.DataRowState.Unchanged Then
                .Position = 0 ' 设置第一行为当前行
            End If
        End With
    End Sub


    Public Sub OpenGroupManagement(ByVal e As Foxtable.ControlEventArgs)
        Forms("分组管理").Open()
    End Sub


    Public Sub OpenLawFirmInfo(ByVal e As Foxtable.ControlEventArgs)
        Forms("律所信息").Open()
    End Sub


    Public Sub OpenWorkflowTemplates(ByVal e As Foxtable.ControlEventArgs)
        Forms("流程模板").Open()
    End Sub


    Public Sub InitCauseFilterTree(ByVal e As Foxtable.FormEventArgs)
        Dim t As Foxtable.WinForm.TreeView
        t = e.Form.Controls("TreeView1")

        ' The tree is built from the 案由分类 table using four column levels separated by "|", with
        ' empty filter and sort arguments.
        t.BuildTree("案由分类", "一级|二级|三级|四级", "", "")

    End Sub


    Public Sub QueryCaseIncome(ByVal e As Foxtable.ControlEventArgs)
        Dim dt1 As DateTime, dt2 As DateTime
        dt1 = e.Form.Controls("DateTimePicker1").value
        dt2 = e.Form.Controls("DateTimePicker2").value


        ' The cross table has one row per 主办律师 and a column for each month within each year of
        ' 受理日期, and it sums 代理费.
        Dim builder As New SQlCrossTableBuilder("统计表1", "案件信息")
        builder.ConnectionName = "sqldb"
        builder.HGroups.AddDef("主办律师")
        builder.VGroups.AddDef("受理日期", DateGroupEnum.Year, "{0}年")
        builder.VGroups.AddDef("受理日期", "{0}月")
        builder.Totals.AddDef("代理费", False)

        builder.HorizontalTotal = True '添加水平方向的合计
        builder.VerticalTotal = True '添加垂直方向的合计
        ' The range includes both end dates; the picker values are placed into the filter as text
        ' between # delimiters.
        builder.Filter = "受理日期>=#" & dt1 & "# and 受理日期<=#" & dt2 & "#"

        Tables("案件收入_Table1").DataSource = builder.BuildDataSource

    End Sub


    Public Sub ShowCaseTypeCharts(ByVal e As Foxtable.ControlEventArgs)
        ' Builds the working table 业务统计 with a type label, a case count and a fee column, which
        ' the two charts below read from.
        Dim dtt As New Foxtable.DataTableBuilder("业务统计")
        dtt.AddDef("类型", GetType(System.String), 16)
        dtt.AddDef("数量", GetType(System.Int32))
        dtt.AddDef("律师费", GetType(System.Double))

        dtt.Build()
        Dim dt, dtt1 As Foxtable.DataTable
        dtt1 = DataTables("业务统计")

        Dim iyear As Integer
        iyear = e.Form.Controls("NumericComboBox1").value
        Dim strsql As String = "select * from 案件信息 where Year(受理日期)=" & iyear
        dt = Functions.Execute("GetOuterDataTable", "sqldb", strsql)

        Dim r As Foxtable.DataRow
        ' If the query returns no table, no rows are added, and the charts are built from whatever
        ' 业务统计 already holds.
        If Not dt Is Nothing Then
            r = dtt1.AddNew()
            r.Item("类型") = "民事"
            r.Item("数量") = dt.Compute("count(案件类型)", "案件类型='民事'")
            ' The fee is stored in units of ten thousand and rounded to two decimals; for example,
            ' a sum of 125000 becomes 12.5.
            r.Item("律师费") = Round2(dt.Compute("sum(代理费)", "案件类型='民事'") / 10000, 2)

            r = dtt1.AddNew()
            r.Item("类型") = "刑事"
            r.Item("数量") = dt.Compute("count(案件类型)", "案件类型='刑事'")
            r.Item("律师费") = Round2(dt.Compute("sum(代理费)", "案件类型='刑事'") / 10000, 2)

            r = dtt1.AddNew()
            r.Item("类型") = "行政诉讼"
            r.Item("数量") = dt.Compute("count(案件类型)", "案件类型='行政诉讼'")
            r.Item("律师费") = Round2(dt.Compute("sum(代理费)", "案件类型='行政诉讼'") / 10000, 2)

            r = dtt1.AddNew()
            r.Item("类型") = "非诉"
            r.Item("数量") = dt.Compute("count(案件类型)", "案件类型='非诉'")
            r.Item("律师费") = Round2(dt.Compute("sum(代理费)", "案件类型='非诉'") / 10000, 2)

        End If
        Dim xl1 As Foxtable.WinForm.ChartSeries
        Dim chart1 As Foxtable.WinForm.Chart
        Dim r2 As Foxtable.Row
        Dim rcnt1 As Foxtable.Table
        rcnt1 = Tables("业务统计")
        Dim icnt As Integer
        ' The total count is the denominator for each slice's percentage label; for example, 3
        ' cases out of 12 gives "25%".
        icnt = rcnt1.Compute("Sum(数量)")

        chart1 = e.Form.Controls("Chart2")
        chart1.VisualEffect = True
        chart1.ChartType = Foxtable.ChartTypeEnum.Pie
        chart1.SeriesList.Clear()

        For Each r2 In rcnt1.Rows

            ' Each row becomes its own series holding a single point, so the pie gets one slice
            ' per case type, and the legend text shows the type with its count.
            xl1 = chart1.SeriesList.Add()
            xl1.Length = 1
            xl1.Text = r2.Item("类型") & "(" & r2.Item("数量") & ")"
            xl1.Y(0) = r2.Item("数量")
            xl1.DataLabelText = Math.Round(r2.Item("数量") * 100 / icnt, 2) & "%"
        Next

        chart1.LegendVisible = True
        chart1.LegendCompass = CompassEnum.East


        Dim r3 As Foxtable.Row
        Dim dfeesum As Double
        ' The fee total is the denominator for the second chart's percentages, computed the same
        ' way as the count chart.
        dfeesum = rcnt1.Compute("Sum(律师费)")
        chart1 = e.Form.Controls("Chart3")

        chart1.VisualEffect = True
        chart1.ChartType = Foxtable.ChartTypeEnum.Pie
        chart1.SeriesList.Clear()

        For Each r3 In rcnt1.Rows

            xl1 = chart1.SeriesList.Add()
            xl1.Length = 1
            xl1.Text = r3.Item("类型") & "(" & r3.Item("律师费") & ")万"
            xl1.Y(0) = r3.Item("律师费")
            xl1.DataLabelText = Math.Round(r3.Item("律师费") * 100 / dfeesum, 2) & "%"
        Next


        chart1.LegendVisible = True
        chart1.LegendCompass = Foxtable.CompassEnum.East

    End Sub


    Public Sub SwitchIncomeExpenseDirection(ByVal e As Foxtable.ControlEventArgs)
        Dim cbxtype As Foxtable.WinForm.ComboBox = e.Form.Controls("ComboBox1")
        Dim scurr As String

        scurr = cbxtype.SelectedValue
        ' Only the amount box for the chosen direction stays enabled, and the other amount is
        ' zeroed so a record carries one direction only.
        If scurr = "收入" Then
            e.Form.Controls("NumericComboBox1").Enabled = True
            e.Form.Controls("NumericComboBox2").Enabled = False
            Tables("收支记录").Current.Item("支出金额") = 0

        ElseIf scurr = "支出" Then
            e.Form.Controls("NumericComboBox1").Enabled = False
            e.Form.Controls("NumericComboBox2").Enabled = True
            Tables("收支记录").Current.Item("收入金额") = "0"
        End If
    End Sub


    Public Sub SaveLawyerAccountEntry(ByVal e As Foxtable.ControlEventArgs)
        Dim r As Row

        r = Tables("律师信息.律师个人户").Current

        If r.Item("案件编号") = "" Then
            MessageBox.Show("请选择【案件编号】")
        ElseIf r.Item("费用类别") = "" Then
            MessageBox.Show("请输入【费用类别】")
        ElseIf r.Item("方向") = "" Then
            MessageBox.Show("请输入【收支方向】")
        ElseIf r.Item("付款方式") = "" Then
            MessageBox.Show("请输入【付款方式】")
        ElseIf r.Item("律所账户") = "" Then
            MessageBox.Show("请输入【律所账户】")
        Else
            ' Expenses are always stored as negative numbers; for example, 金额 of 500 or -500 both
            ' become -500, so a plain sum nets income against spending.
            If r.Item("方向") = "支出" Then

                r.Item("金额") = -Math.Abs(r.Item("金额"))
            End If


            r.Save()
            MessageBox.Show("保存成功")
        End If
    End Sub


    Public Sub PickRegulationCategory(ByVal e As Foxtable.TreeViewEventArgs)
        ' Only nodes at Level 1 fill the category and close the dropdown; clicks on any other
        ' level do nothing.
        If e.Node.Level = 1 Then
            Dim r As Row
            Dim dr As DataRow

            r = Tables("案例法规库").Current
            dr = e.Node.DataRow
            r.Item("分类") = dr("名称")

            e.Form.DropDownBox.Value = r.Item("分类")
            e.Form.DropDownBox.CloseDropdown()
        End If
    End Sub


    Public Sub LockBookedProcedure(ByVal e As Foxtable.FormEventArgs)
        Dim r As Row
        r = Tables("律师信息.手续领取表").Current

        ' Once a row is marked as booked, it is locked and both buttons are disabled; nothing in
        ' this handler enables them again.
        If r.Item("状态") = "已记账" Then
            r.Locked = True
            e.Form.Controls("Button1").Enabled = False
            e.Form.Controls("Button3").Enabled = False

        End If
    End Sub


    Public Sub ClosePasswordRecovery(ByVal e As Foxtable.ControlEventArgs)
        e.Form.Close()

    End Sub


    Public Sub FilterCasesByClient(ByVal e As Foxtable.ControlEventArgs)

        ' Doubling single quotes keeps a typed apostrophe from ending the filter string, and the
        ' wildcards on both sides match the text anywhere in 当事人.
        Tables("案件选择_Table1").Filter = "当事人 like '%" & Replace(e.Form.Controls("TextBox1").text, "'", "''") & "%'"
    End Sub


    Public Sub InitIncomeExpenseByType(ByVal e As Foxtable.FormEventArgs)
        ' The default range runs from January 1 of the current year to today, and only records in
        ' that range are loaded.
        e.Form.Controls("DateTimePicker1").value = New DateTime(System.DateTime.Today.Year, 1, 1)
        e.Form.Controls("DateTimePicker2").value = System.DateTime.Today

        Dim dt1 As DateTime, dt2 As DateTime
        dt1 = e.Form.Controls("DateTimePicker1").value
        dt2 = e.Form.Controls("DateTimePicker2").value
        DataTables("收支记录").LoadFilter = "发生日期>=#" & dt1 & "# and 发生日期<=#" & dt2 & "#"
        DataTables("收支记录").Load()
        Tables("收支记录").Sort = "发生日期 DESC"

    End Sub


    Public Sub DeleteCaseRegulation(ByVal e As Foxtable.ControlEventArgs)
        With Tables("案件信息.案例法规库")
            If .Current IsNot Nothing Then
                ' The row is deleted through the related child table, then the whole 案例法规库 table
                ' is saved, which writes all of its pending changes and not just this deletion.
                .Current.Delete()
                DataTables("案例法规库").Save()
                MessageBox.Show("案例法规已删除!")
            End If
        End With
    End Sub


    Public Sub DeleteBusinessType(ByVal e As Foxtable.ControlEventArgs)
        With Tables("业务类型")
            If .Current IsNot Nothing Then
                .Current.Delete()
                DataTables("业务类型").Save()
            End If
        End With
    End Sub


    Public Sub AddAdvisoryContract(ByVal e As Foxtable.ControlEventArgs)
        Tables("顾问单位.顾问合同").AddNew()
    End Sub


    Public Sub SearchConflicts(ByVal e As Foxtable.ControlEventArgs)
        Dim curname As String
        curname = e.Form.Controls("TextBox1").text
        ' An empty search box returns at once and leaves the previous results in the grid.
        If curname = "" Then
            Exit Sub
        End If
        Dim cmd As New Foxtable.SQLCommand
        cmd.ConnectionName = "sqldb"
        ' The two ? placeholders are filled by position in the order the parameters are added, and
        ' both get the same %name% pattern, so a name matches on either the client or the opposing
        ' side.
        cmd.CommandText = "select 案号,案件名称,当事人,对方当事人,主办律师,立案时间,扩展1 as 案件状态 from 案件信息 where 对方当事人 like ? or 当事人 like ?"
        cmd.Parameters.Add("@对方当事人", "%" & curname & "%")
        cmd.Parameters.Add("@当事人", "%" & curname & "%")


        Dim dt As DataTable
        dt = cmd.ExecuteReader
        If dt Is Nothing Then
            Exit Sub
        End If

        Tables("冲突检索_Table1").DataSource = dt
    End Sub


    Public Sub SaveWorkflowTemplate(ByVal e As Foxtable.ControlEventArgs)
        ' The header row is saved before its detail table, and the form closes only after both
        ' saves.
        Tables("工作流程模板").Current.Save()
        DataTables("模板明细").Save()
        e.Form.Close()
    End Sub


    Public Sub AddOpposingParty(ByVal e As Foxtable.ControlEventArgs)
        ' The new row is added through the relation, so it belongs to the case that is current in
        ' the parent table.
        Tables("案件信息.对方当事人信息").AddNew()
    End Sub


End Module
