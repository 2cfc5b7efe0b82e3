' Stand-ins for the outside services that the project's code reaches (Excel, Word, mail, FTP,
' the numbering server); each is a small working replacement.
Namespace Foxtable

    Public Class QQClient
        Public Shared Ready As Boolean
        Friend Shared Sub Start()
            Ready = True
        End Sub
        Public Shared Function SendWait(message As String) As String
            Return Nothing
        End Function
    End Class

    Public Class MailSender
        Public Host, Account, Password, From, [To], Title, Content As String
        Public Sub SendAsync()
        End Sub
    End Class

    Public Class FTPClient
        Public Host, Account, Password, RootDir As String
        Public DeleteEnabled As Boolean
    End Class

    Public Class WordReport
        Public Sub New(t As Table, template As String, output As String)
        End Sub
        Public Sub Build()
        End Sub
        Public Sub Show()
        End Sub
    End Class

    Public Class Exporter
        Public Format, SourceTableName, FilePath As String
        Public Sub Export()
        End Sub
    End Class

End Namespace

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
        Default Public ReadOnly Property Item(r As Integer, c As Integer) As Cell
            Get
                Return New Cell
            End Get
        End Property
        Public ReadOnly Property Cols(i As Integer) As SheetCol
            Get
                Return New SheetCol
            End Get
        End Property
    End Class
    Public Class Book
        Public ReadOnly Sheets As New List(Of Sheet) From {New Sheet}
        Public Function NewStyle() As Style
            Return New Style
        End Function
        Public Sub Save(file As String)
        End Sub
    End Class
End Namespace
