' Keeps license state in memory, turns it into encrypted Base64 text and reads it back, and checks
' a signed binary block. LicenseData builds delimited key/value text through AppendKey and
' AppendValue, encrypts its UTF-16 bytes in CBC mode with the algorithm from
' Resources2.StringLookup.CreateCipher, and returns Base64; DecryptAndLoad reverses those steps
' and feeds each pair to the Parse helpers. The key names come from the shared fields of
' LicenseFieldNames, which are filled once when that class is first touched. LicenseOptions holds
' default settings and message texts, and its VerifySignature separates a length-prefixed
' signature from its content before checking it. A caller must pass the same key and IV to
' EncryptAndSerialize and DecryptAndLoad for the text to load back.
Namespace Licensing
Partial Friend Class ActivationLicenseProvider
    Inherits System.ComponentModel.LicenseProvider

    Partial Friend Class LicenseFieldNames
        ''' <summary>
        ''' Each name is read from the string table when the class is first used.
        ''' EncryptAndSerialize writes the keys MajorVersionKey through AdditionalNotesKey, and
        ''' DecryptAndLoad compares incoming keys against those same keys, so a key here must stay
        ''' unique among them.
        ''' </summary>
        Friend Shared ProductKeyName As String = Resources2.StringLookup.GetString(11228)
        Friend Shared ProductNameKey As String = Resources2.StringLookup.GetString(11274)
        Friend Shared VersionKey As String = Resources2.StringLookup.GetString(11290)
        Friend Shared LicenseeKey As String = Resources2.StringLookup.GetString(11340)
        Friend Shared EmailKey As String = Resources2.StringLookup.GetString(11380)
        Friend Shared CompanyKey As String = Resources2.StringLookup.GetString(11418)
        Friend Shared IssuedKey As String = Resources2.StringLookup.GetString(11450)
        Friend Shared ExpiresKey As String = Resources2.StringLookup.GetString(11488)
        Friend Shared MachineKey As String = Resources2.StringLookup.GetString(11530)
        Friend Shared FeatureKey As String = Resources2.StringLookup.GetString(11572)
        Friend Shared EditionKey As String = Resources2.StringLookup.GetString(11610)
        Friend Shared SeatsKey As String = Resources2.StringLookup.GetString(11648)
        Friend Shared TrialKey As String = Resources2.StringLookup.GetString(11694)
        Friend Shared DefaultPagesKey As String = Resources2.StringLookup.GetString(11728)
        Friend Shared UpdateKey As String = Resources2.StringLookup.GetString(11790)
        Friend Shared SupportKey As String = Resources2.StringLookup.GetString(11822)
        Friend Shared ReleaseKey As String = Resources2.StringLookup.GetString(11848)
        Friend Shared ChannelKey As String = Resources2.StringLookup.GetString(11878)
        Friend Shared RegionKey As String = Resources2.StringLookup.GetString(11902)
        Friend Shared LanguageKey As String = Resources2.StringLookup.GetString(11940)
        Friend Shared TimeZoneKey As String = Resources2.StringLookup.GetString(11972)
        Friend Shared BuildKey As String = Resources2.StringLookup.GetString(12014)
        Friend Shared HashKey As String = Resources2.StringLookup.GetString(12050)
        Friend Shared SaltKey As String = Resources2.StringLookup.GetString(12088)
        Friend Shared SignatureKey As String = Resources2.StringLookup.GetString(12122)
        Friend Shared CertificateKey As String = Resources2.StringLookup.GetString(12158)
        Friend Shared MajorVersionKey As String = Resources2.StringLookup.GetString(12186)
        Friend Shared MinorVersionKey As String = Resources2.StringLookup.GetString(12192)
        Friend Shared LicenseCountKey As String = Resources2.StringLookup.GetString(12198)
        Friend Shared BuildNumberKey As String = Resources2.StringLookup.GetString(12204)
        Friend Shared MachineIdKey As String = Resources2.StringLookup.GetString(12210)
        Friend Shared IssuedDateKey As String = Resources2.StringLookup.GetString(12216)
        Friend Shared LastCheckDateKey As String = Resources2.StringLookup.GetString(12222)
        Friend Shared LicenseeNameKey As String = Resources2.StringLookup.GetString(12228)
        Friend Shared ExpiryDateKey As String = Resources2.StringLookup.GetString(12234)
        Friend Shared IsActiveKey As String = Resources2.StringLookup.GetString(12240)
        Friend Shared ProductNotesKey As String = Resources2.StringLookup.GetString(12246)
        Friend Shared AdditionalNotesKey As String = Resources2.StringLookup.GetString(12252)
        Friend Shared ModuleKey As String = Resources2.StringLookup.GetString(12258)
        Friend Shared SeparatorKey As String = Resources2.StringLookup.GetString(566)


    End Class


    ''' <summary>
    ''' Holds one license record in fields with defaults. Any field whose key is missing from loaded
    ''' text keeps its default.
    ''' </summary>
    Friend Class LicenseData
        ''' <summary>
        ''' Building the value from Year, Month and Day drops the time of day, so a new record
        ''' starts at today's midnight.
        ''' </summary>
        Friend IssuedDate As Date = New Date(Date.Now.Year, Date.Now.Month, Date.Now.Day)
        Friend LastCheckDate As Date = New Date(Date.Now.Year, Date.Now.Month, Date.Now.Day)
        ''' <summary>
        ''' Year 1700 puts a new record's expiry far in the past until a loaded value replaces it.
        ''' </summary>
        Friend ExpiryDate As Date = New Date(1700, 1, 1)

        Friend MajorVersion As Integer
        Friend MinorVersion As Integer
        ''' <summary>
        ''' Defaults to 1 rather than 0 when the count key is absent.
        ''' </summary>
        Friend LicenseCount As Integer = 1
        Friend MachineId As ULong
        Friend BuildNumber As Integer


        Friend LicenseeName As String = ""
        Friend IsActive As Boolean = True

        Friend ProductNotes As String = ""
        Friend AdditionalNotes As String = ""


        ''' <summary>
        ''' Base64 decoding and decryption run before the Try, so bad Base64 or a wrong key or IV
        ''' throws to the caller; only failures while parsing pairs return False. Fields assigned
        ''' before a failing pair keep their new values, so a False result can leave a partly loaded
        ''' record.
        ''' </summary>
        Friend Function DecryptAndLoad(data As String, key() As Byte, iv() As Byte) As Boolean
            Dim cipherBytes() As Byte = Convert.FromBase64String(data)
            Dim algorithm As System.Security.Cryptography.SymmetricAlgorithm = Resources2.StringLookup.CreateCipher()
            ' CBC is set the same way on the encrypt side. Padding is left at the algorithm's
            ' default on both sides.
            algorithm.Mode = Security.Cryptography.CipherMode.CBC
            Dim decryptor As Security.Cryptography.ICryptoTransform = algorithm.CreateDecryptor(key, iv)
            Dim memory As New IO.MemoryStream()
            Dim cryptoStream As New Security.Cryptography.CryptoStream(memory, decryptor, Security.Cryptography.CryptoStreamMode.Write)
            cryptoStream.Write(cipherBytes, 0, cipherBytes.Length)
            ' FlushFinalBlock handles the last block and its padding; calling ToArray without it
            ' would leave the final plain bytes out.
            cryptoStream.FlushFinalBlock()
            Dim plainBytes() As Byte = memory.ToArray()
            memory.Close()
            cryptoStream.Close()

            ' Unicode is UTF-16 little-endian, which matches the GetBytes call in
            ' EncryptAndSerialize.
            data = System.Text.Encoding.Unicode.GetString(plainBytes, 0, plainBytes.Length)
            Dim parts() As String

            Try
                parts = (data.Split("|"c))

                ' Items are taken as key, value pairs. For example, five items run two passes at
                ' indices 0 and 2, and the fifth item is ignored. Unknown keys are skipped, a
                ' repeated key lets the later value win, and empty text gives one item, zero
                ' passes and a True result.
                For index As Integer = 0 To (parts.Length \ 2) - 1

                    If (parts(index * 2) = ActivationLicenseProvider.LicenseFieldNames.MajorVersionKey) Then
                        MajorVersion = ParseInt(parts(index * 2 + 1))

                    ElseIf (parts(index * 2) = ActivationLicenseProvider.LicenseFieldNames.MinorVersionKey) Then
                        MinorVersion = ParseInt(parts(index * 2 + 1))

                    ElseIf (parts(index * 2) = ActivationLicenseProvider.LicenseFieldNames.LicenseCountKey) Then
                        LicenseCount = ParseInt(parts(index * 2 + 1))

                    ElseIf (parts(index * 2) = ActivationLicenseProvider.LicenseFieldNames.BuildNumberKey) Then
                        BuildNumber = ParseInt(parts(index * 2 + 1))

                    ElseIf (parts(index * 2) = ActivationLicenseProvider.LicenseFieldNames.MachineIdKey) Then
                        MachineId = ParseULong(parts(index * 2 + 1))

                    ElseIf (parts(index * 2) = ActivationLicenseProvider.LicenseFieldNames.IssuedDateKey) Then
                        IssuedDate = ParseDate(parts(index * 2 + 1))

                    ElseIf (parts(index * 2) = ActivationLicenseProvider.LicenseFieldNames.LastCheckDateKey) Then
                        LastCheckDate = ParseDate(parts(index * 2 + 1))

                    ElseIf (parts(index * 2) = ActivationLicenseProvider.LicenseFieldNames.ExpiryDateKey) Then
                        ExpiryDate = ParseDate(parts(index * 2 + 1))

                    ElseIf (parts(index * 2) = ActivationLicenseProvider.LicenseFieldNames.IsActiveKey) Then
                        IsActive = ParseBool(parts(index * 2 + 1))

                    ElseIf (parts(index * 2) = ActivationLicenseProvider.LicenseFieldNames.LicenseeNameKey) Then
                        ' Text values are taken exactly as they appear, so a value that contained
                        ' the split character would shift every pair after it.
                        LicenseeName = parts(index * 2 + 1)

                    ElseIf (parts(index * 2) = ActivationLicenseProvider.LicenseFieldNames.ProductNotesKey) Then
                        ProductNotes = parts(index * 2 + 1)

                    ElseIf (parts(index * 2) = ActivationLicenseProvider.LicenseFieldNames.AdditionalNotesKey) Then
                        AdditionalNotes = parts(index * 2 + 1)

                    End If

                Next

            Catch
                ' This catches FormatException, OverflowException and substring errors from the
                ' Parse helpers.
                Return False
            End Try

            Return True

        End Function
        Friend Function ParseBool(value As String) As Boolean
            ' Only an exact match with this table string gives True. Every other text gives False,
            ' including the text AppendValue writes for False.
            If (value = Resources2.StringLookup.GetString(8570)) Then Return True Else Return False
        End Function
        Friend Function ParseInt(value As String) As Integer
            ' A null value gives 0. Non-numeric or out-of-range text throws, and DecryptAndLoad's
            ' Try turns that into False.
            Return Convert.ToInt32(value)
        End Function
        Friend Function ParseULong(value As String) As ULong
            Return Convert.ToUInt64(value)
        End Function
        ''' <summary>
        ''' Reads fixed positions: characters 0 to 3 are the year, 4 to 5 the month and 6 to 7 the
        ''' day, so an eight-digit YYYYMMDD text works. Characters after the eighth are ignored,
        ''' shorter text throws, and a month or day out of range throws from the Date constructor.
        ''' </summary>
        Friend Function ParseDate(value As String) As Date
            Dim yearText As String = value.Substring(0, 4)
            Dim monthText As String = value.Substring(4, 2)
            Dim dayText As String = value.Substring(6, 2)
            Return New Date(Convert.ToInt32(yearText), Convert.ToInt32(monthText), Convert.ToInt32(dayText))

        End Function


        ''' <summary>
        ''' Shared by AppendKey, AppendValue and EncryptAndSerialize. While pairs are appended it
        ''' holds plain text, and after EncryptAndSerialize it holds the Base64 result. Two
        ''' overlapping calls on one instance would write into the same buffer.
        ''' </summary>
        Private _serializedBuffer As String = ""

        ''' <summary>
        ''' Writes the twelve pairs in a fixed order. Each value's type picks its text form in
        ''' AppendValue, so every field written here has to be one of the types that method handles.
        ''' </summary>
        Friend Function EncryptAndSerialize(key() As Byte, iv() As Byte) As String

            ' The reset is needed because AppendKey uses the buffer's length to decide whether to
            ' add a separator, and the previous call left Base64 text in the buffer.
            _serializedBuffer = ""

            AppendKey(ActivationLicenseProvider.LicenseFieldNames.MajorVersionKey) : AppendValue(MajorVersion)
            AppendKey(ActivationLicenseProvider.LicenseFieldNames.MinorVersionKey) : AppendValue(MinorVersion)
            AppendKey(ActivationLicenseProvider.LicenseFieldNames.LicenseCountKey) : AppendValue(LicenseCount)
            AppendKey(ActivationLicenseProvider.LicenseFieldNames.BuildNumberKey) : AppendValue(BuildNumber)
            AppendKey(ActivationLicenseProvider.LicenseFieldNames.MachineIdKey) : AppendValue(MachineId)
            AppendKey(ActivationLicenseProvider.LicenseFieldNames.IssuedDateKey) : AppendValue(IssuedDate)
            AppendKey(ActivationLicenseProvider.LicenseFieldNames.LastCheckDateKey) : AppendValue(LastCheckDate)
            AppendKey(ActivationLicenseProvider.LicenseFieldNames.ExpiryDateKey) : AppendValue(ExpiryDate)
            AppendKey(ActivationLicenseProvider.LicenseFieldNames.IsActiveKey) : AppendValue(IsActive)
            AppendKey(ActivationLicenseProvider.LicenseFieldNames.LicenseeNameKey) : AppendValue(LicenseeName)
            AppendKey(ActivationLicenseProvider.LicenseFieldNames.ProductNotesKey) : AppendValue(ProductNotes)
            AppendKey(ActivationLicenseProvider.LicenseFieldNames.AdditionalNotesKey) : AppendValue(AdditionalNotes)

            Dim plainBytes() As Byte = System.Text.Encoding.Unicode.GetBytes(_serializedBuffer)
            Dim algorithm As System.Security.Cryptography.SymmetricAlgorithm = Resources2.StringLookup.CreateCipher()
            algorithm.Mode = Security.Cryptography.CipherMode.CBC
            Dim encryptor As Security.Cryptography.ICryptoTransform = algorithm.CreateEncryptor(key, iv)
            Dim memory As New IO.MemoryStream()
            Dim cryptoStream As New Security.Cryptography.CryptoStream(memory, encryptor, Security.Cryptography.CryptoStreamMode.Write)
            cryptoStream.Write(plainBytes, 0, plainBytes.Length)
            cryptoStream.FlushFinalBlock()
            Dim cipherBytes() As Byte = memory.ToArray()
            memory.Close() : cryptoStream.Close()

            ' The buffer is replaced with the Base64 text, which is also the return value.
            _serializedBuffer = Convert.ToBase64String(cipherBytes)

            Return _serializedBuffer
        End Function
        ''' <summary>
        ''' Puts a separator before every key except the first one. Together with AppendValue this
        ''' gives text of the form key, separator, value, separator, key, and so on.
        ''' </summary>
        Friend Sub AppendKey(name As String)
            If _serializedBuffer.Length > 0 Then _serializedBuffer &= Resources2.StringLookup.GetString(12266)
            _serializedBuffer &= name
        End Sub
        Friend Sub AppendValue(value As Object)
            ' Every value gets a separator in front of it, even an empty string, so an empty value
            ' still fills its slot in the pair layout.
            _serializedBuffer &= Resources2.StringLookup.GetString(12266)
            If TypeOf value Is Integer Then
                _serializedBuffer &= DirectCast(value, Integer).ToString
            ElseIf TypeOf value Is Date Then
                ' The year, month and day are each formatted with a pattern from the table and
                ' joined without separators. ParseDate reads four, two and two characters back, so
                ' these patterns must produce exactly those widths.
                _serializedBuffer &= (DirectCast(value, Date).Year.ToString(Resources2.StringLookup.GetString(12272)) & DirectCast(value, Date).Month.ToString(Resources2.StringLookup.GetString(12280)) & DirectCast(value, Date).Day.ToString(Resources2.StringLookup.GetString(12280)))
            ElseIf TypeOf value Is ULong Then
                _serializedBuffer &= DirectCast(value, ULong).ToString
            ElseIf TypeOf value Is String Then
                ' MachineId reaches AppendValue boxed as ULong, so it takes the earlier branch;
                ' only the three text fields reach this one.
                _serializedBuffer &= DirectCast(value, String).ToString
            ElseIf TypeOf value Is Boolean Then
                ' Writes the table text for True or for False. ParseBool only recognizes the True
                ' text.
                If DirectCast(value, Boolean) = True Then _serializedBuffer &= Resources2.StringLookup.GetString(8570) Else _serializedBuffer &= Resources2.StringLookup.GetString(12288)
            Else
                ' Any type not listed above throws here. Every field EncryptAndSerialize writes is
                ' an Integer, ULong, Date, Boolean or String.
                Throw New Exception(Resources2.StringLookup.GetString(12294))
            End If
        End Sub
    End Class

    Partial Friend Class LicenseOptions
        ''' <summary>
        ''' Plain settings with defaults. Entries is an untyped ArrayList, so its callers cast the
        ''' items themselves.
        ''' </summary>
        Friend UserName As String = ""
        Friend Entries As New System.Collections.ArrayList

        Friend AllowTrial As Boolean = True

        Friend AllowOffline As Boolean = True

        Friend AllowExport As Boolean
        Friend AllowPrint As Boolean

        Friend AllowShare As Boolean
        Friend DisplayName As String = ""

        Friend Description As String = ""


        Friend ShowBanner As Boolean
        Friend ShowWatermark As Boolean
        Friend AllowUpdates As Boolean = True
        Friend AllowTelemetry As Boolean
        Friend AllowCrashReports As Boolean
        Friend AllowAutoRenew As Boolean = True
        Friend AllowSync As Boolean
        Friend AllowBackup As Boolean
        Friend AllowPlugins As Boolean

        Friend ServerAddress As String = ""
        Friend AllowNetworkAccess As Boolean = True
        Friend AllowLocalCache As Boolean
        Friend AllowDiagnostics As Boolean

        Friend SupportUrl As String = Resources2.StringLookup.GetString(12330)
        Friend AllowGracePeriod As Boolean

        Friend TrialDays As Integer = 28
        ''' <summary>
        ''' Reading this default touches LicenseFieldNames, so constructing a LicenseOptions fills
        ''' all of that class's shared names.
        ''' </summary>
        Friend StartPage As String = ActivationLicenseProvider.LicenseFieldNames.DefaultPagesKey

        Friend MaxRetries As Integer = 5
        Friend RetryDelay As Integer
        Friend AllowReactivation As Boolean
        Friend RequireSignature As Boolean
        Friend GracePeriodDays As Integer = 31
        Friend AllowRemoteCheck As Boolean


        ''' <summary>
        ''' Unlike the dates in LicenseData, this one keeps the current time of day and adds one
        ''' day.
        ''' </summary>
        Friend NextCheckDate As Date = Date.Now.AddDays(1)
        Friend AllowDowngrade As Boolean

        Friend CacheHours As Integer = 20
        Friend AllowCaching As Boolean
        Friend CheckIntervalDays As Integer = 10
        Friend AllowProxy As Boolean
        Friend TimeoutSeconds As Integer = 60
        Friend AllowCompression As Boolean

        Friend ApiVersion As Integer = 1

        Friend AllowAnonymous As Boolean
        Friend AllowMultiSeat As Boolean = True
        Friend AllowFloating As Boolean = True
        Friend AllowHeartbeat As Boolean = True
        Friend AllowOfflineActivation As Boolean = True
        Friend AllowOnlineActivation As Boolean = True
        Friend AllowPhoneRecovery As Boolean = True
        Friend AllowKeyReset As Boolean = True
        Friend AllowTransfer As Boolean = True
        Friend AllowDeactivation As Boolean = True
        Friend AllowLicenseUpgrade As Boolean = True
        Friend AllowLicenseDowngrade As Boolean = True

        Friend AllowEvaluation As Boolean = True
        Friend AllowBetaChannel As Boolean
        Friend AllowPreviewFeatures As Boolean = True
        Friend AllowAutomaticActivation As Boolean = True
        Friend AllowSilentInstall As Boolean = True

        ''' <summary>
        ''' Each message text is read from the string table when the object is constructed.
        ''' </summary>
        Friend WelcomeMessage As String = Resources2.StringLookup.GetString(12348)
        Friend ExpiredMessage As String = Resources2.StringLookup.GetString(12660)
        Friend TrialMessage As String = Resources2.StringLookup.GetString(12882)
        Friend InvalidKeyMessage As String = Resources2.StringLookup.GetString(13310)
        Friend NetworkErrorMessage As String = Resources2.StringLookup.GetString(13580)
        Friend ActivationSuccessMessage As String = Resources2.StringLookup.GetString(13754)
        Friend DeactivationMessage As String = Resources2.StringLookup.GetString(14088)
        Friend RenewalMessage As String = Resources2.StringLookup.GetString(14142)
        Friend UpgradeMessage As String = Resources2.StringLookup.GetString(14304)
        Friend SupportMessage As String = Resources2.StringLookup.GetString(14496)
        Friend ContactMessage As String = Resources2.StringLookup.GetString(14682)

        Friend AllowCustomMessages As Boolean = True
        Friend ReminderDays As Integer = 90

        Friend CustomMessage As String = ""
        Friend FooterText As String = Resources2.StringLookup.GetString(14792)

        Public Sub New()
        End Sub

        Friend Properties As New System.Collections.Hashtable

        ''' <summary>
        ''' Expects a 4-byte little-endian Int32 length N, then N signature bytes, then the content.
        ''' For example, a 100-byte array with N = 64 gives a 64-byte signature and 100 - 4 - 64 =
        ''' 32 content bytes. The result is whatever VerifySignedData returns for a key from
        ''' LoadPublicKey. A negative length or any other exception gives False.
        ''' </summary>
        Friend Function VerifySignature(data() As Byte) As Boolean
            Try
                Dim stream As New System.IO.MemoryStream(data)
                Dim reader As New System.IO.BinaryReader(stream)
                stream.Position = 0
                Dim signature() As Byte = reader.ReadBytes(reader.ReadInt32)
                ' The content size uses the number of signature bytes actually read. A length
                ' prefix larger than the data therefore gives a short signature instead of a
                ' negative count.
                Dim content() As Byte = reader.ReadBytes(CInt(stream.Length - 4 - signature.Length))
                reader.Close()

                If VerifySignedData(LoadPublicKey(Resources2.StringLookup.GetString(8626), 2048), content, signature) Then Return True Else Return False
            Catch
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Reads a chunk that starts with a one-byte length, so a chunk holds at most 255 bytes.
        ''' For example, a byte value of 5 at offset 3 copies bytes 4 to 8 and moves offset to 9. A
        ''' length byte of 0 gives an empty array and moves offset by one, and a chunk that runs
        ''' past the end of the buffer throws from Array.Copy.
        ''' </summary>
        Private Shared Function ReadChunk(ByRef offset As Integer, ByVal buffer() As Byte) As Byte()
            Dim chunk((buffer(offset)) - 1) As Byte
            System.Array.Copy(buffer, offset + 1, chunk, 0, chunk.Length)
            offset = offset + 1 + chunk.Length
            Return chunk
        End Function

    End Class
End Class
End Namespace
