' Stand-in for the host platform: its data layer. Tables live in an SQLite file (Mono.Data.Sqlite);
' rows are held in System.Data tables, whose filter expressions and Compute the host also speaks.
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite
Imports SD = System.Data

Namespace Foxtable

    Public Enum DataRowState
        Detached = 1
        Unchanged = 2
        Added = 4
        Deleted = 8
        Modified = 16
    End Enum

    <SqliteFunction(Name:="Year", Arguments:=1, FuncType:=FunctionType.Scalar)>
    Public Class YearFunction
        Inherits SqliteFunction
        Public Overrides Function Invoke(args() As Object) As Object
            If IsDBNull(args(0)) Then Return DBNull.Value
            Return CDate(args(0)).Year
        End Function
    End Class

    Public Class Connection
        Public ReadOnly Name As String
        Public ReadOnly ConnectionString As String
        Friend Sub New(n As String, s As String)
            Name = n : ConnectionString = s
        End Sub
        Friend ReadOnly Property File As String
            Get
                Return IO.Path.Combine(ProjectPath, ConnectionString)
            End Get
        End Property
        Friend Function Open() As SqliteConnection
            ' The file keeps its .mdb name but is opened as an SQLite database, not as an Access
            ' one, and any other connection string throws instead of connecting.
            If Not ConnectionString.EndsWith(".mdb") Then Throw New InvalidOperationException("无法连接: " & Name)
            Dim c As New SqliteConnection("Data Source=" & File)
            c.Open()
            Return c
        End Function
        Public Function GetTableNames() As List(Of String)
            Return New SQLCommand(Name, "select name from sqlite_master where type in ('table','view')").ExecuteReader().Base.AsEnumerable().Select(Function(r) CStr(r(0))).ToList()
        End Function
    End Class

    Public Class ConnectionList
        Private ReadOnly Items As New Dictionary(Of String, Connection)(StringComparer.OrdinalIgnoreCase)
        Default Public ReadOnly Property Item(name As String) As Connection
            Get
                Return Items(name)
            End Get
        End Property
        Public Function Contains(name As String) As Boolean
            Return Items.ContainsKey(name)
        End Function
        Public Sub Add(name As String, connectionString As String)
            Items(name) = New Connection(name, connectionString)
        End Sub
        ' Only the project's own database answers; any other server (the registration server
        ' among them) is refused without being contacted.
        Public Function TryConnect(connectionString As String) As Boolean
            Return Items.Values.Any(Function(c) c.ConnectionString = connectionString)
        End Function
    End Class

    Public Class SQLParameters
        Friend ReadOnly Values As New List(Of Object)
        Public Sub Add(name As String, value As Object)
            Values.Add(value)
        End Sub
        Public Sub Clear()
            Values.Clear()
        End Sub
    End Class

    Public Class SQLCommand
        Public Property ConnectionName As String
        Public Property CommandText As String
        Public ReadOnly Property Parameters As New SQLParameters
        Public Sub New()
        End Sub
        Friend Sub New(cn As String, sql As String, ParamArray values() As Object)
            ConnectionName = cn : CommandText = sql : Parameters.Values.AddRange(values)
        End Sub

        Private Function Run(Of T)(f As Func(Of SqliteCommand, T)) As T
            Using con = Connections(ConnectionName).Open(), cmd = con.CreateCommand()
                cmd.CommandText = Regex.Replace(CommandText, "\{([^}]+)\}", "[$1]")
                For Each v In Parameters.Values
                    cmd.Parameters.Add(New SqliteParameter With {.Value = ToDb(v)})
                Next
                Return f(cmd)
            End Using
        End Function

        Public Function ExecuteScalar() As Object
            Dim v = Run(Function(c) c.ExecuteScalar())
            Return If(IsDBNull(v), Nothing, v)
        End Function

        Public Function ExecuteNonQuery() As Integer
            Return Run(Function(c) c.ExecuteNonQuery())
        End Function

        Public Function ExecuteReader(Optional withKey As Boolean = False) As DataTable
            Dim t As New SD.DataTable
            Run(Function(c) Fill(t, c))
            Return New DataTable("", t)
        End Function

        Friend Shared Function ToDb(v As Object) As Object
            If v Is Nothing Then Return DBNull.Value
            If TypeOf v Is Date Then
                Dim d = CDate(v)
                Return d.ToString(If(d.TimeOfDay.Ticks = 0, "yyyy-MM-dd", "yyyy-MM-dd HH:mm:ss"))
            End If
            Return v
        End Function

        ' Column types follow the declared SQL type, so dates compare as dates in filters.
        Friend Shared Function Fill(t As SD.DataTable, c As SqliteCommand) As Integer
            Using rd = c.ExecuteReader()
                If t.Columns.Count = 0 Then
                    For i = 0 To rd.FieldCount - 1
                        Dim dt = rd.GetDataTypeName(i).ToUpperInvariant()
                        Dim ty As Type = GetType(String)
                        If dt.Contains("DATE") OrElse dt.Contains("TIME") Then
                            ty = GetType(Date)
                        ElseIf dt.StartsWith("BOOL") OrElse dt = "BIT" Then
                            ty = GetType(Boolean)
                        ElseIf dt.Contains("INT") Then
                            ty = GetType(Integer)
                        ElseIf dt.Contains("REAL") OrElse dt.Contains("DOUB") OrElse dt.Contains("NUM") OrElse dt.Contains("DEC") OrElse dt.Contains("MONEY") OrElse dt.Contains("FLOAT") Then
                            ty = GetType(Double)
                        ElseIf dt = "" Then
                            ty = GetType(Object)
                        End If
                        t.Columns.Add(rd.GetName(i), ty)
                    Next
                End If
                Dim n = 0
                While rd.Read()
                    Dim r = t.NewRow()
                    For i = 0 To rd.FieldCount - 1
                        Dim v = rd.GetValue(i)
                        If Not IsDBNull(v) AndAlso t.Columns(i).DataType Is GetType(Date) AndAlso TypeOf v Is String Then v = Date.Parse(CStr(v), Globalization.CultureInfo.InvariantCulture)
                        r(i) = v
                    Next
                    t.Rows.Add(r)
                    n += 1
                End While
                For Each col As SD.DataColumn In t.Columns
                    If col.DataType Is GetType(Object) Then col.DataType = If(t.Rows.Count > 0 AndAlso TypeOf t.Rows(0)(col) Is Long, GetType(Long), If(t.Rows.Count > 0 AndAlso TypeOf t.Rows(0)(col) Is Double, GetType(Double), GetType(String)))
                Next
                Return n
            End Using
        End Function
    End Class

    Public Class DataCols
        Private ReadOnly Base As SD.DataTable
        Friend Sub New(t As SD.DataTable)
            Base = t
        End Sub
        Public Function Contains(name As String) As Boolean
            Return Base.Columns.Contains(name)
        End Function
    End Class

    ' A table of rows: read from its connection, or built in memory (query results, builders).
    Public Class DataTable
        Public ReadOnly Name As String
        Public ReadOnly Base As SD.DataTable
        Friend ConnectionName As String
        Private NextId As Integer
        Public Property LoadFilter As String = ""

        Friend Sub New(n As String, t As SD.DataTable)
            Name = n : Base = t
            AddHandler Base.TableNewRow, AddressOf NewRow
        End Sub

        Friend Sub New(n As String, cn As String)
            Me.New(n, New SD.DataTable(n))
            ConnectionName = cn
            Load()
        End Sub

        Private Sub NewRow(sender As Object, e As SD.DataTableNewRowEventArgs)
            If Not Base.Columns.Contains("_Identify") Then Return
            If NextId = 0 AndAlso ConnectionName IsNot Nothing Then NextId = CInt(If(New SQLCommand(ConnectionName, "select seq from sqlite_sequence where name=?", Name).ExecuteScalar(), 0))
            For Each r As SD.DataRow In Base.Rows
                If r.RowState <> SD.DataRowState.Deleted AndAlso Not IsDBNull(r("_Identify")) Then NextId = Math.Max(NextId, CInt(r("_Identify")))
            Next
            NextId += 1
            e.Row("_Identify") = NextId
        End Sub

        Public Sub Load(Optional async As Boolean = False, Optional callback As Object = Nothing)
            Base.Rows.Clear()
            Using con = Connections(ConnectionName).Open(), cmd = con.CreateCommand()
                cmd.CommandText = "select * from [" & Name & "]"
                SQLCommand.Fill(Base, cmd)
            End Using
            If LoadFilter <> "" Then
                Dim keep As New HashSet(Of SD.DataRow)(Base.Select(LoadFilter))
                For Each r In Base.Rows.Cast(Of SD.DataRow).Where(Function(x) Not keep.Contains(x)).ToList()
                    Base.Rows.Remove(r)
                Next
            End If
            Base.AcceptChanges()
            NextId = 0
        End Sub

        Public Sub Save()
            For Each r In Base.Rows.Cast(Of SD.DataRow).ToList()
                SaveRow(r)
            Next
        End Sub

        ' Writes one row's added, changed or deleted state back to the database.
        Friend Sub SaveRow(r As SD.DataRow)
            If r.RowState = SD.DataRowState.Detached Then Return
            If r.HasVersion(SD.DataRowVersion.Proposed) Then r.EndEdit()
            If ConnectionName Is Nothing OrElse r.RowState = SD.DataRowState.Unchanged Then r.AcceptChanges() : Return
            Dim cols = Base.Columns.Cast(Of SD.DataColumn).Select(Function(c) c.ColumnName).ToList()
            Dim cmd As New SQLCommand With {.ConnectionName = ConnectionName}
            Select Case r.RowState
                Case SD.DataRowState.Added
                    cmd.CommandText = "insert into [" & Name & "] ([" & String.Join("],[", cols) & "]) values (" & String.Join(",", cols.Select(Function(c) "?")) & ")"
                    cmd.Parameters.Values.AddRange(cols.Select(Function(c) r(c)))
                Case SD.DataRowState.Modified
                    cmd.CommandText = "update [" & Name & "] set [" & String.Join("]=?,[", cols) & "]=? where _Identify=?"
                    cmd.Parameters.Values.AddRange(cols.Select(Function(c) r(c)))
                    cmd.Parameters.Values.Add(r("_Identify", SD.DataRowVersion.Original))
                Case SD.DataRowState.Deleted
                    cmd.CommandText = "delete from [" & Name & "] where _Identify=?"
                    cmd.Parameters.Values.Add(r("_Identify", SD.DataRowVersion.Original))
            End Select
            For i = 0 To cmd.Parameters.Values.Count - 1
                If IsDBNull(cmd.Parameters.Values(i)) Then cmd.Parameters.Values(i) = Nothing
            Next
            cmd.ExecuteNonQuery()
            r.AcceptChanges()
        End Sub

        Public ReadOnly Property DataRows As List(Of DataRow)
            Get
                Return Base.Rows.Cast(Of SD.DataRow).Where(Function(r) r.RowState <> SD.DataRowState.Deleted).Select(Function(r) New DataRow(Me, r)).ToList()
            End Get
        End Property

        Public ReadOnly Property DataCols As DataCols
            Get
                Return New DataCols(Base)
            End Get
        End Property

        Public Function Find(filter As String, Optional sort As String = "", Optional index As Integer = 0) As DataRow
            Dim rs = Base.Select(filter, sort)
            Return If(index < rs.Length, New DataRow(Me, rs(index)), Nothing)
        End Function

        Public Function Compute(expression As String, Optional filter As String = "") As Object
            Dim v = Base.Compute(expression, filter)
            Return If(IsDBNull(v), Nothing, v)
        End Function

        Public Function AddNew(Optional count As Integer = 1) As DataRow
            Dim r As SD.DataRow = Nothing
            For i = 1 To count
                r = Base.NewRow()
                Base.Rows.Add(r)
            Next
            Return New DataRow(Me, r)
        End Function
    End Class

    Public Class DataTableList
        Friend ReadOnly Items As New Dictionary(Of String, DataTable)
        Default Public ReadOnly Property Item(name As String) As DataTable
            Get
                If Not Items.ContainsKey(name) Then Items(name) = New DataTable(name, ProjectDef.TableConnection(name))
                Return Items(name)
            End Get
        End Property
        Public Function Contains(name As String) As Boolean
            Return Items.ContainsKey(name) OrElse Connections(ProjectDef.TableConnection(name)).GetTableNames().Contains(name)
        End Function
    End Class

    Public Class DataRow
        Friend ReadOnly Table As DataTable
        Public ReadOnly Base As SD.DataRow
        Friend Sub New(t As DataTable, r As SD.DataRow)
            Table = t : Base = r
        End Sub
        ' A number counts the columns the host shows, not the "_" system columns (as Table.Cols does).
        Private Function Column(col As Object) As SD.DataColumn
            If TypeOf col Is String Then Return Base.Table.Columns(CStr(col))
            Return Base.Table.Columns.Cast(Of SD.DataColumn).Where(Function(c) Not c.ColumnName.StartsWith("_")).ElementAt(CInt(col))
        End Function
        Default Public Property Item(col As Object) As Object
            Get
                Dim v = Base(Column(col))
                Return If(IsDBNull(v), Nothing, v)
            End Get
            Set(value As Object)
                Dim c = Column(col)
                Base(c) = If(value Is Nothing OrElse (TypeOf value Is String AndAlso CStr(value) = "" AndAlso c.DataType IsNot GetType(String)), DBNull.Value, value)
            End Set
        End Property
        Public Function IsNull(col As String) As Boolean
            Return IsDBNull(Base(col))
        End Function
        Public Sub Save()
            Table.SaveRow(Base)
        End Sub
        Public Sub Reject()
            Base.CancelEdit()
            Base.RejectChanges()
        End Sub
        Public Sub Delete()
            Base.Delete()
        End Sub
        Public ReadOnly Property RowState As DataRowState
            Get
                Return CType(Base.RowState, DataRowState)
            End Get
        End Property
        ' Kept in the row's _Locked column where its table has one.
        Public Property Locked As Boolean
            Get
                Return Base.Table.Columns.Contains("_Locked") AndAlso Base("_Locked").Equals(True)
            End Get
            Set(value As Boolean)
                If Base.Table.Columns.Contains("_Locked") Then Base("_Locked") = value
            End Set
        End Property
    End Class

    ' Schema changes on a connection: columns added to a table, new tables created.
    Public Class ADOXTable
        Friend ReadOnly Name As String, Connection As String, Exists As Boolean
        Friend ReadOnly Defs As New List(Of String)
        Friend Sub New(n As String, cn As String, e As Boolean)
            Name = n : Connection = cn : Exists = e
        End Sub
        ''' <summary>
        ''' Size is ignored and the column is plain TEXT, which SQLite does not cap, whereas a sized
        ''' Access text column limits the length of what it holds.
        ''' </summary>
        Public Sub AddColumn(name As String, type As ADOXType, Optional size As Integer = 0)
            Dim d = "[" & name & "] " & If(type = ADOXType.Int, "INTEGER", "TEXT")
            If Exists Then Call New SQLCommand(Connection, "alter table [" & Me.Name & "] add column " & d).ExecuteNonQuery() Else Defs.Add(d)
        End Sub
    End Class

    Public Class ADOXBuilder
        Private ReadOnly Connection As String
        Public Sub New(connectionName As String)
            Connection = connectionName
        End Sub
        Public Sub Open()
        End Sub
        Public Sub Close()
        End Sub
        Public ReadOnly Property Tables(name As String) As ADOXTable
            Get
                Return New ADOXTable(name, Connection, True)
            End Get
        End Property
        Public Function NewTable(name As String) As ADOXTable
            Return New ADOXTable(name, Connection, False)
        End Function
        Public Sub AddTable(t As ADOXTable, Optional a As Boolean = True, Optional b As Boolean = True)
            Call New SQLCommand(Connection, "create table [" & t.Name & "] (_Identify INTEGER PRIMARY KEY AUTOINCREMENT" & String.Concat(t.Defs.Select(Function(d) ", " & d)) & ")").ExecuteNonQuery()
        End Sub
    End Class

End Namespace
