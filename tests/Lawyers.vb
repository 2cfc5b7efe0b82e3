Imports System.Reflection

'' Lawyers, fee entries, invoices, procedure records, the pickers, firm accounts.
Public Class Lawyers
    Public Sub New()
        Ui.NewProject()
        ' Every Lawyers test starts with the two lawyers L1 and L2.
        Exec("insert into 律师信息(律师编号,姓名) values('L1','张三'),('L2','李四')")
    End Sub

    Private Sub Typ(f As Foxtable.Form, ParamArray kv() As String)
        ' Each entry is "control=text". Only the part between the first and second "=" is typed.
        For Each s In kv : f.Controls(s.Split("="c)(0)).Text = s.Split("="c)(1) : Next
    End Sub

    ' Button1's message, then a field typed, ...
    Private Sub Steps(f As Foxtable.Form, ParamArray s() As String)
        ' Entries alternate between the message Button1 must show and a "control=text" to type
        ' next. Steps(f, "A", "x=1", "B") clicks and expects A, types into x, then clicks and
        ' expects B. With an odd count, nothing is typed after the last message.
        For i = 0 To s.Length - 1 Step 2
            Click(f, "Button1")
            Assert.Equal(s(i), Last())
            If i + 1 < s.Length Then Typ(f, s(i + 1))
        Next
    End Sub

    Private Sub Raise(c As Object, m As String, a As EventArgs)
        ' Calls a control's protected On… method by reflection, so the event fires as if the user
        ' had caused it.
        c.GetType().GetMethod(m, BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(c, {a})
    End Sub

    Private Sub Pick(f As Foxtable.Form)
        ' A double-click on the first cell picks that row, and the picker must close.
        Raise(f.Controls("Table1"), "OnCellDoubleClick", New DataGridViewCellEventArgs(0, 0))
        Assert.False(f.Opened)
    End Sub

    <Fact> Sub LawyerForm()
        Exec("insert into 手续领取表(律师编号,手续编号) values('L1','A'),('L1','B')")
        Dim f = Open("律师信息"), t = Tables("律师信息")
        ' The child grid's current row is B, the last row inserted.
        Assert.Equal("B", Tables("律师信息.手续领取表").Current("手续编号"))
        t.Position = 1
        Click(f, "Button5")
        For Each b In {"Button6", "Button7", "Button8", "Button2"} : Click(f, b) : Next
        Assert.Equal(0, t.Position)
        Assert.Equal(2, t.Rows.Count)
        Typ(f, "F_姓名=王五")
        ' Closing with an unsaved edit does not close the form.
        f.Close()
        Assert.True(f.Opened)
        ' Button3 undoes the typed name, giving back 张三.
        Click(f, "Button3")
        Assert.Equal("张三", t.Current("姓名"))
        Click(f, "Button9")
        Assert.True(Forms("律师个人页").Opened)
        Click(f, "Button4") : Click(f, "Button4")
        f.Close() : Assert.False(f.Opened) : f = Open("律师信息")
        Click(f, "Button9")
        Assert.Equal("请选择一位律师", Last())
        Click(f, "Button2")
        ' The new-record checks run in this order: number, then name, then 入所时间.
        Steps(f, "请输入律师编号,不允许重复!", "F_律师编号=L3", "请输入姓名!", "F_姓名=王五", "请输入入所时间!")
        f.Controls("F_入所时间").Value = #1/2/2022#
        Steps(f, "保存成功!")
        Assert.Equal(3L, Sql("select count(*) from 律师信息"))
        f.Close()
        Assert.False(f.Opened)
    End Sub

    ''' <summary>
    ''' Each data row gives the delete-case, delete-fee and void-invoice buttons of one form: 1/3/2
    ''' on 律师个人页 and 10/12/11 on 律师信息.
    ''' </summary>
    <Theory, InlineData("律师个人页", 1, 3, 2), InlineData("律师信息", 10, 12, 11)>
    Sub DeletesCaseAndFeeVoidsInvoice(n As String, a As Integer, b As Integer, c As Integer)
        Exec("insert into 案件信息(案件编号,主办律师,结算状态) values('C1','L1','未结算'),('C2','L1','已结算'),('C3','L1',null)",
             "insert into 律师个人户(律师编号,状态) values('L1','已处理'),('L1',null)", "insert into 发票记录(律师编号) values('L1')")
        Dim f = Open(n), k = Tables("律师信息.案件信息"), p = Tables("律师信息.律师个人户")
        ' Of the cases C1 未结算, C2 已结算 and C3 null, the 律师个人页 view holds two, while 律师信息 holds all
        ' three.
        Assert.Equal(If(a = 1, 2, 3), k.Rows.Count)
        ' Every No answer must leave the data unchanged, so the invoice status stays null.
        For Each x In {a, b, c} : Click(f, "Button" & x, DialogResult.No) : Next
        Assert.Null(Sql("select 状态 from 发票记录"))
        For Each x In {a, b} : Click(f, "Button" & x, DialogResult.Yes) : Next
        ' The current fee row has status 已处理, so its deletion is refused with this message.
        Assert.Equal("已记账,不能删除", Last())
        p.Position = 1
        Click(f, "Button" & b, DialogResult.Yes)
        Assert.Equal(If(a = 1, 1, 2) & "1", k.Rows.Count & p.Rows.Count)
        Click(f, "Button" & c, DialogResult.Yes)
        Assert.Equal("已作废!作废", Last() & Sql("select 状态 from 发票记录"))
    End Sub

    <Fact> Sub FirmAccounts()
        Dim f = Open("律所账户"), t = Tables("律所账户"), n = "select count(*) from 律所账户"
        Click(f, "Button1")
        Click(f, "Button2")
        ' An empty account number blocks the save, and nothing is written, as the appended count 0
        ' shows.
        Assert.Equal("账户编号不允许为空!0", Last() & Sql(n))
        t.Current("账户编号") = "A1"
        t.Current("账户余额") = 5
        Click(f, "Button2")
        Assert.Equal("保存成功!", Last())
        Click(f, "Button3", DialogResult.Yes)
        ' A nonzero balance blocks deletion even after a Yes answer.
        Assert.Equal("账户余额不为0,不能删除!1", Last() & Sql(n))
        t.Current("账户余额") = 0
        Click(f, "Button3", DialogResult.No)
        Assert.Equal(1L, Sql(n))
        Click(f, "Button3", DialogResult.Yes)
        Assert.Equal(0L, Sql(n))
    End Sub

    <Fact> Sub FeeEntryWithCasePicker()
        Exec("insert into 案件信息(案件编号,主办律师,结算状态,当事人) values('C1','L1','未结算','甲'),('C2','L1','已结算','乙'),('C3','L2','未结算','丙'),('C4','L1','未结算','丁')")
        Dim p = Tables("律师信息.律师个人户"), l = Open("律师信息")
        AddRow(l, "Table2")
        Dim f = Open("律师收支记账")
        Steps(f, "请选择【案件编号】")
        Click(f, "Button3")
        Dim s = Forms("案件选择"), t = Tables("案件选择_Table1")
        ' C1 and C4 are the unsettled cases of L1. The picker opens with C4 current.
        Assert.Equal("C4", t.Current("案件编号"))
        Typ(s, "TextBox1=甲")
        Click(s, "Button1")
        Assert.Equal(1, t.Rows.Count)
        ' A key other than Enter leaves the 丁 filter unapplied, with C1 current. Enter applies it,
        ' so the double-click that follows picks C4.
        Typ(s, "TextBox1=丁")
        Raise(s.Controls("TextBox1"), "OnKeyDown", New KeyEventArgs(Keys.A))
        Assert.Equal("C1", t.Current("案件编号"))
        Raise(s.Controls("TextBox1"), "OnKeyDown", New KeyEventArgs(Keys.Enter))
        Pick(s)
        Assert.Equal("C4", f.Controls("F_案件编号").Text)
        Typ(f, "F_金额=500")
        Steps(f, "请输入【费用类别】", "F_费用类别=差旅", "请输入【收支方向】", "F_方向=支出", "请输入【付款方式】", "F_付款方式=现金", "请输入【律所账户】", "F_律所账户=A1", "保存成功")
        ' Direction 支出 stores the typed 500 as -500.0, and 律师编号 is taken from the current lawyer,
        ' L1.
        Assert.Equal("L1-500.0", Sql("select 律师编号||金额 from 律师个人户 where 案件编号='C4'"))
        AddRow(l, "Table2")
        Click(f, "Button2")
        ' Button2 discards the second new row, so the fee table keeps only the saved one.
        Assert.Equal("False1", f.Opened & p.Rows.Count)
    End Sub

    <Fact> Sub FeeEntryWithCommissions()
        Dim p = Tables("律师信息.律师个人户"), l = Open("律师信息")
        AddRow(l, "Table2")
        Dim f = Open("律师费用记账")
        Typ(f, "F_结算单号=J1", "F_金额=-300")
        AddRow(f, "Table2")
        ' Here the typed -300 is stored as -300.0, and the commission row saves 结算单号 J1 alongside
        ' it.
        Steps(f, "请输入【费用类别】", "F_费用类别=提成", "请输入【方向】", "F_方向=支出", "请输入【付款方式】", "F_付款方式=转账", "请输入【律所账户】", "F_律所账户=A1", "保存成功")
        Assert.Equal(-300.0, Sql("select 金额 from 律师个人户"))
        Assert.Equal("J1", Sql("select 结算单号 from 提成明细"))
        AddRow(l, "Table2")
        Typ(f, "F_结算单号=J2")
        AddRow(f, "Table2")
        Click(f, "Button2")
        ' Button2 drops both new rows, the fee entry and the commission line, leaving one of each.
        Assert.Equal("False11", f.Opened & p.Rows.Count & DataTables("提成明细").DataRows.Count)
    End Sub

    <Fact> Sub InvoiceWithCasePicker()
        Exec("insert into 案件信息(案件编号,主办律师,结算状态,当事人) values('C1','L1','未结算','甲')", "insert into 发票记录(律师编号,收票人) values('L2','丙')")
        Dim l = Open("律师信息")
        AddRow(l, "Table3")
        Cell(l.Controls("Table3"), 0, "发票日期", Format(Today, "yyyy-MM-dd"))
        Dim f = Open("律师开票")
        Steps(f, "请输入【案件编号】")
        Click(f, "Button3")
        ' Picking case C1 fills 收票人 from that case's 当事人, 甲.
        Pick(Forms("案件选择"))
        Assert.Equal("甲", f.Controls("F_收票人").Text)
        Steps(f, "请输入【发票号】", "F_发票号=I1", "保存成功!")
        Assert.False(f.Opened)
        Assert.Equal("C1", Sql("select 案件编号 from 发票记录 where 收票人='甲'"))
        f = Open("律师开票")
        Typ(f, "F_收票人=乙")
        Click(f, "Button2")
        ' After the discard, the current invoice row is the saved one again, with 收票人 甲.
        Assert.Equal("False甲", f.Opened & Tables("律师信息.发票记录").Current("收票人"))
    End Sub

    <Fact> Sub LawyerPicker()
        Dim u = Open("增加用户"), f = Open("律师选择"), t = Tables("律师选择_Table1")
        Typ(f, "TextBox1=李")
        Click(f, "Button2")
        Assert.Equal(1, t.Rows.Count)
        Click(f, "Button1")
        ' Opened from 增加用户, the picker writes the chosen lawyer's number and name into that form
        ' and then closes.
        Assert.Equal("L2李四False", u.Controls("userid").Text & u.Controls("name").Text & f.Opened)
        u.Close()
        Tool("增加行", "销售机会")
        Open("案源编辑")
        ' Open returns the same form object held in f, so t is its grid. Button2 with the 李 still
        ' typed shows both lawyers.
        Click(Open("律师选择"), "Button2")
        Assert.Equal(2, t.Rows.Count)
        Pick(f)
        ' Opened from 案源编辑, picking the first row writes L1 into the current 销售机会 row.
        Assert.Equal("L1", Tables("销售机会").Current("律师编号"))
    End Sub

    <Fact> Sub BookedRecordsLocked()
        Exec("insert into 律师个人户(律师编号,状态) values('L1','已处理')", "insert into 手续领取表(律师编号,状态) values('L1','已记账')")
        Dim l = Open("律师信息"), p = Tables("律师信息.律师个人户")
        For Each n In {"律师收支记账", "律师费用记账", "手续领取"}
            Dim f = Open(n)
            ' A booked row disables both the save and the picker buttons on all three forms.
            Assert.False(f.Controls("Button1").Enabled Or f.Controls("Button3").Enabled)
            If n <> "手续领取" Then Typ(f, "F_金额=9")
            f.Close()
        Next
        Dim h = Tables("律师信息.手续领取表")
        Assert.True(h.Current.Locked And p.Current.Locked)
        ' The grid refuses to edit a locked row, and the amount typed on the forms was never
        ' stored.
        Assert.False(Cell(l.Controls("Table2"), 0, "金额", "9"))
        Assert.Null(p.Current("金额"))
        AddRow(l, "Table4")
        Dim s = Open("手续领取")
        Typ(s, "F_手续编号=S1")
        Click(s, "Button2")
        ' Button2 drops the new 手续领取表 row, leaving only the booked one.
        Assert.Equal("False1", s.Opened & h.Rows.Count)
    End Sub
End Class
