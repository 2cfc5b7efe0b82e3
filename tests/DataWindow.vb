' The main window and the forms' grids: a user chooses, adds, types and saves records there.
Public Class DataWindow
    Public Sub New()
        Ui.NewProject()
    End Sub

    <Fact> Sub MainWindowAddsChoosesAndSaves()
        Tool("增加行", "律师信息") : Tool("增加行")
        Dim g = MainGrid(), t = Tables("律师信息")
        Assert.Same(t, MainTable)
        Assert.True(Cell(g, 0, "律师编号", "L1") And Cell(g, 1, "律师编号", "L2"))
        Tool("保存")
        Assert.Equal("L1,L2", Sql("select group_concat(律师编号) from 律师信息"))
        g.CurrentCell = g("姓名", 0)
        Assert.Equal(0, t.Position)
        Click(Open("律师信息"), "Button4")
        Cell(g, 0, "姓名", "李四")
        Tool("保存")
        Assert.Equal("L2李四", Sql("select group_concat(律师编号||姓名) from 律师信息"))
    End Sub
End Class
