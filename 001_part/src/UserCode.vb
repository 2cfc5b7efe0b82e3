Option Compare Text
Imports System.IO
Imports System.Math
Imports System.Security
Imports System.Data.OleDb
Imports System.Reflection
Imports Foxtable

Partial Public Module UserCode

    ''' <summary>
    ''' Opens the form named 服务器设置 (server settings); this handler does no other work.
    ''' </summary>
    Public Sub OpenServerSettings_Click(ByVal e As Foxtable.ControlEventArgs)


        Forms("服务器设置").Open()
    End Sub

    Public Sub CloseForm_Click(ByVal e As Foxtable.ControlEventArgs)


        e.Form.Close()
    End Sub

    ''' <summary>
    ''' Chooses a Word template and output file from the current row's 手续类别 (procedure type), then
    ''' builds and shows a report from the 律师信息.手续领取表 table.
    ''' </summary>
    Public Sub BuildContractReport_Click(ByVal e As Foxtable.ControlEventArgs)
        '   启动Office程序

        Dim tempfile, templatefile As String


        ' Option Compare Text makes these string tests case-insensitive. The three known
        ' categories map to their own template in Attachments and their own output file in
        ' Reports. Any other value, including an empty one, shows a message and leaves without
        ' building a report.
        If Tables("律师信息.手续领取表").Current("手续类别") = "民事" Then
            templatefile = ProjectPath + "Attachments\" + "民事案件委托合同.docx"
            tempfile = ProjectPath + "Reports\" + "民事委托合同.doc"
        ElseIf Tables("律师信息.手续领取表").Current("手续类别") = "刑事" Then
            templatefile = ProjectPath + "Attachments\" + "刑事案件委托合同.docx"
            tempfile = ProjectPath + "Reports\" + "刑事委托合同.doc"
        ElseIf Tables("律师信息.手续领取表").Current("手续类别") = "法律顾问" Then
            templatefile = ProjectPath + "Attachments\" + "法律顾问合同.docx"
            tempfile = ProjectPath + "Reports\" + "法律顾问合同.doc"
        Else
            MessageBox.Show("手续类别须为民事、刑事或法律顾问!")
            Exit Sub
        End If


        ' The report is built from the whole 律师信息.手续领取表 table view. It uses the template chosen
        ' above and writes to the chosen output path.
        Dim r As New WordReport(Tables("律师信息.手续领取表"), templatefile, tempfile)

        r.Build()

        r.Show()
    End Sub

    ''' <summary>
    ''' Reject needs a current row: it discards that row's unsaved edits before the form closes.
    ''' </summary>
    Public Sub CancelWorkflowTemplate_Click(ByVal e As Foxtable.ControlEventArgs)
        Tables("工作流程模板").Current.Reject()
        e.Form.Close()
    End Sub

    ''' <summary>
    ''' Presets the two pickers to 1 January of the current year and today. It loads only 收支记录 rows
    ''' dated inside that range and shows the newest first.
    ''' </summary>
    Public Sub IncomeExpense_AfterLoad(ByVal e As Foxtable.FormEventArgs)
        e.Form.Controls("DateTimePicker1").value = New Date(Date.Today.Year, 1, 1)
        e.Form.Controls("DateTimePicker2").value = Date.Today
        Dim d1, d2 As Date
        d1 = e.Form.Controls("DateTimePicker1").value
        d2 = e.Form.Controls("DateTimePicker2").value

        ' The filter bounds are inclusive at both ends. The dates are embedded between # marks, so
        ' the loaded range always starts at the current year's first day and ends today.
        DataTables("收支记录").LoadFilter = "发生日期>=#" & d1 & "# and 发生日期<=#" & d2 & "#"
        DataTables("收支记录").Load()

        Tables("收支记录").Sort = "发生日期 DESC"
    End Sub

    ''' <summary>
    ''' Discards unsaved edits on the current 保全信息 row, then closes the form. A missing current row
    ''' would make Reject fail.
    ''' </summary>
    Public Sub CancelPreservation_Click(ByVal e As Foxtable.ControlEventArgs)
        Dim row As Foxtable.Row = Tables("案件信息.保全信息").Current
        row.Reject()
        e.Form.Close()
    End Sub

    ''' <summary>
    ''' Asks for confirmation first. On Yes it deletes the current 收支记录 row and saves the table at
    ''' once, so the deletion is written immediately. Nothing happens when no row is current.
    ''' </summary>
    Public Sub DeleteIncomeExpense_Click(ByVal e As Foxtable.ControlEventArgs)
        Dim result1 As DialogResult = MessageBox.Show("确定要删除当前数据?", "提示", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
        If result1 = DialogResult.Yes Then
            With Tables("收支记录")
                If Not .Current Is Nothing Then
                    .Current.Delete()
                    Tables("收支记录").Save()
                End If
            End With
        End If
    End Sub

    ''' <summary>
    ''' The firm name box must be filled before anything is saved.
    ''' </summary>
    Public Sub SaveLawFirm_Click(ByVal e As Foxtable.ControlEventArgs)


        If e.Form.Controls("TextBox1").text = "" Then
            MessageBox.Show("律所名称必须输入!")
        Else
            Tables("律所").Current.Save()
            ' Rebuilds the main window title from the saved firm name in the first 律所 row, so the
            ' new name shows without a restart.
            BaseMainForm.Text = "律之星律所管理单机版【" & Tables("律所").Rows(0).Item("律所名称") & "】"
            MessageBox.Show("保存成功!")
            e.Form.Close()
        End If

    End Sub

    ''' <summary>
    ''' Rolls back unsaved edits on the current 律师信息 row. With no current row it does nothing.
    ''' </summary>
    Public Sub CancelLawyer_Click(ByVal e As Foxtable.ControlEventArgs)

        With Tables("律师信息")
            If Not .Current Is Nothing Then
                .Current.Reject()
            End If
        End With
    End Sub

    Public Sub AddLawyer_Click(ByVal e As Foxtable.ControlEventArgs)


        With Tables("律师信息")
            ' A new row is added only when nothing is current or the current row is already
            ' deleted. A pending new row is therefore not doubled by repeated clicks.
            If .Current Is Nothing OrElse .Current.datarow.rowstate = Foxtable.DataRowState.Deleted Then
                Tables("律师信息").AddNew()
            End If
        End With
    End Sub

    ''' <summary>
    ''' When the current row has been deleted, moves the position to the last row. If the table is
    ''' empty, the target position is Rows.Count - 1, which is -1.
    ''' </summary>
    Public Sub LastLawyer_Click(ByVal e As Foxtable.ControlEventArgs)

        With Tables("律师信息")
            If Not .Current Is Nothing AndAlso .Current.datarow.rowstate = Foxtable.DataRowState.Deleted Then
                .Position = .Rows.Count - 1
            End If
        End With
    End Sub

    ''' <summary>
    ''' Checks three fields in order: number, name and joining date. The first missing one stops the
    ''' save with its own message, and the save happens only when all three are present.
    ''' </summary>
    Public Sub SaveLawyer_Click(ByVal e As Foxtable.ControlEventArgs)
        With Tables("律师信息")
            If Not .Current Is Nothing Then
                If .Current("律师编号") = "" Then
                    MessageBox.Show("请输入律师编号,不允许重复!")
                    Exit Sub
                End If
                If .Current("姓名") = "" Then
                    MessageBox.Show("请输入姓名!")
                    Exit Sub
                End If
                If .Current.IsNull("入所时间") Then
                    MessageBox.Show("请输入入所时间!")
                    Exit Sub
                End If
                .Current.Save()
                MessageBox.Show("保存成功!")
            End If

        End With
    End Sub

    ''' <summary>
    ''' Works the same way as the income and expense loader, but for 发票记录 filtered and sorted by
    ''' 发票日期.
    ''' </summary>
    Public Sub Invoice_AfterLoad(ByVal e As Foxtable.FormEventArgs)
        e.Form.Controls("DateTimePicker1").value = New Date(Date.Today.Year, 1, 1)
        e.Form.Controls("DateTimePicker2").value = Date.Today
        Dim d1, d2 As Date
        d1 = e.Form.Controls("DateTimePicker1").value
        d2 = e.Form.Controls("DateTimePicker2").value

        DataTables("发票记录").LoadFilter = "发票日期>=#" & d1 & "# and 发票日期<=#" & d2 & "#"
        DataTables("发票记录").Load()

        Tables("发票记录").Sort = "发票日期 DESC"
    End Sub

    Public Sub OpenRegistration_Click(ByVal e As Foxtable.ControlEventArgs)


        Forms("软件注册").Open()
    End Sub

    Public Sub AddCaseProgress_Click(ByVal e As Foxtable.ControlEventArgs)


        Tables("案件信息.案件进展").AddNew()
    End Sub

    ''' <summary>
    ''' Filters 顾问单位 by a substring of 单位名称. For example, typing 科技 matches any name containing it.
    ''' Single quotes are doubled, so O'Neil becomes O''Neil inside the pattern.
    ''' </summary>
    Public Sub FilterAdvisoryClients_TextChanged(ByVal e As Foxtable.ControlEventArgs)
        Dim s As String = e.Form.Controls("TextBox1").text
        Dim f As String
        If s <> "" Then
            f = "单位名称 like '%" & s.Replace("'", "''") & "%'"
        End If
        ' When the box is empty, f was never assigned and stays Nothing, so Nothing is what the
        ' filter is set to.
        Tables("顾问单位").Filter = f

    End Sub

    ''' <summary>
    ''' Shows the user selected in the 用户管理 form's TreeView1 and builds a Group/Name tree of all
    ''' users. It then ticks the nodes named in that user's saved data permissions. This requires
    ''' the 用户管理 form to be open with a node selected.
    ''' </summary>
    Public Sub UserDataPermission_AfterLoad(ByVal e As Foxtable.FormEventArgs)
        Dim tv As Foxtable.WinForm.TreeView = Forms("用户管理").Controls("TreeView1")
        Dim name As String = tv.SelectedNode.Text
        e.Form.Controls("Label1").text = "当前用户:  " & name
        e.Form.Controls("TextBox1").text = name

        Dim cmd As New Foxtable.SQLCommand()
        cmd.ConnectionName = "sqldb"
        cmd.CommandText = "SELECT  * From {Users}"
        Dim dt As Foxtable.DataTable = cmd.ExecuteReader()
        Dim tv01 As WinForm.TreeView = e.Form.Controls("TreeView1")
        tv01.BuildTree(dt, "Group|Name")
        ' Looks up the user's permission row by name in userdata, with any quotes in the name
        ' doubled.
        Dim dr As Foxtable.DataRow = DataTables("userdata").Find("UserName=" & "'" & name.Replace("'", "''") & "'")
        If Not dr Is Nothing Then
            Dim qx As String = dr("dataqx")
            If qx <> "" Then
                Dim ns As New List(Of String)
                ' The stored permissions are a list of node names separated by "|". For example,
                ' "A|B" ticks every node whose Name is A or B and unticks all others.
                ns.AddRange(qx.Split("|"c))
                For Each nd As WinForm.TreeNode In tv01.AllNodes
                    nd.Checked = ns.Contains(nd.Name)
                Next
                tv01.ExpandAll()
            Else
                For Each nd As WinForm.TreeNode In tv01.AllNodes
                    nd.Checked = False
                Next
                tv01.ExpandAll()
            End If
        Else
            For Each nd As WinForm.TreeNode In tv01.AllNodes
                nd.Checked = False
            Next
            tv01.ExpandAll()
        End If

    End Sub

    ''' <summary>
    ''' Validates the four registration fields in order and requires an @ in the email. It then
    ''' inserts a registration record on a remote SQL Server reached through OLE DB.
    ''' </summary>
    Public Sub RegisterUser_Click(ByVal e As Foxtable.ControlEventArgs)


        Dim uname As String = e.Form.Controls("TextBox1").text
        Dim pwd As String = e.Form.Controls("TextBox4").text
        Dim eml As String = e.Form.Controls("TextBox2").text
        Dim ls As String = e.Form.Controls("TextBox3").text
        If uname = "" Then
            MessageBox.Show("请填写注册名!")
            Exit Sub
        End If
        If pwd = "" Then
            MessageBox.Show("手机不允许为空!")
            Exit Sub
        End If
        If eml = "" Then
            MessageBox.Show("请填写邮箱!")
            Exit Sub
        End If
        If ls = "" Then
            MessageBox.Show("请填写律所名!")
            Exit Sub
        End If
        If Not eml.Contains("@") Then
            MessageBox.Show("邮箱地址格式不正确!")
            Exit Sub
        End If

        Dim constr = "Provider=SQLOLEDB.1;Password=<password>;Persist Security Info=True;User ID=law;Initial Catalog=lawyer;Data Source=203.0.113.10"

        ' The server is probed first, so an unreachable host ends the process with a message
        ' before any connection is registered.
        If Not (OO_00oOO.Connections.TryConnect(constr)) Then
            MessageBox.Show("注册服务器无法连通!请检查网络,或稍后再试!")
            Exit Sub
        End If

        ' The connection is registered under sqldb1 only once. Later clicks in the same session
        ' reuse it instead of adding a duplicate name.
        If Not OO_00oOO.Connections.Contains("sqldb1") Then
            OO_00oOO.Connections.Add("sqldb1", constr)
        End If
        Dim scmd As New SQLCommand()
        scmd.ConnectionName = "sqldb1"
        ' Each text value is quoted with its single quotes doubled. The registration time comes
        ' from the server's getdate(), type is fixed to '4' and cid is OO_00oOO.ComputerId.
        scmd.CommandText = "insert into reguser(username,pwd,email,lvsuo,regtime,type,cid) values('" & uname.Replace("'", "''") & "','" & pwd.Replace("'", "''") & "','" & eml.Replace("'", "''") & "','" & ls.Replace("'", "''") & "',getdate(),'4','" & OO_00oOO.ComputerId & "')"

        ' Only when exactly one row is inserted is the first local 用户 row overwritten with the
        ' registration data and marked reg. After that the project exits, so the new state is read
        ' on the next start.
        If scmd.ExecuteNonQuery() = 1 Then
            With OO_00oOO.Tables("用户").Rows(0)
                .Item("用户名") = uname
                .Item("密码") = pwd
                .Item("email") = eml
                .Item("cid") = OO_00oOO.ComputerId
                .Item("reg") = True
                .Save()
                MessageBox.Show("用户注册成功!请重新运行程序!")
                Foxtable.Syscmd.Project.Exit()
            End With
        End If
    End Sub

    ''' <summary>
    ''' Uses the same year-to-date load and newest-first sort of 收支记录 as the income and expense
    ''' form.
    ''' </summary>
    Public Sub IncomeExpenseQuery_AfterLoad(ByVal e As Foxtable.FormEventArgs)
        e.Form.Controls("DateTimePicker1").value = New Date(Date.Today.Year, 1, 1)
        e.Form.Controls("DateTimePicker2").value = Date.Today
        Dim d1, d2 As Date
        d1 = e.Form.Controls("DateTimePicker1").value
        d2 = e.Form.Controls("DateTimePicker2").value

        DataTables("收支记录").LoadFilter = "发生日期>=#" & d1 & "# and 发生日期<=#" & d2 & "#"
        DataTables("收支记录").Load()

        Tables("收支记录").Sort = "发生日期 DESC"
    End Sub

    Public Sub AddRegulationCategory_Click(ByVal e As Foxtable.ControlEventArgs)
        Tables("法规库分类").AddNew()
    End Sub

    ''' <summary>
    ''' Opens the lawyer form and makes 律师信息 the main table, so the main grid shows that table.
    ''' </summary>
    Public Sub OpenLawyerInfo_Click(ByVal e As Foxtable.ControlEventArgs)

        Forms("律师信息").Open()
        MainTable = Tables("律师信息")
    End Sub

    Public Sub DeleteConsultation_Click(ByVal e As Foxtable.ControlEventArgs)


        Dim result1 As DialogResult = MessageBox.Show("确定要删除当前数据?", "提示", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
        If result1 = DialogResult.Yes Then
            With Tables("咨询记录")
                If Not .Current Is Nothing Then
                    .Current.Delete()
                    Tables("咨询记录").Save()
                End If
            End With
        End If
    End Sub

    ''' <summary>
    ''' A 案例法规库 row whose 主题 is still empty is rolled back on close. A row with a subject keeps its
    ''' edits.
    ''' </summary>
    Public Sub CloseCaseRegulation_Click(ByVal e As Foxtable.ControlEventArgs)

        If Tables("案件信息.案例法规库").Current("主题") = "" Then
            Dim row As Foxtable.Row = Tables("案件信息.案例法规库").Current
            row.Reject()
        End If
        e.Form.Close()

    End Sub

    ''' <summary>
    ''' Loads 咨询记录 for the current year through today by 咨询时间 and shows the newest first.
    ''' </summary>
    Public Sub Consultation_AfterLoad(ByVal e As Foxtable.FormEventArgs)


        e.Form.Controls("DateTimePicker1").value = New Date(Date.Today.Year, 1, 1)
        e.Form.Controls("DateTimePicker2").value = Date.Today
        Dim d1, d2 As Date
        d1 = e.Form.Controls("DateTimePicker1").value
        d2 = e.Form.Controls("DateTimePicker2").value

        DataTables("咨询记录").LoadFilter = "咨询时间>=#" & d1 & "# and 咨询时间<=#" & d2 & "#"
        DataTables("咨询记录").Load()

        Tables("咨询记录").Sort = "咨询时间 DESC"
    End Sub

    ''' <summary>
    ''' After confirmation, copies lawfirm.mdb from the chosen folder over the project's own
    ''' lawfirm.mdb. The True argument allows the copy to overwrite the existing file.
    ''' </summary>
    Public Sub RestoreBackup_Click(ByVal e As Foxtable.ControlEventArgs)
        Dim result1 As DialogResult = MessageBox.Show("还原数据将使用备份覆盖现有数据库,是否确认?", "提示", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
        If result1 = DialogResult.Yes Then
            Dim FolderBrowser As New System.Windows.Forms.FolderBrowserDialog
            FolderBrowser.Description = "选择备份文件存放的文件夹"
            If FolderBrowser.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                FileSys.CopyFile(Path.Combine(FolderBrowser.SelectedPath, "lawfirm.mdb"), ProjectPath & "lawfirm.mdb", True)
                MessageBox.Show("还原完成!")
            End If
        End If

    End Sub

    Public Sub ClearReminders(ByVal e As Foxtable.FormEventArgs)

        ' Deletes every 提醒 row, walking an array copy so that deleting rows does not alter the
        ' collection being looped over. A single save then writes all deletions.
        For Each r As Foxtable.Row In Tables("提醒").Rows.ToArray()
            r.Delete()
        Next
        Tables("提醒").Save()
    End Sub

    Public Sub DeleteFirmAccount_Click(ByVal e As Foxtable.ControlEventArgs)
        Dim result1 As DialogResult = MessageBox.Show("确定要删除当前数据?", "提示", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
        If result1 = DialogResult.Yes Then
            With Tables("律所账户")
                If Not .Current Is Nothing Then
                    ' Accounts with a nonzero balance cannot be deleted; only a balance of exactly
                    ' 0 lets the delete go ahead.
                    If .Current.Item("账户余额") <> 0 Then
                        MessageBox.Show("账户余额不为0,不能删除!")
                        Exit Sub
                    End If
                    .Current.Delete()

                    ' Saves the whole 律所账户 data table, which writes the deletion together with any
                    ' other pending changes.
                    DataTables("律所账户").Save()
                End If
            End With
        End If
    End Sub

    Public Sub DeleteTemplateDetail_Click(ByVal e As Foxtable.ControlEventArgs)

        Dim row As Foxtable.Row = Tables("工作流程模板.模板明细").Current
        If Not row Is Nothing Then

            ' The row is only marked deleted here. This handler does not save it.
            row.Delete()

        End If

    End Sub

    Public Sub AddTemplateDetail_Click(ByVal e As Foxtable.ControlEventArgs)
        Tables("工作流程模板.模板明细").AddNew()
    End Sub

    ''' <summary>
    ''' Shows the firm name from the first 律所 row and restores the last user name stored in the
    ''' project config key "user".
    ''' </summary>
    Public Sub Login_AfterLoad(ByVal e As Foxtable.FormEventArgs)

        e.Form.Controls("Label4").text = Tables("律所").Rows(0).Item("律所名称")
        e.Form.Controls("UserName").text = ProjectConfig.GetConfigValue("user")

    End Sub

    Public Sub SaveRegulationCategories_Click(ByVal e As Foxtable.ControlEventArgs)

        ' Every category row is checked before saving. A single empty 名称 blocks the save of all
        ' rows.
        For Each r As Foxtable.DataRow In DataTables("法规库分类").DataRows
            If r("名称") = "" Then
                MessageBox.Show("名称不允许为空!")
                Exit Sub
            End If
        Next
        DataTables("法规库分类").Save()
        MessageBox.Show("保存成功!")
    End Sub

    ''' <summary>
    ''' Fills ComboBox1 with the current year followed by the ten previous years, newest first. For
    ''' a current year Y, the list is Y|Y-1|...|Y-10, which is 11 entries.
    ''' </summary>
    Public Sub YearSelector_AfterLoad(ByVal e As Foxtable.FormEventArgs)
        Dim j As Integer
        j = Date.Today.Year
        Dim s As String = j

        For i As Integer = 1 To 10
            Dim ri As Integer = j - i
            s = s & "|" & ri
        Next

        e.Form.Controls("ComboBox1").ComboList = s
    End Sub

    Public Sub OpenCaseSelection_Click(ByVal e As Foxtable.ControlEventArgs)

        Forms("案件选择").Open()

    End Sub

    Public Sub CloseDialog_Click(ByVal e As Foxtable.ControlEventArgs)
        e.Form.Close()
    End Sub

    ''' <summary>
    ''' Builds a Group/Name tree in TreeView1 from every row of the Users table on the sqldb
    ''' connection.
    ''' </summary>
    Public Sub UserTree_AfterLoad(ByVal e As Foxtable.FormEventArgs)
        Dim cmd As New SQLCommand()
        cmd.ConnectionName = "sqldb"
        cmd.CommandText = "SELECT  * From {Users}"
        Dim dt As Foxtable.DataTable = cmd.ExecuteReader()
        Dim tv01 As WinForm.TreeView = e.Form.Controls("TreeView1")
        tv01.BuildTree(dt, "Group|Name")
    End Sub

End Module
