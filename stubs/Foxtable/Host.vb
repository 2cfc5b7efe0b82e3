' Stand-in for the host platform: its global module (the project, its collections, program-wide
' helpers) and the reader of the project definition file lawfirm.prj.
Imports System.Reflection
Imports System.Security.Cryptography
Imports System.Text

Namespace Foxtable

    Public Module OO_00oOO
        Public ProjectPath As String
        Public DataTables As DataTableList
        Public Tables As TableList
        Public Forms As FormList
        Public Connections As ConnectionList
        Private Main As Table
        ' The table that the main window shows.
        Public Property MainTable As Table
            Get
                Return Main
            End Get
            Set(value As Table)
                Main = value
                If TypeOf BaseMainForm Is MainForm Then CType(BaseMainForm, MainForm).ShowTable(value)
            End Set
        End Property
        Public BaseMainForm As System.Windows.Forms.Form
        ' What Syscmd.Project.Exit does: end the running program.
        Public EndProgram As Action = Sub() Environment.Exit(0)

        ' Opens the project in a folder: its definition, and its database, made from lawfirm.sql when
        ' missing; the Reports folder (where Word reports are written) is made when missing.
        Public Sub OpenProject(folder As String)
            ProjectPath = IO.Path.GetFullPath(folder).TrimEnd(IO.Path.DirectorySeparatorChar) & IO.Path.DirectorySeparatorChar
            DataTables = New DataTableList : Tables = New TableList : Forms = New FormList : Connections = New ConnectionList
            SqliteFunction.RegisterFunction(GetType(YearFunction))
            ProjectDef.Read(ProjectPath & "lawfirm.prj")
            For Each f In ProjectDef.Lines.Where(Function(l) l(0) = "connection").Select(Function(l) l(2)).Distinct()
                If IO.File.Exists(ProjectPath & f) Then Continue For
                Using con As New Mono.Data.Sqlite.SqliteConnection("Data Source=" & ProjectPath & f)
                    con.Open()
                    For Each s In IO.File.ReadAllText(ProjectPath & "lawfirm.sql").Split({";" & vbLf, ";" & vbCrLf}, StringSplitOptions.RemoveEmptyEntries).Where(Function(x) x.Trim() <> "")
                        Using cmd = con.CreateCommand()
                            cmd.CommandText = s
                            cmd.ExecuteNonQuery()
                        End Using
                    Next
                End Using
            Next
            IO.Directory.CreateDirectory(ProjectPath & "Reports")
            QQClient.Start()
        End Sub

        Public ReadOnly Property ComputerId As String
            Get
                Dim id = If(IO.File.Exists("/etc/machine-id"), IO.File.ReadAllText("/etc/machine-id").Trim(), Environment.MachineName)
                Return BitConverter.ToString(MD5.Create().ComputeHash(Encoding.UTF8.GetBytes(id)), 0, 8).Replace("-", "")
            End Get
        End Property

        Public ReadOnly Property Functions As New FunctionList

        Public Class FileSys
            Public Shared Sub CopyFile(source As String, target As String, Optional overwrite As Boolean = False)
                IO.File.Copy(source, target, overwrite)
            End Sub
            Public Shared Sub WriteAllText(file As String, text As String, append As Boolean)
                If append Then IO.File.AppendAllText(file, text) Else IO.File.WriteAllText(file, text)
            End Sub
        End Class

        Private Function Cipher(key As String, iv As String) As SymmetricAlgorithm
            Dim a = Aes.Create()
            a.Key = SHA256.Create().ComputeHash(Encoding.UTF8.GetBytes(key))
            a.IV = MD5.Create().ComputeHash(Encoding.UTF8.GetBytes(iv))
            Return a
        End Function

        Public Function EncryptText(text As String, key As String, iv As String) As String
            If text = "" Then Return ""
            Dim b = Encoding.UTF8.GetBytes(text)
            Return Convert.ToBase64String(Cipher(key, iv).CreateEncryptor().TransformFinalBlock(b, 0, b.Length))
        End Function

        ' Text that is not a cipher of this key gives "".
        Public Function DecryptText(text As String, key As String, iv As String) As String
            Try
                Dim b = Convert.FromBase64String(text)
                Return Encoding.UTF8.GetString(Cipher(key, iv).CreateDecryptor().TransformFinalBlock(b, 0, b.Length))
            Catch ex As Exception
                Return ""
            End Try
        End Function

        Public Function Round2(value As Object, digits As Integer) As Double
            Return Math.Round(CDbl(If(value, 0)), digits, MidpointRounding.AwayFromZero)
        End Function

        ' A small notice that does not wait for an answer.
        Public Sub PopMessage(text As String, Optional title As String = "")
            Dim f As New System.Windows.Forms.Form With {.Text = title, .Width = 300, .Height = 120, .TopMost = True}
            f.Controls.Add(New System.Windows.Forms.Label With {.Text = text, .Dock = System.Windows.Forms.DockStyle.Fill})
            f.Show()
        End Sub

        ' Runs a handler or function "part:Method" of the project's code.
        Friend Function Invoke(target As String, ParamArray args() As Object) As Object
            Dim p = target.Split(":"c)
            Dim asm = AppDomain.CurrentDomain.GetAssemblies().FirstOrDefault(Function(a) a.GetName().Name = p(0))
            If asm Is Nothing Then asm = Assembly.Load(p(0))
            Try
                Return asm.GetType("UserCode").GetMethod(p(1)).Invoke(Nothing, args)
            Catch ex As TargetInvocationException
                Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(ex.InnerException).Throw()
                Return Nothing
            End Try
        End Function
    End Module

    Public Class FunctionList
        Public Function Execute(name As String, ParamArray args() As Object) As Object
            Dim target As String = Nothing
            If Not ProjectDef.FunctionNames.TryGetValue(name, target) Then target = "005_part:" & name
            Return Invoke(target, New Object() {args})
        End Function
    End Class

    ' The settings file config.txt in ProjectPath: one "key=value" a line.
    Public Class ProjectConfig
        Private Shared ReadOnly Property File As String
            Get
                Return ProjectPath & "config.txt"
            End Get
        End Property
        Private Shared Function Read() As Dictionary(Of String, String)
            Dim d As New Dictionary(Of String, String)
            If IO.File.Exists(File) Then
                For Each l In IO.File.ReadAllLines(File).Where(Function(x) x.Contains("="))
                    d(l.Substring(0, l.IndexOf("="c))) = l.Substring(l.IndexOf("="c) + 1)
                Next
            End If
            Return d
        End Function
        Public Shared Function GetConfigValue(key As String, Optional defaultValue As String = "") As String
            Dim v As String = Nothing
            Return If(Read().TryGetValue(key, v), v, defaultValue)
        End Function
        Public Shared Sub SaveConfigValue(key As String, value As String)
            Dim d = Read()
            d(key) = value
            IO.File.WriteAllLines(File, d.Select(Function(kv) kv.Key & "=" & kv.Value))
        End Sub
    End Class

    Public Class Syscmd
        Public Class Project
            Public Shared Sub [Exit]()
                EndProgram()
            End Sub
        End Class
        Public Class Column
            Public Shared Sub MoveLeft()
                Grid.MoveColumn(-1)
            End Sub
            Public Shared Sub MoveRight()
                Grid.MoveColumn(1)
            End Sub
        End Class
    End Class

    ' The project definition: one item a line, tab-separated, "#" starts a comment.
    Friend Module ProjectDef
        Friend Lines As New List(Of String())
        Friend TableConnections As New Dictionary(Of String, String)
        Friend Relations As New Dictionary(Of String, String())
        Friend TableControls As New Dictionary(Of String, String)
        Friend FunctionNames As New Dictionary(Of String, String)

        Friend Sub Read(file As String)
            Lines = IO.File.ReadAllLines(file).Where(Function(l) l.Trim() <> "" AndAlso Not l.StartsWith("#")).Select(Function(l) l.Split(ControlChars.Tab)).ToList()
            TableConnections.Clear() : Relations.Clear() : TableControls.Clear() : FunctionNames.Clear()
            For Each l In Lines
                Select Case l(0)
                    Case "connection" : Connections.Add(l(1), l(2))
                    Case "table" : TableConnections(l(1)) = l(2)
                    Case "relation" : Relations(l(1)) = {l(2), l(3)}
                    Case "function" : FunctionNames(l(1)) = l(2)
                    Case "control" : If l(3) = "Table" Then TableControls(l(1) & "_" & l(2)) = If(l.Length > 4, l(4), "")
                End Select
            Next
        End Sub

        Friend Function TableConnection(name As String) As String
            Dim c As String = Nothing
            Return If(TableConnections.TryGetValue(name, c), c, "lawyer")
        End Function
    End Module

End Namespace
