Imports System.Reflection

' Cases, lists, law library, workflow templates.
Public Class Cases
    Public Sub New()
        Ui.NewProject()
    End Sub

    ''' <summary>
    ''' Calls a protected On… method by reflection to fire the control's event as user input would.
    ''' GetMethod finds only non-public instance methods, so a public or unknown name gives Nothing
    ''' and Invoke then throws.
    ''' </summary>
    Sub Raise(o, m, a)
        o.GetType().GetMethod(m, BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(o, {a})
    End Sub

    ''' <summary>
    ''' Opens the drop-down that shows form f, then simulates a single click on the first node keyed
    ''' n anywhere in its tree. If no node has that key, indexing the empty result throws.
    ''' </summary>
    Sub Pick(b, f, n)
        b.ShowDropdown()
        Dim t As TreeView = Forms(f).Controls("TreeView1")
        Raise(t, "OnNodeMouseClick", New TreeNodeMouseClickEventArgs(t.Nodes.Find(n, True)(0), 0, 1, 0, 0))
    End Sub

    Function N(t$) As Long
        Return Sql("select count(*) from " & t)
    End Function

    ''' <summary>
    ''' Clicks Button plus each suffix in order, so K(f, 1, 2) clicks Button1 then Button2. Integer
    ''' and Char suffixes convert to String when passed in.
    ''' </summary>
    Sub K(f As Foxtable.Form, ParamArray b$())
        For Each x In b : Ui.Click(f, "Button" & x) : Next
    End Sub

    ''' <summary>
    ''' The arguments come as control-name/text pairs. An odd count throws when the last name has no
    ''' value.
    ''' </summary>
    Sub Put(f As Foxtable.Form, ParamArray a$())
        For i = 0 To a.Length - 1 Step 2 : f.Controls(a(i)).Text = a(i + 1) : Next
    End Sub

    ''' <summary>
    ''' Button1 adds a row and Button2 saves it. An empty name is expected to be refused with
    ''' nothing stored. Joining the message and the row count lets one assert check both.
    ''' </summary>
    <Theory, InlineData("业务类型", "业务名称"), InlineData("事务类型", "类型名称"), InlineData("受理机关", "名称"), InlineData("法规库分类", "名称")>
    Sub Lists(t$, c$)
        Dim f = Ui.Open(t)
        K(f, 1, 2)
        Assert.Equal("名称不允许为空!" & 0, Ui.Last() & N(t))
        Tables(t).Current(c) = "甲" : K(f, 2)
        Assert.Equal("甲", Sql("select " & c & " from " & t))
        K(f, 3) : Assert.Equal(0, N(t))
    End Sub

    <Fact> Sub Manage()
        Exec("insert into 案件信息(案件名称,案号,受理日期,标的额,代理费,扣除税费,扩展1,案由分类) values('张三','A1','2024-03-01',100,50,3,'在办','合同纠纷'),('李四','B2','2023-05-01',9,7,1,'','')", "insert into 案由分类(一级,二级) values('民事','合同')")
        Dim f = Ui.Open("案件管理"), c = f.Controls("ComboBox1"), v = Tables("案件信息")
        Assert.Equal(Today.Year - 10 & "", c.Items(10))
        c.Text = "2024"
        ' Only 张三 falls in 2024. The five labels show its count, 标的额, 代理费 and 扣除税费, and 47 = 50 −
        ' 3.
        Assert.Equal("1件100元50元3元47元", String.Concat({7, 8, 9, 10, 11}.Select(Function(i) f.Controls("Label" & i).Text)))
        Put(f, "TextBox11", "张", "TextBox14", "A", "ComboBox2", "在办")
        Pick(f.Controls("DropBox1"), "案由筛选", "合同")
        ' The name, case number, status and cause filters together leave one row. Picking a cause
        ' is also expected to close the 案由筛选 form.
        K(f, 1) : Assert.Equal("1合同False", v.Rows.Count & f.Controls("DropBox1").Text & Forms("案由筛选").Opened)
        c.Text = "2023" : K(f, 1) : Assert.Equal(0, v.Rows.Count)
        Dim g As DataGridView = f.Controls("Table1"), s = ""
        For Each x In {"开庭时间", "扩展3"}
            Dim y As New DataGridViewCellStyle
            ' 开庭时间 is expected to get a yellow back colour and 扩展3 none. The name of Color.Empty
            ' is "0", which gives "Yellow0".
            Raise(g, "OnCellFormatting", New DataGridViewCellFormattingEventArgs(g.Columns(x).Index, 0, 0, GetType(String), y))
            s &= y.BackColor.Name
        Next
        Assert.Equal("Yellow0", s)
        v.Filter = "" : g.CurrentCell = g("案件名称", 0)
        Assert.False(g.BeginEdit(False))
        ' Saved layouts take the form "name|width|…", so items 2 and 4 are the second and third
        ' column names after these clicks.
        Raise(g, "OnEnter", EventArgs.Empty) : K(f, 4, 4, 3, 5)
        Dim a = IO.File.ReadAllText(ProjectPath & "setcol.txt").Split("|"c)
        Assert.Equal("列位置已保存!案号案件名称", Ui.Last() & a(2) & a(4))
        Raise(g, "OnCellDoubleClick", New DataGridViewCellEventArgs(1, 0))
        Assert.True(Forms("案件详情").Opened)
    End Sub

    <Fact> Sub EditCase()
        Exec("insert into 案件信息(案件编号) values('C1')", "insert into 案由分类(一级,二级,三级) values('民事','合同','买卖')")
        For Each t In {"当事人信息", "对方当事人信息", "保全信息", "案例法规库"} : Exec("insert into " & t & "(案件编号) values('C1')") : Next
        Dim f = Ui.Open("案件编辑"), d = f.Controls("DropDownBox1"), r = Tables("案件信息").Current
        K(f, 1) : Assert.Equal("请先选择【主办律师】", Ui.Last())
        Put(f, "F_主办律师", "L1") : K(f, 1)
        Assert.Equal("True1", Forms("案号选择").Opened & Tables("案号视图").Rows.Count)
        ' A top-level node such as 民事 is expected to set nothing. A leaf such as 买卖 sets both the
        ' row and the box, and closes the picker.
        Pick(d, "案由选择", "民事") : Assert.Equal("", r("案由分类") & d.Text)
        Pick(d, "案由选择", "买卖") : Assert.Equal("买卖买卖False", r("案由分类") & d.Text & Forms("案由选择").Opened)
        Pick(d, "案由选择", "民间借贷纠纷") : Assert.Equal("民间借贷纠纷", r("案由分类"))
        ' Each string holds a child table's name followed by two button digits: the first button
        ' adds a row keyed C1 and the second removes a row. Pressing the second button twice takes
        ' the stored count from 1 to 0.
        For Each x In {"当事人信息23", "对方当事人信息45"}
            Dim t = x.Remove(x.Length - 2), v = Tables("案件信息." & t)
            K(f, x(x.Length - 2)) : Assert.Equal("C12", v.Current("案件编号") & v.Rows.Count)
            K(f, x(x.Length - 1)) : Assert.Equal(1, N(t))
            K(f, x(x.Length - 1)) : Assert.Equal(0, N(t))
        Next
        K(f, 6, 8) : Assert.Equal("案件进展不允许为空!", Ui.Last())
        Tables("案件信息.案件进展").Current("案件进展") = "立案" : K(f, 8)
        Assert.Equal("立案", Sql("select 案件进展 from 案件进展 where 案件编号='C1'"))
        K(f, 7) : Assert.Equal("案件进展已删除!" & 0, Ui.Last() & N("案件进展"))
        ' Button9 asks for confirmation: answering No keeps the 保全信息 row, and Yes deletes it.
        Ui.Click(f, "Button9", DialogResult.No) : Assert.Equal(1, N("保全信息"))
        Ui.Click(f, "Button9", DialogResult.Yes) : Assert.Equal(0, N("保全信息"))
        K(f, 10) : Assert.Equal("案例法规已删除!" & 0, Ui.Last() & N("案例法规库"))
        ' Closing without saving is expected to drop the 主办律师 typed earlier.
        f.Close() : Assert.Null(r("主办律师"))
    End Sub

    <Fact> Sub CaseNumbersAndConflicts()
        Exec("insert into 律师信息(律师编号) values('L1')", "insert into 案件信息(案件编号,主办律师,当事人,对方当事人) values('C1','L1','王五','赵六'),('C2','L1','赵六乙',''),('C3','L2','','')")
        Dim v = Tables("律师信息.案件信息"), f = Ui.Open("案件编辑new"), h = Tables("案号视图")
        Ui.AddRow(Ui.Open("律师信息"), "Table1") : Ui.Open("案号选择")
        Assert.Equal("C22", h.Current("案件编号") & h.Rows.Count)
        f.Close() : Assert.Equal(2, v.Rows.Count)
        ' "赵六" should match C1's opposing party and C2's party "赵六乙", so the search searches
        ' within both columns and returns two rows. C3 has empty parties and does not match.
        f = Ui.Open("冲突检索") : Put(f, "TextBox1", "赵六") : K(f, 1)
        Assert.Equal(2, CType(f.Controls("Table1"), DataGridView).RowCount)
        K(f, 2) : Assert.False(f.Opened)
    End Sub

    <Fact> Sub LawLibrary()
        Exec("insert into 法规库分类(上级,名称) values('法律','民法')", "insert into 案例法规库(主题,类型,分类,delflag) values('合同法','法规','民法',0),('刑案','案例','刑法',0),('旧','法规','民法',1)")
        Dim f = Ui.Open("案例法规库"), v = Tables("案例法规库"), t As TreeView = f.Controls("TreeView1")
        ' The text and type searches skip the row with delflag 1, so "旧" finds nothing. Selecting
        ' a tree node does not skip it: 民法 gives two rows and the root gives all three.
        Put(f, "ComboBox1", "法规") : K(f, 1) : Assert.Equal(1, v.Rows.Count)
        Put(f, "TextBox1", "合同") : K(f, 1) : Assert.Equal(1, v.Rows.Count)
        Put(f, "TextBox1", "旧", "ComboBox1", "") : K(f, 1) : Assert.Equal(0, v.Rows.Count)
        Put(f, "TextBox1", "", "ComboBox1", "") : K(f, 1)
        Assert.Equal("合同法刑案", v.Rows(0)("主题") & v.Rows(1)("主题"))
        t.SelectedNode = t.Nodes.Find("民法", True)(0) : Assert.Equal(2, v.Rows.Count)
        t.SelectedNode = t.Nodes(0) : Assert.Equal(3, v.Rows.Count)
        v.Position = 1 : Dim e = Ui.Open("法规编辑"), d = e.Controls("DropDownBox1")
        Put(e, "F_主题", "新")
        Pick(d, "法规分类选择", "法律") : Assert.Equal("", d.Text)
        Pick(d, "法规分类选择", "民法") : Assert.Equal("民法民法False", v.Current("分类") & d.Text & Forms("法规分类选择").Opened)
        ' Button1 is expected to drop the edits, so the row keeps 刑案 and 刑法 instead of 新 and 民法.
        K(e, 1) : Assert.Equal("刑案刑法False", v.Current("主题") & v.Current("分类") & e.Opened)
    End Sub

    <Fact> Sub EditorsDropEmptyRecords()
        Exec("insert into 案件信息(案件编号) values('C1')")
        Dim r = Tables("案件信息.案例法规库"), b = Tables("案件信息.保全信息")
        Dim c = Ui.Open("案件编辑")
        ' Leaving an editor on a blank new row is expected to remove that row. Once 主题 is filled,
        ' the row stays.
        Ui.AddRow(c, "Table5") : K(Ui.Open("案例法规编辑"), 1) : Assert.Equal(0, r.Rows.Count)
        Ui.AddRow(c, "Table5") : Dim f = Ui.Open("案例法规编辑")
        Put(f, "F_主题", "甲") : K(f, 1)
        Assert.Equal("甲False", r.Current("主题") & f.Opened)
        Ui.AddRow(c, "Table4") : f = Ui.Open("保全信息编辑") : K(f, 1)
        Assert.Equal("0False", b.Rows.Count & f.Opened)
    End Sub

    <Fact> Sub WorkflowTemplates()
        Exec("insert into 案件信息(案件编号) values('C1')")
        Dim p = Ui.Open("流程模板"), m = Forms("模板编辑"), t = Tables("工作流程模板")
        Assert.False(p.Controls("Button4").Visible)
        K(p, 1) : Put(m, "F_模板名称", "诉讼")
        K(m, 3) : Tables("工作流程模板.模板明细").Current("流程节点") = "立案"
        ' Button3 adds a node row and Button4 removes it again, so after Button1 saves, one node
        ' (立案) is expected in the database.
        K(m, 3, 4, 1)
        Assert.Equal("诉讼立案1", Sql("select 模板名称||流程节点||count(*) from 工作流程模板 a join 模板明细 on 模板ID=a._Identify"))
        Assert.False(m.Opened)
        K(p, 2) : Put(m, "F_模板名称", "x") : K(m, 2)
        Assert.Equal("诉讼False", t.Current("模板名称") & m.Opened)
        ' Button4, the import button, shows only when 流程模板 is opened while 案件编辑 is open.
        Ui.Open("案件编辑") : p.Close() : p = Ui.Open("流程模板")
        Assert.True(p.Controls("Button4").Visible)
        ' A freshly added template has no nodes, so the import is refused. Button3 then removes
        ' that template, leaving 诉讼, which imports 立案 into the case's progress.
        K(p, 1, 4) : Assert.Equal("该模板没有流程节点,无法导入!", Ui.Last())
        K(p, 3) : Assert.Equal(1, t.Rows.Count)
        K(p, 4) : Assert.Equal("导入成功,可以进行编辑,保存!False", Ui.Last() & p.Opened)
        Assert.Equal("立案", Tables("案件信息.案件进展").Current("案件进展"))
    End Sub
End Class
