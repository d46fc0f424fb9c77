' Concrete CmdQry type marked as ICommand that adds nothing of its own; its constructors pass
' straight to the base, giving either a new or a supplied Id and Version 1.
Imports EvreFen.JSON
Imports EvreFen.RemoteAccess
Imports EvreFen.RemoteAccess.Com
Imports EvreFen.RemoteAccess.CommandAndQuerys
Imports EvreFen.RemoteAccess.Enums
Imports EvreFen.RemoteAccess.Rpc

Namespace RemoteAccess.CommandAndQuerys
Public Class Command : Inherits CmdQry
    Implements ICommand
#Region "Constructors & Destructors"

    Public Sub New(appKey As String)
        MyBase.New(appKey)
    End Sub

    Public Sub New(id As Guid, appKey As String)
        MyBase.New(id, appKey)
    End Sub

#End Region
End Class
End Namespace
