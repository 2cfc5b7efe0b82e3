' 主界面's buttons, backup and restore; the login dialog and the forms it opens.
Public Class Navigation
    Public Sub New()
        Ui.NewProject()
    End Sub

    <Fact> Public Sub MainButtonsOpenTheirForms()
        ' The leading space makes n(0) empty, so n(b) is the caption of the form that Button b
        ' opens.
        Dim m = Ui.Open("主界面"), n = " 律师信息 律师信息 收支管理 冲突检索 流程模板 分组管理 律所信息 收支类型 律所账户".Split(" "c)
        ' Opening 主界面 has already triggered one program end.
        Assert.Equal(1, Ended)
        For Each b In {1, 3, 2, 4, 5, 6, 7, 8, 9}
            ' Buttons 1 and 2 both open 律师信息. Hiding any form already showing a caption makes the
            ' Opened check reflect this click.
            For Each w As System.Windows.Forms.Form In Application.OpenForms
                If w.Text = n(b) Then w.Hide()
            Next
            Ui.Click(m, "Button" & b)
            Assert.True(Forms(n(b)).Opened, n(b))
            ' Buttons 1 to 3 also switch the main window's table.
            If b < 4 Then Assert.Same(Tables(If(b = 3, "收支记录", "律师信息")), MainTable)
        Next
    End Sub

    <Fact> Public Sub BackupAndRestore()
        Dim m = Ui.Open("主界面"), d = IO.Directory.CreateDirectory(ProjectPath & "bak").FullName
        Ui.AnswerPath(d) : Ui.Click(m, "Button11")
        Assert.Equal("备份完成!", Ui.Last())
        Sql("delete from 律所")
        ' Answering No keeps the backup out of the database.
        Ui.Click(m, "Button12", DialogResult.No)
        Assert.Equal(0L, Sql("select count(*) from 律所"))
        ' The Yes answers the confirmation, and the path answers the folder dialog.
        Ui.Answer(DialogResult.Yes) : Ui.AnswerPath(d) : Ui.Click(m, "Button12")
        Assert.Equal("还原完成!", Ui.Last())
        Assert.Equal(1L, Sql("select count(*) from 律所"))
    End Sub

    <Fact> Public Sub LoginOpensItsForms()
        Sql("update 律所 set 律所名称='正义'")
        ProjectConfig.SaveConfigValue("user", "张三")
        ProjectConfig.SaveConfigValue("server", "srv")
        Dim seen = ""
        ' Opening 登录 blocks while it is modal, so OnForm reads it and clicks its buttons from
        ' inside the dialog loop.
        Ui.OnForm = Sub(w)
                        Dim f = Forms("登录")
                        seen = f.Controls("Label4").Text & f.Controls("UserName").Text
                        For Each b In {"Button1", "Button2", "Button4", "Button3"} : Ui.Click(f, b) : Next
                    End Sub
        Ui.Open("登录")
        Ui.OnForm = Nothing
        Assert.Equal("正义张三", seen)
        Assert.False(Forms("登录").Opened)
        ' 找回密码 and 软件注册 are left open by the login buttons, and each one's Button2 closes it.
        For Each n In {"找回密码", "软件注册"}
            Assert.True(Forms(n).Opened)
            Ui.Click(Forms(n), "Button2")
            Assert.False(Forms(n).Opened)
        Next
        Dim s = Forms("服务器设置")
        Assert.Equal("srv", s.Controls("TextBox1").Text)
        s.Controls("TextBox2").Text = "1433"
        Ui.Click(s, "Button1")
        Assert.Equal("1433", ProjectConfig.GetConfigValue("serverport"))
        Assert.False(s.Opened)
    End Sub
End Class
