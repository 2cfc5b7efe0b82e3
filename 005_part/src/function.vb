' Adds schema upgrades, serial-number generators, pass-through SQL helpers, USB drive lookups and
' a registration check, all invoked by name through Functions.Execute with an Args array. Option
' Compare Text makes every string =, > and Like in the module case-insensitive, so "aj" selects
' the same branch as "AJ". At startup, OnCreateMainForm opens the project and runs the two schema
' upgrades in order before the login form appears. Each upgrade is gated by a flag row in the
' {update} table on the "update" connection and clears that flag only after its ADOX work
' finishes.
Option Compare Text
Imports System
Imports Microsoft.VisualBasic
Imports System.Xml.XPath
Imports System.Data.OleDb
Imports Foxtable
Imports 律师事务所管理系统单机版.Public

Public Module UserCode
    ''' <summary>
    ''' Runs only while updateflag is "1". If a column add throws, Finally still closes the builder,
    ''' but the flag reset is skipped, so the upgrade is retried on the next start.
    ''' </summary>
    Function UpgradeSchema(ByVal Args() As Object)
        Dim cm As New SQLCommand
        cm.ConnectionName = "update"
        cm.CommandText = "select updateflag from {update}"
        Dim s1 As String = cm.ExecuteScalar
        If s1 = "1" Then
            Dim builder As ADOXBuilder
            builder = New ADOXBuilder("lawyer")
            builder.Open()
            Try
                Dim t As ADOXTable
                t = builder.Tables("案件信息")
                ' Only 案由分类 is checked; when it exists, the other four columns are assumed to
                ' exist as well.
                If Not DataTables("案件信息").DataCols.Contains("案由分类") Then
                    t.AddColumn("案由分类", ADOXType.Char, 50)
                    t.AddColumn("案号", ADOXType.Char, 50)
                    t.AddColumn("扩展1", ADOXType.Char, 20)
                    t.AddColumn("扩展2", ADOXType.Char, 20)
                    t.AddColumn("扩展3", ADOXType.Char, 20)
                End If
                t = Nothing
                ' The check looks at loaded DataTables, not the database, and the presence of one
                ' table decides whether both tables are created.
                If Not DataTables.Contains("工作流程模板") Then
                    Dim newtable = builder.NewTable("工作流程模板")
                    With newtable
                        .AddColumn("模板名称", ADOXType.Char, 30)
                        .AddColumn("说明", ADOXType.Char, 200)
                    End With
                    builder.AddTable(newtable, True, True)

                    newtable = builder.NewTable("模板明细")
                    With newtable
                        .AddColumn("模板ID", ADOXType.Int, 16)
                        .AddColumn("流程节点", ADOXType.Char, 30)
                        .AddColumn("顺序", ADOXType.Char, 16)
                    End With
                    builder.AddTable(newtable, True, True)
                End If

            Finally
                builder.Close()
            End Try
            ' The flag is cleared only after the builder is closed, so a successful upgrade is not
            ' repeated. The project then exits instead of continuing with the old schema loaded.
            cm.CommandText = "update {update} set updateflag='0'"
            cm.ExecuteNonQuery()
            Syscmd.Project.Exit()
        End If
    End Function

    ''' <summary>
    ''' Same gate-then-clear pattern as UpgradeSchema, but it reads and clears only the row whose
    ''' type is 'add'.
    ''' </summary>
    Function AddWorkflowTables(ByVal Args() As Object)
        Dim cm As New SQLCommand
        cm.ConnectionName = "update"
        cm.CommandText = "select updateflag from {update} where type='add'"
        Dim s1 As String = cm.ExecuteScalar
        If s1 = "1" Then
            Dim builder As ADOXBuilder
            builder = New ADOXBuilder("lawyer")
            builder.Open()
            Try
                ' Table names come from the lawyer connection itself, so a table that exists in
                ' the database but is not loaded still counts as present.
                Dim tableList As List(Of String) = Connections("lawyer").GetTableNames
                If Not tableList.Contains("工作流程模板") Then
                    Dim newtable = builder.NewTable("工作流程模板")
                    With newtable
                        .AddColumn("模板名称", ADOXType.Char, 30)
                        .AddColumn("说明", ADOXType.Char, 200)
                    End With
                    builder.AddTable(newtable, True, True)

                    newtable = builder.NewTable("模板明细")
                    With newtable
                        .AddColumn("模板ID", ADOXType.Int, 16)
                        .AddColumn("流程节点", ADOXType.Char, 30)
                        .AddColumn("顺序", ADOXType.Char, 16)
                    End With
                    builder.AddTable(newtable, True, True)
                End If

            Finally
                builder.Close()
            End Try
            cm.CommandText = "update {update} set updateflag='0' where type='add'"
            cm.ExecuteNonQuery()
            Syscmd.Project.Exit()
        End If
    End Function
    
    ''' <summary>
    ''' Args(0) selects the prefix. On any failure it returns "w"; callers must test for that value.
    ''' A prefix other than AJ or GW returns the never-assigned s1.
    ''' </summary>
    Function GetServerNumber(ByVal Args() As Object)
        Dim s1 As String
        Dim s As String = Args(0)
        '自动生成编号
        If Not QQClient.Ready Then
            PopMessage("QQClient未启动,无法生成编号!", "提示")
            Return "w"
        End If
        '案件编号
        If s = "AJ" Then
            Dim s2 As String '案件编号
            Dim n As Integer
            Dim ss As String
            s2 = "AJ" & Format(Date.Today, "yyyyMM")
            ' The key is the prefix plus year and month, wrapped in :a…a:, and the server replies
            ' with the next sequence number as text. A reply of "7" yields "AJ", then yyyyMM, then
            ' "0007".
            ss = QQClient.SendWait(":a" & s2 & "a:")
            ' An empty or missing reply fails this test and is reported as no response. A
            ' non-numeric reply is shown to the user as a server error.
            If ss > "" Then
                If Integer.TryParse(ss, n) Then
                    s1 = s2 + Format(n, "0000")
                Else
                    PopMessage("服务器返回错误信息:" & ss, "提示")
                    Return "w"
                End If
            Else
                PopMessage("服务器无响应,无法生成编号!", "提示")
                Return "w"
            End If
        End If
        '个人户账户编号
        If s = "GW" Then
            Dim s2 As String '账户编号
            Dim n As Integer
            Dim ss As String
            s2 = "GW" & Format(Date.Today, "yyyyMM")
            ' Same exchange as the AJ branch, but wrapped in :g…g:, so the server keeps a separate
            ' counter for this prefix.
            ss = QQClient.SendWait(":g" & s2 & "g:")
            If ss > "" Then
                If Integer.TryParse(ss, n) Then
                    s1 = s2 + Format(n, "0000")
                Else
                    PopMessage("服务器返回错误信息:" & ss, "提示")
                    Return "w"
                End If
            Else
                PopMessage("服务器无响应,无法生成编号!", "提示")
                Return "w"
            End If
        End If
        Return s1
    End Function
    ''' <summary>
    ''' Args(0) is the connection name and Args(1) the SQL; the result is the ExecuteNonQuery return
    ''' value.
    ''' </summary>
    Function ExecuteOuterCommand(ByVal Args() As Object)
        Dim cn As Object = Args(0)
        Dim sql As Object = Args(1)
        Dim cmo As New SQLCommand
        cmo.ConnectionName = cn
        cmo.CommandText = sql
        Return cmo.ExecuteNonQuery
    End Function
    Function GetOuterValue(ByVal Args() As Object)
        Dim cn As Object = Args(0)
        Dim sql As Object = Args(1)
        Dim cmo As New SQLCommand
        cmo.ConnectionName = cn
        cmo.CommandText = sql
        Return cmo.ExecuteScalar
    End Function
    Function GetOuterDataTable(ByVal Args() As Object)
        Dim cn As Object = Args(0)
        Dim sql As Object = Args(1)
        Dim a As Boolean = False
        ' The optional third argument is passed to ExecuteReader and defaults to False when only
        ' two arguments are given.
        If Args.Length = 3 Then
            a = Args(2)
        End If
        Dim cmo As New SQLCommand
        cmo.ConnectionName = cn
        cmo.CommandText = sql
        Return cmo.ExecuteReader(a)
    End Function
    ''' <summary>
    ''' Builds Args(0) followed by yyMMdd and a two-digit daily counter, taken from the highest
    ''' existing 案件编号 for this 主办律师 with today's 受理日期.
    ''' </summary>
    Function NewCaseNumber(ByVal Args() As Object)
        Dim s As String = Args(0)
        Dim dates As String
        Dim s1 As String  '生成的案件编号
        Dim n As Integer  '案件编号
        Dim ss As String
        dates = Format(Date.Today, "yyMMdd")
        s1 = s & dates
        ' The row currently selected in 律师信息.案件信息 is excluded, so regenerating its own number does
        ' not count itself. That table must have a current row.
        ss = DataTables("案件信息").Compute("Max(案件编号)", "主办律师='" & s & "' and 受理日期 = '" & Date.Today & "' And [_Identify] <> " & Tables("律师信息.案件信息").Current("_Identify"))
        If ss > "" Then
            ' The last two characters are the counter: if today's maximum ends in "03", n becomes
            ' 4 and the result ends in "04".
            n = CInt(ss.Substring(ss.Length - 2, 2)) + 1
        Else
            n = 1
        End If
        Return s1 + Format(n, "00")
    End Function
    ''' <summary>
    ''' Args(0) is a drive letter such as "e:", upper-cased to match Win32_LogicalDisk DeviceId
    ''' values like "E:". WMI is walked from USB disk to partition to logical disk. If no USB
    ''' logical disk matches, it falls through and returns Nothing.
    ''' </summary>
    Function ANDoDVSJYdXMynswv(ByVal Args() As Object)
        Dim strDriveLetter As String
        Dim s As String = Args(0)

        Dim allValidDrives As New List(Of Object)
        Dim objItem As Object
        Dim colItems As Object
        Dim objWMIService As Object
        Dim colPartitions As Object
        Dim colLogicalDrives As Object
        Dim objLogicalDrive As Object
        Dim objPartition As Object
        objWMIService = GetObject("winmgmts:\\.\root\cimv2") ' 连接到WMI服务
        colItems = objWMIService.execquery("Select * From Win32_DiskDrive where InterfaceType='USB'") ' 得到所有USB盘

        For Each objItem In colItems ' 循环遍历所有USB盘
            allValidDrives.Add(objItem.PNPDeviceID) ' 添加USB磁盘的序列号到列表
            colPartitions = objWMIService.execquery("Associators of {Win32_DiskDrive.DeviceID='" & objItem.DeviceId & "'} where AssocClass = Win32_DiskDriveToDiskPartition") ' 得到USB磁盘的所有分区
            For Each objPartition In colPartitions ' 循环遍历所有分区
                colLogicalDrives = objWMIService.execquery("Associators of {Win32_DiskPartition.DeviceID='" & objPartition.DeviceId & "'} where AssocClass = Win32_LogicalDiskToPartition") ' 得到分区的逻辑磁盘盘符
                For Each objLogicalDrive In colLogicalDrives
                    If objLogicalDrive.DeviceId = UCase(s) Then
                        '处理序列号
                        Dim deviceNode As String()
                        ' The last "\" segment of PNPDeviceID is cut at its first "&"; for
                        ' "USBSTOR\DISK&VEN_X\ABC123&0" the result is "ABC123".
                        deviceNode = Split(CStr(objItem.PNPDeviceID), "\")
                        deviceNode = Split(deviceNode(UBound(deviceNode)), "&")
                        strDriveLetter = deviceNode(0)
                        Return strDriveLetter
                    End If
                Next
            Next
        Next
    End Function

    ''' <summary>
    ''' Finds the drive letter of a USB disk whose PNPDeviceID matches a Like pattern built from
    ''' Args(0). It returns the letter of the first logical disk on the first matching disk.
    ''' </summary>
    Function AxZ3DmpYJtSsaV4GT(ByVal Args() As Object)
        Dim strDriveLetter As String
        Dim s As String


        Dim objItem As Object
        Dim colItems As Object
        Dim objWMIService As Object
        Dim colPartitions As Object
        Dim colLogicalDrives As Object
        Dim objLogicalDrive As Object
        Dim objPartition As Object
        ' With an empty argument, any PNPDeviceID starting with "USB" matches. Otherwise, "ABC123"
        ' becomes "*\ABC123&*", which matches the segment that ANDoDVSJYdXMynswv extracts.
        If Args(0) = "" Then
            s = "USB*"
        Else
            s = "*\" & Args(0) & "&*"
        End If

        objWMIService = GetObject("winmgmts:\\.\root\cimv2") ' 连接到WMI服务
        colItems = objWMIService.execquery("Select * From Win32_DiskDrive where InterfaceType='USB'") ' 得到所有USB盘

        For Each objItem In colItems ' 循环遍历所有USB盘
            If objItem.PNPDeviceID Like s Then
                colPartitions = objWMIService.execquery("Associators of {Win32_DiskDrive.DeviceID='" & objItem.DeviceId & "'} where AssocClass = Win32_DiskDriveToDiskPartition") ' 得到USB磁盘的所有分区
                For Each objPartition In colPartitions ' 循环遍历所有分区
                    colLogicalDrives = objWMIService.execquery("Associators of {Win32_DiskPartition.DeviceID='" & objPartition.DeviceId & "'} where AssocClass = Win32_LogicalDiskToPartition") ' 得到分区的逻辑磁盘盘符
                    For Each objLogicalDrive In colLogicalDrives
                        ' The Return inside the loop means at most one letter is ever produced, so
                        ' the "|" joining reduces to just that letter.
                        strDriveLetter = strDriveLetter & "|" & objLogicalDrive.DeviceId
                        Return strDriveLetter.TrimStart("|")
                    Next
                Next
                ' Only the first matching disk is examined; if it has no logical drive, the loop
                ' stops and Nothing is returned.
                Exit For
            End If
        Next


    End Function
    ''' <summary>
    ''' Same daily-counter scheme as NewCaseNumber, applied to 结算单号 in 律师个人户, keyed by 律师编号 and
    ''' 记账日期.
    ''' </summary>
    Function NewSettlementNumber(ByVal Args() As Object)
        Dim s As String = Args(0)
        Dim dates As String
        Dim s1 As String  '生成的流水编号
        Dim n As Integer  '流水编号
        Dim ss As String
        dates = Format(Date.Today, "yyMMdd")
        s1 = s & dates
        ' The current row of 律师信息.律师个人户 is excluded from the maximum, so that row must exist when
        ' this runs.
        ss = DataTables("律师个人户").Compute("Max(结算单号)", "律师编号='" & s & "' and 记账日期 = '" & Date.Today & "' And [_Identify] <> " & Tables("律师信息.律师个人户").Current("_Identify"))
        If ss > "" Then
            n = CInt(ss.Substring(ss.Length - 2, 2)) + 1
        Else
            n = 1
        End If
        Return s1 + Format(n, "00")
    End Function
    Function checkreg(ByVal Args() As Object)
        '本机已注册(有CheckRegistration读取的同一注册值)时返回"1",否则返回"0"
        If ProjectConfig.GetConfigValue("reguser" & ComputerId, "") <> "" Then
            Return "1"
        End If
        Return "0"
    End Function
End Module

Namespace My

    Partial Friend Class MyApplication

        ''' <summary>
        ''' The project is opened first, because the upgrade functions read its connections and
        ''' tables. Both upgrades run before the login form opens.
        ''' </summary>
        Protected Overrides Sub OnCreateMainForm()
            OpenProject(My.Application.Info.DirectoryPath)
            Functions.Execute("UpgradeSchema")
            Functions.Execute("AddWorkflowTables")
            Foxtable.Forms("登录").Open()
            Me.MainForm = New MainForm
        End Sub

    End Class


End Namespace
