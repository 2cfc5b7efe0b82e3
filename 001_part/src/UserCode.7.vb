' Event handlers for a Foxtable law-office application: each one validates, saves, deletes,
' filters or opens data behind a form control or form event, working on named tables and form
' controls. Most handlers act on the current row of a Foxtable table, so they depend on the row
' the user selected before the event fires. Several pairs share state: the regulation category
' tree is built with two levels that the tree-click filter relies on, and the server settings are
' read from and written back to the same project config keys. Option Compare Text makes the string
' comparisons below case-insensitive.
Option Compare Text

Imports System.Environment
Imports System.Drawing.Printing
Imports System.Data.OleDb
Imports System
Imports Foxtable

Partial Public Module UserCode

    '用户代码在此处编写
    Public Sub SaveBusinessTypes(ByVal e As Foxtable.ControlEventArgs)
        '验证名称是否为空
        For Each row As Foxtable.DataRow In DataTables("业务类型").DataRows
            ' The first row with an empty name stops the handler before Save, so none of the
            ' table's pending changes are written.
            If row("业务名称") = "" Then
                MessageBox.Show("名称不允许为空!")
                Return
            End If
        Next

        ' Saving the whole DataTable commits every pending change in 业务类型, not just the current
        ' row.
        DataTables("业务类型").Save()
        MessageBox.Show("保存成功!")
    End Sub

    Public Sub InitIncomeExpenseStatistics(ByVal e As Foxtable.FormEventArgs)
        '窗体加载代码写在此处,请不要修改或删除本行文字!

        '默认开始日期为当年第一天，结束日期为今天
        e.Form.Controls("DateTimePicker1").value = New Date(System.DateTime.Today.Year, 1, 1) '开始日期
        ' The pickers default to the range from January 1 of the current year to today.
        e.Form.Controls("DateTimePicker2").value = System.DateTime.Today '结束日期
        '收支查询结果
        Dim sdate As Date = e.Form.Controls("DateTimePicker1").value
        ' Reading the values back from the pickers keeps the load filter identical to what the
        ' form shows.
        Dim edate As Date = e.Form.Controls("DateTimePicker2").value

        ' Both bounds use >= and <=, so records on the start and end dates are included.
        DataTables("收支记录").LoadFilter = "发生日期>=#" & sdate & "# and 发生日期<=#" & edate & "#"
        DataTables("收支记录").Load(True, Nothing)
        ' Newest records are listed first.
        Tables("收支记录").Sort = "发生日期 DESC"

    End Sub

    Public Sub CancelConsultationEdit(ByVal e As Foxtable.ControlEventArgs)
        Dim Row As Foxtable.Row = Tables("咨询记录").Current
        ' Discards the unsaved edits on the current consultation row before closing, so nothing
        ' from the form is kept.
        Row.Reject()
        e.Form.Close()
    End Sub

    Public Sub FilterCasesByClientOnEnter(ByVal e As Foxtable.ControlKeyEventArgs)
        '控件键盘按键事件代码写在此处,请不要修改或删除本行文字!

        '在窗体内为按文本框中的【当事人】筛选【案件信息】
        If e.KeyCode = Keys.Enter Then
            ' Only the Enter key applies the filter; other keys leave it unchanged. Single quotes
            ' are doubled, so a name like O'Neil becomes O''Neil and stays inside the quoted
            ' literal. The % on both sides matches the text anywhere in 当事人.
            Tables("案件选择_Table1").Filter = "当事人 like '%" & CStr(e.Form.Controls("TextBox1").text).Replace("'", "''") & "%'"
        End If

    End Sub

    Public Sub InitRegulationCategoryTree(ByVal e As Foxtable.FormEventArgs)

        Dim tView As Foxtable.WinForm.TreeView = e.Form.Controls("TreeView1")
        ' The tree is grouped first by 上级 and then by 名称, so level-0 nodes are 上级 values and
        ' level-1 nodes are 名称 values, which FilterLawLibraryByCategory relies on.
        tView.BuildTree("法规库分类", "上级|名称", "", "")

    End Sub

    Public Sub SaveCaseProgress(ByVal e As Foxtable.ControlEventArgs)
        '验证案件进展是否为空
        For Each row As Foxtable.Row In Tables("案件信息.案件进展").Rows
            ' Checks each row of the related 案件进展 table; the first empty entry aborts the save.
            If row("案件进展") = "" Then
                MessageBox.Show("案件进展不允许为空!")
                Return
            End If
        Next

        Tables("案件信息.案件进展").Save()
        MessageBox.Show("保存成功!")
    End Sub

    Public Sub AddContactLog(ByVal e As Foxtable.ControlEventArgs)
        Tables("销售机会.联系记录").AddNew()
        ' AddNew makes the new row current, so the date is written to the row that was just added.
        Tables("销售机会.联系记录").Current("联系日期") = Date.Today
    End Sub

    Public Sub DeleteClientParty(ByVal e As Foxtable.ControlEventArgs)
        Dim t As Foxtable.Table = Tables("案件信息.当事人信息")
        If t.Current IsNot Nothing Then
            t.Current.Delete()
            ' Saving straight after the delete makes the removal permanent without a separate save
            ' step.
            Tables("案件信息.当事人信息").Save()
        End If
        t = Nothing
    End Sub

    Public Sub OpenLawyerPersonalPage(ByVal e As Foxtable.ControlEventArgs)
        If Tables("律师信息").Current IsNot Nothing Then
            Forms("律师个人页").Open()
        Else
            MessageBox.Show("请选择一位律师")
        End If
    End Sub

    Public Sub AddIncomeExpenseType(ByVal e As Foxtable.ControlEventArgs)
        Tables("收支类型").AddNew()
    End Sub

    Public Sub DeleteAcceptingAuthority(ByVal e As Foxtable.ControlEventArgs)
        Dim t As Foxtable.Table = Tables("受理机关")
        If t.Current IsNot Nothing Then
            t.Current.Delete()
            ' Saving the whole DataTable also commits any other pending edits in 受理机关.
            DataTables("受理机关").Save()
        End If
        t = Nothing
    End Sub

    Public Sub AyBXLWOzbpPzOFVSO(ByVal e As Foxtable.FormEventArgs)
        '校验软件是否已注册,如果已注册，则修改窗体标题
        Dim regflag As String = OO_00oOO.Functions.Execute("checkreg")
        ' Only the value "1" changes the title; any other result leaves the 关于 form title
        ' unchanged.
        If regflag = "1" Then
            OO_00oOO.Forms("关于").Text = "关于(软件已注册)"
        End If

    End Sub

    Public Sub FilterLawLibraryByCategory(ByVal e As Foxtable.TreeViewEventArgs)
        '案例法规库按分类进行筛选
        Dim Filter As String
        Dim Row As Foxtable.DataRow = e.Node.DataRow
        ' For the 显示所有行 node, and for nodes at levels 0 and 2, Filter is never assigned, and that
        ' unassigned value is what gets applied to the table.
        If e.Node.Text <> "显示所有行" Then
            Select Case e.Node.Level
                Case 0
                    '顶级
                Case 1
                    ' A level-1 node holds a category 名称 (see InitRegulationCategoryTree), so the
                    ' library is filtered to rows whose 分类 equals that name.
                    Filter = "[分类] = '" & Row("名称") & "'"
                Case 2
                    '二级
            End Select
        End If
        Tables("案例法规库").Filter = Filter
    End Sub

    Public Sub SaveEditedClientContracts(ByVal e As Foxtable.ControlEventArgs)
        DataTables("顾问合同").Save()
        MessageBox.Show("保存成功!")
    End Sub

    Public Sub OpenUserDataPermission(ByVal e As Foxtable.ControlEventArgs)
        Dim t As Foxtable.WinForm.TreeView = e.Form.Controls("TreeView1")
        Dim tnode As Foxtable.WinForm.TreeNode = t.SelectedNode
        If tnode IsNot Nothing Then
            '判断选节点等级
            If t.SelectedNode.Level > 0 Then
                Forms("数据权限").Open()
            End If
        Else
            MessageBox.Show("请选择用户!")
        End If
    End Sub

    Public Sub SaveWorkRecord(ByVal e As Foxtable.ControlEventArgs)
        Dim stype As String = e.Form.Controls("ComboBox1").text '事务类型
        Dim scontent As String = e.Form.Controls("TextBox3").text '工作内容
        ' The checks read the combo box and text box, not the row, and report only the first
        ' missing field.
        If stype = "" Then
            MessageBox.Show("请选择【事务类型】!")
        ElseIf scontent = "" Then
            MessageBox.Show("请输入【工作内容】!")
        Else
            ' Only the current work-record row is saved.
            Tables("顾问单位.工作记录").Current.Save()
            MessageBox.Show("保存成功!")
            e.Form.Close()
        End If
    End Sub

    Public Sub AddClientParty(ByVal e As Foxtable.ControlEventArgs)
        Tables("案件信息.当事人信息").AddNew()
    End Sub

    Public Sub OpenLawyerManagement(ByVal e As Foxtable.ControlEventArgs)
        Forms("律师信息").Open()
        ' MainTable is switched after the form opens, so the lawyer table becomes the main table.
        MainTable = Tables("律师信息")
    End Sub

    Public Sub SaveInvoiceRecord(ByVal e As Foxtable.ControlEventArgs)

        ' 发票号 is checked before 收票人, and the form stays open until both are filled.
        If Tables("发票记录").Current.Item("发票号") = "" Then
            MessageBox.Show("请输入【发票号】")
        ElseIf Tables("发票记录").Current.Item("收票人") = "" Then
            MessageBox.Show("请输入【收票人】")
        Else
            Tables("发票记录").Current.Save()
            MessageBox.Show("保存成功!")
            e.Form.Close()
        End If

    End Sub

    Public Sub OpenLeadLawyerSelection(ByVal e As Foxtable.ControlEventArgs)
        Forms("律师选择").Open()
    End Sub

    Public Sub DeleteContactLog(ByVal e As Foxtable.ControlEventArgs)

        Dim result As DialogResult = MessageBox.Show("确定要删除当前数据?", "提示", MessageBoxButtons.YesNo, MessageBoxIcon.Question)

        ' Choosing No leaves the row and the table untouched.
        If result = DialogResult.Yes Then
            Dim t As Foxtable.Table = Tables("销售机会.联系记录")
            If t.Current IsNot Nothing Then
                t.Current.Delete()
                Tables("销售机会.联系记录").Save()
            End If
            t = Nothing
        End If

    End Sub

    Public Sub CancelIncomeExpenseEdit(ByVal e As Foxtable.ControlEventArgs)
        Dim Row As Foxtable.Row = Tables("收支记录").Current
        Row.Reject()
        e.Form.Close()
    End Sub

    Public Sub QueryIncomeExpenseStatistics(ByVal e As Foxtable.ControlEventArgs)
        Dim StartDate As Date = e.Form.Controls("DateTimePicker1").value    '开始日期
        Dim EndDate As Date = e.Form.Controls("DateTimePicker2").value   '结束日期

        Dim builder As New Foxtable.SQlCrossTableBuilder("统计表1", "收支记录")

        ' The cross table is built from the 收支记录 table through the "sqldb" connection.
        builder.ConnectionName = "sqldb"

        '横向分组为 收支类型
        builder.HGroups.AddDef("收支类型")

        '纵向分组为按发生日期年分组，再按月份分组
        builder.VGroups.AddDef("发生日期", Foxtable.DateGroupEnum.Year, "{0}年")
        ' Rows are grouped by year and then by month, so one year's data becomes up to twelve
        ' month rows under that year.
        builder.VGroups.AddDef("发生日期", "{0}月")

        '汇总列
        builder.Totals.AddDef("收入金额", False)
        ' Columns come from each 收支类型 value, with income and expense amounts totaled under each.
        builder.Totals.AddDef("支出金额", False)

        builder.HorizontalTotal = True
        ' Adds total rows and total columns to the result.
        builder.VerticalTotal = True

        '筛选条件
        builder.Filter = "发生日期>=#" & StartDate & "# and 发生日期<=#" & EndDate & "#"

        '将数据源填入子窗体中的表控件
        Tables("收支统计_Table1").DataSource = builder.BuildDataSource()

    End Sub

    Public Sub ShowServerSettings(ByVal e As Foxtable.FormEventArgs)
        '查找config文件,读取数据库连接信息
        Dim server As String '服务器名称
        Dim serverport As String '数据库端口
        ' When a key is missing, the default "" keeps the text box's existing text.
        server = ProjectConfig.GetConfigValue("server", "") '默认值是"",如果config中没有server节点的话,返回默认值""
        serverport = ProjectConfig.GetConfigValue("serverport", "") '默认值是"",如果config中没有serverport节点的话,返回默认值""

        If server <> "" Then
            e.Form.Controls("TextBox1").text = server
        End If

        If serverport <> "" Then
            e.Form.Controls("TextBox2").text = serverport
        End If

    End Sub

    Public Sub DeletePreservation(ByVal e As Foxtable.ControlEventArgs)
        Dim result As DialogResult = MessageBox.Show("确定要删除当前数据?", "提示", MessageBoxButtons.YesNo, MessageBoxIcon.Question)

        If result = DialogResult.Yes Then
            Dim t As Foxtable.Table = Tables("案件信息.保全信息")
            If t.Current IsNot Nothing Then
                t.Current.Delete()
                t.Save()
            End If
            t = Nothing
        End If

    End Sub

    Public Sub A9BwoOyf9ZFUP0JCm(ByVal e As Foxtable.ControlEventArgs)
        '允许用户输入正式注册码或试用注册码，如果注册码有效，则关闭窗体
        Dim cid As String
        Dim uid As String
        Dim uname As String
        Dim rcode2 As String '试用注册码
        Dim rcode As String '正式注册码
        Dim pcode As String '计算中间变量

        rcode = e.Form.Controls("TextBox2").text
        rcode2 = e.Form.Controls("TextBox4").text
        cid = OO_00oOO.ComputerId
        uid = e.Form.Controls("TextBox3").text
        Dim row As Foxtable.Row = OO_00oOO.Tables("用户").Rows(0)
        uname = row("用户名")
        If rcode <> "" Then
            ' A formal code passes only if DecryptText turns it back into this computer's
            ' ComputerId, so each code fits a single machine. A formal code is checked first, so
            ' if both boxes are filled the trial code is ignored.
            pcode = DecryptText(e.Form.Controls("TextBox2").text, "REGISTRATION_KEY_PLACEHOLDER", "REGISTRATION_KEY_PLACEHOLDER")
            If pcode = cid Then
                '再次更新用户表,更新注册码，注册类型
                row("cid") = cid
                row("rcode") = rcode
                row("rtype") = "1"
                OO_00oOO.DataTables("用户").Save()
                MessageBox.Show("注册成功!请重新登录系统.")
                e.Form.Close()
            Else
                MessageBox.Show("注册码不正确,请重新输入!")
            End If

        ElseIf rcode2 <> "" Then
            ' A trial code must decrypt to the user id typed on the form followed by the stored
            ' user name. The empty check stops a blank id and name from matching.
            pcode = uid & uname
            If pcode <> "" AndAlso DecryptText(rcode2, "REGISTRATION_KEY_PLACEHOLDER", "REGISTRATION_KEY_PLACEHOLDER") = pcode Then
                row("uid") = uid
                row("rcode") = rcode2
                row("rtype") = "2"
                OO_00oOO.DataTables("用户").Save()
                MessageBox.Show("注册成功!请重新登录系统")
                e.Form.Close()
            Else
                MessageBox.Show("注册码不正确,请重新输入!")
            End If
        End If
    End Sub

    Public Sub FilterCases(ByVal e As Foxtable.ControlEventArgs)
        Dim caseName As String
        Dim caseNo As String
        Dim ayear As String = e.Form.Controls("ComboBox1").text

        Dim cause As String = e.Form.Controls("DropBox1").text
        Dim caseStatus As String = e.Form.Controls("ComboBox2").text
        Dim filter As String

        caseName = e.Form.Controls("TextBox11").text
        caseNo = e.Form.Controls("TextBox14").text

        If caseName <> "" Then
            ' Every clause starts with "and ", and the leading one is stripped below.
            filter = filter + "and [案件名称] Like '%" + caseName.Replace("'", "''") + "%' "
        End If

        If caseNo <> "" Then
            filter = filter + "and [案号] Like '%" + caseNo.Replace("'", "''") + "%' "
        End If

        If ayear <> "" Then
            Dim startdate As New Date(CInt(ayear), 1, 1)
            Dim enddate As New Date(CInt(ayear), 12, 31)

            ' A year value of Y gives the range from January 1 to December 31 of year Y, both ends
            ' included.
            filter = filter + "and 受理日期 >= '" & startdate & "' And 受理日期 <= '" & enddate & "' "
        End If

        If cause <> "" Then
            filter = filter + "and [案由分类] Like '%" + cause.Replace("'", "''") + "%' "
        End If

        If caseStatus <> "" Then
            ' The case status selected in ComboBox2 is matched against the 扩展1 column.
            filter = filter + "and [扩展1] Like '%" + caseStatus.Replace("'", "''") + "%' "
        End If

        If filter <> "" Then
            ' Substring(3) removes the leading "and". For example, "and [案号] Like '%12%' " becomes
            ' " [案号] Like '%12%' ".
            Tables("案件信息").Filter = filter.Substring(3, filter.Length - 3)
        Else
            ' With no criteria entered, the filter is cleared and all cases are shown.
            Tables("案件信息").Filter = ""
        End If

    End Sub

    Public Sub CancelLawyerAccountEntry(ByVal e As Foxtable.ControlEventArgs)
        Dim Row As Foxtable.Row = Tables("律师信息.律师个人户").Current
        Row.Reject()
        e.Form.Close()
    End Sub

    Public Sub OpenTemplateEditor(ByVal e As Foxtable.ControlEventArgs)
        Forms("模板编辑").Open()
    End Sub

    Public Sub LockProcessedAccountEntry(ByVal e As Foxtable.FormEventArgs)
        Dim Row As Foxtable.Row = Tables("律师信息.律师个人户").Current
        ' A processed entry gets its two buttons disabled and its row locked, so it cannot be
        ' edited from this form.
        If Row("状态") = "已处理" Then
            e.Form.Controls("Button1").enabled = False
            e.Form.Controls("Button3").enabled = False
            Row.Locked = True
        End If
    End Sub

    Public Sub SaveServerSettings(ByVal e As Foxtable.ControlEventArgs)
        ProjectConfig.SaveConfigValue("server", e.Form.Controls("TextBox1").text)
        ' Both values are written even when empty, which overwrites any earlier setting.
        ProjectConfig.SaveConfigValue("serverport", e.Form.Controls("TextBox2").text)
        MessageBox.Show("保存成功!")

        e.Form.Close()

    End Sub

End Module
