' Handler that executes one command type, which must be both a Command and an ICommand.
Namespace RemoteAccess.CommandAndQuerys
    Public Interface ICommandHandler(Of T As {Command, ICommand})
        Sub Execute(ByVal cmd As T)
    End Interface
End Namespace
