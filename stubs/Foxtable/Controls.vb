' Stand-in for the host platform: the controls of its forms, as real WinForms controls. A control
' may be bound to a column ("table.column"); a Table control shows a table view.
Imports SWF = System.Windows.Forms

Namespace Foxtable

    Public Enum ChartTypeEnum
        Bar
        Line
        Pie
    End Enum
    Public Enum CompassEnum
        East
        West
        North
        South
    End Enum

End Namespace

Namespace Foxtable.WinForm

    Friend Module Maker
        Friend Function Make(f As Form, name As String, type As String, src As String, Optional format As String = Nothing) As SWF.Control
            Dim c As SWF.Control
            Select Case type
                Case "Button" : c = New SWF.Button With {.Text = If(src <> "", src, name), .Width = 104}
                Case "Label" : c = New SWF.Label With {.Text = If(src <> "", src, name), .AutoSize = True}
                Case "CheckBox" : c = New CheckBox With {.Text = name}
                Case "ComboBox" : c = New ComboBox
                Case "NumericComboBox" : c = New NumericComboBox
                Case "DateTimePicker" : c = New DateTimePicker With {.Format = SWF.DateTimePickerFormat.Custom, .CustomFormat = If(format, "yyyy-MM-dd")}
                Case "DropDownBox" : c = New DropDownBox With {.Form = src}
                Case "TreeView" : c = New TreeView With {.Width = 300, .Height = 220}
                Case "Chart" : c = New Chart
                Case "FileManager" : c = New FileManager
                Case "Table", "Grid"
                    Dim g As New Grid
                    g.Show(f, Tables(If(type = "Table", f.Name & "_" & name, src)))
                    c = g
                Case Else : c = New TextBox
            End Select
            ' The binding comes first, so a handler reads the value it has written to the row.
            If Not {"Table", "Grid", "Button", "Label"}.Contains(type) AndAlso src.Contains(".") Then
                Dim p = src.LastIndexOf("."c)
                Dim prop = If(TypeOf c Is SWF.DateTimePicker, "Value", If(TypeOf c Is SWF.CheckBox, "Checked", "Text"))
                Dim t = Tables(src.Substring(0, p)), col = src.Substring(p + 1)
                Dim b = c.DataBindings.Add(prop, t.BS, col, True, SWF.DataSourceUpdateMode.Never)
                If prop = "Value" Then b.NullValue = Date.Today
                ' Only a changed value is written (at once): the value shown from the row leaves the row
                ' unchanged; a value that the code puts into the row is shown.
                Dim write As EventHandler = Sub()
                                                Dim r = t.Current
                                                If r Is Nothing Then Return
                                                ' A locked row keeps its value; an edited row stays current where the sort moves it.
                                                If r.Locked Then b.ReadValue() : Return
                                                If Convert.ToString(If(r(col), b.NullValue)) <> Convert.ToString(CallByName(c, prop, CallType.Get)) Then b.WriteValue() : t.BS.EndEdit() : t.MoveTo(r.Base)
                                            End Sub
                AddHandler t.BS.ListChanged, Sub(s, e) If e.ListChangedType = ComponentModel.ListChangedType.ItemChanged AndAlso Not c.Focused Then b.ReadValue()
                AddHandler c.TextChanged, write
                If prop = "Value" Then AddHandler CType(c, SWF.DateTimePicker).ValueChanged, write
            End If
            Dim fire = Sub(ev As String) f.Fire(c.Name, ev, New ControlEventArgs(f, c))
            AddHandler c.Click, Sub() If TypeOf c Is SWF.Button Then fire("Click")
            AddHandler c.TextChanged, Sub() fire("TextChanged")
            AddHandler c.KeyDown, Sub(s, e) f.Fire(c.Name, "KeyDown", New ControlKeyEventArgs(f, c, e.KeyData))
            If TypeOf c Is SWF.ComboBox Then AddHandler c.TextChanged, Sub() fire("ValueChanged")
            If TypeOf c Is SWF.DateTimePicker Then AddHandler CType(c, SWF.DateTimePicker).ValueChanged, Sub() fire("ValueChanged")
            If TypeOf c Is SWF.TreeView Then
                Dim t = CType(c, SWF.TreeView)
                AddHandler t.AfterSelect, Sub(s, e) f.Fire(c.Name, "AfterSelectNode", New TreeViewEventArgs(f, e.Node))
                AddHandler t.NodeMouseClick, Sub(s, e) f.Fire(c.Name, "NodeMouseClick", New TreeViewEventArgs(f, e.Node))
            End If
            Return c
        End Function
    End Module

    Public Class TextBox
        Inherits SWF.TextBox
        Public Property Value As Object
            Get
                Return Text
            End Get
            Set(value As Object)
                Text = CStr(value)
            End Set
        End Property
    End Class

    Public Class CheckBox
        Inherits SWF.CheckBox
        Public Property Value As Boolean
            Get
                Return Checked
            End Get
            Set(value As Boolean)
                Checked = value
            End Set
        End Property
    End Class

    Public Class DateTimePicker
        Inherits SWF.DateTimePicker
    End Class

    Public Class ComboBox
        Inherits SWF.ComboBox
        ' The choices, "a|b|c".
        Public Property ComboList As String
            Get
                Return String.Join("|", Items.Cast(Of Object))
            End Get
            Set(value As String)
                Items.Clear()
                Items.AddRange(If(value, "").Split("|"c).Where(Function(s) s <> "").ToArray())
            End Set
        End Property
        ''' <summary>
        ''' Unlike the WinForms SelectedValue it hides, which reads the selected item through
        ''' ValueMember and is null when nothing is selected, this returns the box's text, even
        ''' typed text that matches no item.
        ''' </summary>
        Public Shadows ReadOnly Property SelectedValue As Object
            Get
                Return Text
            End Get
        End Property
        Public Overridable Property Value As Object
            Get
                Return Text
            End Get
            Set(value As Object)
                Text = If(value Is Nothing, "", value.ToString())
            End Set
        End Property
    End Class

    Public Class NumericComboBox
        Inherits ComboBox
        Public Overrides Property Value As Object
            Get
                Return If(Text = "", Nothing, CObj(Val(Text)))
            End Get
            Set(value As Object)
                MyBase.Value = value
            End Set
        End Property
    End Class

    ' A box whose drop-down is a form of the project; the form sees it as its DropDownBox.
    Public Class DropDownBox
        Inherits TextBox
        Friend Form As String
        Friend Dropdown As Foxtable.Form
        Public Sub New()
            AddHandler DoubleClick, Sub() ShowDropdown()
        End Sub
        Public Sub ShowDropdown()
            Dropdown = Forms(Form)
            Dropdown.DropDownBox = Me
            Dropdown.Open()
        End Sub
        Public Sub CloseDropdown()
            If Dropdown IsNot Nothing Then Dropdown.Close()
        End Sub
    End Class

    Public Class TreeNode
        Inherits SWF.TreeNode
        Public DataRow As Foxtable.DataRow
        Friend Sub New(text As String)
            Me.Text = text : Name = text
        End Sub
        Public ReadOnly Property ParentNode As TreeNode
            Get
                Return CType(Parent, TreeNode)
            End Get
        End Property
        Public Sub Delete()
            Remove()
        End Sub
    End Class

    Public Class TreeNodes
        Friend ReadOnly Base As SWF.TreeNodeCollection
        Friend Sub New(b As SWF.TreeNodeCollection)
            Base = b
        End Sub
        Public Function Insert(text As String, index As Integer) As TreeNode
            Dim n As New TreeNode(text)
            Base.Insert(index, n)
            Return n
        End Function
        Public Function GetEnumerator() As IEnumerator
            Return Base.GetEnumerator()
        End Function
    End Class

    Public Class TreeView
        Inherits SWF.TreeView
        Public Sub New()
            ' Every tree here shows check boxes, whereas a plain WinForms TreeView starts with
            ' CheckBoxes off.
            CheckBoxes = True
        End Sub

        ' One node level a field ("A|B|C"), one node a distinct value; a node keeps its first row.
        Public Sub BuildTree(source As Object, fields As String, Optional filter As String = "", Optional sort As String = "")
            Dim t As DataTable = If(TypeOf source Is String, DataTables(CStr(source)), CType(source, DataTable))
            MyBase.Nodes.Clear()
            Dim fs = fields.Split("|"c)
            For Each r In t.Base.Select(filter, If(sort <> "", sort, String.Join(",", fs.Select(Function(x) "[" & x & "]"))))
                Dim nodes = MyBase.Nodes
                For Each fld In fs
                    If IsDBNull(r(fld)) OrElse CStr(r(fld)) = "" Then Exit For
                    Dim n = CType(nodes.Cast(Of SWF.TreeNode).FirstOrDefault(Function(x) x.Text = CStr(r(fld))), TreeNode)
                    If n Is Nothing Then n = New TreeNode(CStr(r(fld))) With {.DataRow = New DataRow(t, r)} : nodes.Add(n)
                    nodes = n.Nodes
                Next
            Next
        End Sub

        Public Shadows ReadOnly Property Nodes As TreeNodes
            Get
                Return New TreeNodes(MyBase.Nodes)
            End Get
        End Property

        Public Shadows Property SelectedNode As TreeNode
            Get
                Return CType(MyBase.SelectedNode, TreeNode)
            End Get
            Set(value As TreeNode)
                MyBase.SelectedNode = value
            End Set
        End Property

        Public ReadOnly Property AllNodes As List(Of TreeNode)
            Get
                Dim all As New List(Of TreeNode)
                Dim walk As Action(Of SWF.TreeNodeCollection) = Sub(ns)
                                                                   For Each n As TreeNode In ns
                                                                       all.Add(n)
                                                                       walk(n.Nodes)
                                                                   Next
                                                               End Sub
                walk(MyBase.Nodes)
                Return all
            End Get
        End Property
    End Class

    ' The grid of a table control or of a form that edits a table.
    Public Class Grid
        Inherits SWF.DataGridView
        Friend View As Table
        Friend Sub Show(f As Form, t As Table)
            View = t : t.ShownIn = Me
            Width = 780 : Height = 200 : AllowUserToAddRows = False
            AddHandler t.Layout, AddressOf Hide
            AddHandler DataBindingComplete, AddressOf Hide
            DataSource = t.BS
            AddHandler Enter, Sub() Foxtable.Grid.Active = Me
            ContextMenuStrip = New SWF.ContextMenuStrip
            ContextMenuStrip.Items.Add("增加行", Nothing, Sub() View.AddNew())
            ' A locked row takes no edit.
            AddHandler CellBeginEdit, Sub(s, e) e.Cancel = View.Rows(e.RowIndex).Locked
            If f Is Nothing Then Return
            AddHandler CellDoubleClick, Sub(s, e) f.Fire(Name, "DoubleClick", New RowColEventArgs(f, View, e.RowIndex, ColIndex(e.ColumnIndex)))
            AddHandler CellBeginEdit, Sub(s, e)
                                          Dim a As New RowColEventArgs(f, View, e.RowIndex, ColIndex(e.ColumnIndex))
                                          f.Fire(Name, "PrepareEdit", a)
                                          e.Cancel = e.Cancel OrElse a.Cancel
                                      End Sub
            Dim changed As EventHandler = Sub() f.Fire(Name, "CurrentChanged", New TableEventArgs(f, View))
            AddHandler t.BS.CurrentChanged, changed
            AddHandler Disposed, Sub() RemoveHandler t.BS.CurrentChanged, changed
            AddHandler CellFormatting, Sub(s, e)
                                           Dim a As New DrawCellEventArgs(f, View, e.RowIndex, ColIndex(e.ColumnIndex))
                                           f.Fire(Name, "DrawCell", a)
                                           Dim st = ProjectDef.Lines.FirstOrDefault(Function(l) l(0) = "style" AndAlso l(1) = a.Style)
                                           If st IsNot Nothing Then e.CellStyle.BackColor = Drawing.Color.FromName(st(2))
                                       End Sub
        End Sub
        ' A grid column's place among the view's Cols (the grid also holds the hidden "_" columns).
        Private Function ColIndex(i As Integer) As Integer
            Return If(i < 0, i, View.Cols.FindIndex(Function(c) c.Name = Columns(i).DataPropertyName))
        End Function
        Private Shadows Sub Hide()
            For Each c As SWF.DataGridViewColumn In Columns
                c.Visible = Not View.Hidden.Contains(c.DataPropertyName) AndAlso Not c.DataPropertyName.StartsWith("_")
            Next
        End Sub
    End Class

    Public Class ChartAxis
        Public Text As String
        Public DataField As String
        Public ReadOnly Values As New Dictionary(Of Integer, Object)
        Default Public Property Item(i As Integer) As Object
            Get
                Return If(Values.ContainsKey(i), Values(i), Nothing)
            End Get
            Set(value As Object)
                Values(i) = value
            End Set
        End Property
    End Class

    Public Class ChartSeries
        Public Text, TooltipText, DataLabelText As String
        Public Length As Integer
        Public ReadOnly X As New ChartAxis, Y As New ChartAxis
    End Class

    ' A plain chart: it keeps what the code gives it, so the data can be read back; it draws nothing.
    Public Class Chart
        Inherits SWF.Panel
        Public DataSource As String
        Public ChartType As ChartTypeEnum
        Public HeaderText As String
        Public VisualEffect, LegendVisible As Boolean
        Public LegendCompass As CompassEnum
        Public ReadOnly AxisY As New ChartAxis
        Public ReadOnly SeriesList As New SeriesList
        Public Sub New()
            Width = 400 : Height = 200 : BorderStyle = SWF.BorderStyle.FixedSingle
        End Sub
    End Class

    Public Class SeriesList
        Inherits List(Of ChartSeries)
        Public Overloads Function Add() As ChartSeries
            Dim s As New ChartSeries
            MyBase.Add(s)
            Return s
        End Function
    End Class

    ' A plain file manager: it keeps the FTP client it is given.
    Public Class FileManager
        Inherits SWF.ListBox
        Public FTPClient As FTPClient
        Public Sub Build()
            Items.Clear()
            If FTPClient IsNot Nothing Then Items.Add(FTPClient.Host & "/" & FTPClient.RootDir)
        End Sub
    End Class

End Namespace
