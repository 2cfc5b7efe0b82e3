' Advisory clients, their contracts, work records and loan cases, the advisory report, sales leads.
Public Class Advisory
    ''' <summary>
    ''' xUnit builds a new instance of the class for each test, so every test starts with its own
    ''' call to Ui.NewProject.
    ''' </summary>
    Public Sub New()
        Ui.NewProject()
    End Sub

    ''' <summary>
    ''' Seeds two clients: U1 with a fee of 6000, and U2 with no fee. The work-record and loan-case
    ''' tests expect their new child rows under U1, so U1 must be the current row when the form
    ''' opens.
    ''' </summary>
    Private Function Units() As Foxtable.Form
        Exec("insert into 顾问单位 (单位编码, 单位名称, 顾问费) values ('U1', '甲公司', 6000)", "insert into 顾问单位 (单位编码, 单位名称) values ('U2', '乙厂')")
        Return Ui.Open("顾问单位")
    End Function

    ''' <summary>
    ''' The click order matters: Button1 checks 事务类型 before 工作内容, and the form closes only once both
    ''' are set. The 14:00 to 16:30 span is 150 minutes, which is the 工作时长 expected in the saved
    ''' row.
    ''' </summary>
    <Fact> Public Sub WorkRecord()
        Ui.AddRow(Units(), "Table3")
        Dim t = Tables("顾问单位.工作记录")
        Dim f = Ui.Open("工作记录编辑")
        f.Controls("F_开始时间").Text = "2024-03-01 14:00"
        f.Controls("DateTimePicker2").Text = "2024-03-01 16:30"
        Assert.Equal("2024-03-01 14:00", f.Controls("F_开始时间").Text)
        Ui.Click(f, "Button1")
        Assert.Equal("请选择【事务类型】!", Ui.Last())
        f.Controls("ComboBox1").Text = "诉讼"
        Ui.Click(f, "Button1")
        Assert.Equal("请输入【工作内容】!", Ui.Last())
        f.Controls("TextBox3").Text = "x"
        Ui.Click(f, "Button1")
        Assert.False(f.Opened)
        Assert.Equal(150.0, Sql("select 工作时长 from 工作记录 where 单位ID='U1' and 工作内容='x'"))
        ' The editor is reopened on the saved row and left with Button2, which is expected to drop
        ' the typed "y", so the current row keeps "x".
        f = Ui.Open("工作记录编辑")
        f.Controls("TextBox3").Text = "y"
        Ui.Click(f, "Button2")
        Assert.False(f.Opened)
        Assert.Equal("x", t.Current("工作内容"))
    End Sub

    ''' <summary>
    ''' Button1 checks 贷款方 before 案件名称. The second case is left with Button2 and is expected to be
    ''' discarded, so U1 keeps one loan case.
    ''' </summary>
    <Fact> Public Sub LoanCase()
        ' t is the loan-case view under the current client, so its Rows count only that client's
        ' cases.
        Dim u = Units(), t = Tables("顾问单位.贷款案件")
        Ui.AddRow(u, "Table4")
        Dim f = Ui.Open("贷款案件编辑")
        Ui.Click(f, "Button1")
        Assert.Equal("请输入【贷款方】", Ui.Last())
        f.Controls("F_贷款方").Text = "银行"
        Ui.Click(f, "Button1")
        Assert.Equal("请输入【案件名称】", Ui.Last())
        f.Controls("F_案件名称").Text = "借款"
        Ui.Click(f, "Button1")
        Assert.False(f.Opened)
        Assert.Equal("U1", Sql("select 单位ID from 贷款案件 where 案件名称='借款'"))
        Ui.AddRow(u, "Table4")
        f = Ui.Open("贷款案件编辑")
        f.Controls("F_贷款方").Text = "信用社"
        Ui.Click(f, "Button2")
        Assert.False(f.Opened)
        Assert.Equal(1, t.Rows.Count)
    End Sub

    <Fact> Public Sub SalesLead()
        Ui.Tool("增加行", "销售机会")
        Dim f = Ui.Open("案源编辑")
        ' Each pass clicks Button1 and expects the first empty required field to be named. The
        ' pass then fills that field with its own name, so after the loop all four fields are set
        ' and 客户名称 holds the text "客户名称".
        For Each c In {"客户名称", "联系电话", "销售人员", "销售阶段"}
            Ui.Click(f, "Button1")
            Assert.Equal("请输入【" & c & "】", Ui.Last())
            f.Controls("F_" & c).Text = c
        Next
        Ui.Click(f, "Button3")
        Assert.True(Forms("律师选择").Opened)
        ' Button4 is pressed twice to add two contact records dated today for lead 1, and Button5
        ' follows. Then Button6 is answered No (nothing removed) and Yes (one removed), leaving a
        ' single contact record.
        Ui.Click(f, "Button4") : Ui.Click(f, "Button4") : Ui.Click(f, "Button5")
        Assert.Equal(2L, Sql("select count(*) from 联系记录 where 销售机会ID=1 and 联系日期='" & Format(Date.Today, "yyyy-MM-dd") & "'"))
        Ui.Click(f, "Button6", DialogResult.No)
        Ui.Click(f, "Button6", DialogResult.Yes)
        Assert.Equal(1L, Sql("select count(*) from 联系记录"))
        Ui.Click(f, "Button1")
        Assert.False(f.Opened)
        Assert.Equal("客户名称", Sql("select 客户名称 from 销售机会"))
        ' A second lead is left with Button2 and is expected to be discarded, so the lead table
        ' keeps one row.
        Ui.Tool("增加行")
        f = Ui.Open("案源编辑")
        f.Controls("F_客户名称").Text = "z"
        Ui.Click(f, "Button2")
        Assert.False(f.Opened)
        Assert.Equal(1, Tables("销售机会").Rows.Count)
    End Sub

    <Fact> Public Sub ClientsAndContracts()
        Dim f = Units(), t = Tables("顾问单位")
        ' Typing in TextBox1 is expected to filter at once: only 乙厂 contains "厂". After the filter
        ' is cleared by hand, Button1 applies the search again.
        f.Controls("TextBox1").Text = "厂"
        Assert.Equal("乙厂", t.Rows.Single()("单位名称"))
        t.Filter = ""
        Ui.Click(f, "Button1")
        Assert.Equal(1, t.Rows.Count)
        f.Controls("TextBox1").Text = ""
        Assert.Equal(2, t.Rows.Count)
        ' Button3 then Button4 adds one contract for the current client U1 and saves it. In the
        ' client editor further down, Button2 then Button3 adds a second contract.
        Ui.Click(f, "Button3")
        Ui.Click(f, "Button4")
        Assert.Equal("保存成功!", Ui.Last())
        Assert.Equal(1L, Sql("select count(*) from 顾问合同 where 单位ID='U1'"))
        Ui.Click(f, "Button2")
        Assert.Equal("顾问单位:  甲公司", Forms("顾问报表").Controls("Label1").Text)
        Forms("顾问报表").Close()
        Dim g = Ui.Open("顾问单位编辑")
        Ui.Click(g, "Button2")
        Ui.Click(g, "Button3")
        Assert.Equal(2L, Sql("select count(*) from 顾问合同 where 单位ID='U1'"))
        Ui.Click(g, "Button4")
        Assert.True(Forms("顾问报表").Opened)
        ' Renaming to 丙 and leaving with Button1 is expected to drop the rename, so the current
        ' row still reads 甲公司.
        g.Controls("F_单位名称").Text = "丙"
        Ui.Click(g, "Button1")
        Assert.False(g.Opened)
        Assert.Equal("甲公司", t.Current("单位名称"))
    End Sub

    ''' <summary>
    ''' Only U1's records between 2024-01-01 and 2024-12-31 count: 90 + 60 = 150 minutes, or 2.5
    ''' hours. The total 7500 is the 6000 fee plus 1000 + 500 in charges, and 7500 / 2.5 gives 3000
    ''' per hour. U2's 600 minutes fall outside the client, and the 2023 record falls outside the
    ''' range.
    ''' </summary>
    <Fact> Public Sub Report()
        Dim ins = "insert into 工作记录 (单位ID, 开始时间, 工作时长, 收费金额, 事务类型, 业务类型) values "
        Exec(ins & "('U1', '2024-02-10 09:00:00', 90, 1000, '诉讼', '民事')", ins & "('U1', '2024-03-05', 60, 500, '咨询', '民事')",
             ins & "('U2', '2024-03-05', 600, 9, '咨询', '民事')", ins & "('U1', '2023-12-05', 30, 9, '咨询', '刑事')")
        Ui.Click(Units(), "Button2")
        Dim f = Forms("顾问报表")
        ' The default range runs from the first day of the current year to today.
        Assert.Equal(New Date(Date.Today.Year, 1, 1), f.Controls("DateTimePicker1").Value)
        Assert.Equal(Date.Today, f.Controls("DateTimePicker2").Value)
        f.Controls("DateTimePicker1").Value = #2024-01-01#
        f.Controls("DateTimePicker2").Value = #2024-12-31#
        Ui.Click(f, "Button1")
        Assert.Equal("工作时长:2.5小时", f.Controls("Label4").Text)
        Assert.Equal("总费用:7500元", f.Controls("Label5").Text)
        Assert.Equal("工时费:3000元/小时", f.Controls("Label6").Text)
        Dim m = DataTables(f.Controls("Chart1").DataSource).DataRows
        ' Months are expected to run January to December, one per month: 0, 1.5 (February's 90
        ' min), 1 (March's 60 min), 0.
        Assert.Equal({0, 1.5, 1, 0}, m.Take(4).Select(Function(r) CDbl(r("工作时长"))))
        Assert.Equal(12, m.Count)
        Dim s = CType(f.Controls("Chart2").SeriesList, List(Of Foxtable.WinForm.ChartSeries))
        ' Series order is not fixed, so the texts are sorted before the comparison. The shares are
        ' 60 of 150 minutes (40%) and 90 of 150 minutes (60%).
        Assert.Equal({"咨询(1小时)|60|40%", "诉讼(1.5小时)|90|60%"}, s.Select(Function(x) x.Text & "|" & x.Y(0) & "|" & x.DataLabelText).OrderBy(Function(x) x))
        Assert.Equal("民事(2.5小时)|100%", f.Controls("Chart3").SeriesList(0).Text & "|" & f.Controls("Chart3").SeriesList(0).DataLabelText)
        Dim c = Tables("顾问报表_Table1").Rows
        Assert.Equal(3, c.Count)
        Assert.Equal("2024年|2月|1|1.5", String.Join("|", c(0)("年"), c(0)("月"), c(0)("诉讼_数量"), c(0)("诉讼_工作时长")))
        ' The third row's total column should hold 2.5, which is February's 1.5 plus March's 1.
        Assert.Equal(2.5, c(2)("合计_工作时长"))
        Assert.Equal(2.5, Tables("顾问报表_Table2").Rows(2)("民事_工作时长"))
        ' December 2023 holds only the 30-minute 咨询/刑事 record, so each chart shows 0.5 hours.
        f.Controls("DateTimePicker1").Value = #2023-12-01# : f.Controls("DateTimePicker2").Value = #2023-12-31#
        Ui.Click(f, "Button1")
        Assert.Equal("咨询(0.5小时)刑事(0.5小时)", String.Concat({"Chart2", "Chart3"}.SelectMany(Function(n) CType(f.Controls(n).SeriesList, List(Of Foxtable.WinForm.ChartSeries))).Select(Function(x) x.Text)))
        Ui.Click(f, "Button5")
        Assert.False(f.Opened)
    End Sub
End Class
