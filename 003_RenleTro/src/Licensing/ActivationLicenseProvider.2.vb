Imports System.Security.Cryptography
Imports System.Text
Imports System.ComponentModel
Imports System.IO

Namespace Licensing
Partial Friend Class ActivationLicenseProvider
    Inherits LicenseProvider

    Friend Shared _syncLock As Object
    Friend Shared KeyPrefix As String
    Private Shared _cachedKey As String
    Private Shared _cachedHostKey As String

    Friend Shared Function BuildFingerprint(ByVal use1 As Boolean, ByVal use2 As Boolean, ByVal use3 As Boolean, ByVal use4 As Boolean, ByVal use5 As Boolean, ByVal use6 As Boolean, ByVal useCachedKey As Boolean, Optional ByVal readBoard As Func(Of String) = Nothing) As String

        SyncLock _syncLock

            If useCachedKey AndAlso _cachedKey IsNot Nothing AndAlso _cachedKey.Length >= 29 Then

                ApplyCachedKey(_cachedKey, use1, use2, use3, use4, use5, use6)

            End If

            Dim fingerprint As String = ""

            If use5 Then
                Dim hashed5 As Byte() = Resources2.StringLookup.Transform(System.Text.Encoding.Unicode.GetBytes(ReadIdentifier5()))
                fingerprint = hashed5(3).ToString(Resources2.StringLookup.GetString(1566))
                fingerprint = fingerprint & hashed5(11).ToString(Resources2.StringLookup.GetString(1566)) & Resources2.StringLookup.GetString(8340)
            Else
                fingerprint = Resources2.StringLookup.GetString(10006)
            End If

            If use1 Then
                Dim hashed1 As Byte() = Resources2.StringLookup.Transform(System.Text.Encoding.Unicode.GetBytes(ReadIdentifier1()))
                fingerprint &= hashed1(3).ToString(Resources2.StringLookup.GetString(1566))
                fingerprint = fingerprint & hashed1(11).ToString(Resources2.StringLookup.GetString(1566)) & Resources2.StringLookup.GetString(8340)
            Else
                Dim current1 As Byte() = Resources2.StringLookup.Transform(System.Text.Encoding.Unicode.GetBytes(fingerprint))
                fingerprint &= current1(6).ToString(Resources2.StringLookup.GetString(1566))
                fingerprint = fingerprint & current1(7).ToString(Resources2.StringLookup.GetString(1566)) & Resources2.StringLookup.GetString(8340)
            End If

            If use2 Then
                Dim hashed2 As Byte() = Resources2.StringLookup.Transform(System.Text.Encoding.Unicode.GetBytes(ReadIdentifier2()))
                fingerprint &= hashed2(3).ToString(Resources2.StringLookup.GetString(1566))
                fingerprint = fingerprint & hashed2(11).ToString(Resources2.StringLookup.GetString(1566)) & Resources2.StringLookup.GetString(8340)
            Else
                Dim current2 As Byte() = Resources2.StringLookup.Transform(System.Text.Encoding.Unicode.GetBytes(fingerprint))
                fingerprint &= current2(15).ToString(Resources2.StringLookup.GetString(1566))
                fingerprint = fingerprint & current2(7).ToString(Resources2.StringLookup.GetString(1566)) & Resources2.StringLookup.GetString(8340)
            End If

            If use3 Then
                Dim hashed3 As Byte() = Resources2.StringLookup.Transform(System.Text.Encoding.Unicode.GetBytes(If(readBoard Is Nothing, ReadIdentifier3(), readBoard())))
                fingerprint &= hashed3(3).ToString(Resources2.StringLookup.GetString(1566))
                fingerprint = fingerprint & hashed3(11).ToString(Resources2.StringLookup.GetString(1566)) & Resources2.StringLookup.GetString(8340)
            Else
                Dim current3 As Byte() = Resources2.StringLookup.Transform(System.Text.Encoding.Unicode.GetBytes(fingerprint))
                fingerprint &= current3(2).ToString(Resources2.StringLookup.GetString(1566))
                fingerprint = fingerprint & current3(14).ToString(Resources2.StringLookup.GetString(1566)) & Resources2.StringLookup.GetString(8340)
            End If

            If use4 Then
                Dim hashed4 As Byte() = Resources2.StringLookup.Transform(System.Text.Encoding.Unicode.GetBytes(ReadIdentifier4()))
                fingerprint &= hashed4(3).ToString(Resources2.StringLookup.GetString(1566))
                fingerprint = fingerprint & hashed4(11).ToString(Resources2.StringLookup.GetString(1566)) & Resources2.StringLookup.GetString(8340)
            Else
                Dim current4 As Byte() = Resources2.StringLookup.Transform(System.Text.Encoding.Unicode.GetBytes(fingerprint))
                fingerprint &= current4(1).ToString(Resources2.StringLookup.GetString(1566))
                fingerprint = fingerprint & current4(9).ToString(Resources2.StringLookup.GetString(1566)) & Resources2.StringLookup.GetString(8340)
            End If

            If use6 Then
                Dim hashed6 As Byte() = Resources2.StringLookup.Transform(System.Text.Encoding.Unicode.GetBytes(ReadIdentifier6()))
                fingerprint &= hashed6(3).ToString(Resources2.StringLookup.GetString(1566))
                fingerprint &= hashed6(11).ToString(Resources2.StringLookup.GetString(1566))
            Else
                Dim current6 As Byte() = Resources2.StringLookup.Transform(System.Text.Encoding.Unicode.GetBytes(fingerprint))
                fingerprint &= current6(6).ToString(Resources2.StringLookup.GetString(1566))
                fingerprint &= current6(8).ToString(Resources2.StringLookup.GetString(1566))
            End If

            Return fingerprint

        End SyncLock

    End Function

    <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)> _
    Friend Shared Function EncryptToBase64(ByVal text As String) As String

        Dim keyBytes As Byte() = System.Text.Encoding.ASCII.GetBytes("KEY-PLACEHOLDER-0123456789ABCDEF")
        Dim ivBytes As Byte() = System.Text.Encoding.ASCII.GetBytes("IV-PLACEHOLDER00")

        Dim algorithm As SymmetricAlgorithm = Resources2.StringLookup.CreateAlgorithm()
        algorithm.Mode = CipherMode.CBC
        Dim encryptor As ICryptoTransform = algorithm.CreateEncryptor(keyBytes, ivBytes)
        Dim buffer As MemoryStream = New MemoryStream()

        Dim cryptoStream As CryptoStream = New CryptoStream(CType(buffer, Stream), encryptor, CryptoStreamMode.Write)
        Dim plainBytes As Byte() = System.Text.Encoding.Unicode.GetBytes(text)
        cryptoStream.Write(plainBytes, 0, plainBytes.Length)
        cryptoStream.FlushFinalBlock()
        Dim encrypted As Byte() = buffer.ToArray()
        buffer.Close()

        cryptoStream.Close()
        Return Convert.ToBase64String(encrypted)

    End Function

    Friend Shared Function GenerateLicenseKey(ByVal refresh As Boolean) As String

        If refresh Then
            RefreshCurrentKey()
        End If
        Dim key As String = Resources2.StringLookup.GetString(10036)
        If refresh AndAlso KeyPrefix.Length > 0 Then key = KeyPrefix & key
        key = EncryptToBase64(key)
        Dim keyBytes As Byte() = System.Text.Encoding.Unicode.GetBytes(key)
        key = ""

        For i As Integer = 0 To 15
            key &= keyBytes(i).ToString(Resources2.StringLookup.GetString(1566))
        Next

        key = Resources2.StringLookup.GetString(10120) & key & Resources2.StringLookup.GetString(1594)
        key = key.Insert(9, Resources2.StringLookup.GetString(8340))
        key = key.Insert(14, Resources2.StringLookup.GetString(8340))
        key = key.Insert(19, Resources2.StringLookup.GetString(8340))
        key = key.Insert(24, Resources2.StringLookup.GetString(8340))
        If refresh Then DefaultLicenseName = key
        Return key

    End Function

    Friend Shared Function RefreshCurrentKey() As String

        AlternateLicenseName = ""

        If _cachedHostKey IsNot Nothing AndAlso _cachedHostKey.Length >= 29 Then

            AlternateLicenseName = _cachedHostKey

        Else

            Try

                AlternateLicenseName = ReadIdentifier3()

            Catch

                Try

                    AlternateLicenseName = ReadIdentifier7()

                Catch

                    Try

                        AlternateLicenseName = ReadIdentifier1()

                    Catch

                        AlternateLicenseName = ""

                    End Try

                End Try

            End Try

        End If

        AlternateLicenseName = AlternateLicenseName & Resources2.StringLookup.GetString(10126)
        If KeyPrefix.Length > 0 Then AlternateLicenseName = KeyPrefix & AlternateLicenseName
        AlternateLicenseName = EncryptToBase64(AlternateLicenseName)
        Dim keyBytes() As Byte = System.Text.Encoding.Unicode.GetBytes(AlternateLicenseName)
        AlternateLicenseName = ""

        For i As Integer = 0 To 15
            AlternateLicenseName &= keyBytes(i).ToString(Resources2.StringLookup.GetString(1566))
        Next

        AlternateLicenseName = Resources2.StringLookup.GetString(10120) & AlternateLicenseName & Resources2.StringLookup.GetString(1594)
        AlternateLicenseName = AlternateLicenseName.Insert(9, Resources2.StringLookup.GetString(8340))
        AlternateLicenseName = AlternateLicenseName.Insert(14, Resources2.StringLookup.GetString(8340))
        AlternateLicenseName = AlternateLicenseName.Insert(19, Resources2.StringLookup.GetString(8340))
        AlternateLicenseName = AlternateLicenseName.Insert(24, Resources2.StringLookup.GetString(8340))
        Return AlternateLicenseName

    End Function

End Class
End Namespace
