Option Compare Text
Imports Foxtable

Partial Public Module UserCode

    ''' <summary>
    ''' Adds a login user from the form's fields. It checks the input, rejects a duplicate name,
    ''' inserts the row through the sqldb connection and refreshes the user tree if that form is
    ''' open. The form closes only after a successful insert.
    ''' </summary>
    Sub AddUser(ByVal e As Foxtable.ControlEventArgs)
        Dim UserGroup, Pwd, Userid, UserName, UserCName As String
        UserName = e.Form.Controls("UserName").Value
        UserGroup = e.Form.Controls("UserGroup").Value
        Pwd = e.Form.Controls("PassWord").Value
        Userid = e.Form.Controls("userid").Value
        UserCName = e.Form.Controls("name").Value
        Dim cmd As New SQLCommand
        Dim dt As Foxtable.DataTable
        ' A blank password falls back to a fixed default, so an empty password is never stored;
        ' the default is encrypted like any other password.
        If Pwd = "" Then
            Pwd = "888"
        End If

        cmd.ConnectionName = "sqldb"
        ' Checks run in this order: name and group first, then the lawyer number. The first
        ' missing value shows its message and leaves the form open.
        If UserName = "" OrElse UserGroup = "" Then
            MessageBox.Show("请输入用户名和用户分组!", "提示", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        Else
            If Userid = "" Then
                MessageBox.Show("请选择律师编号!", "提示", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit Sub
            End If
            ' Because of Option Compare Text and the count query, the duplicate check blocks the
            ' insert when even one row already has this name.
            cmd.CommandText = " Select Count(*) From {Users} Where Name = ?"
            cmd.Parameters.Add("@Name", UserName)
            If cmd.ExecuteScalar > 0 Then
                MessageBox.Show("增加用户失败,存在同名用户!", "提示", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit Sub
            End If
            ' The same command object is reused, so the name parameter from the count query must
            ' be cleared before the five insert parameters are added.
            cmd.Parameters.Clear()
            ' The placeholders are filled in the order the parameters are added below, so that
            ' order must match the column list.
            cmd.CommandText = "Insert Into {Users} ([Name],[Group],[Password],[userid],[username]) Values (?,?,?,?,?)"
            cmd.Parameters.Add("@Name", UserName)
            cmd.Parameters.Add("@Group", UserGroup)
            ' Only the encrypted form of the password is written; RecoverPassword reverses it with
            ' DecryptText.
            cmd.Parameters.Add("@Password", EncryptText(Pwd, "<ENCRYPTION_KEY>", "<ENCRYPTION_IV>"))
            cmd.Parameters.Add("@userid", Userid)
            cmd.Parameters.Add("@username", UserCName)
            ' One affected row means success; any other count exits without closing the form.
            If cmd.ExecuteNonQuery = 1 Then
                If Forms.Item("用户管理").Opened Then
                    cmd.Parameters.Clear()
                    cmd.CommandText = "SELECT  * From {Users}"
                    dt = cmd.ExecuteReader
                    Dim Tree As Foxtable.WinForm.TreeView
                    Tree = Forms.Item("用户管理").Controls("TreeView1")
                    ' All users are read again and regrouped by the Group|Name path, giving group
                    ' nodes with user names beneath them.
                    Tree.BuildTree(dt, "Group|Name")
                End If
            Else
                Exit Sub
            End If
        End If
        e.Form.Close()
    End Sub

    ''' <summary>
    ''' Deletes the current workflow template row when there is one; nothing is saved here.
    ''' </summary>
    Sub DeleteWorkflowTemplate(ByVal e As Foxtable.ControlEventArgs)
            Dim row As Foxtable.Row
            row = Tables.Item("工作流程模板").Current
            If Not (row Is Nothing) Then
                row.Delete()
            End If

    End Sub

    ''' <summary>
    ''' Reloads invoices from the database for the date range picked on the form, then shows the
    ''' newest first.
    ''' </summary>
    Sub LoadInvoices(ByVal e As Foxtable.ControlEventArgs)
        Dim startdate, enddate As Date

        startdate = e.Form.Controls("DateTimePicker1").value
        enddate = e.Form.Controls("DateTimePicker2").value

        ' Both bounds are inclusive, so a range of one day loads that day's invoices.
        DataTables.Item("发票记录").LoadFilter = "发票日期>=#" & startdate & "# and 发票日期<=#" & enddate & "#"
        DataTables.Item("发票记录").Load()
        Tables.Item("发票记录").Sort = "发票日期 DESC"
    End Sub

    ''' <summary>
    ''' Copies a cause-of-action value from the clicked tree node's data row into the current case.
    ''' The column taken depends on node depth: level 1 reads 二级, level 2 reads 三级 and level 3 reads
    ''' 四级. Level 0 and deeper levels change nothing and leave the dropdown open.
    ''' </summary>
    Sub PickCaseCause(ByVal e As Foxtable.TreeViewEventArgs)
        '三级节点
        If e.Node.Level = 1 Then
            Dim row As Foxtable.Row = Tables.Item("案件信息").Current
            row.Item("案由分类") = e.Node.DataRow.Item("二级")
            e.Form.DropDownBox.Value = row.Item("案由分类")
            e.Form.DropDownBox.CloseDropdown()
        End If
        '四级节点
        If e.Node.Level = 2 Then
            Dim row As Foxtable.Row = Tables.Item("案件信息").Current
            row.Item("案由分类") = e.Node.DataRow.Item("三级")
            e.Form.DropDownBox.Value = row.Item("案由分类")
            e.Form.DropDownBox.CloseDropdown()
        End If
        '五级节点
        If e.Node.Level = 3 Then
            Dim row As Foxtable.Row = Tables.Item("案件信息").Current
            row.Item("案由分类") = e.Node.DataRow.Item("四级")
            e.Form.DropDownBox.Value = row.Item("案由分类")
            e.Form.DropDownBox.CloseDropdown()
        End If

    End Sub

    ''' <summary>
    ''' Copies lawfirm.mdb from the project folder into a folder the user picks. An existing backup
    ''' there is overwritten, and cancelling the dialog copies nothing.
    ''' </summary>
    Sub BackupDatabase(ByVal e As Foxtable.ControlEventArgs)
            Dim dialog As New FolderBrowserDialog
            dialog.Description = "选择备份文件存放的文件夹"
            If dialog.ShowDialog() = DialogResult.OK Then
                FileSys.CopyFile(ProjectPath & "lawfirm.mdb", System.IO.Path.Combine(dialog.SelectedPath, "lawfirm.mdb"), True)
                MessageBox.Show("备份完成!")
            End If

    End Sub

    ''' <summary>
    ''' Reject drops the current row's unsaved changes, so a row added but never saved is discarded
    ''' before the form closes.
    ''' </summary>
    Sub CancelSalesLeadEdit(ByVal e As Foxtable.ControlEventArgs)
        Dim row As Foxtable.Row
        row = Tables.Item("销售机会").Current

        '侦除新增记录
        row.Reject()

        '关闭当前窗体
        e.Form.Close()
    End Sub

    ''' <summary>
    ''' Builds the filter for the law library table from a keyword box and a type box.
    ''' </summary>
    Sub SearchLawLibrary(ByVal e As Foxtable.ControlEventArgs)
        Dim t1, t2, filter As String
        t1 = e.Form.Controls("TextBox1").text
        t2 = e.Form.Controls("ComboBox1").text

        ' Rows flagged as deleted are always excluded, whatever else is typed.
        filter = "delflag='false'"
        ' Single quotes are doubled so the keyword cannot end the quoted literal; O'Neil becomes
        ' O''Neil.
        t1 = Replace(t1, "'", "''")
        If t1 <> "" Then
            ' The keyword is matched against the subject and three keyword columns. The
            ' parentheses keep the OR group inside the AND with delflag.
            filter &= " and ([主题] like '%" & t1 & "%' or [关键词1] Like '%" & t1 & "%' or [关键词2] like '%" & t1 & "%' or [关键词3] like '%" & t1 & "%')"
        End If
        ' Both branches add the same condition, so the type is required whenever the combo box has
        ' text. For example, keyword 合同 with type 判例 gives: delflag='false' and ([主题] like '%合同%'
        ' or …) and [类型] = '判例'.
        If t2 <> "" And t1 <> "" Then
            filter &= " and [类型] = '" & t2 & "'"
        ElseIf t1 = "" And t2 <> "" Then
            filter &= " and [类型] = '" & t2 & "'"
        End If
        Tables.Item("案例法规库").Filter = filter
    End Sub

    ''' <summary>
    ''' Writes the work duration in minutes for the current work record, from its start and end
    ''' times.
    ''' </summary>
    Sub ComputeWorkDuration(ByVal e As Foxtable.ControlEventArgs)
        Dim kssj, jssj As DateTime

        kssj = Tables.Item("顾问单位.工作记录").Current.Item("开始时间")
        jssj = Tables.Item("顾问单位.工作记录").Current.Item("结束时间")

        ' The duration is written only when an end time exists. For example, 09:00 to 10:30 gives
        ' 90, and seconds give fractional minutes.
        If Not (Tables.Item("顾问单位.工作记录").Current.IsNull("结束时间")) Then
            Dim timespanhand As TimeSpan = jssj - kssj
            Tables.Item("顾问单位.工作记录").Current.Item("工作时长") = timespanhand.TotalMinutes
        End If
    End Sub

    ''' <summary>
    ''' Every row is checked before anything is saved. One blank group name aborts the whole save,
    ''' so no row is written.
    ''' </summary>
    Sub SaveGroups(ByVal e As Foxtable.ControlEventArgs)
        Dim R As Foxtable.Row
        For Each R In Tables.Item("分组管理_Table1").Rows
            If R.Item("gname") = "" Then
                System.Windows.Forms.MessageBox.Show("分组名不允许为空!")
                Exit Sub
            End If
        Next
        DataTables.Item("groups").Save()
        System.Windows.Forms.MessageBox.Show("用户分组保存成功!")
    End Sub

    Sub OpenClientAdvisoryReport(ByVal e As Foxtable.ControlEventArgs)

        Forms.Item("顾问报表").Open()

    End Sub

    ''' <summary>
    ''' Ticking a node unticks its parent and ticks its direct children. Grandchildren are not
    ''' visited.
    ''' </summary>
    Sub SelectUserDataNode(ByVal e As Foxtable.TreeViewEventArgs)
        Dim Node2 As Foxtable.WinForm.TreeNode

        If Not e.Node.ParentNode Is Nothing Then
            e.Node.ParentNode.Checked = False
        End If

        For Each Node2 In e.Node.Nodes
            Node2.Checked = True
        Next

    End Sub

    Sub SaveAdvisoryContracts(ByVal e As Foxtable.ControlEventArgs)

            DataTables.Item("顾问合同").Save()
            System.Windows.Forms.MessageBox.Show("保存成功!")

    End Sub

    Sub CancelLoanCaseEdit(ByVal e As Foxtable.ControlEventArgs)
            Dim row As Foxtable.Row
            row = Tables.Item("顾问单位.贷款案件").Current
            '侦除新增记录
            row.Reject()
            '关闭当前窗体
            e.Form.Close()


    End Sub

    ''' <summary>
    ''' The deletion is saved at once, so the category is removed from the database and not just
    ''' hidden.
    ''' </summary>
    Sub DeleteRegulationCategory(ByVal e As Foxtable.ControlEventArgs)
        With Tables.Item("法规库分类")
            If Not .Current Is Nothing Then
                .Current.Delete()
                DataTables.Item("法规库分类").Save()
            End If
        End With
    End Sub

    Sub CloseRegistration(ByVal e As Foxtable.ControlEventArgs)
        e.Form.Close()
    End Sub

    ''' <summary>
    ''' Once an entry's status is 已处理, two buttons are disabled and the row is locked, so the form
    ''' can no longer change it.
    ''' </summary>
    Sub LockProcessedFeeEntry(ByVal e As Foxtable.FormEventArgs)
        Dim row As Foxtable.Row = Tables.Item("律师信息.律师个人户").Current
        If row.Item("状态") = "已处理" Then
            e.Form.Controls("Button1").enabled = False
            e.Form.Controls("Button3").enabled = False
            row.Locked = True
        End If
    End Sub

    ''' <summary>
    ''' Moves to the next lawyer row only while the current row is newly added and not yet saved;
    ''' saved rows keep their position.
    ''' </summary>
    Sub NextLawyer(ByVal e As Foxtable.ControlEventArgs)
        With Tables.Item("律师信息")
            If Not .Current Is Nothing Then
                If .Current.DataRow.RowState = Foxtable.DataRowState.Added Then
                    .Position = .Position + 1
                End If
            End If
        End With
    End Sub

    Sub RejectLawyerCaseEdit(ByVal e As Foxtable.FormEventArgs)
        Dim row As Foxtable.Row
        row = Tables.Item("律师信息.案件信息").Current
        '侦除新增记录
        row.Reject()
    End Sub

    Sub SaveContactLog(ByVal e As Foxtable.ControlEventArgs)
        Tables.Item("销售机会.联系记录").Save()
    End Sub

    Sub SaveIncomeExpenseTypes(ByVal e As Foxtable.ControlEventArgs)
        DataTables.Item("收支类型").Save()
        MessageBox.Show("保存成功!")
    End Sub

    ''' <summary>
    ''' The template import button is shown only while the case edit form is open.
    ''' </summary>
    Sub ShowTemplateImportButton(ByVal e As Foxtable.FormEventArgs)
        If Forms("案件编辑").Opened Then
            e.Form.Controls("Button4").Visible = True
        Else
            e.Form.Controls("Button4").Visible = False
        End If
    End Sub

    Sub OpenCaseNumberSelection(ByVal e As Foxtable.ControlEventArgs)
        Dim row As Foxtable.Row = Tables.Item("案件信息").Current
        ' Both an empty string and a null lawyer count as missing, so the case number picker opens
        ' only after a lead lawyer is set.
        If row.Item("主办律师") = "" Or row.IsNull("主办律师") Then
            MessageBox.Show("请先选择【主办律师】")
        Else
            Forms("案号选择").Open()
        End If
    End Sub

    Sub OpenPasswordRecovery(ByVal e As Foxtable.ControlEventArgs)
        Forms("找回密码").Open()
    End Sub

    ''' <summary>
    ''' Deletes the current invoice only after the user answers Yes. The change is saved straight
    ''' away.
    ''' </summary>
    Sub DeleteInvoice(ByVal e As Foxtable.ControlEventArgs)
        Dim bak As DialogResult
        bak = MessageBox.Show("确定要删除当前数据?", "提示", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
        If bak = DialogResult.Yes Then
            With Tables.Item("发票记录")
                If Not .Current Is Nothing Then
                    .Current.Delete()
                    Tables.Item("发票记录").Save()
                End If
            End With
        End If
    End Sub

    ''' <summary>
    ''' Same loading pattern as LoadInvoices, applied to income and expense records by occurrence
    ''' date.
    ''' </summary>
    Sub LoadIncomeExpenseRecords(ByVal e As Foxtable.ControlEventArgs)
        Dim startdate, enddate As Date

        startdate = e.Form.Controls("DateTimePicker1").value
        enddate = e.Form.Controls("DateTimePicker2").value

        DataTables.Item("收支记录").LoadFilter = "发生日期>=#" & startdate & "# and 发生日期<=#" & enddate & "#"
        DataTables.Item("收支记录").Load()
        Tables.Item("收支记录").Sort = "发生日期 DESC"
    End Sub

    Sub RejectCaseEdit(ByVal e As Foxtable.FormEventArgs)
        Dim row As Foxtable.Row
        row = Tables.Item("案件信息").Current

        '侦除新增记录
        row.Reject()
    End Sub

    ''' <summary>
    ''' Detail rows are rejected before their parent fee entry, so unsaved commission lines are
    ''' discarded along with it.
    ''' </summary>
    Sub CancelLawyerFeeEntry(ByVal e As Foxtable.ControlEventArgs)
        Dim row, row1 As Foxtable.Row
        row = Tables.Item("律师信息.律师个人户").Current
        For Each row1 In Tables.Item("律师信息.律师个人户.提成明细").Rows
            '侦除新增记录
            row1.Reject()
        Next
        row.Reject()
        e.Form.Close()
    End Sub

    ''' <summary>
    ''' Unlike PickCaseCause, this only puts the node's text into the dropdown and writes no table
    ''' row.
    ''' </summary>
    Sub PickCaseCauseFilter(ByVal e As Foxtable.TreeViewEventArgs)
        e.Form.DropDownBox.Value = e.Node.Text
        e.Form.DropDownBox.CloseDropdown()
    End Sub

    ''' <summary>
    ''' Only the first open target form receives the lawyer, checked in this order: add user, change
    ''' user, then the lead editor. The picker closes even when none of them is open.
    ''' </summary>
    Sub SendSelectedLawyer(ByVal e As Foxtable.ControlEventArgs)
        '传递律师到增加用户窗体
        Dim row As Foxtable.Row
        row = Tables.Item("律师选择_Table1").Current
        If Forms.Item("增加用户").Opened Then
            Forms.Item("增加用户").Controls("userid").value = row.Item("律师编号")
            Forms.Item("增加用户").Controls("name").value = row.Item("姓名")
        ElseIf Forms.Item("更改用户").Opened Then
            Forms.Item("更改用户").Controls("userid").value = row.Item("律师编号")
            Forms.Item("更改用户").Controls("name").value = row.Item("姓名")
        ElseIf Forms.Item("案源编辑").Opened Then
            Tables.Item("销售机会").Current.Item("律师编号") = row.Item("律师编号")
            Tables.Item("销售机会").Current.Item("律师姓名") = row.Item("姓名")
        End If
        '关闭窗体
        e.Form.Close()
    End Sub

    Sub AddBusinessType(ByVal e As Foxtable.ControlEventArgs)
        With Tables.Item("业务类型")
            .AddNew()
        End With

    End Sub

    ''' <summary>
    ''' Checks the registration details against the reguser table and, on a match, emails a
    ''' password.
    ''' </summary>
    Sub RecoverPassword(ByVal e As Foxtable.ControlEventArgs)
        ' The password is taken from the first row of 用户, whatever the entered details are.
        Dim row As Foxtable.Row = Tables.Item("用户").Rows.Item(0)
        Dim pwd, rright, mail, lvsuo As String
        Dim rregname As String
        mail = e.Form.Controls("TextBox1").text
        lvsuo = e.Form.Controls("TextBox2").text
        ' The registered user name is read from config under a key built from "reguser" and the
        ' machine's ComputerId.
        rregname = Foxtable.ProjectConfig.GetConfigValue("reguser" & ComputerId, "")
        If mail = "" Then
            MessageBox.Show("请输入注册邮箱!")
            Exit Sub
        ElseIf lvsuo = "" Then
            MessageBox.Show("请输入注册律所!")
            Exit Sub
        End If

        pwd = row.Item("密码")
        pwd = DecryptText(pwd, "YOUR_ENCRYPTION_KEY", "YOUR_ENCRYPTION_KEY")
        ' 应用程序连接字符串(设置文件中的sqldb)
        rright = Foxtable.ProjectConfig.GetConfigValue("sqldb", "")
        ' Adds the sqldb connection from config only when it is missing, so a second call does not
        ' add it twice.
        If Not Connections.Contains("sqldb") Then
            Connections.Add("sqldb", rright)

        End If
        Dim sqlquery As New SQLCommand()
        sqlquery.ConnectionName = "sqldb"

        Dim Sender As Foxtable.MailSender
        sqlquery.CommandText = "select count(*) from reguser where username = ? and email = ? and lvsuo = ?"
        sqlquery.Parameters.Add("@username", rregname)
        sqlquery.Parameters.Add("@email", mail)
        sqlquery.Parameters.Add("@lvsuo", lvsuo)
        ' A match needs the user name, email and firm to agree on the same row.
        If sqlquery.ExecuteScalar > 0 Then
            Sender = New Foxtable.MailSender()

            '设置SMTP服务器地址
            Sender.Host = "smtp.163.com"
            '设置邮箱登录账户和密码(设置文件中的mailaccount和mailpassword)
            Sender.Account = Foxtable.ProjectConfig.GetConfigValue("mailaccount", "lawmail01")
            Sender.Password = Foxtable.ProjectConfig.GetConfigValue("mailpassword", "")

            '设置发件人和收件人
            Sender.From = "lawmail01@mail.example"
            Sender.To = mail

            '设置邮件标题和内容
            Sender.Title = "律之星找回密码邮件"
            Sender.Content = "您的密码是" & pwd & ",请进入系统后尽快修改!"

            '异步发送的用法
            Sender.SendAsync()
            ' This message appears once sending has started and does not confirm delivery.
            MessageBox.Show("验证成功,找回密码邮件已经发送,请注意查收!")
        Else
            MessageBox.Show("验证信息不正确,请重新输入!")
        End If


    End Sub

    ''' <summary>
    ''' Lists procedure records by procedure number, highest first.
    ''' </summary>
    Sub SortProcedureRecords(ByVal e As Foxtable.FormEventArgs)
        Tables.Item("律师信息.手续领取表").Sort = "手续编号 desc"
    End Sub

End Module
