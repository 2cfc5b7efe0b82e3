Imports System.Reflection

' The program's start, the event bindings of the project definition, and a form job end to end.
Public Class Start
    Public Sub New()
        Ui.NewProject()
    End Sub

    <Fact> Public Sub OpensLoginThenEndsOnUnregisteredMachine()
        Dim bin = AppDomain.CurrentDomain.BaseDirectory
        ' The database file is removed and a config naming user 张三 is written, so start-up must
        ' read that user and show the login.
        IO.File.Delete(IO.Path.Combine(bin, "lawfirm.mdb"))
        IO.File.WriteAllText(IO.Path.Combine(bin, "config.txt"), "user=张三")
        Dim seen As String = Nothing
        ' The login form is modal, so OnForm reads its user name and closes it.
        Ui.OnForm = Sub(f)
                        seen = f.Controls("UserName").Text
                        f.Close()
                    End Sub
        Dim app = Assembly.Load("005_part").GetType("My.MyApplication")
        Dim a = Activator.CreateInstance(app, True)
        ' Runs the start-up that normally happens inside Run, through reflection.
        app.GetMethod("OnCreateMainForm", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(a, Nothing)
        Ui.OnForm = Nothing
        Assert.Equal("张三", seen)
        ' Closing the login does not end the program, but showing the main form afterwards ends it
        ' once.
        Assert.Equal(0, Ended)
        Dim main = CType(app.GetProperty("MainForm", BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public).GetValue(a), System.Windows.Forms.Form)
        main.Show()
        Application.DoEvents()
        Assert.Equal(1, Ended)
        main.Dispose()
    End Sub

    <Fact> Public Sub EveryHandlerIsBoundOnce()
        ' The project file is tab-separated. Field 4 of an "event" line names its handler as
        ' "part:method".
        Dim lines = IO.File.ReadAllLines(ProjectPath & "lawfirm.prj").Select(Function(l) l.Split(ControlChars.Tab)).ToList()
        Dim bound = lines.Where(Function(l) l(0) = "event").Select(Function(l) l(4)).ToList()
        For Each p In {"001_part", "002_part", "003_part", "004_part", "005_part"}
            ' Each UserCode method that takes one parameter of an …EventArgs type must be bound
            ' exactly once.
            For Each m In Assembly.Load(p).GetType("UserCode").GetMethods().Where(Function(x) x.GetParameters().Length = 1 AndAlso x.GetParameters()(0).ParameterType.Name.EndsWith("EventArgs"))
                Assert.Equal(p & ":" & m.Name, bound.Single(Function(b) b = p & ":" & m.Name))
            Next
        Next
        ' Every bound handler and every "function" entry (field 2) must name a method that exists.
        For Each t In bound.Concat(lines.Where(Function(l) l(0) = "function").Select(Function(l) l(2)))
            Assert.NotNull(Assembly.Load(t.Split(":"c)(0)).GetType("UserCode").GetMethod(t.Split(":"c)(1)))
        Next
    End Sub

    <Fact> Public Sub SavesLawFirmFromItsForm()
        Dim f = Ui.Open("律所信息")
        Ui.Click(f, "Button1")
        ' An empty name keeps the form open with this message.
        Assert.Equal("律所名称必须输入!", Ui.Shown.Last())
        Assert.True(f.Opened)
        f.Controls("TextBox1").Text = "正义律所"
        Ui.Click(f, "Button1")
        Assert.Equal("正义律所", Sql("select 律所名称 from 律所"))
        Assert.False(f.Opened)
    End Sub
End Class
