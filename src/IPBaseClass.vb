''' <summary>
''' Gives subclasses a protected MAX_SESSION_ID constant fixed at 200.
''' </summary>
Public Class IPBaseClass

   Protected Const MAX_SESSION_ID As Integer = 200

End Class
