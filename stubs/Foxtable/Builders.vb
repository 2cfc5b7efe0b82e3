' Stand-in for the host platform: builders of in-memory tables (plain, grouped, cross tables).
Imports System.Text.RegularExpressions
Imports SD = System.Data

Namespace Foxtable

    Public Enum DateGroupEnum
        None
        Year
        Month
    End Enum
    Public Enum AggregateEnum
        Sum
        Count
        Average
        Max
        Min
    End Enum
    Public Enum JoinModeEnum
        Inner
        Left
    End Enum

    ' No connection, so Save only accepts changes; length is not enforced.
    Public Class DataTableBuilder
        Private ReadOnly T As SD.DataTable
        Public Sub New(name As String)
            T = New SD.DataTable(name)
        End Sub
        Public Sub AddDef(name As String, type As Type, Optional length As Integer = 0)
            T.Columns.Add(name, type)
        End Sub
        Public Sub Build(Optional showTable As Boolean = True)
            SQlCrossTableBuilder.Register(T.Clone())
        End Sub
    End Class

    Friend Class GroupDef
        Friend Col, Fmt As String, Kind As DateGroupEnum
    End Class

    Public Class GroupDefs
        Friend ReadOnly Items As New List(Of GroupDef)
        ' (col), (col, DateGroupEnum, fmt) or (col, fmt); a further group on a date column is by month.
        Public Sub AddDef(col As String, Optional a As Object = Nothing, Optional b As Object = Nothing)
            Dim f = CStr(If(TypeOf a Is String, a, If(b, "{0}")))
            Items.Add(New GroupDef With {.Col = col, .Fmt = If(f.Contains("{0}"), f, "{0}" & f), .Kind = If(TypeOf a Is DateGroupEnum, a,
                If(Items.Any(Function(d) d.Col = col AndAlso d.Kind > 0), DateGroupEnum.Month, 0))})
        End Sub
    End Class

    ' An aggregate of a column, or the sum of an expression; Round(x, n) rounds x per row.
    Friend Class TotalDef
        Friend Col, Name, Exp As String, Agg As AggregateEnum, Digits As Integer = -1
        Friend Function Total(rs As List(Of SD.DataRow)) As Object
            Dim xs = rs.Select(Function(r) r(Col)).Where(Function(x) Not IsDBNull(x)).ToList()
            If Agg = AggregateEnum.Count Then Return xs.Count
            Dim ns = xs.Select(Function(x) If(Digits < 0, CDbl(x), Round2(x, Digits))).ToList()
            Return If(ns.Count = 0, DBNull.Value, {ns.Sum(), 0, ns.Average(), ns.Max(), ns.Min()}(Agg))
        End Function
    End Class

    Public Class TotalDefs
        Friend ReadOnly Items As New List(Of TotalDef)
        ' (col[, False]) sums col; (col, AggregateEnum, caption[, False]) aggregates it into caption.
        Public Sub AddDef(col As String, Optional a As Object = Nothing, Optional b As Object = Nothing, Optional c As Object = Nothing)
            Items.Add(New TotalDef With {.Col = col, .Agg = If(TypeOf a Is AggregateEnum, a, 0), .Name = If(TypeOf b Is String, b, If(TypeOf a Is String, a, col))})
        End Sub
        Public Sub AddExp(name As String, expression As String, Optional c As Object = Nothing)
            Dim m = Regex.Match(expression, "^Round\((.*),\s*(\d+)\)$", RegexOptions.IgnoreCase)
            Items.Add(New TotalDef With {.Col = "_e" & Items.Count, .Name = name, .Exp = If(m.Success, m.Groups(1).Value, expression), .Digits = If(m.Success, m.Groups(2).Value, -1)})
        End Sub
    End Class

    Public Class GroupTableBuilder
        Public Filter As String
        Public ReadOnly Groups As GroupDefs, Totals As TotalDefs
        Private ReadOnly B As SQlCrossTableBuilder, Source As DataTable
        Public Sub New(name As String, source As DataTable)
            B = New SQlCrossTableBuilder(name, Nothing) : Groups = B.VGroups : Totals = B.Totals : Me.Source = source
        End Sub
        Public Sub Build()
            B.Filter = Filter
            SQlCrossTableBuilder.Register(B.Cross(Source.Base.Copy()))
        End Sub
    End Class

    Public Class SQlCrossTableBuilder
        Public ConnectionName, Filter As String
        Public HorizontalTotal, VerticalTotal As Boolean
        Public ReadOnly VGroups As New GroupDefs, HGroups As New GroupDefs, Totals As New TotalDefs
        Private ReadOnly Name, Table As String, Joins As New List(Of String())
        Public Sub New(name As String, table As String)
            Me.Name = name : Me.Table = table
        End Sub
        ' Adds the columns of t2 not yet present, from its rows where c2 = c1.
        Public Sub AddTable(t1 As String, c1 As String, t2 As String, c2 As String, mode As JoinModeEnum)
            Joins.Add({c1, t2, c2, mode.ToString()})
        End Sub
        Public Function BuildDataSource() As DataTable
            Dim read = Function(t As String) New SQLCommand(If(ConnectionName, ProjectDef.TableConnection(Table)), "select * from [" & t & "]").ExecuteReader().Base
            Dim src = read(Table)
            For Each j In Joins
                Dim t2 = read(j(1)), res = src.Clone()
                Dim extra = t2.Columns.Cast(Of SD.DataColumn).Where(Function(c) Not src.Columns.Contains(c.ColumnName)).Select(Function(c) res.Columns.Add(c.ColumnName, c.DataType).ColumnName).ToList()
                For Each r As SD.DataRow In src.Rows
                    Dim ms = t2.Select().Where(Function(m) Not IsDBNull(r(j(0))) AndAlso Not IsDBNull(m(j(2))) AndAlso r(j(0)).ToString() = m(j(2)).ToString()).ToList()
                    If ms.Count = 0 AndAlso j(3) = "Left" Then ms.Add(Nothing)
                    For Each m In ms
                        res.Rows.Add(r.ItemArray.Concat(extra.Select(Function(c) If(m Is Nothing, DBNull.Value, m(c)))).ToArray())
                    Next
                Next
                src = res
            Next
            Return New DataTable(Name, Cross(src))
        End Function

        Friend Shared Sub Register(t As SD.DataTable)
            Dim d As New DataTable(t.TableName, t)
            DataTables.Items(d.Name) = d
            If Tables.Items.ContainsKey(d.Name) Then Tables.Items(d.Name).DataSource = d
        End Sub

        Private Const All = ChrW(3), S1 = ChrW(1), S2 = ChrW(2)
        Private Shared Function Key(r As SD.DataRow, g As List(Of GroupDef), seen As Dictionary(Of String, Object())) As String
            Dim x = g.Select(Function(d) If(IsDBNull(r(d.Col)), Nothing, If(d.Kind = 0, r(d.Col), If(d.Kind = 1, CDate(r(d.Col)).Year, CDate(r(d.Col)).Month)))).ToArray()
            Key = String.Join(S1, g.Select(Function(d, i) If(x(i) Is Nothing, "", String.Format(d.Fmt, x(i)))))
            seen(Key) = x
        End Function

        Private Shared Function Sorted(seen As Dictionary(Of String, Object())) As List(Of String)
            Dim ks = seen.Keys.ToList()
            ks.Sort(Function(a, b) seen(a).Zip(seen(b), Function(x, y) Comparer.Default.Compare(x, y)).FirstOrDefault(Function(c) c <> 0))
            Return ks
        End Function

        ' Rows of t passing Filter; columns: VGroups (text), "<h1>[_<h2>]_<total>" per HGroups value ("(空)" if empty), "合计_<total>".
        Friend Function Cross(t As SD.DataTable) As SD.DataTable
            For Each d In Totals.Items.Where(Function(x) x.Exp IsNot Nothing)
                t.Columns.Add(d.Col, GetType(Double), d.Exp)
            Next
            Dim vg = VGroups.Items, hg = HGroups.Items, vs, hs As New Dictionary(Of String, Object()), cells As New Dictionary(Of String, List(Of SD.DataRow))
            If hg.Count = 0 Then hs("") = {}
            For Each r In t.Select(If(Filter, ""))
                Dim v = key(r, vg, vs), h = key(r, hg, hs)
                For Each c In {v & S2 & h, v & S2 & All, All & S2 & h, All & S2 & All}
                    If Not cells.ContainsKey(c) Then cells(c) = New List(Of SD.DataRow)
                    cells(c).Add(r)
                Next
            Next
            Dim res As New SD.DataTable(Name), hks = Sorted(hs), vks = Sorted(vs)
            For Each d In vg
                Dim c = If(d.Kind = 0, d.Col, d.Fmt.Replace("{0}", "").Trim())
                res.Columns.Add(If(c = "" OrElse res.Columns.Contains(c), d.Col & "_" & d.Kind.ToString(), c))
            Next
            If HorizontalTotal AndAlso hg.Count > 0 Then hks.Add(All)
            If VerticalTotal AndAlso vg.Count > 0 Then vks.Add(All)
            For Each h In hks
                For Each d In Totals.Items
                    res.Columns.Add(If(h = All, "合计_", If(hg.Count = 0, "", String.Join("_", h.Split(S1).Select(Function(p) If(p = "", "(空)", p))) & "_")) & d.Name,
                                    If(d.Agg = AggregateEnum.Count, GetType(Integer), GetType(Double)))
                Next
            Next
            For Each v In vks
                Dim row = res.Rows.Add(), i = vg.Count, rs As List(Of SD.DataRow) = Nothing
                If vg.Count > 0 Then row.ItemArray = If(v = All, {"合计"}, v.Split(S1))
                For Each h In hks
                    For Each d In Totals.Items
                        If cells.TryGetValue(v & S2 & h, rs) Then row(i) = d.Total(rs)
                        i += 1
                    Next
                Next
            Next
            Return res
        End Function
    End Class

    Public Enum ADOXType
        [Char]
        Int
    End Enum
End Namespace
