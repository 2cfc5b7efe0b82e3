' Stand-in for the host platform: table views (a filtered, sorted, positioned view of a data table,
' or of the child rows of another view's current row), their rows and columns.
Imports System.Windows.Forms
Imports SD = System.Data

Namespace Foxtable

    Public Class Col
        Friend ReadOnly Table As Table
        Friend ReadOnly Base As SD.DataColumn
        Friend Sub New(t As Table, c As SD.DataColumn)
            Table = t : Base = c
        End Sub
        Public ReadOnly Property Name As String
            Get
                Return Base.ColumnName
            End Get
        End Property
        Public ReadOnly Property Caption As String
            Get
                Return Base.Caption
            End Get
        End Property
        ' The position among the table's Cols (the "_" system columns are not counted).
        Public ReadOnly Property Index As Integer
            Get
                Return Table.Cols.FindIndex(Function(c) c.Name = Name)
            End Get
        End Property
        Public Property Visible As Boolean
            Get
                Return Not Table.Hidden.Contains(Name)
            End Get
            Set(value As Boolean)
                If value Then Table.Hidden.Remove(Name) Else Table.Hidden.Add(Name)
                Table.OnLayout()
            End Set
        End Property
    End Class

    Public Class Cols
        Inherits List(Of Col)
        Default Public Overloads ReadOnly Property Item(name As String) As Col
            Get
                Return Find(Function(c) c.Name = name)
            End Get
        End Property
    End Class

    Public Class Row
        Inherits DataRow
        Friend ReadOnly View As Table
        Friend Sub New(t As Table, r As SD.DataRow)
            MyBase.New(t.Data, r)
            View = t
        End Sub
        Public ReadOnly Property DataRow As Foxtable.DataRow
            Get
                Return Me
            End Get
        End Property
    End Class

    Public Class Table
        Public ReadOnly Name As String
        Friend Data As DataTable
        Friend ReadOnly BS As New BindingSource
        Friend ReadOnly Hidden As New HashSet(Of String)
        Friend ShownIn As WinForm.Grid
        Friend Event Layout()
        Private ReadOnly Parent As Table, ParentCol, ChildCol As String
        Private UserFilter As String = ""

        Friend Sub New(n As String, d As DataTable, Optional p As Table = Nothing, Optional pc As String = Nothing, Optional cc As String = Nothing)
            Name = n : Parent = p : ParentCol = pc : ChildCol = cc
            DataSource = d
            If p IsNot Nothing Then AddHandler p.BS.CurrentChanged, Sub() ApplyFilter()
            ' The parent's key may change in its current row; and Mono's BindingSource moves onto the first
            ' row added to an empty list without CurrentChanged.
            If p IsNot Nothing Then AddHandler p.BS.ListChanged, Sub(s, e) If e.ListChangedType = System.ComponentModel.ListChangedType.ItemChanged OrElse e.ListChangedType = System.ComponentModel.ListChangedType.ItemAdded Then ApplyFilter()
        End Sub

        Friend Sub OnLayout()
            RaiseEvent Layout()
        End Sub

        ' The table shown: a data table, a builder's result or a query's result.
        Public Property DataSource As DataTable
            Get
                Return Data
            End Get
            Set(value As DataTable)
                Data = value
                UserFilter = "" : BS.Filter = Nothing : BS.Sort = Nothing
                BS.DataSource = New SD.DataView(value.Base)
                ApplyFilter()
                ' Mono's grid keeps the old columns: bind it anew.
                If ShownIn IsNot Nothing AndAlso Not ShownIn.IsDisposed Then ShownIn.DataSource = Nothing : ShownIn.DataSource = BS
            End Set
        End Property

        Private Sub ApplyFilter()
            Dim f = UserFilter
            If Parent IsNot Nothing Then
                Dim pr = Parent.Current
                Dim rel = If(pr Is Nothing OrElse pr(ParentCol) Is Nothing, "1=0", "[" & ChildCol & "]=" & Literal(pr(ParentCol)))
                f = If(f = "", rel, rel & " and (" & f & ")")
            End If
            If f <> BS.Filter Then BS.Filter = f
        End Sub

        Private Shared Function Literal(v As Object) As String
            If TypeOf v Is String Then Return "'" & CStr(v).Replace("'", "''") & "'"
            If TypeOf v Is Date Then Return "#" & CDate(v).ToString("MM/dd/yyyy HH:mm:ss", Globalization.CultureInfo.InvariantCulture) & "#"
            Return Convert.ToString(v, Globalization.CultureInfo.InvariantCulture)
        End Function

        Public Property Filter As String
            Get
                Return UserFilter
            End Get
            Set(value As String)
                UserFilter = If(value, "")
                ApplyFilter()
            End Set
        End Property

        Public Property Sort As String
            Get
                Return BS.Sort
            End Get
            Set(value As String)
                BS.Sort = value
            End Set
        End Property

        Public Property Position As Integer
            Get
                Return BS.Position
            End Get
            Set(value As Integer)
                BS.Position = value
            End Set
        End Property

        Public ReadOnly Property Current As Row
            Get
                If BS.Position < 0 OrElse BS.Position >= BS.Count Then Return Nothing
                Return New Row(Me, CType(BS.Current, SD.DataRowView).Row)
            End Get
        End Property

        Public ReadOnly Property Rows As List(Of Row)
            Get
                Return BS.Cast(Of SD.DataRowView).Select(Function(v) New Row(Me, v.Row)).ToList()
            End Get
        End Property

        Public ReadOnly Property Cols As Cols
            Get
                Dim c As New Cols
                c.AddRange(Data.Base.Columns.Cast(Of SD.DataColumn).Where(Function(x) Not x.ColumnName.StartsWith("_")).Select(Function(x) New Col(Me, x)))
                Return c
            End Get
        End Property

        ' The new row (with the parent's key in a child view) becomes the current row.
        Public Function AddNew() As Row
            BS.EndEdit()
            Dim r = Data.Base.NewRow()
            If Parent IsNot Nothing AndAlso Parent.Current IsNot Nothing Then r(ChildCol) = If(Parent.Current(ParentCol), DBNull.Value)
            Data.Base.Rows.Add(r)
            MoveTo(r)
            Return New Row(Me, r)
        End Function

        ' Makes a row current again, after an edit has moved it in the sort order.
        Friend Sub MoveTo(r As SD.DataRow)
            For i = 0 To BS.Count - 1
                If CType(BS(i), SD.DataRowView).Row Is r Then BS.Position = i
            Next
        End Sub

        Public Sub Save()
            BS.EndEdit()
            For Each r In Data.Base.Rows.Cast(Of SD.DataRow).ToList()
                If r.RowState = SD.DataRowState.Deleted OrElse BS.Cast(Of SD.DataRowView).Any(Function(v) v.Row Is r) Then Data.SaveRow(r)
            Next
        End Sub

        Public Function Compute(expression As String, Optional filter As String = "") As Object
            Dim f = String.Join(" and ", {BS.Filter, filter}.Where(Function(x) x <> "").Select(Function(x) "(" & x & ")"))
            Dim v = Data.Base.Compute(expression, f)
            Return If(IsDBNull(v), Nothing, v)
        End Function

        ' The grids of this stand-in have no check-box column, so no row is ever checked.
        Public Sub ClearCheckedRows()
        End Sub

        ' "name|width|name|width…" of the visible columns, as the grid shows them.
        Public Function GetColVisibleWidth() As String
            If ShownIn IsNot Nothing AndAlso Not ShownIn.IsDisposed Then Return String.Join("|", ShownIn.Columns.Cast(Of DataGridViewColumn).Where(Function(c) c.Visible).OrderBy(Function(c) c.DisplayIndex).Select(Function(c) c.DataPropertyName & "|" & c.Width))
            Return String.Join("|", Cols.Where(Function(c) c.Visible).Select(Function(c) c.Name & "|100"))
        End Function
    End Class

    Public Class TableList
        Friend ReadOnly Items As New Dictionary(Of String, Table)
        Default Public ReadOnly Property Item(name As String) As Table
            Get
                If Not Items.ContainsKey(name) Then Items(name) = Create(name)
                Return Items(name)
            End Get
        End Property

        Private Function Create(name As String) As Table
            Dim src As String = Nothing
            If ProjectDef.TableControls.TryGetValue(name, src) Then
                If src = "" Then Return New Table(name, New DataTable(name, New SD.DataTable(name)))
                If Not src.Contains(".") Then Return New Table(name, DataTables(src))
            Else
                src = name
            End If
            Dim p = src.LastIndexOf("."c)
            If p < 0 Then Return New Table(name, DataTables(name))
            Dim child = src.Substring(p + 1), parent = Item(src.Substring(0, p))
            Dim rel = ProjectDef.Relations(parent.Data.Name & "." & child)
            Return New Table(name, DataTables(child), parent, rel(0), rel(1))
        End Function

    End Class

End Namespace
