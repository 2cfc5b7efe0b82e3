Imports System.Reflection

' Answers Mono's modal dialogs from Application.Idle with the queued replies (OK when none): MessageBox
' (text to Shown), file/folder dialog (title to Shown; AnswerPath types a path in), other forms to OnForm.
Public Module Ui
    Public Shown As New List(Of String)
    Public Replies As New Queue(Of Object)
    Public OnForm As Action(Of System.Windows.Forms.Form)
    Private hooked As Boolean, busy As New List(Of System.Windows.Forms.Form)

    Public Ended As Integer

    ' A fresh project folder with a new database; Syscmd.Project.Exit is counted instead of ending the run.
    Public Sub NewProject()
        Dim d = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName())
        IO.Directory.CreateDirectory(d)
        For Each f In {"lawfirm.sql", "lawfirm.prj"}
            IO.File.Copy(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, f), IO.Path.Combine(d, f))
        Next
        IO.Directory.CreateDirectory(IO.Path.Combine(d, "Attachments"))
        For Each f In IO.Directory.GetFiles(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Attachments"))
            IO.File.Copy(f, IO.Path.Combine(d, "Attachments", IO.Path.GetFileName(f)))
        Next
        For Each f As System.Windows.Forms.Form In Application.OpenForms.Cast(Of System.Windows.Forms.Form).ToList()
            f.Dispose()
        Next
        OpenProject(d)
        Ended = 0 : Shown.Clear() : Replies.Clear()
        EndProgram = Sub() Ended += 1
        Answer()
        Dim main As New MainForm
    End Sub

    Public Function Open(name As String) As Foxtable.Form
        Forms(name).Open()
        Application.DoEvents()
        Return Forms(name)
    End Function

    ' Clicks a button of a form; the replies answer the dialogs that it shows.
    Public Sub Click(f As Foxtable.Form, button As String, ParamArray replies() As DialogResult)
        Answer(replies)
        CType(f.Controls(button), Button).PerformClick()
    End Sub

    ' The main window's tool strip: chooses a table when one is named, then clicks an item (增加行, 保存).
    Public Sub Tool(item As String, Optional table As String = Nothing)
        Dim s = BaseMainForm.Controls.OfType(Of ToolStrip).First(Function(x) Not TypeOf x Is MenuStrip)
        If table IsNot Nothing Then CType(s.Items(0), ToolStripComboBox).SelectedItem = table
        s.Items.Cast(Of ToolStripItem).First(Function(x) x.Text = item).PerformClick()
    End Sub

    Public Function MainGrid() As DataGridView
        Return BaseMainForm.Controls.OfType(Of DataGridView).First()
    End Function

    ' A grid's context-menu item 增加行.
    Public Sub AddRow(f As Foxtable.Form, grid As String)
        CType(f.Controls(grid), DataGridView).ContextMenuStrip.Items(0).PerformClick()
    End Sub

    ' Types into a cell of a grid; False where the grid begins no edit there.
    Public Function Cell(g As DataGridView, row As Integer, col As String, text As String) As Boolean
        g.CurrentCell = g(col, row)
        If Not g.BeginEdit(True) Then Return False
        g.EditingControl.Text = text
        Return g.EndEdit()
    End Function

    ' The text of the last dialog shown.
    Public Function Last() As String
        Return Shown.LastOrDefault()
    End Function

    Public Sub Exec(ParamArray statements() As String)
        For Each s In statements
            Sql(s)
        Next
    End Sub

    Public Function Sql(text As String) As Object
        Return Functions.Execute("GetOuterValue", "sqldb", text)
    End Function

    Public Sub Answer(ParamArray replies() As DialogResult)
        If Not hooked Then AddHandler Application.Idle, AddressOf Idle
        hooked = True
        For Each r In replies : Ui.Replies.Enqueue(r) : Next
    End Sub

    Public Sub AnswerPath(path As String)
        Answer()
        Replies.Enqueue(path)
    End Sub

    Private Function Field(o As Object, name As String) As Object
        Dim t = o.GetType(), f As FieldInfo = Nothing
        Do While f Is Nothing
            f = t.GetField(name, BindingFlags.Instance Or BindingFlags.NonPublic)
            t = t.BaseType
        Loop
        Return f.GetValue(o)
    End Function

    Private Sub Idle(sender As Object, e As EventArgs)
        Dim f As System.Windows.Forms.Form = Nothing
        For Each o As System.Windows.Forms.Form In Application.OpenForms
            If o.Modal AndAlso o.Visible Then f = o
        Next
        ' busy: answer still running (a nested dialog's loop ends with one more Idle)
        If f Is Nothing OrElse f.DialogResult <> DialogResult.None OrElse busy.Contains(f) Then Return
        busy.Add(f)
        Try
            Reply(f, f.GetType().Name)
        Finally
            busy.Remove(f)
        End Try
    End Sub

    Private Sub Reply(f As System.Windows.Forms.Form, kind As String)
        If kind <> "MessageBoxForm" AndAlso kind <> "DialogForm" AndAlso OnForm IsNot Nothing Then OnForm(f) : Return
        Dim r = If(Replies.Count > 0, Replies.Dequeue(), DialogResult.OK)
        Shown.Add(If(kind = "MessageBoxForm", Field(f, "msgbox_text"), f.Text))
        If TypeOf r Is String Then
            Dim d = Field(f, "owner")
            If TypeOf d Is FolderBrowserDialog Then
                d.SelectedPath = r
                f.DialogResult = DialogResult.OK
            Else
                Field(d, "fileNameComboBox").Text = r
                Field(d, "openSaveButton").PerformClick()
            End If
        Else
            f.DialogResult = r
        End If
    End Sub
End Module
