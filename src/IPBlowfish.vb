Partial Public Class IPBlowfish
    Public Enum BLOWFISH_ALTKEY_DIRECTION
        NONE
        BOTH
        ENCRYPTING
        DECRYPTING
    End Enum

    ''' <summary>The level 2 static key; the library's own, not a panel's key.</summary>
    Friend Shared ReadOnly StaticKey As Byte() = System.Text.Encoding.ASCII.GetBytes("EvreFen-static-key-1")
End Class
