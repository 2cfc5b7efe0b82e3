' Stand-in for the host platform: the project's forms, made as WinForms windows from the project
' definition, with their controls, bindings and events, and the main window.
Imports SWF = System.Windows.Forms

Namespace Foxtable

    Public Class FormEventArgs
        Inherits EventArgs
        Public ReadOnly Form As Form
        Public Cancel As Boolean
        Friend Sub New(f As Form)
            Form = f
        End Sub
    End Class

    Public Class ControlEventArgs
        Inherits FormEventArgs
        Public ReadOnly Sender As Object
        Friend Sub New(f As Form, s As Object)
            MyBase.New(f)
            Sender = s
        End Sub
    End Class

    Public Class ControlKeyEventArgs
        Inherits SWF.KeyEventArgs
        Public ReadOnly Form As Form, Sender As Object
        Friend Sub New(f As Form, s As Object, k As SWF.Keys)
            MyBase.New(k)
            Form = f : Sender = s
        End Sub
    End Class

    Public Class TreeViewEventArgs
        Inherits FormEventArgs
        Public ReadOnly Node As WinForm.TreeNode
        Friend Sub New(f As Form, n As WinForm.TreeNode)
            MyBase.New(f)
            Node = n
        End Sub
    End Class

    Public Class TableEventArgs
        Inherits FormEventArgs
        Public ReadOnly Table As Table
        Friend Sub New(f As Form, t As Table)
            MyBase.New(f)
            Table = t
        End Sub
    End Class

    Public Class RowColEventArgs
        Inherits TableEventArgs
        Public ReadOnly Row As Row, Col As Col
        Friend Sub New(f As Form, t As Table, r As Integer, c As Integer)
            MyBase.New(f, t)
            If r >= 0 AndAlso r < t.Rows.Count Then Row = t.Rows(r)
            If c >= 0 AndAlso c < t.Cols.Count Then Col = t.Cols(c)
        End Sub
    End Class

    Public Class DrawCellEventArgs
        Inherits RowColEventArgs
        Public Style As String
        Friend Sub New(f As Form, t As Table, r As Integer, c As Integer)
            MyBase.New(f, t, r, c)
        End Sub
    End Class

    Public Class FormList
        Private ReadOnly Items As New Dictionary(Of String, Form)
        Default Public ReadOnly Property Item(name As String) As Form
            Get
                If Not Items.ContainsKey(name) Then
                    If Not ProjectDef.Lines.Any(Function(l) l(0) = "form" AndAlso l(1) = name) Then Throw New ArgumentException("没有窗口: " & name)
                    Items(name) = New Form(name)
                End If
                Return Items(name)
            End Get
        End Property
    End Class

    Public Class Form
        Public ReadOnly Name As String
        Public DropDownBox As WinForm.DropDownBox
        Private Window As SWF.Form
        Private ReadOnly Ctls As New Dictionary(Of String, Object)
        Private ReadOnly Timer As New SWF.Timer

        Friend Sub New(n As String)
            Name = n
            AddHandler Timer.Tick, Sub() Fire("(form)", "TimerTick", New FormEventArgs(Me))
        End Sub

        Private ReadOnly Property Def As String()
            Get
                Return ProjectDef.Lines.First(Function(l) l(0) = "form" AndAlso l(1) = Name)
            End Get
        End Property

        ' Runs the handler that the definition binds to this control's event.
        Friend Sub Fire(control As String, ev As String, e As Object)
            For Each l In ProjectDef.Lines.Where(Function(x) x(0) = "event" AndAlso x(1) = Name AndAlso x(2) = control AndAlso x(3) = ev)
                Invoke(l(4), e)
            Next
        End Sub

        ' The window and its controls, laid out top to bottom in the definition's order.
        Private Sub Build()
            Window = New SWF.Form With {.Text = Name, .AutoScroll = True, .StartPosition = SWF.FormStartPosition.CenterScreen}
            Ctls.Clear()
            Dim y = 8, x = 8
            For Each l In ProjectDef.Lines.Where(Function(d) d(0) = "control" AndAlso d(1) = Name)
                Dim c = WinForm.Make(Me, l(2), l(3), If(l.Length > 4, l(4), ""), l.ElementAtOrDefault(5))
                c.Name = l(2)
                If TypeOf c Is SWF.Button AndAlso x + 110 > 800 Then x = 8 : y += 34
                c.Location = New Drawing.Point(x, y)
                If TypeOf c Is SWF.Button Then
                    x += 110
                Else
                    If x > 8 Then y += 34
                    c.Location = New Drawing.Point(8, y)
                    ' A box shows to its left the name of its column, or the caption that the definition gives it.
                    Dim cap = If(c.DataBindings.Count > 0, c.DataBindings(0).BindingMemberInfo.BindingField, If(l.Length > 4 AndAlso (TypeOf c Is SWF.TextBoxBase OrElse TypeOf c Is SWF.ComboBox OrElse TypeOf c Is SWF.DateTimePicker), l(4), ""))
                    If cap <> "" Then
                        Window.Controls.Add(New SWF.Label With {.Text = cap, .Location = c.Location + New Drawing.Size(0, 4), .AutoSize = True})
                        c.Left = 100
                    End If
                    y += c.Height + 6 : x = 8
                End If
                Window.Controls.Add(c)
                Ctls(l(2)) = c
            Next
            Window.ClientSize = New Drawing.Size(Math.Min(800, Ctls.Values.Cast(Of SWF.Control).Select(Function(c) c.Right).DefaultIfEmpty(200).Max() + 8) + 20, Math.Min(560, y + 40))
            AddHandler Window.Load, Sub() Fire("(form)", "AfterLoad", New FormEventArgs(Me))
            AddHandler Window.FormClosing, Sub(s, e)
                                               Dim a As New FormEventArgs(Me)
                                               Fire("(form)", "BeforeClose", a)
                                               e.Cancel = a.Cancel
                                           End Sub
            AddHandler Window.FormClosed, Sub()
                                              Timer.Enabled = False
                                              Window = Nothing
                                              If DropDownBox IsNot Nothing Then DropDownBox.Dropdown = Nothing : DropDownBox = Nothing
                                              Fire("(form)", "AfterClose", New FormEventArgs(Me))
                                          End Sub
        End Sub

        Public ReadOnly Property Controls(name As String) As Object
            Get
                If Window Is Nothing Then Build()
                Return Ctls(name)
            End Get
        End Property

        ' Shows the form (as a dialog where the definition says so); its AfterLoad runs as it loads.
        Public Sub Open()
            If Opened Then Window.Activate() : Return
            If Window Is Nothing Then Build()
            Dim d = Def
            If d.Length > 3 AndAlso d(3) <> "" Then Timer.Interval = CInt(d(3)) : Timer.Enabled = True
            Window.Text = If(Window.Text = "", Name, Window.Text)
            If d(2) = "dialog" Then Window.ShowDialog() Else Window.Show()
        End Sub

        Public ReadOnly Property Opened As Boolean
            Get
                Return Window IsNot Nothing AndAlso Window.Visible
            End Get
        End Property

        Public Sub Close()
            If Window IsNot Nothing Then Window.Close()
        End Sub

        Public Property Text As String
            Get
                If Window Is Nothing Then Build()
                Return Window.Text
            End Get
            Set(value As String)
                If Window Is Nothing Then Build()
                Window.Text = value
            End Set
        End Property

        Public Property TimerEnabled As Boolean
            Get
                Return Timer.Enabled
            End Get
            Set(value As Boolean)
                Timer.Enabled = value
            End Set
        End Property

        Friend ReadOnly Property Base As SWF.Form
            Get
                If Window Is Nothing Then Build()
                Return Window
            End Get
        End Property
    End Class

    ' The main window: a menu of the project's forms (from the menu table), a grid of MainTable and a
    ' tool strip to choose it among the project's tables, add a row to it and save every table.
    Public Class MainForm
        Inherits SWF.Form
        Private ReadOnly Grid As New WinForm.Grid With {.Dock = SWF.DockStyle.Fill}
        Private ReadOnly Choice As New SWF.ToolStripComboBox With {.DropDownStyle = SWF.ComboBoxStyle.DropDownList}
        Public Sub New()
            Text = "律所管理"
            Width = 1000 : Height = 700
            Dim menu As New SWF.MenuStrip
            For Each g In DataTables("menu").DataRows.GroupBy(Function(r) CStr(r("groups")))
                Dim top As New SWF.ToolStripMenuItem(g.Key)
                For Each r In g
                    Dim n = CStr(r("mname"))
                    top.DropDownItems.Add(n, Nothing, Sub() Forms(n).Open())
                Next
                menu.Items.Add(top)
            Next
            Choice.Items.AddRange(ProjectDef.Lines.Where(Function(l) l(0) = "table").Select(Function(l) l(1)).ToArray())
            AddHandler Choice.SelectedIndexChanged, Sub() MainTable = Tables(Choice.Text)
            Dim tools As New SWF.ToolStrip
            tools.Items.Add(Choice)
            tools.Items.Add("增加行", Nothing, Sub() If MainTable IsNot Nothing Then MainTable.AddNew())
            tools.Items.Add("保存", Nothing, Sub()
                                               For Each t In DataTables.Items.Values.ToList() : t.Save() : Next
                                           End Sub)
            Controls.Add(Grid)
            Controls.Add(tools)
            Controls.Add(menu)
            MainMenuStrip = menu
            BaseMainForm = Me
            AddHandler Shown, Sub() Forms("主界面").Open()
        End Sub
        Friend Sub ShowTable(t As Table)
            Grid.Show(Nothing, t)
            Choice.Text = t.Name
        End Sub
    End Class

    Public Class Grid
        Friend Shared Active As SWF.DataGridView
        Friend Shared Sub MoveColumn(d As Integer)
            If Active Is Nothing OrElse Active.CurrentCell Is Nothing Then Return
            Dim cs = Active.Columns.Cast(Of SWF.DataGridViewColumn).OrderBy(Function(x) x.DisplayIndex).ToList()
            Dim i = cs.IndexOf(Active.Columns(Active.CurrentCell.ColumnIndex))
            If i + d < 0 OrElse i + d >= cs.Count Then Return
            cs.Reverse(Math.Min(i, i + d), 2)
            ' Mono re-sorts the columns by DisplayIndex after each change: one set past the end goes last.
            For Each c In cs : c.DisplayIndex = cs.Count : Next
        End Sub
    End Class

End Namespace
