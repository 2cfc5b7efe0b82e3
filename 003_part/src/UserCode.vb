' Handles grid events for case records: a double-click opens the case-detail form, every edit is
' cancelled, and five date columns are drawn with the "醒目" style. Option Compare Text makes the
' column-name checks case-insensitive.
Option Compare Text
Imports System.Drawing.Color
Imports Foxtable
Imports System.Security.Cryptography
Imports System.IO.Compression
Imports System.Text.Encoding


Public Module UserCode

    '双击明细表自动打开
    Public Sub DoubleClick(ByVal e As Foxtable.RowColEventArgs)
        ' Cancelling stops the grid's default double-click action, so only the form opens.
        e.Cancel = True
        Forms("案件详情").Open()
    End Sub

    '禁止编辑
    Public Sub PrepareEdit(ByVal e As Foxtable.RowColEventArgs)
        ' Cancelling unconditionally makes every cell read-only.
        e.Cancel = True
    End Sub

    Public Sub CurrentChanged(ByVal e As Foxtable.TableEventArgs)

    End Sub

    '单元格背景
    Public Sub DrawCell(ByVal e As Foxtable.DrawCellEventArgs)

        '开庭时间
        If e.Col.Name = "开庭时间" Then
            ' Each column check is independent, and the other columns keep their default style.
            e.Style = "醒目"
        End If

        '举证期限日
        If e.Col.Name = "举证期限日" Then
            e.Style = "醒目"
        End If

        '管辖权截止日
        If e.Col.Name = "管辖权截止日" Then
            e.Style = "醒目"
        End If

        '判决送达时间
        If e.Col.Name = "判决送达时间" Then
            e.Style = "醒目"
        End If

        '裁定送达时间
        If e.Col.Name = "裁定送达时间" Then
            e.Style = "醒目"
        End If


    End Sub

End Module
