' Copies 律师编号 and 姓名 from the current 律师选择_Table1 row into the first open target, then closes the
' form raising the event.
Option Compare Text
Imports Foxtable
Imports Microsoft.VisualBasic

Public Module UserCode

    Public Sub DoubleClick(ByVal e As Foxtable.RowColEventArgs)

        Dim row As Foxtable.Row = Tables("律师选择_Table1").Current

        ' Targets are checked in this order; if none is open, nothing is copied, but the form
        ' still closes.
        If Forms("增加用户").Opened = True Then
            Forms("增加用户").Controls("userid").value = row("律师编号")
            Forms("增加用户").Controls("name").value = row("姓名")
        ElseIf Forms("更改用户").Opened = True Then
            Forms("更改用户").Controls("userid").value = row("律师编号")
            Forms("更改用户").Controls("name").value = row("姓名")
        ElseIf Forms("案源编辑").Opened = True Then
            ' For 案源编辑, the values go into the current 销售机会 row instead of into form controls.
            Tables("销售机会").Current("律师编号") = row("律师编号")
            Tables("销售机会").Current("律师姓名") = row("姓名")
        End If


        e.Form.Close()

    End Sub
End Module
