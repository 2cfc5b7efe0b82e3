' Stand-in for the host platform: builders of in-memory tables (plain, grouped, cross tables).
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

    Public Class DataTableBuilder
        Public Sub New(name As String)
        End Sub
        Public Sub AddDef(name As String, type As Type, Optional length As Integer = 0)
        End Sub
        Public Sub Build(Optional showTable As Boolean = True)
        End Sub
    End Class

    Public Class GroupDefs
        Public Sub AddDef(col As String, Optional a As Object = Nothing, Optional b As Object = Nothing)
        End Sub
    End Class

    Public Class TotalDefs
        Public Sub AddDef(col As String, Optional a As Object = Nothing, Optional b As Object = Nothing, Optional c As Object = Nothing)
        End Sub
        Public Sub AddExp(name As String, expression As String, Optional c As Object = Nothing)
        End Sub
    End Class

    Public Class GroupTableBuilder
        Public Filter As String
        Public ReadOnly Groups As New GroupDefs, Totals As New TotalDefs
        Public Sub New(name As String, source As DataTable)
        End Sub
        Public Sub Build()
        End Sub
    End Class

    Public Class SQlCrossTableBuilder
        Public ConnectionName, Filter As String
        Public HorizontalTotal, VerticalTotal As Boolean
        Public ReadOnly VGroups As New GroupDefs, HGroups As New GroupDefs, Totals As New TotalDefs
        Public Sub New(name As String, table As String)
        End Sub
        Public Sub AddTable(t1 As String, c1 As String, t2 As String, c2 As String, mode As JoinModeEnum)
        End Sub
        Public Function BuildDataSource() As DataTable
            Return Nothing
        End Function
    End Class

    Public Enum ADOXType
        [Char]
        Int
    End Enum
End Namespace
