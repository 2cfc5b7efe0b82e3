' Event handlers for a Foxtable law-practice project. Each Sub receives form or control event
' arguments, reads controls on e.Form, and works on project tables through Tables(...) and
' DataTables(...), or on the "sqldb" connection through SQLCommand. Some handlers work in pairs.
' OpenChangeUser fills the 更改用户 form before opening it. AddGroup and SaveGroupPermissions share
' TreeView1's check marks with the current row of 分组管理_Table1. The Cancel handlers reject pending
' edits before closing. Option Compare Text makes every string = and <> in this module
' case-insensitive, which also applies to checks like "admin" and "管理员".
Option Compare Text
Imports Microsoft.VisualBasic
Imports System
Imports System.Data
Imports System.Data.SqlTypes
Imports System.Text.RegularExpressions
Imports Foxtable
Imports System.Windows.Forms

Partial Public Module UserCode
    '自定义代码

    Public Sub ShowAnnualCaseStatistics(ByVal e As Foxtable.ControlEventArgs)
        ' Fills the statistics labels for the year chosen in ComboBox1. All four aggregates use
        ' the same 受理日期 range, from January 1 through December 31 of that year, so the figures
        ' always describe the same set of cases.
        Dim caseCount As Integer
        Dim subjectAmount, netFee As Double
        Dim startDate, endDate As Date
        Dim dt As Foxtable.DataTable = DataTables("案件信息")
        Dim agencyFee, taxes As Double
        Dim yearText As String = e.Form.Controls("ComboBox1").text
        ' The year text is implicitly converted to Integer here, so text that is not a number
        ' throws before any query runs.
        startDate = New Date(yearText, 1, 1)
        endDate = New Date(yearText, 12, 31)
        ' Each Date is concatenated into a #...# literal using its default string form, so the
        ' filter depends on the current culture's date format.
        caseCount = dt.Compute("Count(案件名称)", "受理日期>=#" & startDate & "# and 受理日期<=#" & endDate & "#")
        e.Form.Controls("Label7").text = caseCount & "件"
        subjectAmount = dt.Compute("Sum(标的额)", "受理日期>=#" & startDate & "# and 受理日期<=#" & endDate & "#")
        e.Form.Controls("Label8").text = subjectAmount & "元"
        agencyFee = dt.Compute("Sum(代理费)", "受理日期>=#" & startDate & "# and 受理日期<=#" & endDate & "#")
        e.Form.Controls("Label9").text = agencyFee & "元"
        taxes = dt.Compute("Sum(扣除税费)", "受理日期>=#" & startDate & "# and 受理日期<=#" & endDate & "#")
        e.Form.Controls("Label10").text = taxes & "元"
        ' The net figure is derived locally rather than queried. For example, 代理费 10000 minus 扣除税费
        ' 600 shows as "9400元".
        netFee = agencyFee - taxes
        e.Form.Controls("Label11").text = netFee & "元"
    End Sub

    Public Sub ShowComputerId(ByVal e As Foxtable.FormEventArgs)
        e.Form.Controls("TextBox1").Value = ComputerId
    End Sub

    ''' <summary>
    ''' Polls for a USB drive, presumably on each form timer tick. Polling continues while GetUPath
    ''' returns an empty string and stops once a drive list is found, because the timer is then
    ''' disabled.
    ''' </summary>
    Public Sub DetectUsbKey(ByVal e As Foxtable.FormEventArgs)
        Dim drives As String
        Dim cmb As WinForm.ComboBox = e.Form.Controls("ComboBox1")
        Dim txt As WinForm.TextBox = e.Form.Controls("TextBox3")
        ' A Static variable keeps its value across every call for the life of the process, even
        ' when the form is reopened. Index 0 is therefore auto-selected only the first time a
        ' drive list appears.
        Static driveSelected As Boolean
        drives = Functions.Execute("GetUPath", "")
        If drives <> "" Then
            cmb.ComboList = drives
            If Not driveSelected Then
                cmb.SelectedIndex = 0
                driveSelected = True
            End If
            ' GetUID is passed the drive currently chosen in the combo, so the ID shown follows
            ' the user's selection.
            txt.Value = Functions.Execute("GetUID", cmb.Value)
            e.Form.TimerEnabled = False
        Else
            txt.Value = "未检测到U盘!"
        End If
    End Sub

    Public Sub CloseAddUser(ByVal e As Foxtable.ControlEventArgs)
        e.Form.Close()
    End Sub

    Public Sub FilterUnsettledCases(ByVal e As Foxtable.FormEventArgs)
        ' The "is null" clause is needed because a null 结算状态 never equals '未结算'. Without it, cases
        ' whose settlement state was never set would be hidden.
        Tables("律师信息.案件信息").Filter = "结算状态='未结算' or 结算状态 is null"
    End Sub

    ''' <summary>
    ''' Builds the workbook cell by cell: column captions go in sheet row 0 and table row r goes in
    ''' sheet row r+1. Sheet columns line up with table column indexes, which is what lets the date
    ''' style be applied through Cols(name).Index below.
    ''' </summary>
    Public Sub ExportLoanCases(ByVal e As Foxtable.ControlEventArgs)
        Dim dlg As New SaveFileDialog
        dlg.Filter = "Excel文件|*.xls"
        If dlg.ShowDialog = DialogResult.OK Then
            Dim book As XLS.Book
            Dim tbl As Table = Tables("顾问单位.贷款案件")
            book = New XLS.Book
            Dim sheet As XLS.Sheet = book.Sheets(0)
            Dim dateStyle As XLS.Style = book.NewStyle()
            For col As Integer = 0 To tbl.Cols.Count - 1
                sheet(0, col).Value = tbl.Cols(col).Caption
            Next
            For r As Integer = 0 To tbl.Rows.Count - 1
                For col As Integer = 0 To tbl.Cols.Count - 1
                    sheet(r + 1, col).Value = tbl.Rows(r)(col)
                Next
            Next
            ' The style is set after filling and applies to the whole sheet column, header
            ' included. Both named columns must exist in the table, or Cols(name) fails.
            dateStyle.Format = "yyyy-MM-dd"
            sheet.Cols(tbl.Cols("传票开庭时间").Index).Style = dateStyle
            sheet.Cols(tbl.Cols("公告开庭时间").Index).Style = dateStyle
            book.Save(dlg.FileName)
        End If
    End Sub

    Public Sub DeleteMatterType(ByVal e As Foxtable.ControlEventArgs)
        With Tables("事务类型")
            If .Current IsNot Nothing Then
                .Current.Delete()
                ' Saving right after Delete makes the removal permanent at once, with no separate
                ' save step on the form.
                DataTables("事务类型").Save()
            End If
        End With
    End Sub

    Public Sub LoadConsultationRecords(ByVal e As Foxtable.ControlEventArgs)
        Dim startDate As Date = e.Form.Controls("DateTimePicker1").value
        Dim endDate As Date = e.Form.Controls("DateTimePicker2").value
        ' LoadFilter limits which rows are fetched from the backend. Load then replaces the loaded
        ' rows, so only consultations within the picked range, inclusive at both ends, remain in
        ' memory. The sort shows the newest first.
        DataTables("咨询记录").LoadFilter = "咨询时间>=#" & startDate & "# and 咨询时间<=#" & endDate & "#"
        DataTables("咨询记录").Load(True)
        Tables("咨询记录").Sort = "咨询时间 DESC"
    End Sub

    Public Sub CancelInvoiceEdit(ByVal e As Foxtable.ControlEventArgs)
        Dim r As Row = Tables("律师信息.发票记录").Current
        ' Reject reverts the current invoice row's unsaved edits, so closing through this button
        ' discards whatever the form changed.
        r.Reject()
        e.Form.Close()
    End Sub

    Public Sub ImportWorkflowTemplate(ByVal e As Foxtable.ControlEventArgs)
        Dim cmd As SQLCommand
        Dim dt As Foxtable.DataTable
        Dim templateId As Integer
        Dim dr As Foxtable.DataRow
        With Tables("工作流程模板")
            If .Current IsNot Nothing Then
                ' If no template row is current, templateId keeps its default of 0 and the query
                ' selects rows with 模板ID=0.
                templateId = .Current("_Identify")
            End If
        End With
        cmd = New SQLCommand
        cmd.ConnectionName = "sqldb"
        cmd.CommandText = "select * from {模板明细} where 模板ID=" & templateId & " order by [_Identify]"
        dt = cmd.ExecuteReader()
        If dt.DataRows.Count > 0 Then
            ' The details arrive ordered by _Identify, so the steps are appended in that order.
            ' AddNew makes the new row Current, which is why the next line writes through Current.
            ' The added rows are not saved here; the message tells the user to save.
            For Each dr In dt.DataRows
                Tables("案件信息.案件进展").AddNew()
                Tables("案件信息.案件进展").Current("案件进展") = dr("流程节点")
            Next
            MessageBox.Show("导入成功,可以进行编辑,保存!")
            e.Form.Close()
        Else
            MessageBox.Show("该模板没有流程节点,无法导入!")
        End If
    End Sub

    Public Sub InitLawLibrary(ByVal e As Foxtable.FormEventArgs)
        Dim fm As WinForm.FileManager
        Dim ftp As FTPClient
        Dim trv As WinForm.TreeView = e.Form.Controls("TreeView1")
        ' Builds the category tree from 法规库分类, grouped first by 上级 and then by 名称. A "显示所有行" node
        ' is then inserted at position 0, above every category.
        trv.BuildTree("法规库分类", "上级|名称")
        trv.Nodes.Insert("显示所有行", 0)
        ' The filter keeps only rows with no _Identify value, so the grid starts with no saved
        ' entries until the user picks a tree node.
        Tables("案例法规库").Filter = "[_Identify] is null"
        fm = e.Form.Controls("FileManager2")
        ftp = New FTPClient
        ' FTP settings come from the first row of ftpserver, so that table needs at least one row.
        ' DeleteEnabled False stops the file manager from deleting files on the server.
        ftp.Host = DataTables("ftpserver").DataRows(0)("server")
        ftp.Account = DataTables("ftpserver").DataRows(0)("loguser")
        ftp.Password = DataTables("ftpserver").DataRows(0)("pwd")
        ftp.RootDir = "\案例法规库"
        ftp.DeleteEnabled = False
        fm.FTPClient = ftp
    End Sub

    Public Sub OpenConflictSearch(ByVal e As Foxtable.ControlEventArgs)
        Forms("冲突检索").Open()
    End Sub

    Public Sub SaveGroupPermissions(ByVal e As Foxtable.ControlEventArgs)
        Dim qx As String
        Dim trv As WinForm.TreeView = e.Form.Controls("TreeView1")
        Dim nd As WinForm.TreeNode
        Dim item As String
        ' Collects each checked node below the root level as "parent|node,". For example, checked
        ' children B and C under menu A produce "A|B,A|C" after the trailing comma is trimmed.
        For Each nd In trv.AllNodes
            If nd.Checked AndAlso nd.Level <> 0 Then
                item = nd.ParentNode.Name & "|" & nd.Name & ","
                qx &= item
            End If
        Next
        ' When nothing is checked, qx stays Nothing, skips the trim, and is stored as Nothing.
        If qx IsNot Nothing AndAlso qx.Length > 0 Then
            qx = qx.Substring(0, qx.Length - 1)
        End If
        Tables("分组管理_Table1").Current("qx") = qx
        DataTables("groups").Save()
        MessageBox.Show("分组【" & Tables("分组管理_Table1").Current("gname") & "】的权限授权成功!")
    End Sub

    Public Sub InitGroupManagement(ByVal e As Foxtable.FormEventArgs)
        Dim trv As WinForm.TreeView = e.Form.Controls("TreeView1")
        ' Builds a two-level tree from menu (groups, then mname), which matches the parent|child
        ' pairs that SaveGroupPermissions writes. The qx column is hidden because it is edited
        ' through this tree, not the grid.
        trv.BuildTree("menu", "groups|mname")
        Tables("分组管理_Table1").Cols("qx").Visible = False
    End Sub

    Public Sub DeleteUser(ByVal e As Foxtable.ControlEventArgs)
        Dim nd As WinForm.TreeNode
        Dim trv As WinForm.TreeView = e.Form.Controls("TreeView1")
        nd = trv.SelectedNode
        If nd IsNot Nothing Then
            ' Level 0 nodes are groups and deeper nodes are users, so only a user node can be
            ' deleted. Selecting a group does nothing.
            If trv.SelectedNode.Level > 0 Then
                Dim cmd As SQLCommand
                Dim groupName As String
                Dim userName As String = trv.SelectedNode.Text
                If userName = "admin" Then
                    MessageBox.Show("管理员账号不允许删除!")
                Else
                    groupName = trv.SelectedNode.ParentNode.Text
                    cmd = New SQLCommand
                    cmd.ConnectionName = "sqldb"
                    ' The ? placeholders are bound by position, so the Name and Group parameters
                    ' must be added in this order. The record is deleted in the database first,
                    ' then the node is removed from the tree.
                    cmd.CommandText = "Delete From {Users} Where [Name] = ? and [Group] = ?"
                    cmd.Parameters.Add("@Name", userName)
                    cmd.Parameters.Add("@Group", groupName)
                    cmd.ExecuteNonQuery()
                    trv.SelectedNode.Delete()
                End If
            End If
        Else
            MessageBox.Show("请选择用户!")
        End If
    End Sub

    Public Sub OpenIncomeExpenseTypes(ByVal e As Foxtable.ControlEventArgs)
        Forms("收支类型").Open()
    End Sub

    Public Sub OpenAddUser(ByVal e As Foxtable.ControlEventArgs)
        Forms("增加用户").Open()
    End Sub

    Public Sub OpenChangeUser(ByVal e As Foxtable.ControlEventArgs)
        Dim nd As WinForm.TreeNode
        Dim trv As WinForm.TreeView = e.Form.Controls("TreeView1")
        nd = trv.SelectedNode
        If nd IsNot Nothing Then
            If trv.SelectedNode.Level > 0 Then
                ' Title and group text are set before Open so the 更改用户 form has them when it
                ' loads.
                Forms("更改用户").Text = "更改用户-" & nd.Text
                Forms("更改用户").Controls("TextBox1").Text = nd.ParentNode.Text
                Forms("更改用户").Open()
            End If
        Else
            MessageBox.Show("请选择用户!")
        End If
    End Sub

    Public Sub LoadUserNames(ByVal e As Foxtable.FormEventArgs)
        Dim cmb As WinForm.ComboBox
        Dim cmd As New SQLCommand
        cmb = e.Form.Controls("ComboBox1")
        cmd.ConnectionName = "sqldb"
        ' DISTINCT lists a user who belongs to several groups only once in the combo.
        cmd.CommandText = "SELECT DISTINCT Name From {Users}"
        Dim dt As Foxtable.DataTable = cmd.ExecuteReader()
        Dim dr As Foxtable.DataRow
        For Each dr In dt.DataRows
            cmb.Items.Add(dr("Name"))
        Next
    End Sub

    Public Sub CancelLawLibraryEdit(ByVal e As Foxtable.ControlEventArgs)
        Dim r As Row = Tables("案例法规库").Current
        r.Reject()
        e.Form.Close()
    End Sub

    Public Sub DeleteCaseProgress(ByVal e As Foxtable.ControlEventArgs)
        With Tables("案件信息.案件进展")
            If .Current IsNot Nothing Then
                .Current.Delete()
                ' Saves immediately after the delete, as DeleteMatterType does, so no separate
                ' save is needed.
                Tables("案件信息.案件进展").Save()
                MessageBox.Show("案件进展已删除!")
            End If
        End With
    End Sub

    Public Sub SaveInvoice(ByVal e As Foxtable.ControlEventArgs)
        ' The three required fields are checked in order, and only the first empty one is
        ' reported. Only the current row is saved, and the form closes only on success.
        If Tables("律师信息.发票记录").Current("案件编号") = "" Then
            MessageBox.Show("请输入【案件编号】")
        ElseIf Tables("律师信息.发票记录").Current("发票号") = "" Then
            MessageBox.Show("请输入【发票号】")
        ElseIf Tables("律师信息.发票记录").Current("收票人") = "" Then
            MessageBox.Show("请输入【收票人】")
        Else
            Tables("律师信息.发票记录").Current.Save()
            MessageBox.Show("保存成功!")
            e.Form.Close()
        End If
    End Sub

    Public Sub CheckRegistration(ByVal e As Foxtable.FormEventArgs)
        ' The registration key is "reguser" joined with this machine's ComputerId. An empty value
        ' means this computer has no registration, and the whole project exits.
        If ProjectConfig.GetConfigValue("reguser" & ComputerId, "") = "" Then
            Syscmd.Project.Exit()
        End If
    End Sub

    Public Sub CloseChangeUser(ByVal e As Foxtable.ControlEventArgs)
        e.Form.Close()
    End Sub

    Public Sub CancelInvoiceRecordEdit(ByVal e As Foxtable.ControlEventArgs)
        ' Does the same as CancelInvoiceEdit, but on the top-level 发票记录 table rather than the 律师信息
        ' relation table.
        Dim r As Row = Tables("发票记录").Current
        r.Reject()
        e.Form.Close()
    End Sub

    Public Sub InitAdvisoryReport(ByVal e As Foxtable.FormEventArgs)
        e.Form.Controls("Label1").text = "顾问单位:  " & Tables("顾问单位").Current("单位名称")
        ' Sets the default report range from January 1 of the current year through today.
        e.Form.Controls("DateTimePicker1").value = New Date(Date.Today.Year, 1, 1)
        e.Form.Controls("DateTimePicker2").value = Date.Today
    End Sub

    Public Sub NoAction(ByVal e As Foxtable.FormEventArgs)
    End Sub

    Public Sub PreventCloseWithUnsavedLawyer(ByVal e As Foxtable.FormEventArgs)
        ' Closing is cancelled while the current 律师信息 row is added, modified or deleted but not
        ' yet saved.
        If Tables("律师信息").Current IsNot Nothing AndAlso Tables("律师信息").Current.DataRow.RowState <> Foxtable.DataRowState.Unchanged Then
            e.Cancel = True
        End If
    End Sub

    Public Sub AddGroup(ByVal e As Foxtable.ControlEventArgs)
        ' The new group row becomes current. All check marks are then cleared so its permissions
        ' start empty, and the tree is expanded so every item can be ticked.
        Tables("分组管理_Table1").AddNew()
        Dim trv As WinForm.TreeView = e.Form.Controls("TreeView1")
        Dim nd As WinForm.TreeNode
        For Each nd In trv.AllNodes
            nd.Checked = False
        Next
        trv.ExpandAll()
    End Sub

    Public Sub DeleteGroup(ByVal e As Foxtable.ControlEventArgs)
        Dim cmd As SQLCommand
        Dim groupName As String = Tables("分组管理_Table1").Current("gname")
        ' The built-in 管理员 group is refused by name. Any other group is deleted only when no Users
        ' record refers to it. The deletion is not saved here.
        If groupName = "管理员" Then
            MessageBox.Show("管理员组为系统内置分组,不允许删除!")
        Else
            cmd = New SQLCommand
            cmd.ConnectionName = "sqldb"
            cmd.CommandText = "select count(*) from [Users] where [Group] = ?"
            cmd.Parameters.Add("@Group", groupName)
            If cmd.ExecuteScalar() > 0 Then
                MessageBox.Show("此分组下存在用户,不允许删除!")
            Else
                Tables("分组管理_Table1").Current.Delete()
            End If
        End If
    End Sub

    Public Sub InitCauseTree(ByVal e As Foxtable.FormEventArgs)
        Dim trv As WinForm.TreeView = e.Form.Controls("TreeView1")
        ' Builds a four-level cause tree from 一级 through 四级 of 案由分类.
        trv.BuildTree("案由分类", "一级|二级|三级|四级")
    End Sub

    Public Sub AddAcceptingAuthority(ByVal e As Foxtable.ControlEventArgs)
        Tables("受理机关").AddNew()
    End Sub

    Public Sub ExportCases(ByVal e As Foxtable.ControlEventArgs)
        Dim dlg As New SaveFileDialog
        dlg.Filter = "Excel文件|*.xls"
        If dlg.ShowDialog = DialogResult.OK Then
            ' Exporter writes the 案件信息 table to the chosen file in Excel format.
            Dim ex As New Exporter
            ex.Format = "Excel"
            ex.SourceTableName = "案件信息"
            ex.FilePath = dlg.FileName
            ex.Export()
        End If
    End Sub

    Public Sub OpenLawyerSelection(ByVal e As Foxtable.ControlEventArgs)
        Forms("律师选择").Open()
    End Sub

    Public Sub ShowCurrentUserName(ByVal e As Foxtable.FormEventArgs)
        Dim userName As String
        ' The first row of 用户 is taken as the signed-in user. ChangePassword reads the same row.
        Dim r As Row = Tables("用户").Rows(0)
        userName = r("用户名")
        e.Form.Controls("TextBox1").text = userName
    End Sub

    Public Sub ChangePassword(ByVal e As Foxtable.ControlEventArgs)
        Dim oldPassword As String = e.Form.Controls("TextBox1").text
        Dim newPassword As String = e.Form.Controls("TextBox2").text
        Dim confirmPassword As String = e.Form.Controls("TextBox3").text
        Dim r As Row = Tables("用户").Rows(0)
        ' The typed old password goes through the same EncryptText call as stored passwords, so it
        ' can be compared directly with the stored 密码. The new and confirm fields are compared
        ' only after this check passes.
        oldPassword = EncryptText(oldPassword, "YOUR_ENCRYPTION_KEY", "YOUR_ENCRYPTION_KEY")
        If oldPassword = r("密码") Then
            If newPassword <> confirmPassword Then
                MessageBox.Show("两次输入的密码不一样,请重新输入!")
            Else
                newPassword = EncryptText(newPassword, "YOUR_ENCRYPTION_KEY", "YOUR_ENCRYPTION_KEY")
                ' The new password is stored encrypted and saved for this row alone before the
                ' form closes.
                r("密码") = newPassword
                r.Save()
                MessageBox.Show("修改密码成功!")
                e.Form.Close()
            End If
        Else
            MessageBox.Show("原密码错误,请重新输入!")
        End If
    End Sub

    Public Sub DeleteCase(ByVal e As Foxtable.ControlEventArgs)
        Dim answer As DialogResult
        Dim tbl As Table = Tables("律师信息.案件信息")
        If tbl.Current IsNot Nothing Then
            ' Asks for confirmation before deleting. The deleted row is not saved in this handler.
            answer = MessageBox.Show("你确定要【删除】当前案件?", "提示", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
            If answer = DialogResult.Yes Then
                Dim r As Row = tbl.Current
                r.Delete()
            End If
        End If
    End Sub

    Public Sub CloseChangePassword(ByVal e As Foxtable.ControlEventArgs)
        e.Form.Close()
    End Sub

    Public Sub OpenAdvisoryReport(ByVal e As Foxtable.ControlEventArgs)
        Forms("顾问报表").Open()
    End Sub

    Public Sub CloseAdvisoryReport(ByVal e As Foxtable.ControlEventArgs)
        e.Form.Close()
    End Sub

    Public Sub ExportAdvisoryReport(ByVal e As Foxtable.ControlEventArgs)
        Dim dlg As New SaveFileDialog
        dlg.Filter = "Excel文件|*.xls"
        If dlg.ShowDialog = DialogResult.OK Then
            Dim book As XLS.Book
            ' Follows the same cell-by-cell layout as ExportLoanCases, with captions in row 0 and
            ' data from row 1, but applies no date formatting.
            Dim tbl As Table = Tables("顾问报表_Table2")
            book = New XLS.Book
            Dim sheet As XLS.Sheet = book.Sheets(0)
            Dim cellStyle As XLS.Style = book.NewStyle()
            For col As Integer = 0 To tbl.Cols.Count - 1
                sheet(0, col).Value = tbl.Cols(col).Caption
            Next
            For r As Integer = 0 To tbl.Rows.Count - 1
                For col As Integer = 0 To tbl.Cols.Count - 1
                    sheet(r + 1, col).Value = tbl.Rows(r)(col)
                Next
            Next
            book.Save(dlg.FileName)
        End If
    End Sub

End Module
