Namespace RemoteAccess.CommandAndQuerys

    Public Class Query
        Inherits CmdQry
        Implements IQuery

        ''' <summary>
        ''' Leaves Id generation to CmdQry.
        ''' </summary>
        Public Sub New(appKey As String)
            MyBase.New(appKey)
        End Sub

        ''' <summary>
        ''' Uses the given id instead of letting the base create one.
        ''' </summary>
        Public Sub New(id As Guid, appKey As String)
            MyBase.New(id, appKey)
        End Sub

    End Class

End Namespace
