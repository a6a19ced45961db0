' Converts license fields to encrypted Base64 text and back, and checks a signed license blob.
' KeyCandidate holds one license's fields. SerializeAndEncrypt writes them as alternating name and
' value tokens, encodes the text as UTF-16, encrypts it in CBC mode with a caller-supplied key and
' IV, and returns Base64. LoadLicense reverses these steps and assigns each recognized name's
' value to its field. Both directions use the name strings in ConfigKeys, so they agree only while
' those strings are the same on both sides. KeyCheckRequest holds option defaults and passes a
' length-prefixed signature and its payload to the provider's CheckSignature.
Imports System.ComponentModel
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

Namespace Licensing
Partial Friend Class KeyLicenseProvider
    Inherits LicenseProvider

    Partial Friend Class ConfigKeys

        ''' <summary>
        ''' Each name is fetched from the message table when ConfigKeys is first used. LoadLicense
        ''' compares against these exact strings and SerializeAndEncrypt writes them, so changing
        ''' one changes the token format of every stored license.
        ''' </summary>
        Friend Shared SettingKey06 As String = Localization.Messages.GetString(13434)

        Friend Shared SettingKey23 As String = Localization.Messages.GetString(14104)

        Friend Shared SettingKey04 As String = Localization.Messages.GetString(13356)

        Friend Shared SettingKey11 As String = Localization.Messages.GetString(13626)

        Friend Shared SettingKey15 As String = Localization.Messages.GetString(13838)

        Friend Shared SettingKey10 As String = Localization.Messages.GetString(13588)

        Friend Shared SettingKey02 As String = Localization.Messages.GetString(13290)

        Friend Shared SeatCountKey As String = Localization.Messages.GetString(14208)

        Friend Shared SettingKey25 As String = Localization.Messages.GetString(14174)

        Friend Shared SettingKey03 As String = Localization.Messages.GetString(13306)

        Friend Shared SettingKey24 As String = Localization.Messages.GetString(14138)

        Friend Shared GraceDaysKey As String = Localization.Messages.GetString(14220)

        Friend Shared CustomerNameKey As String = Localization.Messages.GetString(14244)

        Friend Shared SettingKey08 As String = Localization.Messages.GetString(13504)

        Friend Shared ProductCodeKey As String = Localization.Messages.GetString(14268)

        Friend Shared IsActiveKey As String = Localization.Messages.GetString(14256)

        Friend Shared EditionKey As String = Localization.Messages.GetString(14202)

        Friend Shared SettingKey14 As String = Localization.Messages.GetString(13806)

        Friend Shared SettingKey05 As String = Localization.Messages.GetString(13396)

        Friend Shared SettingKey22 As String = Localization.Messages.GetString(14066)

        Friend Shared SettingKey13 As String = Localization.Messages.GetString(13710)

        Friend Shared SettingKey16 As String = Localization.Messages.GetString(13864)

        Friend Shared SettingKey17 As String = Localization.Messages.GetString(13894)

        Friend Shared TrialDaysKey As String = Localization.Messages.GetString(14214)

        Friend Shared DefaultModeKey As String = Localization.Messages.GetString(13744)

        Friend Shared MachineHashKey As String = Localization.Messages.GetString(14226)

        Friend Shared SettingKey18 As String = Localization.Messages.GetString(13918)

        Friend Shared ProductNameKey As String = Localization.Messages.GetString(14262)

        Friend Shared SettingKey09 As String = Localization.Messages.GetString(13546)

        Friend Shared SettingKey20 As String = Localization.Messages.GetString(13988)

        Friend Shared SettingKey07 As String = Localization.Messages.GetString(13466)

        Friend Shared SettingKey12 As String = Localization.Messages.GetString(13664)

        Friend Shared SettingKey19 As String = Localization.Messages.GetString(13956)

        Friend Shared IssueDateKey As String = Localization.Messages.GetString(14232)

        Friend Shared ExpiryDateKey As String = Localization.Messages.GetString(14238)

        Friend Shared ActivationDateKey As String = Localization.Messages.GetString(14250)

        Friend Shared SettingKey26 As String = Localization.Messages.GetString(14274)

        Friend Shared SettingKey21 As String = Localization.Messages.GetString(14030)

        Friend Shared SettingKey27 As String = Localization.Messages.GetString(14282)

        Friend Shared SettingKey01 As String = Localization.Messages.GetString(13244)

    End Class


    ''' <summary>
    ''' Holds one license's fields. Any field whose name is absent from the decoded text keeps its
    ''' default below.
    ''' </summary>
    Friend Class KeyCandidate

        ''' <summary>
        ''' Defaults to midnight of the local date when the instance is created. For example, an
        ''' instance created at 15:30 gets that same day at 00:00.
        ''' </summary>
        Friend IssueDate As DateTime = New DateTime(DateTime.Now.Year, DateTime.Now.Month, DateTime.Now.Day)

        Friend ExpiryDate As DateTime = New DateTime(DateTime.Now.Year, DateTime.Now.Month, DateTime.Now.Day)

        ''' <summary>
        ''' Stays at this fixed early date unless the decoded text contains an activation-date
        ''' token.
        ''' </summary>
        Friend ActivationDate As DateTime = New DateTime(1700, 1, 1)

        Friend Edition As Integer

        Friend SeatCount As Integer

        ''' <summary>
        ''' Defaults to 1, not 0, when no trial-days token is present.
        ''' </summary>
        Friend TrialDays As Integer = 1

        ''' <summary>
        ''' Read with Convert.ToUInt64. Negative or non-numeric text throws, and LoadLicense then
        ''' returns False.
        ''' </summary>
        Friend MachineHash As ULong

        Friend GraceDays As Integer

        Friend CustomerName As String = ""

        Friend IsActive As Boolean = True

        Friend ProductName As String = ""

        Friend ProductCode As String = ""

        ''' <summary>
        ''' Working buffer for SerializeAndEncrypt. After that call it holds the Base64 result, not
        ''' the plain token text.
        ''' </summary>
        Private _serializedData As String = ""

        ''' <summary>
        ''' Decryption runs before the Try block. Bad Base64, an unsuitable key or IV, or a padding
        ''' failure from a wrong key therefore throws to the caller. Only errors while parsing the
        ''' tokens return False.
        ''' </summary>
        Friend Function LoadLicense(ByVal encoded As String, ByVal key As Byte(), ByVal iv As Byte()) As Boolean
            Dim data As Byte() = System.Convert.FromBase64String(encoded)
            ' Only the mode is set here. Any other cipher setting comes from CreateCipher, and it
            ' must match what SerializeAndEncrypt used.
            Dim cipher As SymmetricAlgorithm = Localization.Messages.CreateCipher()
            cipher.Mode = CipherMode.CBC
            Dim transform As ICryptoTransform = cipher.CreateDecryptor(key, iv)
            Dim memoryStream As New MemoryStream()
            ' The write-mode stream pushes ciphertext through the decryptor into memoryStream.
            ' FlushFinalBlock is needed before ToArray so the last block is decrypted and its
            ' padding is removed.
            Dim cs As New CryptoStream(memoryStream, transform, CryptoStreamMode.Write)
            cs.Write(data, 0, data.Length)
            cs.FlushFinalBlock()
            Dim plainBytes As Byte() = memoryStream.ToArray()
            memoryStream.Close()
            cs.Close()
            ' Decodes as UTF-16, the same encoding SerializeAndEncrypt uses. The parameter is
            ' reused to hold the plain text.
            encoded = Encoding.Unicode.GetString(plainBytes, 0, plainBytes.Length)
            Try
                ' The tokens alternate between name and value, so even indexes hold names and odd
                ' indexes hold values.
                Dim parts As String() = encoded.Split(New Char() {"|"c})
                Dim index As Integer = 0
                ' The pair count is parts.Length \ 2, so a trailing unpaired token is ignored. For
                ' example, "A|1|B|2|C" gives 5 parts, so 2 pairs are read and "C" is dropped.
                ' Unknown names are skipped, and a repeated name is overwritten by its later
                ' value.
                Do While index < parts.Length \ 2
                    If parts(index * 2) = KeyLicenseProvider.ConfigKeys.EditionKey Then
                        ' If a value fails to parse, the method returns False, but fields assigned
                        ' earlier in the loop keep their new values.
                        Me.Edition = Me.ParseInt(parts(index * 2 + 1))
                    ElseIf parts(index * 2) = KeyLicenseProvider.ConfigKeys.SeatCountKey Then
                        Me.SeatCount = Me.ParseInt(parts(index * 2 + 1))
                    ElseIf parts(index * 2) = KeyLicenseProvider.ConfigKeys.TrialDaysKey Then
                        Me.TrialDays = Me.ParseInt(parts(index * 2 + 1))
                    ElseIf parts(index * 2) = KeyLicenseProvider.ConfigKeys.GraceDaysKey Then
                        Me.GraceDays = Me.ParseInt(parts(index * 2 + 1))
                    ElseIf parts(index * 2) = KeyLicenseProvider.ConfigKeys.MachineHashKey Then
                        Me.MachineHash = Me.ParseULong(parts(index * 2 + 1))
                    ElseIf parts(index * 2) = KeyLicenseProvider.ConfigKeys.IssueDateKey Then
                        Me.IssueDate = Me.ParseDate(parts(index * 2 + 1))
                    ElseIf parts(index * 2) = KeyLicenseProvider.ConfigKeys.ExpiryDateKey Then
                        Me.ExpiryDate = Me.ParseDate(parts(index * 2 + 1))
                    ElseIf parts(index * 2) = KeyLicenseProvider.ConfigKeys.ActivationDateKey Then
                        Me.ActivationDate = Me.ParseDate(parts(index * 2 + 1))
                    ElseIf parts(index * 2) = KeyLicenseProvider.ConfigKeys.IsActiveKey Then
                        Me.IsActive = Me.ParseBool(parts(index * 2 + 1))
                    ElseIf parts(index * 2) = KeyLicenseProvider.ConfigKeys.CustomerNameKey Then
                        ' Text values are taken verbatim. A value containing '|' would split into
                        ' extra tokens and change the pairing of everything after it.
                        Me.CustomerName = parts(index * 2 + 1)
                    ElseIf parts(index * 2) = KeyLicenseProvider.ConfigKeys.ProductNameKey Then
                        Me.ProductName = parts(index * 2 + 1)
                    ElseIf parts(index * 2) = KeyLicenseProvider.ConfigKeys.ProductCodeKey Then
                        Me.ProductCode = parts(index * 2 + 1)
                    End If
                    index += 1
                Loop
            Catch
                Return False
            End Try
            Return True
        End Function

        ''' <summary>
        ''' Returns True only for an exact match with message 10566, the text AppendValue writes for
        ''' True. Any other text, including the text written for False, gives False.
        ''' </summary>
        Friend Function ParseBool(ByVal value As String) As Boolean
            If value = Localization.Messages.GetString(10566) Then
                Return True
            End If
            Return False
        End Function

        ''' <summary>
        ''' Convert.ToInt32 returns 0 for Nothing. It throws for empty or non-numeric text and for
        ''' values outside the Integer range.
        ''' </summary>
        Friend Function ParseInt(ByVal value As String) As Integer
            Return System.Convert.ToInt32(value)
        End Function

        Friend Function ParseULong(ByVal value As String) As ULong
            Return System.Convert.ToUInt64(value)
        End Function

        ''' <summary>
        ''' Expects four year digits, then two month digits, then two day digits. Characters after
        ''' the eighth are ignored. Shorter text throws from Substring, and an impossible date such
        ''' as month 13 throws from the DateTime constructor.
        ''' </summary>
        Friend Function ParseDate(ByVal value As String) As DateTime
            Dim yearText As String = value.Substring(0, 4)
            Dim monthText As String = value.Substring(4, 2)
            Dim dayText As String = value.Substring(6, 2)
            Return New DateTime(System.Convert.ToInt32(yearText), System.Convert.ToInt32(monthText), System.Convert.ToInt32(dayText))
        End Function

        ''' <summary>
        ''' Writes all twelve fields in a fixed order, each as a name token followed by a value
        ''' token. Any field LoadLicense recognizes therefore round-trips.
        ''' </summary>
        Friend Function SerializeAndEncrypt(ByVal key As Byte(), ByVal iv As Byte()) As String
            ' Resetting the buffer means the first AppendField adds no leading separator. Without
            ' the reset, a second call would append after the previous Base64 result.
            _serializedData = ""
            Me.AppendField(KeyLicenseProvider.ConfigKeys.EditionKey)
            Me.AppendValue(Edition)
            Me.AppendField(KeyLicenseProvider.ConfigKeys.SeatCountKey)
            Me.AppendValue(SeatCount)
            Me.AppendField(KeyLicenseProvider.ConfigKeys.TrialDaysKey)
            Me.AppendValue(TrialDays)
            Me.AppendField(KeyLicenseProvider.ConfigKeys.GraceDaysKey)
            Me.AppendValue(GraceDays)
            Me.AppendField(KeyLicenseProvider.ConfigKeys.MachineHashKey)
            Me.AppendValue(MachineHash)
            Me.AppendField(KeyLicenseProvider.ConfigKeys.IssueDateKey)
            Me.AppendValue(IssueDate)
            Me.AppendField(KeyLicenseProvider.ConfigKeys.ExpiryDateKey)
            Me.AppendValue(ExpiryDate)
            Me.AppendField(KeyLicenseProvider.ConfigKeys.ActivationDateKey)
            Me.AppendValue(ActivationDate)
            Me.AppendField(KeyLicenseProvider.ConfigKeys.IsActiveKey)
            Me.AppendValue(IsActive)
            Me.AppendField(KeyLicenseProvider.ConfigKeys.CustomerNameKey)
            Me.AppendValue(CustomerName)
            Me.AppendField(KeyLicenseProvider.ConfigKeys.ProductNameKey)
            Me.AppendValue(ProductName)
            Me.AppendField(KeyLicenseProvider.ConfigKeys.ProductCodeKey)
            Me.AppendValue(ProductCode)
            ' UTF-16 uses two bytes per character, which matches the decoding in LoadLicense.
            Dim data As Byte() = Encoding.Unicode.GetBytes(_serializedData)
            Dim cipher As SymmetricAlgorithm = Localization.Messages.CreateCipher()
            cipher.Mode = CipherMode.CBC
            Dim transform As ICryptoTransform = cipher.CreateEncryptor(key, iv)
            Dim memoryStream As New MemoryStream()
            Dim cs As New CryptoStream(memoryStream, transform, CryptoStreamMode.Write)
            cs.Write(data, 0, data.Length)
            ' FlushFinalBlock pads and encrypts the last partial block. Without it, the ciphertext
            ' would be truncated.
            cs.FlushFinalBlock()
            Dim encryptedBytes As Byte() = memoryStream.ToArray()
            memoryStream.Close()
            cs.Close()
            _serializedData = System.Convert.ToBase64String(encryptedBytes)
            Return _serializedData
        End Function

        ''' <summary>
        ''' Adds the separator only when the buffer already holds text, so the output never starts
        ''' with a separator.
        ''' </summary>
        Friend Sub AppendField(ByVal name As String)
            If _serializedData.Length > 0 Then
                _serializedData &= Localization.Messages.GetString(14288)
            End If
            _serializedData &= name
        End Sub

        ''' <summary>
        ''' Always adds a separator first, because every value follows its name. The boxed value's
        ''' runtime type picks the format, and a type not listed here throws.
        ''' </summary>
        Friend Sub AppendValue(ByVal value As Object)
            _serializedData &= Localization.Messages.GetString(14288)
            If TypeOf value Is Integer Then
                _serializedData &= DirectCast(value, Integer).ToString()
            ElseIf TypeOf value Is DateTime Then
                ' Year, month and day are formatted with message-table format strings and joined
                ' with no separator. ParseDate reads fixed widths of 4, 2 and 2, so these formats
                ' must produce exactly those widths for a date to load back.
                _serializedData &= DirectCast(value, DateTime).Year.ToString(Localization.Messages.GetString(14294)) _
                    & DirectCast(value, DateTime).Month.ToString(Localization.Messages.GetString(14302)) _
                    & DirectCast(value, DateTime).Day.ToString(Localization.Messages.GetString(14302))
            ElseIf TypeOf value Is ULong Then
                _serializedData &= DirectCast(value, ULong).ToString()
            ElseIf TypeOf value Is String Then
                _serializedData &= value.ToString()
            ElseIf TypeOf value Is Boolean Then
                ' True and False are written as two different message strings, but ParseBool
                ' recognizes only the True string.
                If DirectCast(value, Boolean) Then
                    _serializedData &= Localization.Messages.GetString(10566)
                Else
                    _serializedData &= Localization.Messages.GetString(4074)
                End If
            Else
                Throw New System.Exception(Localization.Messages.GetString(14310))
            End If
        End Sub

    End Class

    Partial Friend Class KeyCheckRequest
        Friend ProductKey As String = ""

        ''' <summary>
        ''' An untyped list; nothing here restricts what it holds.
        ''' </summary>
        Friend Entries As New ArrayList()

        Friend AllowOffline As Boolean = True

        Friend ShowReminder As Boolean = True

        Friend EnableTelemetry As Boolean

        Friend AllowTrial As Boolean

        Friend CheckOnStartup As Boolean

        Friend ActivationUrl As String = ""

        Friend ValidationUrl As String = ""

        Friend AllowExport As Boolean

        Friend AllowPrint As Boolean

        Friend AllowNetworkAccess As Boolean = True

        Friend ShowExpiryWarning As Boolean

        Friend RequireActivation As Boolean

        Friend AllowReactivation As Boolean = True

        Friend LogUsage As Boolean

        Friend LogWarnings As Boolean

        Friend NotifyByEmail As Boolean

        Friend ContactEmail As String = ""

        Friend AllowSharing As Boolean = True

        Friend AllowDowngrade As Boolean

        Friend AllowUpgrade As Boolean

        Friend SupportText As String = Localization.Messages.GetString(14346)

        Friend StrictMode As Boolean

        Friend WarningDays As Integer = 28

        ''' <summary>
        ''' Copies ConfigKeys.DefaultModeKey when the request is created, which also forces
        ''' ConfigKeys to initialize first.
        ''' </summary>
        Friend DefaultMode As String = KeyLicenseProvider.ConfigKeys.DefaultModeKey

        Friend MaxRetries As Integer = 5

        Friend RetryDelaySeconds As Integer

        Friend UseCache As Boolean

        Friend VerifySignature As Boolean

        Friend GracePeriodDays As Integer = 31

        Friend IsOfflineMode As Boolean

        ''' <summary>
        ''' Set to one day after the moment of creation, including the time of day.
        ''' </summary>
        Friend NextCheckDate As DateTime = DateTime.Now.AddDays(1)

        Friend AllowClockSkew As Boolean

        Friend CacheMinutes As Integer = 20

        Friend AllowVirtualMachines As Boolean

        Friend MaxDevices As Integer = 10

        Friend LockToHardware As Boolean

        Friend TimeoutSeconds As Integer = 60

        Friend LogErrors As Boolean

        Friend MinVersion As Integer = 1

        Friend AllowBeta As Boolean

        Friend AllowRoaming As Boolean = True

        Friend EnableAudit As Boolean = True

        Friend EnableFallback As Boolean = True

        Friend ValidateTime As Boolean = True

        Friend AllowLegacy As Boolean = True

        Friend CheckTampering As Boolean = True

        Friend AllowTrialExtension As Boolean = True

        Friend ShowDialog As Boolean = True

        Friend AllowRemoteRevoke As Boolean = True

        Friend AllowCrossPlatform As Boolean = True

        Friend AllowEmbedded As Boolean = True

        Friend AllowPlugins As Boolean = True

        Friend EncryptCache As Boolean

        Friend AllowMultiUser As Boolean = True

        Friend ForceOnline As Boolean = True

        Friend AllowNetworkCheck As Boolean = True

        Friend DialogTitle As String = Localization.Messages.GetString(14364)

        Friend DialogMessage As String = Localization.Messages.GetString(14676)

        Friend PurchaseUrl As String = Localization.Messages.GetString(14898)

        Friend RenewUrl As String = Localization.Messages.GetString(15326)

        Friend SupportUrl As String = Localization.Messages.GetString(15596)

        Friend ContactUrl As String = Localization.Messages.GetString(15770)

        Friend TrialMessage As String = Localization.Messages.GetString(16104)

        Friend ExpiredMessage As String = Localization.Messages.GetString(16158)

        Friend ActivatedMessage As String = Localization.Messages.GetString(16320)

        Friend ErrorMessage As String = Localization.Messages.GetString(16512)

        Friend HelpUrl As String = Localization.Messages.GetString(16698)

        Friend ShowBanner As Boolean = True

        Friend ReminderDays As Integer = 90

        Friend Notes As String = ""

        Friend Footer As String = Localization.Messages.GetString(16808)

        ''' <summary>
        ''' An untyped table for any further values, keyed by whatever callers choose.
        ''' </summary>
        Friend ExtraValues As New Hashtable()

        ''' <summary>
        ''' Shared by every request instance rather than held per instance.
        ''' </summary>
        Friend Shared ActiveHandler As KeyLicenseProvider.LicenseHandler

        ''' <summary>
        ''' The byte at offset gives a length from 0 to 255, and the next that many bytes are
        ''' copied. For example, with data {3,a,b,c,...} and offset 0, the result is {a,b,c} and
        ''' offset becomes 4. A length past the end of the array throws.
        ''' </summary>
        Private Shared Function ReadLengthPrefixed(ByRef offset As Integer, ByVal data As Byte()) As Byte()
            Dim result As Byte() = New Byte(data(offset) - 1) {}
            Array.Copy(data, offset + 1, result, 0, result.Length)
            offset = offset + 1 + result.Length
            Return result
        End Function

        ''' <summary>
        ''' Expected layout is a 4-byte little-endian Int32 signature length, then the signature,
        ''' then the payload. For example, a 100-byte blob with a length of 64 gives a 64-byte
        ''' signature and a 32-byte payload. Any exception, such as a truncated blob or a negative
        ''' length, returns False.
        ''' </summary>
        Friend Function VerifyLicense(ByVal licenseData As Byte()) As Boolean
            Try
                Dim memoryStream As New MemoryStream(licenseData)
                Dim binaryReader As New BinaryReader(memoryStream)
                memoryStream.Position = 0
                Dim signature As Byte() = binaryReader.ReadBytes(binaryReader.ReadInt32())
                ' Uses the number of signature bytes actually read. If the declared length exceeds
                ' the data, ReadBytes returns fewer bytes and the payload comes out empty.
                Dim payload As Byte() = binaryReader.ReadBytes(CInt(memoryStream.Length - 4 - signature.Length))
                binaryReader.Close()
                ' The key comes from ReadKeyResource, called with a name from the message table
                ' and 2048. CheckSignature's result alone decides the return value.
                If KeyLicenseProvider.CheckSignature(KeyLicenseProvider.ReadKeyResource(Localization.Messages.GetString(11006), 2048), payload, signature) Then
                    Return True
                End If
                Return False
            Catch
                Return False
            End Try
        End Function

    End Class

End Class
End Namespace
