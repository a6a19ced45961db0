' Builds licence strings for a LicenseProvider subclass: a verification code made from hashes of
' several sources, and a formatted licence key made from encrypted text. BuildVerificationCode
' holds CacheLock for its whole run and may parse the stored licence text first. It then appends
' two formatted hash bytes per part, taken from either that part's own source or the code built so
' far. CreateLicenseKey encrypts a base text through EncryptToBase64, formats the leading bytes,
' wraps them and inserts separators. The shared fields carry state between these methods and the
' rest of the class.
Imports System.ComponentModel
Imports Localization
Imports Licensing

Namespace Licensing
Partial Class KeyLicenseProvider
    Inherits LicenseProvider

    ''' <summary>
    ''' Prepended to the key base text only when CreateLicenseKey gets useDefault; its Length is
    ''' read then, so it must not be Nothing.
    ''' </summary>
    Friend Shared KeyPrefix As String
    ''' <summary>
    ''' Licence text handed to the parser only when it holds at least 29 characters.
    ''' </summary>
    Private Shared _licenseText As String
    ''' <summary>
    ''' Receives the finished key whenever CreateLicenseKey runs with useDefault.
    ''' </summary>
    Friend Shared DefaultAppName As String
    ''' <summary>
    ''' Must be set before BuildVerificationCode runs, since SyncLock throws on Nothing.
    ''' </summary>
    Friend Shared CacheLock As Object

    ''' <summary>
    ''' includePart1 is the fifth parameter, not the first. Each flag picks between hashing that
    ''' part's own source and hashing the code built so far.
    ''' </summary>
    Friend Shared Function BuildVerificationCode(ByVal includePart2 As Boolean, ByVal includePart3 As Boolean, ByVal includePart4 As Boolean, ByVal includePart5 As Boolean, ByVal includePart1 As Boolean, ByVal includePart6 As Boolean, ByVal parseLicense As Boolean) As String
        SyncLock CacheLock

            ' Parsing happens only on request and before any hashing, so it sees the flags as
            ' passed in.
            If parseLicense AndAlso _licenseText IsNot Nothing AndAlso _licenseText.Length >= 29 Then KeyLicenseProvider.wAq1Lj40q2(_licenseText, includePart2, includePart3, includePart4, includePart5, includePart1, includePart6)

            Dim code = ""

            ' Part 1 seeds the code from its own hash; when excluded, the code starts from a fixed
            ' message.
            If includePart1 Then
                Dim hash As Byte() = Messages.TOybkFmG8W(Text.Encoding.Unicode.GetBytes(StR1ti10XZ()))
                code = hash(3).ToString(Messages.NQZbIZOhsK(12002))
                code = code & hash(11).ToString(Messages.NQZbIZOhsK(12002)) & Messages.NQZbIZOhsK(10336)
            Else
                code = Messages.NQZbIZOhsK(12010)
            End If

            If includePart2 Then
                Dim hash As Byte() = Messages.TOybkFmG8W(Text.Encoding.Unicode.GetBytes(TB81D3neAk()))
                code &= hash(3).ToString(Messages.NQZbIZOhsK(12002))
                code = code & hash(11).ToString(Messages.NQZbIZOhsK(12002)) & Messages.NQZbIZOhsK(10336)
            Else
                ' An excluded part hashes the code so far, so its segment depends on every earlier
                ' segment. Each part uses different byte indices, here 6 and 7.
                Dim hash As Byte() = Messages.TOybkFmG8W(Text.Encoding.Unicode.GetBytes(code))
                code &= hash(6).ToString(Messages.NQZbIZOhsK(12002))
                code = code & hash(7).ToString(Messages.NQZbIZOhsK(12002)) & Messages.NQZbIZOhsK(10336)
            End If

            If includePart3 Then
                Dim hash As Byte() = Messages.TOybkFmG8W(Text.Encoding.Unicode.GetBytes(KVy1O8X7FP()))
                code &= hash(3).ToString(Messages.NQZbIZOhsK(12002))
                code = code & hash(11).ToString(Messages.NQZbIZOhsK(12002)) & Messages.NQZbIZOhsK(10336)
            Else
                Dim hash As Byte() = Messages.TOybkFmG8W(Text.Encoding.Unicode.GetBytes(code))
                code &= hash(15).ToString(Messages.NQZbIZOhsK(12002))
                code = code & hash(7).ToString(Messages.NQZbIZOhsK(12002)) & Messages.NQZbIZOhsK(10336)
            End If

            If includePart4 Then
                Dim hash As Byte() = Messages.TOybkFmG8W(Text.Encoding.Unicode.GetBytes(mie1RnxnSx()))
                code &= hash(3).ToString(Messages.NQZbIZOhsK(12002))
                code = code & hash(11).ToString(Messages.NQZbIZOhsK(12002)) & Messages.NQZbIZOhsK(10336)
            Else
                Dim hash As Byte() = Messages.TOybkFmG8W(Text.Encoding.Unicode.GetBytes(code))
                code &= hash(2).ToString(Messages.NQZbIZOhsK(12002))
                code = code & hash(14).ToString(Messages.NQZbIZOhsK(12002)) & Messages.NQZbIZOhsK(10336)
            End If

            If includePart5 Then
                Dim hash As Byte() = Messages.TOybkFmG8W(Text.Encoding.Unicode.GetBytes(mEh1I4qP8h()))
                code &= hash(3).ToString(Messages.NQZbIZOhsK(12002))
                code = code & hash(11).ToString(Messages.NQZbIZOhsK(12002)) & Messages.NQZbIZOhsK(10336)
            Else
                Dim hash As Byte() = Messages.TOybkFmG8W(Text.Encoding.Unicode.GetBytes(code))
                code &= hash(1).ToString(Messages.NQZbIZOhsK(12002))
                code = code & hash(9).ToString(Messages.NQZbIZOhsK(12002)) & Messages.NQZbIZOhsK(10336)
            End If

            ' Unlike the earlier parts, the last one adds no separator, so the code ends with hash
            ' text.
            If includePart6 Then
                Dim hash As Byte() = Messages.TOybkFmG8W(Text.Encoding.Unicode.GetBytes(k9U1kLlsbE()))
                code &= hash(3).ToString(Messages.NQZbIZOhsK(12002))
                code &= hash(11).ToString(Messages.NQZbIZOhsK(12002))
            Else
                Dim hash As Byte() = Messages.TOybkFmG8W(Text.Encoding.Unicode.GetBytes(code))
                code &= hash(6).ToString(Messages.NQZbIZOhsK(12002))
                code &= hash(8).ToString(Messages.NQZbIZOhsK(12002))
            End If

            Return code
        End SyncLock
    End Function

    ''' <summary>
    ''' Keeps the JIT from inlining this method into its callers.
    ''' </summary>
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.NoInlining)>
    Friend Shared Function EncryptToBase64(ByVal text As String) As String

        ' Placeholder: set the 16-byte initialization vector.
        Dim iv As Byte() = New Byte(15) {}
        ' Placeholder: set the 32-byte encryption key.
        Dim key As Byte() = New Byte(31) {}

        Dim memoryStream As IO.MemoryStream
        Dim cryptoStream As Security.Cryptography.CryptoStream
        Dim plainBytes As Byte()
        Dim encryptedBytes As Byte()

        ' The algorithm comes from Messages; CBC mode is set here, with a 32-byte key and a
        ' 16-byte IV.
        Dim algorithm As Security.Cryptography.SymmetricAlgorithm = Messages.dNhbte5gQN()
        algorithm.Mode = Security.Cryptography.CipherMode.CBC
        Dim encryptor As Security.Cryptography.ICryptoTransform = algorithm.CreateEncryptor(key, iv)
        memoryStream = New IO.MemoryStream()
        cryptoStream = New Security.Cryptography.CryptoStream(memoryStream, encryptor, Security.Cryptography.CryptoStreamMode.Write)
        plainBytes = System.Text.Encoding.Unicode.GetBytes(text)
        cryptoStream.Write(plainBytes, 0, plainBytes.Length)
        ' Writes the final block into the stream; without it, ToArray would miss the last block.
        cryptoStream.FlushFinalBlock()
        encryptedBytes = memoryStream.ToArray()
        memoryStream.Close()
        cryptoStream.Close()

        Return Convert.ToBase64String(encryptedBytes)
    End Function


    Friend Shared Function CreateLicenseKey(ByVal useDefault As Boolean) As String

        ' Runs before KeyPrefix is read, so that call can prepare state used below.
        If useDefault Then KeyLicenseProvider.kFn1U6dSBV()

        Dim licenseKey = Messages.NQZbIZOhsK(12040)
        If useDefault AndAlso KeyPrefix.Length > 0 Then
            licenseKey = KeyPrefix & licenseKey
        End If
        licenseKey = EncryptToBase64(licenseKey)
        ' The Base64 text is re-encoded as UTF-16, two bytes per character. The loop below
        ' therefore formats the bytes of the first eight Base64 characters.
        Dim keyBytes As Byte() = Text.Encoding.Unicode.GetBytes(licenseKey)
        licenseKey = ""
        For index As Integer = 0 To 15
            licenseKey &= keyBytes(index).ToString(Messages.NQZbIZOhsK(12002))
        Next
        licenseKey = Messages.NQZbIZOhsK(12124) & licenseKey & Messages.NQZbIZOhsK(12130)
        ' Each insert position counts characters in the string as changed by the earlier inserts,
        ' so these four calls must keep their order.
        licenseKey = licenseKey.Insert(9, Messages.NQZbIZOhsK(10336))
        licenseKey = licenseKey.Insert(14, Messages.NQZbIZOhsK(10336))
        licenseKey = licenseKey.Insert(19, Messages.NQZbIZOhsK(10336))
        licenseKey = licenseKey.Insert(24, Messages.NQZbIZOhsK(10336))
        If useDefault Then
            DefaultAppName = licenseKey
        End If
        Return licenseKey

    End Function

End Class

End Namespace
