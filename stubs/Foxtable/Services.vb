' Stand-ins for the outside services that the project's code reaches, each a small working
' replacement: Excel files (XLS.Book, Exporter: real .xls through NPOI), Word reports (WordReport:
' a .docx template filled through NPOI), the mail server (MailSender: the message lands as a file
' in ProjectPath\mail), the FTP server (FTPClient: its settings only) and the numbering server
' (QQClient: the next number for a key, counted in memory).
Imports System.Text.RegularExpressions
Imports NPOI.XWPF.UserModel

Namespace Foxtable

    Friend Module Paths
        ' The project's code writes Windows paths ("Reports\x.doc").
        Friend Function Local(path As String) As String
            Return path.Replace("\"c, IO.Path.DirectorySeparatorChar)
        End Function
    End Module

    ' The numbering server: started with the project, it counts from 1 for each key.
    Public Class QQClient
        Public Shared Ready As Boolean
        Private Shared ReadOnly Counts As New Dictionary(Of String, Integer)
        Friend Shared Sub Start()
            Counts.Clear()
            Ready = True
        End Sub
        ' ":aAJ202612a:" asks for the next number of the key "AJ202612".
        Public Shared Function SendWait(message As String) As String
            If Not Ready OrElse message Is Nothing OrElse message.Length < 5 Then Return Nothing
            Dim key = message.Substring(2, message.Length - 4)
            SyncLock Counts
                Counts(key) = If(Counts.ContainsKey(key), Counts(key), 0) + 1
                Return CStr(Counts(key))
            End SyncLock
        End Function
    End Class

    ' The mail server: the message is written as a text file into ProjectPath\mail.
    Public Class MailSender
        Public Host, Account, Password, From, [To], Title, Content As String
        Public Sub SendAsync()
            Dim dir = ProjectPath & "mail"
            IO.Directory.CreateDirectory(dir)
            Dim file = IO.Path.Combine(dir, Now.ToString("yyyyMMddHHmmss") & "-" & Guid.NewGuid().ToString("N").Substring(0, 8) & ".txt")
            IO.File.WriteAllText(file, "From: " & From & vbLf & "To: " & [To] & vbLf & "Title: " & Title & vbLf & vbLf & Content)
        End Sub
    End Class

    Public Class FTPClient
        Public Host, Account, Password, RootDir As String
        Public DeleteEnabled As Boolean
    End Class

    ' Fills each "[column]" of a .docx template with the table's current row and writes the output
    ' (a .docx document, whatever its extension). Show leaves the file where it is.
    Public Class WordReport
        Private ReadOnly Table As Table, Template, Output As String
        Public Sub New(t As Table, template As String, output As String)
            Table = t : Me.Template = template : Me.Output = output
        End Sub

        Public Sub Build()
            Dim doc As XWPFDocument
            Using s = IO.File.OpenRead(Local(Template))
                doc = New XWPFDocument(s)
            End Using
            For Each p In doc.Paragraphs
                Fill(p)
            Next
            For Each t In doc.Tables
                For Each r In t.Rows
                    For Each c In r.GetTableCells()
                        For Each p In c.Paragraphs
                            Fill(p)
                        Next
                    Next
                Next
            Next
            Using s = IO.File.Create(Local(Output))
                doc.Write(s)
            End Using
        End Sub

        ' The paragraph's text, its fields replaced, goes into its first run.
        Private Sub Fill(p As XWPFParagraph)
            Dim text = String.Concat(p.Runs.Select(Function(r) r.Text))
            Dim filled = Regex.Replace(text, "\[([^\[\]]+)\]", Function(m) Value(m.Groups(1).Value, m.Value))
            If filled = text Then Return
            For i = p.Runs.Count - 1 To 1 Step -1
                p.RemoveRun(i)
            Next
            p.Runs(0).SetText(filled, 0)
        End Sub

        Private Function Value(col As String, field As String) As String
            Dim r = Table.Current
            If r Is Nothing OrElse Not Table.DataSource.Base.Columns.Contains(col) Then Return field
            Dim v = r(col)
            Return If(TypeOf v Is Date, CDate(v).ToString("yyyy-MM-dd"), Convert.ToString(v))
        End Function

        Public Sub Show()
        End Sub
    End Class

    ' Exports a data table to Excel: its columns' captions in row 0, its rows below.
    Public Class Exporter
        Public Format, SourceTableName, FilePath As String
        Public Sub Export()
            If Format <> "Excel" Then Throw New NotSupportedException("导出格式: " & Format)
            Dim t = DataTables(SourceTableName)
            Dim cols = t.Base.Columns.Cast(Of System.Data.DataColumn).Where(Function(c) Not c.ColumnName.StartsWith("_")).ToList()
            Dim book As New XLS.Book
            Dim sheet = book.Sheets(0)
            For j = 0 To cols.Count - 1
                sheet(0, j).Value = cols(j).Caption
            Next
            Dim rows = t.DataRows
            For i = 0 To rows.Count - 1
                For j = 0 To cols.Count - 1
                    sheet(i + 1, j).Value = rows(i)(cols(j).ColumnName)
                Next
            Next
            book.Save(FilePath)
        End Sub
    End Class

End Namespace

' An Excel workbook: cells and column styles are kept until Save writes a real .xls file (NPOI HSSF).
Namespace Foxtable.XLS
    Public Class Style
        Public Format As String
    End Class
    Public Class SheetCol
        Public Style As Style
    End Class
    Public Class Cell
        Public Value As Object
    End Class
    Public Class Sheet
        Friend ReadOnly Cells As New SortedDictionary(Of Long, Cell)
        Friend ReadOnly ColList As New Dictionary(Of Integer, SheetCol)
        Default Public ReadOnly Property Item(r As Integer, c As Integer) As Cell
            Get
                Dim k = CLng(r) << 16 Or c
                If Not Cells.ContainsKey(k) Then Cells(k) = New Cell
                Return Cells(k)
            End Get
        End Property
        Public ReadOnly Property Cols(i As Integer) As SheetCol
            Get
                If Not ColList.ContainsKey(i) Then ColList(i) = New SheetCol
                Return ColList(i)
            End Get
        End Property
    End Class
    Public Class Book
        Public ReadOnly Sheets As New List(Of Sheet) From {New Sheet}
        Public Function NewStyle() As Style
            Return New Style
        End Function

        ' Dates become date cells (the column's format, else yyyy-MM-dd HH:mm:ss), numbers numbers, the rest text.
        Public Sub Save(file As String)
            Dim wb As New NPOI.HSSF.UserModel.HSSFWorkbook
            Dim styles As New Dictionary(Of String, NPOI.SS.UserModel.ICellStyle)
            Dim styleOf = Function(f As String)
                              If Not styles.ContainsKey(f) Then
                                  styles(f) = wb.CreateCellStyle()
                                  styles(f).DataFormat = wb.CreateDataFormat().GetFormat(f)
                              End If
                              Return styles(f)
                          End Function
            For n = 0 To Sheets.Count - 1
                Dim ws = wb.CreateSheet("Sheet" & (n + 1))
                For Each kv In Sheets(n).Cells
                    Dim v = kv.Value.Value
                    If v Is Nothing OrElse IsDBNull(v) Then Continue For
                    Dim r = CInt(kv.Key >> 16), c = CInt(kv.Key And &HFFFF)
                    Dim cell = If(ws.GetRow(r), ws.CreateRow(r)).CreateCell(c)
                    Dim col As SheetCol = Nothing
                    Dim fmt = If(Sheets(n).ColList.TryGetValue(c, col) AndAlso col.Style IsNot Nothing, col.Style.Format, Nothing)
                    If TypeOf v Is Date Then
                        cell.SetCellValue(CDate(v))
                        fmt = If(fmt, "yyyy-MM-dd HH:mm:ss")
                    ElseIf TypeOf v Is Boolean Then
                        cell.SetCellValue(CBool(v))
                    ElseIf TypeOf v Is String OrElse TypeOf v Is Char Then
                        cell.SetCellValue(CStr(v))
                    ElseIf IsNumeric(v) Then
                        cell.SetCellValue(CDbl(v))
                    Else
                        cell.SetCellValue(Convert.ToString(v))
                    End If
                    If fmt IsNot Nothing Then cell.CellStyle = styleOf(fmt)
                Next
            Next
            Using s = IO.File.Create(Local(file))
                wb.Write(s)
            End Using
        End Sub
    End Class
End Namespace
