' Stand-in for Rebex.Security.Cryptography.HashingAlgorithm (not to be had): the hash is computed
' by System.Security.Cryptography.
Namespace Global.Rebex.Security.Cryptography
    Public Enum HashingAlgorithmId
        SHA512
    End Enum

    Public Class HashingAlgorithm
        ' SHA512 is the only algorithm the library asks for.
        Public Sub New(ByVal id As HashingAlgorithmId)
        End Sub
        Public Function ComputeHash(ByVal data As Byte()) As Byte()
            Using algorithm As New System.Security.Cryptography.SHA512Managed()
                Return algorithm.ComputeHash(data)
            End Using
        End Function
    End Class
End Namespace
