Imports System.Reflection
Imports System.Security.Cryptography

''' <summary>
''' Hashing, the symmetric cipher and the assembly path for LicenseKeyProvider.
''' STAND-IN: GetString/CjVsLGIdS stand for the code's hidden-strings table, which this project
''' does not hold. They return the id's own digits, one rule for every id, so every format,
''' separator, registry path and embedded key built from them is a placeholder.
''' </summary>
Friend NotInheritable Class ResourceCrypto

    Friend Shared Function GetString(ByVal id As Integer) As String
        Return id.ToString()
    End Function

    Friend Shared Function CjVsLGIdS(ByVal id As Integer) As String
        Return GetString(id)
    End Function

    ''' <summary>
    ''' MD5 gives the 16 bytes that BuildFingerprint indexes (0 to 15).
    ''' </summary>
    Friend Shared Function ComputeHash(ByVal data() As Byte) As Byte()
        Using m_hash As MD5 = MD5.Create()
            Return m_hash.ComputeHash(data)
        End Using
    End Function

    ''' <summary>
    ''' AES: 128-bit blocks and a 32-byte key with a 16-byte IV, as the callers hand it.
    ''' </summary>
    Friend Shared Function CreateSymmetricAlgorithm() As SymmetricAlgorithm
        Return Aes.Create()
    End Function

    Friend Shared Function GetAssemblyLocation(ByVal asm As Assembly) As String
        Return asm.Location
    End Function

End Class
