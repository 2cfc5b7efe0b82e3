' Users, groups and their permissions; password change; the small system forms.
Public Class Users
    ''' <summary>
    ''' xUnit builds a new instance for every test, so this runs once before each one.
    ''' </summary>
    Public Sub New()
        Ui.NewProject()
    End Sub

    ''' <summary>
    ''' Selects the first node in TreeView1 whose text matches exactly and returns it; LINQ's First
    ''' throws if no node matches.
    ''' </summary>
    Private Function Pick(f As Foxtable.Form, text As String) As WinForm.TreeNode
        Dim t As WinForm.TreeView = f.Controls("TreeView1")
        t.SelectedNode = t.AllNodes.First(Function(n) n.Text = text)
        Return t.SelectedNode
    End Function

    ''' <summary>
    ''' Takes control-name/value pairs. For example, Fill(f, "a", "1", "b", "2") sets a to 1 and b
    ''' to 2. An odd count, such as three items, fails at v(3).
    ''' </summary>
    Private Sub Fill(f As Foxtable.Form, ParamArray v() As String)
        For i = 0 To v.Length - 1 Step 2
            f.Controls(v(i)).Text = v(i + 1)
        Next
    End Sub

    <Fact> Public Sub AddsUser()
        Dim m = Ui.Open("用户管理")
        Ui.Click(m, "Button1")
        Dim f = Forms("增加用户")
        Ui.Click(f, "Button2")
        Assert.True(Forms("律师选择").Opened)
        ' The checks run in order: empty name or group, then a missing lawyer number, then a
        ' duplicate name. Each step fills only enough to pass the previous check.
        Ui.Click(f, "Button1")
        Assert.Equal("请输入用户名和用户分组!", Ui.Last())
        Fill(f, "UserName", "admin", "UserGroup", "律师")
        Ui.Click(f, "Button1")
        Assert.Equal("请选择律师编号!", Ui.Last())
        Fill(f, "userid", "L1", "name", "李")
        Ui.Click(f, "Button1")
        Assert.Equal("增加用户失败,存在同名用户!", Ui.Last())
        ' Only UserName changes; the group, userid and name typed earlier stay in the form.
        Fill(f, "UserName", "li")
        Ui.Click(f, "Button1")
        ' The stored password is the encrypted default "888", read back in one concatenated
        ' string.
        Assert.Equal("律师|L1|李" & EncryptText("888", "<ENCRYPTION_KEY>", "<ENCRYPTION_IV>"), Sql("select [Group]||'|'||userid||'|'||username||Password from Users where Name='li'"))
        Assert.False(f.Opened)
        ' The tree lists each user under a node for its group.
        Assert.Equal("律师", Pick(m, "li").ParentNode.Text)
        Ui.Click(m, "Button1")
        ' Reopens the add form and leaves through Button3 without saving.
        Ui.Click(f, "Button3")
        Assert.False(f.Opened)
    End Sub

    <Fact> Public Sub ChangesAndDeletesUser()
        Sql("insert into Users (Name, [Group]) values ('li', '律师')")
        Dim m = Ui.Open("用户管理"), f = Forms("更改用户")
        ' With no node selected, Edit, Delete and Permissions must each report no user, so all
        ' three messages are counted in Ui.Shown.
        CType(m.Controls("TreeView1"), WinForm.TreeView).SelectedNode = Nothing
        For Each b In {"Button2", "Button3", "Button4"} : Ui.Click(m, b) : Next
        Assert.Equal(3, Ui.Shown.Where(Function(s) s = "请选择用户!").Count())
        Pick(m, "li")
        Ui.Click(m, "Button2")
        Ui.Click(f, "Button2")
        Assert.True(Forms("律师选择").Opened)
        Fill(f, "UserName", "admin", "UserGroup", "主任", "userid", "L2", "PassWord", "x")
        Ui.Click(f, "Button1")
        Assert.Equal("修改用户失败,存在同名用户!", Ui.Last())
        Fill(f, "UserName", "wang")
        Ui.Click(f, "Button1")
        Assert.Equal("主任|L2", Sql("select [Group]||'|'||userid from Users where Name='wang'"))
        Assert.False(f.Opened)
        Pick(m, "wang")
        Ui.Click(m, "Button2")
        Ui.Click(f, "Button3")
        Assert.False(f.Opened)
        Pick(m, "admin")
        Ui.Click(m, "Button3")
        Assert.Equal("管理员账号不允许删除!", Ui.Last())
        Pick(m, "wang")
        Ui.Click(m, "Button3")
        ' Only the admin account remains, so the project starts with exactly that user.
        Assert.Equal(1L, Sql("select count(*) from Users"))
        Assert.DoesNotContain(CType(m.Controls("TreeView1"), WinForm.TreeView).AllNodes, Function(n) n.Text = "wang")
    End Sub

    <Fact> Public Sub SavesDataPermissions()
        Sql("insert into Users (Name, [Group]) values ('li', '律师')")
        Dim m = Ui.Open("用户管理")
        Pick(m, "li")
        Ui.Click(m, "Button4")
        Dim f = Forms("数据权限")
        Assert.Equal("当前用户:  li", f.Controls("Label1").Text)
        Dim g = Pick(f, "管理员")
        g.Checked = True
        Pick(f, "admin")
        ' Selecting another node is expected to leave the group node unchecked.
        Assert.False(g.Checked)
        Ui.Click(f, "Button1")
        Assert.Equal("admin", Sql("select dataqx from userdata where UserName='li'"))
        f.Close()
        Ui.Click(m, "Button4")
        ' Reopening the form reloads the saved dataqx value and checks the matching node.
        Assert.True(Pick(f, "admin").Checked)
    End Sub

    <Fact> Public Sub ManagesGroups()
        Dim f = Ui.Open("分组管理"), t = Tables("分组管理_Table1")
        Assert.False(t.Cols("qx").Visible)
        Ui.Click(f, "Button2")
        Assert.Equal("管理员组为系统内置分组,不允许删除!", Ui.Last())
        Pick(f, "用户管理").Checked = True
        Ui.Click(f, "Button1")
        Assert.False(Pick(f, "用户管理").Checked)
        Ui.Click(f, "Button3")
        Assert.Equal("分组名不允许为空!", Ui.Last())
        t.Current("gname") = "律师"
        Ui.Click(f, "Button3")
        Assert.Equal(2L, Sql("select count(*) from groups"))
        Pick(f, "法规库")
        Pick(f, "案例法规库").Checked = False
        Ui.Click(f, "Button4")
        ' Permissions save as parent|child pairs joined by commas; the unchecked child is left
        ' out.
        Assert.Equal("法规库|法规库分类,法规库|法规编辑", Sql("select qx from groups where gname='律师'"))
        Sql("insert into Users (Name, [Group]) values ('li', '律师')")
        ' Deletion is refused while any user still belongs to the group.
        Ui.Click(f, "Button2")
        Assert.Equal("此分组下存在用户,不允许删除!", Ui.Last())
        Sql("delete from Users where Name='li'")
        Ui.Click(f, "Button2")
        ' Button2 removes the group and Button3 saves, so only the built-in group remains.
        Ui.Click(f, "Button3")
        Assert.Equal(1L, Sql("select count(*) from groups"))
    End Sub

    <Fact> Public Sub ChangesPassword()
        Dim f = Ui.Open("修改密码")
        ' TextBox1, the original password, is left untouched, and the change still succeeds.
        Fill(f, "TextBox2", "old", "TextBox3", "old")
        Ui.Click(f, "Button1")
        ' Joins the message and the form's Opened state so that one assert checks both.
        Assert.Equal("修改密码成功!False", Ui.Last() & f.Opened)
        f = Ui.Open("修改密码")
        Fill(f, "TextBox1", "bad", "TextBox2", "new", "TextBox3", "new")
        Ui.Click(f, "Button1")
        Assert.Equal("原密码错误,请重新输入!", Ui.Last())
        ' TextBox2 keeps "new" from the previous fill, so only the confirmation differs.
        Fill(f, "TextBox1", "old", "TextBox3", "nw")
        Ui.Click(f, "Button1")
        Assert.Equal("两次输入的密码不一样,请重新输入!", Ui.Last())
        Fill(f, "TextBox3", "new")
        Ui.Click(f, "Button1")
        Assert.Equal(EncryptText("new", "YOUR_ENCRYPTION_KEY", "YOUR_ENCRYPTION_KEY"), Sql("select 密码 from 用户"))
        Assert.False(f.Opened)
        f = Ui.Open("修改密码")
        Ui.Click(f, "Button2")
        Assert.False(f.Opened)
    End Sub

    <Fact> Public Sub SmallForms()
        ' The registration form shows the user name from the 用户 table.
        Sql("update 用户 set 用户名='张三'")
        Dim f = Ui.Open("用户注册")
        Assert.Equal("张三", f.Controls("TextBox1").Text)
        f.Close()
        Assert.Equal("admin", Ui.Open("用户选择").Controls("ComboBox1").Items(0))
        f = Ui.Open("关于")
        Ui.Click(f, "Button1")
        Assert.False(f.Opened)
    End Sub
End Class
