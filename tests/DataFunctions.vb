' 005's global functions that need only data, called as the program calls them.
Public Class DataFunctions
    Public Sub New()
        Ui.NewProject()
    End Sub

    ''' <summary>
    ''' Inserting one row should report 1. A sum over a column holding only nulls should come back
    ''' as Nothing.
    ''' </summary>
    <Fact> Public Sub QueryFunctions()
        Assert.Equal(1, Functions.Execute("ExecuteOuterCommand", "sqldb", "insert into 收支记录 (收入金额, 发生日期) values (12, '2026-03-01')"))
        Assert.Equal(12.0, CDbl(Functions.Execute("GetOuterValue", "sqldb", "select sum(收入金额) from 收支记录")))
        Dim t As Foxtable.DataTable = Functions.Execute("GetOuterDataTable", "sqldb", "select * from 收支记录 where Year(发生日期)=2026")
        Assert.Equal(12.0, t.Compute("sum(收入金额)"))
        Assert.Null(t.Compute("sum(支出金额)"))
    End Sub

    ''' <summary>
    ''' The number is the lawyer code, then today's date as yyMMdd, then a two-digit count starting
    ''' at 01.
    ''' </summary>
    <Fact> Public Sub CaseNumbersCountPerLawyerAndDay()
        Sql("insert into 律师信息 (律师编号, 姓名) values ('L1', 'a')")
        Dim t = Tables("律师信息.案件信息")
        t.AddNew()("受理日期") = Date.Today
        Dim first As String = Functions.Execute("NewCaseNumber", "L1")
        Assert.Equal("L1" & Format(Date.Today, "yyMMdd") & "01", first)
        t.Current("案件编号") = first
        ' The unsaved row carrying this number does not raise the count. Once it is saved, the
        ' next row gets 02.
        Assert.Equal(first, Functions.Execute("NewCaseNumber", "L1")) ' its own number is not counted
        t.Save()
        t.AddNew()("受理日期") = Date.Today
        Assert.EndsWith("02", Functions.Execute("NewCaseNumber", "L1"))
    End Sub

    <Fact> Public Sub SettlementNumbers()
        Sql("insert into 律师信息 (律师编号, 姓名) values ('L2', 'b')")
        Dim t = Tables("律师信息.律师个人户")
        ' The settlement number is built the same way: after one saved row, the next is expected
        ' to end in 02.
        t.AddNew()("记账日期") = Date.Today
        t.Current("结算单号") = Functions.Execute("NewSettlementNumber", "L2")
        t.Save()
        t.AddNew()("记账日期") = Date.Today
        Assert.Equal("L2" & Format(Date.Today, "yyMMdd") & "02", Functions.Execute("NewSettlementNumber", "L2"))
    End Sub

    <Fact> Public Sub SchemaUpgradeAddsColumnsAndTablesOnce()
        ' Removes two tables and five columns and sets updateflag to '1'. The upgrade should
        ' restore them empty, set the flag back to "0", and raise Ended to 1.
        Exec("drop table 工作流程模板", "drop table 模板明细", "alter table 案件信息 drop column 案由分类", "alter table 案件信息 drop column 案号", "alter table 案件信息 drop column 扩展1", "alter table 案件信息 drop column 扩展2", "alter table 案件信息 drop column 扩展3", "update [update] set updateflag='1'")
        Functions.Execute("UpgradeSchema")
        Assert.Equal(1, Ended)
        Assert.Equal(0L, Sql("select count(扩展3) + count(案由分类) from 案件信息"))
        Assert.Equal(0L, Sql("select count(*) from 模板明细"))
        Assert.Equal("0", Sql("select updateflag from [update]"))
        ' With the flag already at "0", a second run should leave Ended at 1.
        Functions.Execute("UpgradeSchema")
        Assert.Equal(1, Ended)
    End Sub

    <Fact> Public Sub TypeAddUpgradeCreatesMissingTables()
        Exec("drop table 工作流程模板", "drop table 模板明细", "update [update] set updateflag='1'")
        ' This run is expected to recreate both workflow tables and reset only one [update] row,
        ' so the other rows keep updateflag='1'.
        Functions.Execute("AddWorkflowTables")
        Assert.Equal(1, Ended)
        Assert.Contains("模板明细", Connections("lawyer").GetTableNames())
        Assert.Equal(1L, Sql("select count(*) from [update] where updateflag='1'")) ' only the 'add' row is reset
    End Sub
End Class
