' Stand-in for the WMI service of the host's operating system, which Mono cannot reach.
Public Module WmiStandIn
    Public Function GetObject(path As String) As Object
        Return Nothing
    End Function
End Module
