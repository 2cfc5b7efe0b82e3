' Income and expense, statistics and charts, invoices, consultations and reminders.
Public Class Finance
    Public Sub New()
        Ui.NewProject()
    End Sub

    ''' <summary>
    ''' Gives column names joined by commas, then ";" and each row's values joined by commas, with
    ''' ";" between rows. For example, columns a,b and one row 1,2 give "a,b;1,2". A DBNull value
    ''' prints as an empty string, which is why the expected strings below hold ",," for cells no
    ''' record fills, and a table with no rows ends in a bare ";".
    ''' </summary>
    Private Shared Function Dump(t As String) As String
        Return String.Join(",", Tables(t).Cols.Select(Function(c) c.Name)) & ";" & String.Join(";", Tables(t).Rows.Select(Function(r) String.Join(",", r.Base.ItemArray)))
    End Function

    ' A list form: boxes preset to 1 Jan..today, Button1 loads the boxes' range (bounds kept, newest first), Button2 deletes.
    Private Shared Sub List(form As String, t As String, d As String, k As String)
        ' Three rows go in: A on the last day of last year, B today and C tomorrow. With the
        ' default range of 1 Jan to today, only B loads. Moving the start back to 31 Dec adds A,
        ' and C never loads because it lies after today.
        Ui.Exec($"insert into {t}({k},{d}) values('A','{Today.Year - 1}-12-31'),('B','{Today:yyyy-MM-dd}'),('C','{Today.AddDays(1):yyyy-MM-dd}')")
        ' rows reads the table each time it is called, so each assert sees what the last load left
        ' in the grid.
        Dim f = Ui.Open(form), rows = Function() String.Join(",", Tables(t).Rows.Select(Function(r) r(k)))
        Assert.Equal(New Date(Today.Year, 1, 1), f.Controls("DateTimePicker1").Value)
        Assert.Equal("B", rows())
        f.Controls("DateTimePicker1").Value = New Date(Today.Year - 1, 12, 31)
        Ui.Click(f, "Button1")
        Assert.Equal("B,A", rows())
        ' Position 0 is B, the newest row, so that is the row the two Button2 clicks target.
        Tables(t).Position = 0
        ' The No answer must leave B in place. The Yes that follows deletes it, so the database
        ' keeps A and C, even though C was never shown.
        Ui.Click(f, "Button2", DialogResult.No)
        Ui.Click(f, "Button2", DialogResult.Yes)
        Assert.Equal("A,C", Ui.Sql($"select group_concat({k}) from {t}"))
    End Sub

    <Fact> Public Sub InvoiceList()
        List("发票管理", "发票记录", "发票日期", "发票号")
    End Sub

    <Fact> Public Sub ConsultationList()
        List("咨询管理", "咨询记录", "咨询时间", "当事人")
    End Sub

    <Fact> Public Sub IncomeExpenseList()
        List("收支管理", "收支记录", "发生日期", "收支类型")
    End Sub

    ' An edit form of the current row: checks in order, saves and closes; Button2 drops a new row.
    Private Shared Sub Edit(form As String, t As String, ParamArray fields() As String)
        Ui.Tool("增加行", t)
        Dim f = Ui.Open(form)
        For Each x In fields
            Ui.Click(f, "Button1")
            Assert.Contains(x, Ui.Last())
            f.Controls("F_" & x).Text = "x"
        Next
        ' Nothing reaches the database until every listed field is filled, so the count is still
        ' zero after the loop.
        Assert.Equal(0L, Ui.Sql($"select count(*) from {t}"))
        Ui.Click(f, "Button1")
        Assert.Equal(1L, Ui.Sql($"select count(*) from {t} where {fields.Last()}='x'"))
        Assert.False(f.Opened)
        ' With no table named, the tool strip keeps the table chosen at the start and adds a
        ' second new row to it.
        Ui.Tool("增加行")
        f = Ui.Open(form)
        f.Controls("F_" & fields(0)).Text = "y"
        ' Button2 discards the new row even though a field was typed, so the table still holds
        ' only the one saved row.
        Ui.Click(f, "Button2")
        Assert.False(f.Opened)
        Assert.Equal(1, Tables(t).Rows.Count)
    End Sub

    <Fact> Public Sub InvoiceEdit()
        Edit("发票编辑", "发票记录", "发票号", "收票人")
    End Sub

    <Fact> Public Sub ConsultationEdit()
        Edit("咨询登记", "咨询记录", "当事人", "接待律师", "咨询事项")
    End Sub

    <Fact> Public Sub RemindersClearedOnClose()
        ' Two reminders are stored, and closing the form must remove both.
        Ui.Exec("insert into 提醒 default values", "insert into 提醒 default values")
        Ui.Open("提醒").Close()
        Assert.Equal(0L, Ui.Sql("select count(*) from 提醒"))
    End Sub

    <Fact> Public Sub IncomeExpenseTypes()
        Dim f = Ui.Open("收支类型")
        Ui.Click(f, "Button1")
        Ui.Click(f, "Button1")
        ' Button1 was clicked twice, adding two rows, and only the second gets a name.
        ' group_concat skips the null name, which is how the query returns "2办公": a count of 2 but
        ' a single name.
        Ui.Cell(f.Controls("Table1"), 1, "类型名称", "办公")
        Ui.Click(f, "Button2")
        Assert.Equal("保存成功!", Ui.Last())
        Assert.Equal("2办公", Ui.Sql("select count(*)||group_concat(类型名称) from 收支类型"))
        ' Button3 brings the count from 2 down to 1.
        Ui.Click(f, "Button3")
        Assert.Equal(1L, Ui.Sql("select count(*) from 收支类型"))
    End Sub

    ' The direction enables one amount box and zeroes the other; an expense must be above zero.
    <Fact> Public Sub NewIncomeExpense()
        Ui.Tool("增加行", "收支记录")
        Dim f = Ui.Open("收支记录新增"), c = Function(n As String) f.Controls(n)
        ' With nothing chosen, the first check to fail is the one on 收支类型.
        Ui.Click(f, "Button1")
        Assert.Equal("请选择【收支类型】", Ui.Last())
        c("F_收支类型").Text = "办公" : c("F_经办人").Text = "张" : c("F_律所账户").Text = "基本户"
        ' Typing 9 into the expense box before choosing a direction shows that choosing 收入 both
        ' disables that box and sets 支出金额 of the current row to 0.
        c("NumericComboBox2").Text = "9"
        c("ComboBox1").Text = "收入"
        Assert.False(c("NumericComboBox2").Enabled)
        Assert.Equal(0.0, Tables("收支记录").Current("支出金额"))
        c("ComboBox1").Text = "支出"
        Assert.False(c("NumericComboBox1").Enabled)
        ' -300 fails the above-zero rule, so the save is refused with the 支出金额 message.
        c("NumericComboBox2").Text = "-300"
        Ui.Click(f, "Button1")
        Assert.Equal("请输入【支出金额】!", Ui.Last())
        c("NumericComboBox2").Text = "300"
        Ui.Click(f, "Button1")
        ' The expense stays at 300 and the income reads 0.0, because choosing 支出 zeroed the other
        ' amount.
        Assert.Equal("支出,0.0,300.0", Ui.Sql("select 收支方向||','||收入金额||','||支出金额 from 收支记录"))
        Assert.False(f.Opened)
        Ui.Tool("增加行")
        f = Ui.Open("收支记录新增")
        Ui.Click(f, "Button2")
        Assert.Equal(1, Tables("收支记录").Rows.Count)
    End Sub

    ' Cross tables of the boxes' range: 2023-03 and 2022-12 fall outside.
    Private Shared Function Cross(form As String) As String
        ' Of the five records, only the first three fall inside the range 2023-01-01..2023-02-28
        ' set below. January holds 代理 income of 5000 and 办公 expense of 300; February holds 代理
        ' income of 800.
        Ui.Exec("insert into 收支记录(发生日期,收支类型,收入金额,支出金额) values('2023-01-05','办公',0,300),('2023-01-20','代理',5000,0),('2023-02-10','代理',800,0),('2023-03-01','办公',0,7),('2022-12-31','代理',9,0)")
        Dim f = Ui.Open(form)
        Assert.Equal(Today, f.Controls("DateTimePicker2").Value)
        ' Opening the form loads no rows; only Button1 fills the result.
        Assert.Equal(0, DataTables("收支记录").DataRows.Count)
        f.Controls("DateTimePicker1").Value = New Date(2023, 1, 1)
        f.Controls("DateTimePicker2").Value = New Date(2023, 2, 28)
        Ui.Click(f, "Button1")
        ' The grid must show every column of the built cross table.
        Assert.Equal(Tables(form & "_Table1").Cols.Count, CType(f.Controls("Table1"), DataGridView).ColumnCount)
        Return Dump(form & "_Table1")
    End Function

    <Fact> Public Sub IncomeExpenseByMonth()
        ' The 合计 row adds the months: 5000 + 800 = 5800 of income. February's 办公 cells are empty
        ' because no 办公 record falls in February, while the total columns print 0.
        Assert.Equal("年,月,代理_收入金额,代理_支出金额,办公_收入金额,办公_支出金额,合计_收入金额,合计_支出金额;2023年,1月,5000,0,0,300,5000,300;2023年,2月,800,0,,,800,0;合计,,5800,0,0,300,5800,300", Cross("收支统计"))
    End Sub

    <Fact> Public Sub IncomeExpenseByType()
        Assert.Equal("收支类型,2023年_1月_收入金额,2023年_1月_支出金额,2023年_2月_收入金额,2023年_2月_支出金额,合计_收入金额,合计_支出金额;代理,5000,0,800,0,5800,0;办公,0,300,,,0,300;合计,5000,300,800,0,5800,300", Cross("收支统计1"))
    End Sub

    <Fact> Public Sub FeesByLawyer()
        ' The March case falls outside the range. 王 gets 100 + 20 = 120, and the grand total is 50
        ' + 120 = 170.
        Ui.Exec("insert into 案件信息(受理日期,主办律师,代理费) values('2023-01-05','王',100),('2023-01-09','李',50),('2023-02-01','王',20),('2023-03-01','王',1)")
        Dim f = Ui.Open("案件收入")
        Assert.Equal(New Date(Today.Year, 1, 1), f.Controls("DateTimePicker1").Value)
        f.Controls("DateTimePicker1").Value = New Date(2023, 1, 1)
        f.Controls("DateTimePicker2").Value = New Date(2023, 2, 28)
        Ui.Click(f, "Button1")
        Assert.Equal("年,月,李_代理费,王_代理费,合计_代理费;2023年,1月,50,100,150;2023年,2月,,20,20;合计,,50,120,170", Dump("案件收入_Table1"))
    End Sub

    ' This year's totals in 万元 rounded to two places, profit from the rounded figures; six years even without records.
    <Fact> Public Sub BusinessReport()
        Dim y = Today.Year
        Ui.Exec($"insert into 收支记录(发生日期,收入金额,支出金额) values('{y}-01-01',12368,0),('{y}-01-01',0,5000),('{y - 1}-06-01',30000,0)",
                $"insert into 案件信息(受理日期,案件类型,案由分类,当事人,代理费) values('{y}-01-01','民事','合同',1,20000),('{y}-01-01','民事','合同',2,5555),('{y}-01-01','刑事','盗窃',3,10000),('{y - 1}-01-01','刑事','盗窃',4,10000)")
        Dim f = Ui.Open("经营报表"), ch = Function(n As String) CType(f.Controls(n), WinForm.Chart)
        ' Income of 12368 becomes 1.2368 万, rounded to 1.24. Expense of 5000 becomes 0.5, and
        ' profit is 1.24 - 0.5 = 0.74.
        Assert.Equal("收入: 1.24万元|支出: 0.5万元|利润: 0.74万元", String.Join("|", {1, 2, 3}.Select(Function(i) f.Controls("Label" & i).Text)))
        Assert.Equal("收入,支出,利润", String.Join(",", ch("Chart1").SeriesList.Select(Function(s) s.Text)))
        Assert.Equal($"年份,收入,支出,利润;{y},1.24,0.5,0.74;{y - 1},3,0,3;{y - 2},0,0,0;{y - 3},0,0,0;{y - 4},0,0,0;{y - 5},0,0,0", Dump("综合统计"))
        ' This year holds two 民事 cases and one 刑事 case, so 2/3 and 1/3 give 66.67% and 33.33%. The
        ' fees are 20000 + 5555 = 25555, which is 2.56 万, against 1 万. The share 2.56/3.56 =
        ' 71.91% comes from the rounded figures; the raw 25555/35555 would give 71.87%.
        Assert.Equal("民事(2)=2,66.67%;刑事(1)=1,33.33%;行政诉讼(0)=0,0%;非诉(0)=0,0%;民事(2.56)万=2.56,71.91%;刑事(1)万=1,28.09%;行政诉讼(0)万=0,0%;非诉(0)万=0,0%", String.Join(";", {"Chart2", "Chart3"}.SelectMany(Function(n) ch(n).SeriesList).Select(Function(s) s.Text & "=" & s.Y(0) & "," & s.DataLabelText)))
        Assert.Equal("案由分类,数量;合同,2;盗窃,1", Dump("统计表1"))
        ' NumericComboBox2 sets the year of 统计表1 only. Last year holds a single 盗窃 case.
        f.Controls("NumericComboBox2").Value = y - 1
        Assert.Equal("案由分类,数量;盗窃,1", Dump("统计表1"))
        ' NumericComboBox1 sets the year of the charts. Last year holds one 刑事 case with a fee of
        ' 10000, which is 1 万.
        f.Controls("NumericComboBox1").Value = y - 1
        Assert.Equal("民事(0)刑事(1)行政诉讼(0)非诉(0)民事(0)万刑事(1)万行政诉讼(0)万非诉(0)万", String.Concat({"Chart2", "Chart3"}.SelectMany(Function(n) ch(n).SeriesList).Select(Function(s) s.Text)))
    End Sub
End Class
