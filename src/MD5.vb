''' <summary>
''' Holds the bytes to hash in ValueAsByte; FingerPrint is their 16-byte MD5 digest, computed by the
''' framework's MD5.
''' </summary>
Public Class MD5
    Public Property ValueAsByte As Byte()

    Public ReadOnly Property FingerPrint As Byte()
        Get
            Using hasher As System.Security.Cryptography.MD5 = System.Security.Cryptography.MD5.Create()
                Return hasher.ComputeHash(ValueAsByte)
            End Using
        End Get
    End Property
End Class
