' Handler that executes one query type, which must be both a Query and an IQuery.
Namespace RemoteAccess.CommandAndQuerys
    Public Interface IQueryHandler(Of T As {Query, IQuery})
        Sub Execute(ByVal qry As T)
    End Interface
End Namespace
