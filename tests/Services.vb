Imports NPOI.SS.UserModel

' Outside services (USB disk, numbering server, Word, mail, Excel, FTP) and the registration jobs.
Public Class Services
    Public Sub New()
        ' No USB disk is known until Plug adds one.
        Ui.NewProject() : Wmi.Disks.Clear()
    End Sub

    Private Sub Plug()
        ' Adds a disk with serial ABC123 mounted as E:.
        Wmi.Plug("USBSTOR\DISK&VEN_X\ABC123&0", "\\.\PHYSICALDRIVE1", "E:")
    End Sub

    Private Function Xls(f As Foxtable.Form, b As String) As ISheet
        ' The path answers the save dialog that the button shows, and the first sheet of the
        ' written file is read back.
        Dim p = ProjectPath & b & ".xls"
        Ui.AnswerPath(p)
        Ui.Click(f, b)
        Using s = IO.File.OpenRead(p)
            Return New NPOI.HSSF.UserModel.HSSFWorkbook(s).GetSheetAt(0)
        End Using
    End Function

    ' The cell under a caption in the first data row, as Excel shows it.
    Private Function Cell(s As ISheet, caption As String) As String
        ' Row 0 holds the captions; j is the column whose caption matches.
        Dim j = s.GetRow(0).Cells.FindIndex(Function(c) c.StringCellValue = caption)
        ' DataFormatter gives the text as displayed, so dates and numbers compare as strings.
        Return New DataFormatter().FormatCellValue(s.GetRow(1).GetCell(j))
    End Function

    <Fact> Public Sub UsbDiskFunctions()
        ' GetUPath with an empty serial gives the first plugged disk, or Nothing when none is
        ' plugged; with a serial, it gives only that disk's drive.
        Assert.Null(Functions.Execute("GetUPath", ""))
        Plug()
        Assert.Equal("E:", Functions.Execute("GetUPath", ""))
        Assert.Equal("E:", Functions.Execute("GetUPath", "ABC123"))
        Assert.Null(Functions.Execute("GetUPath", "XYZ"))
        ' GetUID matches the drive letter written in lower case.
        Assert.Equal("ABC123", Functions.Execute("GetUID", "e:"))
    End Sub

    <Fact> Public Sub NumberingServer()
        ' Numbers are the prefix, the year and month, and a four-digit counter, so the first two
        ' calls give …0001 and …0002.
        Dim k = "AJ" & Format(Date.Today, "yyyyMM")
        Assert.Equal(k & "0001", Functions.Execute("GetServerNumber", "AJ"))
        Assert.Equal(k & "0002", Functions.Execute("GetServerNumber", "AJ"))
        QQClient.Ready = False
        ' When the client is not ready, the result is "w".
        Assert.Equal("w", Functions.Execute("GetServerNumber", "AJ"))
    End Sub

    <Fact> Public Sub UnregisteredMachine()
        Assert.Equal("关于", Ui.Open("关于").Text)
        Ui.Open("主界面")
        Assert.Equal(1, Ended)
    End Sub

    <Fact> Public Sub RegistrationForm()
        Dim f = Ui.Open("软件注册"), t = f.Controls("TextBox3")
        Assert.Equal(ComputerId, f.Controls("TextBox1").Text)
        ' A timer fills TextBox3, so Tick waits for it. The timer keeps running until a disk is
        ' found.
        Tick(t, "未检测到U盘!")
        Assert.True(f.TimerEnabled)
        Plug()
        Tick(t, "ABC123")
        Assert.Equal("E:", f.Controls("ComboBox1").Text)
        Assert.False(f.TimerEnabled)
        t.Text = "" : f.Controls("TextBox4").Text = "x"
        Ui.Click(f, "Button1")
        f.Controls("TextBox2").Text = "x"
        Ui.Click(f, "Button1")
        f.Controls("TextBox2").Text = "" : f.Controls("TextBox4").Text = "x"
        Ui.Click(f, "Button1")
        ' Each of the three incomplete combinations shows the same message, and nothing is stored
        ' in 用户.
        Assert.Equal(Enumerable.Repeat("注册码不正确,请重新输入!", 3), Ui.Shown)
        Assert.Equal("", Sql("select rcode||rtype from 用户"))
    End Sub

    Private Sub Tick(t As Object, v As String)
        ' DoEvents lets the form's timer run. After 5 seconds the loop stops without an error and
        ' leaves the mismatch to the next assert.
        Dim w = Now.AddSeconds(5)
        Do While t.Text <> v AndAlso Now < w
            Application.DoEvents() : Threading.Thread.Sleep(20)
        Loop
    End Sub

    <Fact> Public Sub ContractReports()
        Exec("insert into 律师信息(律师编号) values('L1')", "insert into 手续领取表(律师编号,手续编号,手续类别) values('L1','S9','刑事')")
        Dim f = Ui.Open("手续领取")
        Ui.Click(f, "Button4")
        Assert.Contains("刑事案件委托合同手续编号：S9", Doc("刑事委托合同"))
        f.Controls("F_手续类别").Text = "民事"
        Ui.Click(f, "Button4")
        Assert.Contains("手续类别：民事", Doc("民事委托合同"))
        ' A 手续类别 outside the three allowed kinds writes no contract.
        f.Controls("F_手续类别").Text = "" : Ui.Click(f, "Button4")
        Assert.Equal("手续类别须为民事、刑事或法律顾问!", Ui.Last())
        Ui.Click(f, "Button5")
        Assert.Contains("编号：S9", Doc("所涵"))
    End Sub

    Private Function Doc(n As String) As String
        Using s = IO.File.OpenRead(ProjectPath & "Reports/" & n & ".doc")
            ' Line feeds are removed so that text broken across lines still matches.
            Return New NPOI.XWPF.Extractor.XWPFWordExtractor(New NPOI.XWPF.UserModel.XWPFDocument(s)).Text.Replace(vbLf, "")
        End Using
    End Function

    <Fact> Public Sub PasswordMail()
        Exec("insert into reguser(username,email,lvsuo) values('','a@b.c','正义')")
        Dim f = Ui.Open("修改密码")
        f.Controls("TextBox2").Text = "pw" : f.Controls("TextBox3").Text = "pw"
        Ui.Click(f, "Button1")
        f = Ui.Open("找回密码")
        f.Controls("TextBox1").Text = "a@b.c" : f.Controls("TextBox2").Text = "别所"
        Ui.Click(f, "Button1")
        Assert.Equal("验证信息不正确,请重新输入!", Ui.Last())
        f.Controls("TextBox2").Text = "正义"
        Ui.Click(f, "Button1")
        ' Single requires exactly one mail file. The mail holds the password set just before in
        ' 修改密码.
        Dim m = IO.File.ReadAllText(IO.Directory.GetFiles(ProjectPath & "mail").Single())
        Assert.Contains("To: a@b.c", m) : Assert.Contains("您的密码是pw,", m)
    End Sub

    <Fact> Public Sub OnlineRegistration()
        Dim f = Ui.Open("用户注册")
        For i = 1 To 4 : f.Controls("TextBox" & i).Text = "a@b" : Next
        ' Only TextBox2 lacks an "@", and that alone triggers the address-format message.
        f.Controls("TextBox2").Text = "ab"
        Ui.Click(f, "Button1")
        Assert.Equal("邮箱地址格式不正确!", Ui.Last())
        f.Controls("TextBox2").Text = "a@b"
        Ui.Click(f, "Button1")
        Assert.StartsWith("注册服务器无法连通", Ui.Last())
        Assert.Equal("", Sql("select 用户名||email||cid from 用户"))
        ' A failed registration stores nothing and does not end the program.
        Assert.Equal(0, Ended)
    End Sub

    <Fact> Public Sub LawLibrary()
        Exec("insert into 法规库分类(上级,名称) values('法律','民法')", "insert into 案例法规库(主题) values('t')", "update ftpserver set server='ftp.x'")
        Dim f = Ui.Open("案例法规库")
        ' The tree's top level is a 显示所有行 node plus each 上级 value, and the list starts empty.
        Assert.Equal({"显示所有行", "法律"}, From n In CType(f.Controls("TreeView1"), TreeView).Nodes.Cast(Of TreeNode) Select n.Text)
        Assert.Empty(Tables("案例法规库").Rows)
        Assert.Equal("ftp.x", f.Controls("FileManager2").FTPClient.Host)
    End Sub

    <Fact> Public Sub ExportCases()
        Exec("insert into 案件信息(案件编号) values('A1')")
        Assert.Equal("A1", Cell(Xls(Ui.Open("案件管理"), "Button2"), "案件编号"))
    End Sub

    ''' <summary>
    ''' D is today's date. It serves both as the day of the work record and as the expected export
    ''' text.
    ''' </summary>
    Private ReadOnly D As String = Today.ToString("yyyy-MM-dd")

    Private Sub Advisory()
        ' A work record from 09:00 to 11:00 lasting 120 minutes, whose report cell reads 2.
        Exec("insert into 顾问单位(单位编码,单位名称,顾问费) values('D1','甲',6000)",
             "insert into 工作记录(单位ID,开始时间,结束时间,工作时长,收费金额,事务类型,业务类型) values('D1','" & D & " 09:00:00','" & D & " 11:00:00',120,0,'咨询','合同')",
             "insert into 贷款案件(单位ID,传票开庭时间) values('D1','2024-04-01 09:30:00')")
    End Sub

    <Fact> Public Sub AdvisoryClientExports()
        Advisory()
        Dim f = Ui.Open("顾问单位")
        Assert.Equal(D, Cell(Xls(f, "Button5"), "结束时间"))
        Assert.Equal("2024-04-01", Cell(Xls(f, "Button6"), "传票开庭时间"))
    End Sub

    <Fact> Public Sub AdvisoryReportExports()
        Advisory()
        Dim f = Ui.Open("顾问报表")
        Ui.Click(f, "Button1")
        ' The report is built with Button1 before its sheets are exported.
        Assert.Equal("1", Cell(Xls(f, "Button2"), "咨询_数量"))
        Assert.Equal("2", Cell(Xls(f, "Button3"), "合同_工作时长"))
        Assert.Equal(D, Cell(Xls(f, "Button4"), "结束时间"))
    End Sub
End Class
