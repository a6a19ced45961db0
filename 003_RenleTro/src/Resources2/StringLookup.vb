' Resources2.StringLookup is the station library's own reader of hidden strings. Their data is not
' in the repository, so nothing is decoded here: GetString returns a placeholder made only from the
' string's number (for example "#11228"). The other members do plain framework work: Transform is
' an MD5 hash (16 bytes, enough for the indexes 0 to 15 used), CreateAlgorithm and CreateCipher
' give AES (32-byte keys, 16-byte IVs as used), and GetAssemblyPath gives an assembly's file path.

Namespace Resources2
Friend NotInheritable Class StringLookup

    Private Sub New()
    End Sub

    Friend Shared Function GetString(ByVal id As Integer) As String
        Return "#" & id.ToString(Globalization.CultureInfo.InvariantCulture)
    End Function

    Friend Shared Function Transform(ByVal data As Byte()) As Byte()
        Using hash As Security.Cryptography.MD5 = Security.Cryptography.MD5.Create()
            Return hash.ComputeHash(data)
        End Using
    End Function

    Friend Shared Function CreateAlgorithm() As Security.Cryptography.SymmetricAlgorithm
        Return Security.Cryptography.Aes.Create()
    End Function

    Friend Shared Function CreateCipher() As Security.Cryptography.SymmetricAlgorithm
        Return Security.Cryptography.Aes.Create()
    End Function

    Friend Shared Function GetAssemblyPath(ByVal assembly As Reflection.Assembly) As String
        Return assembly.Location
    End Function

End Class
End Namespace
