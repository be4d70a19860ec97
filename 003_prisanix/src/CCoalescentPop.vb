'A coalescent pop contains nodes that are related & can coalesce. It is associated with a particular time period.
'There can be multiple Coalescent Pops per subpop if the pop fragments within the time period.
Public Class CCoalescentPop

    ''' <summary>
    ''' Nodes holds the nodes of this pop that can coalesce.
    ''' </summary>
    Public ID As String
    Public Ne As Integer
    Public Nodes As New Collection

End Class
