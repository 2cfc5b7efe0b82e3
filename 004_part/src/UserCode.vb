' Copies the chosen case's number, and for invoices its client, into the current row of each open
' ledger form, then closes the picker.
Option Compare Text
Imports Foxtable
'注意:一般工程不要使用Form等控件类,而应用DataGrid,CellButton等等表格内的控件
'而且窗体也不要使用New来生成新的对象,因为这样程序状态容易失控,可达不到想要的效果
'可用右键菜单的设置窗体命令生成或得到窗体及打开窗体
Public Module UserCode

    Public Sub DoubleClick(ByVal e As RowColEventArgs)
        Dim Row_AnJianLieBiao As Row = Tables("案件选择_Table1").Current
        '律师收支记账
        If Forms("律师收支记账").Opened Then
            Tables("律师信息.律师个人户").Current("案件编号") = Row_AnJianLieBiao("案件编号")
        End If
        '律师开票
        If Forms("律师开票").Opened Then
            Tables("律师信息.发票记录").Current("案件编号") = Row_AnJianLieBiao("案件编号")
            Tables("律师信息.发票记录").Current("收票人") = Row_AnJianLieBiao("当事人")
        End If

        e.Form.Close()
    End Sub

End Module
