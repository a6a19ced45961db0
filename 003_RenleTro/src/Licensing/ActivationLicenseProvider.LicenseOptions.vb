' Checks a license blob's signature against an RSA-style key that is read once from an embedded
' resource, decrypted with a CBC symmetric cipher and cached in a shared field. ReadChunk pulls
' the key parts in order through a shared index, and the private parts are read only when bytes
' remain after the exponent. The input is split into a length-prefixed key and a trailing
' signature, which VerifySignature checks.
Imports System.Security.Cryptography

Namespace Licensing
Partial Friend Class ActivationLicenseProvider
    Inherits System.ComponentModel.LicenseProvider

    Partial Friend Class LicenseOptions
        ''' <summary>
        ''' Built by the first ValidateLicense call and reused by every later call.
        ''' </summary>
        Friend Shared CachedLicense As LicenseStore

        <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.NoInlining)>
        Friend Shared Function ValidateLicense(ByVal e() As Byte) As Boolean
            Try
                Try
                    If CachedLicense Is Nothing Then
                        Dim resourceReader As New System.IO.BinaryReader(GetType(LicenseOptions).Assembly.GetManifestResourceStream(Resources2.StringLookup.GetString(14814)))
                        resourceReader.BaseStream.Position = 0

                        Dim public_key() As Byte = resourceReader.ReadBytes(CInt(resourceReader.BaseStream.Length))
                        ' VB array bounds are upper indices, so these give 32 and 16 bytes.
                        Dim cipherKey() As Byte = New Byte((8 * 4) - 1) {}
                        Dim IV() As Byte = New Byte((4 * 4) - 1) {}

                        Dim cypherstream() As Byte
                        Dim slingingalgo As SymmetricAlgorithm = Resources2.StringLookup.CreateCipher()
                        slingingalgo.Mode = Security.Cryptography.CipherMode.CBC
                        Dim decryptor As ICryptoTransform = slingingalgo.CreateDecryptor(cipherKey, IV)
                        Dim msDecrypt As New System.IO.MemoryStream
                        Dim cskey As New Security.Cryptography.CryptoStream(msDecrypt, decryptor, Security.Cryptography.CryptoStreamMode.Write)
                        cskey.Write(public_key, 0, public_key.Length)
                        ' FlushFinalBlock must run before ToArray, or the last block and its
                        ' padding removal would be missing from the output.
                        cskey.FlushFinalBlock()
                        cypherstream = msDecrypt.ToArray
                        msDecrypt.Close()
                        cskey.Close()
                        resourceReader.Close()

                        ' ReadChunk advances index past each chunk, so the parts must be read in
                        ' this order.
                        CachedLicense = New LicenseStore(1024)
                        Dim index As Integer = 0
                        CachedLicense.Modulus = New KeyBlob(ReadChunk(index, cypherstream))
                        CachedLicense.Exponent = New KeyBlob(ReadChunk(index, cypherstream))
                        ' A key holding only modulus and exponent ends with index at the array
                        ' length, so the private parts are skipped.
                        If index < cypherstream.Length - 1 Then
                            CachedLicense.PrimeP = New KeyBlob(ReadChunk(index, cypherstream))
                            CachedLicense.PrimeQ = New KeyBlob(ReadChunk(index, cypherstream))
                            CachedLicense.ExponentP = New KeyBlob(ReadChunk(index, cypherstream))
                            CachedLicense.ExponentQ = New KeyBlob(ReadChunk(index, cypherstream))
                            CachedLicense.Coefficient = New KeyBlob(ReadChunk(index, cypherstream))
                            CachedLicense.PrivateExponent = New KeyBlob(ReadChunk(index, cypherstream))
                        End If
                    End If
                Catch : End Try

                If e Is Nothing Then Return False
                Dim keyStream As New System.IO.MemoryStream(e)
                Dim key_strm As New System.IO.BinaryReader(keyStream)
                keyStream.Position = 0

                ' With a 100-byte blob and a length of 40, the key is 40 bytes and the signature
                ' is the remaining 56.
                Dim key_length As Int32 = key_strm.ReadInt32()
                Dim key() As Byte = key_strm.ReadBytes(key_length)
                Dim signature() As Byte = key_strm.ReadBytes(CType(keyStream.Length - 4 - key.Length, Integer))
                key_strm.Close()

                If VerifySignature(CachedLicense, signature, key) Then
                    Return True
                Else
                    Return False
                End If
            Catch
                Return False
            End Try
        End Function
    End Class
End Class
End Namespace
