Namespace Licensing
    Partial Friend Class ActivationLicenseProvider
        Inherits System.ComponentModel.LicenseProvider

        ''' <summary>
        ''' Set once a licence has been accepted. The check timer re-checks only then.
        ''' </summary>
        Friend Shared LicenseCheckEnabled As Boolean

        Shared Sub New()
            _syncLock = New Object
            KeyPrefix = ""
            ' Entropy and Salt, the key and IV that protect the stored licence data, are not in the
            ' repository: they stay Nothing, so no stored licence decrypts here.
        End Sub

        ''' <summary>
        ''' Hands LicenseManager a licence only when the provider's own search finds one that passes
        ''' every check. Otherwise it refuses: LicenseException when allowExceptions, else Nothing.
        ''' </summary>
        Public Overrides Function GetLicense(ByVal context As System.ComponentModel.LicenseContext, ByVal type As System.Type, ByVal instance As Object, ByVal allowExceptions As Boolean) As System.ComponentModel.License
            Dim options As New LicenseOptions()
            If FindValidLicense(type, False, options) IsNot Nothing Then
                LicenseCheckEnabled = True
                Return New ActivationLicense(options.StartPage)
            End If
            If allowExceptions Then
                Throw New System.ComponentModel.LicenseException(type, instance, options.InvalidKeyMessage)
            End If
            Return Nothing
        End Function

        Friend Shared Function CheckLicense(ByVal refresh As Boolean) As Boolean
            Return FindValidLicense(GetType(ActivationLicenseProvider), refresh, New LicenseOptions()) IsNot Nothing
        End Function

        ''' <summary>
        ''' Searches the registry, the assembly's folder and the lettered folders under Personal and
        ''' on the drives, then common application data. The licence found is returned only if its
        ''' signed part verifies, its machine key passes ValidateLicenseKey, and it is active and
        ''' unexpired; otherwise Nothing. options is filled from the signed part.
        ''' </summary>
        Friend Shared Function FindValidLicense(ByVal assemblyType As System.Type, ByVal refresh As Boolean, ByVal options As LicenseOptions) As LicenseData
            Dim license As LicenseData = Nothing
            SyncLock _syncLock
                ' The licence names are derived from this machine; GenerateLicenseKey(True) sets
                ' DefaultLicenseName and, through RefreshCurrentKey, AlternateLicenseName.
                If refresh OrElse DefaultLicenseName Is Nothing Then GenerateLicenseKey(True)
                LoadFromRegistry(license, Nothing, True)
                ScanDrivesForLicense(license, assemblyType, Nothing)
                LoadFromAppData(license, Nothing, True)
            End SyncLock
            If license Is Nothing Then Return Nothing

            Try
                ' The signed licence ([signature length][signature][content]) is kept as Base64 in
                ' ProductNotes.
                Dim signedLicense() As Byte = Convert.FromBase64String(license.ProductNotes)
                If Not options.VerifySignature(signedLicense) Then Return Nothing
                If Not options.ReadLicenseData(signedLicense) Then Return Nothing
                Dim segment1, segment2, segment3, segment4, segment5, segment6 As Boolean
                If Not ValidateLicenseKey(options.RetryDelay, options, segment2, segment3, segment4, segment5, segment1, segment6) Then Return Nothing
                If Not license.IsActive Then Return Nothing
                If license.ExpiryDate < Date.Today Then Return Nothing
            Catch
                Return Nothing
            End Try
            Return license
        End Function

        ''' <summary>
        ''' The licence GetLicense returns; its key is the machine key it was accepted with.
        ''' </summary>
        Friend Class ActivationLicense
            Inherits System.ComponentModel.License

            Private ReadOnly _licenseKey As String

            Friend Sub New(ByVal licenseKey As String)
                _licenseKey = licenseKey
            End Sub

            Public Overrides ReadOnly Property LicenseKey As String
                Get
                    Return _licenseKey
                End Get
            End Property

            Public Overrides Sub Dispose()
            End Sub
        End Class

#Region " Fingerprints "

        ''' <summary>
        ''' The board segment comes from ReadIdentifier7 instead of ReadIdentifier3, the same
        ''' substitute RefreshCurrentKey takes.
        ''' </summary>
        Friend Shared Function BuildAlternateFingerprint(ByVal use1 As Boolean, ByVal use2 As Boolean, ByVal use3 As Boolean, ByVal use4 As Boolean, ByVal use5 As Boolean, ByVal use6 As Boolean, ByVal useCachedKey As Boolean) As String
            Return BuildFingerprint(use1, use2, use3, use4, use5, use6, useCachedKey, AddressOf ReadIdentifier7)
        End Function

        ''' <summary>
        ''' The board segment comes from ReadIdentifier1, RefreshCurrentKey's last substitute.
        ''' </summary>
        Friend Shared Function BuildFallbackFingerprint(ByVal use1 As Boolean, ByVal use2 As Boolean, ByVal use3 As Boolean, ByVal use4 As Boolean, ByVal use5 As Boolean, ByVal use6 As Boolean, ByVal useCachedKey As Boolean) As String
            Return BuildFingerprint(use1, use2, use3, use4, use5, use6, useCachedKey, AddressOf ReadIdentifier1)
        End Function

        ''' <summary>
        ''' Every segment from its identifier, whatever the licence enforces. When an identifier
        ''' cannot be read the result is GetString(8510), which ValidateLicenseKey never accepts.
        ''' </summary>
        Friend Shared Function BuildLegacyFingerprint() As String
            Try
                Return BuildFingerprint(True, True, True, True, True, True, False)
            Catch
                Return Resources2.StringLookup.GetString(8510)
            End Try
        End Function

        ''' <summary>
        ''' Sets each flag as it was when key was built by BuildFingerprint: a segment that is the
        ''' filler made from the hash of the key before it marks an identifier that was left out.
        ''' </summary>
        Private Shared Sub ApplyCachedKey(ByVal key As String, ByRef use1 As Boolean, ByRef use2 As Boolean, ByRef use3 As Boolean, ByRef use4 As Boolean, ByRef use5 As Boolean, ByRef use6 As Boolean)
            use5 = Not key.StartsWith(Resources2.StringLookup.GetString(10006))
            use1 = Not IsFillerSegment(key, 5, 6, 7)
            use2 = Not IsFillerSegment(key, 10, 15, 7)
            use3 = Not IsFillerSegment(key, 15, 2, 14)
            use4 = Not IsFillerSegment(key, 20, 1, 9)
            use6 = Not IsFillerSegment(key, 25, 6, 8)
        End Sub

        Private Shared Function IsFillerSegment(ByVal key As String, ByVal offset As Integer, ByVal firstIndex As Integer, ByVal secondIndex As Integer) As Boolean
            Dim current As Byte() = Resources2.StringLookup.Transform(System.Text.Encoding.Unicode.GetBytes(key.Substring(0, offset)))
            Return key.Substring(offset, 4) = current(firstIndex).ToString(Resources2.StringLookup.GetString(1566)) & current(secondIndex).ToString(Resources2.StringLookup.GetString(1566))
        End Function

        ''' <summary>
        ''' The segment BuildFingerprint makes from one identifier.
        ''' </summary>
        Private Shared Function IdentifierSegment(ByVal identifier As String) As String
            Dim hashed As Byte() = Resources2.StringLookup.Transform(System.Text.Encoding.Unicode.GetBytes(identifier))
            Return hashed(3).ToString(Resources2.StringLookup.GetString(1566)) & hashed(11).ToString(Resources2.StringLookup.GetString(1566))
        End Function

        ''' <summary>
        ''' Segment 3 is the local address; any current IPv4 address of this machine is accepted.
        ''' </summary>
        Friend Shared Function IsAcceptedSegment3(ByVal segment As String) As Boolean
            Try
                For Each address As String In ReadLocalAddresses()
                    If IdentifierSegment(address) = segment Then Return True
                Next
            Catch
            End Try
            Return False
        End Function

        ''' <summary>
        ''' Segment 5 is the processor ID; the ID of any processor of this machine is accepted.
        ''' </summary>
        Friend Shared Function IsAcceptedSegment5(ByVal segment As String) As Boolean
            Try
                For Each processorId As String In ReadManagementValues("Win32_Processor", "ProcessorId")
                    If IdentifierSegment(processorId) = segment Then Return True
                Next
            Catch
            End Try
            Return False
        End Function

#End Region

#Region " Machine identifiers "

        ' The licence's Enforce... fields switch these on (see ReadLicenseData and the flags that
        ' ValidateLicenseKey hands to BuildFingerprint). Each throws when its source cannot be read.

        ''' <summary>Processor model (EnforceCPUModel).</summary>
        Friend Shared Function ReadIdentifier1() As String
            Return ReadManagementValues("Win32_Processor", "Name")(0)
        End Function

        ''' <summary>Local IPv4 address (EnforceLocalIP).</summary>
        Friend Shared Function ReadIdentifier2() As String
            Return ReadLocalAddresses()(0)
        End Function

        ''' <summary>Motherboard serial number (EnforceMotherboard).</summary>
        Friend Shared Function ReadIdentifier3() As String
            Return ReadManagementValues("Win32_BaseBoard", "SerialNumber")(0)
        End Function

        ''' <summary>Processor ID (EnforceCPUID).</summary>
        Friend Shared Function ReadIdentifier4() As String
            Return ReadManagementValues("Win32_Processor", "ProcessorId")(0)
        End Function

        ''' <summary>Serial numbers of the disk drives (EnforceDrives).</summary>
        Friend Shared Function ReadIdentifier5() As String
            Return String.Join("", ReadManagementValues("Win32_DiskDrive", "SerialNumber").ToArray())
        End Function

        ''' <summary>MAC addresses of the Ethernet adapters (EnforceEthernetMACs).</summary>
        Friend Shared Function ReadIdentifier6() As String
            Dim macs As String = ""
            For Each adapter As System.Net.NetworkInformation.NetworkInterface In System.Net.NetworkInformation.NetworkInterface.GetAllNetworkInterfaces()
                If adapter.NetworkInterfaceType = System.Net.NetworkInformation.NetworkInterfaceType.Ethernet Then
                    macs &= adapter.GetPhysicalAddress().ToString()
                End If
            Next
            Return macs
        End Function

        ''' <summary>BIOS serial number, the board's substitute.</summary>
        Friend Shared Function ReadIdentifier7() As String
            Return ReadManagementValues("Win32_BIOS", "SerialNumber")(0)
        End Function

        Private Shared Function ReadManagementValues(ByVal className As String, ByVal propertyName As String) As List(Of String)
            Dim values As New List(Of String)
            Using searcher As New System.Management.ManagementObjectSearcher("SELECT " & propertyName & " FROM " & className)
                For Each item As System.Management.ManagementBaseObject In searcher.Get()
                    Dim value As Object = item(propertyName)
                    If value IsNot Nothing AndAlso value.ToString().Trim().Length > 0 Then values.Add(value.ToString().Trim())
                Next
            End Using
            Return values
        End Function

        Private Shared Function ReadLocalAddresses() As List(Of String)
            Dim addresses As New List(Of String)
            For Each address As System.Net.IPAddress In System.Net.Dns.GetHostAddresses(System.Net.Dns.GetHostName())
                If address.AddressFamily = System.Net.Sockets.AddressFamily.InterNetwork Then addresses.Add(address.ToString())
            Next
            Return addresses
        End Function

#End Region

#Region " Files and signature "

        ''' <summary>
        ''' Reads the licence file licenseName in folder, UTF-16 like the other stored copies.
        ''' Nothing when there is no such file.
        ''' </summary>
        Friend Shared Function ReadLicenseFromFolder(ByVal folder As String, ByVal licenseName As String) As String
            Dim path As String = IO.Path.Combine(folder, licenseName)
            If Not IO.File.Exists(path) Then Return Nothing
            Return System.Text.Encoding.Unicode.GetString(ReadFileBytes(path))
        End Function

        ''' <summary>
        ''' Writes data as the licence file licenseName in folder, replacing an older one. A failure
        ''' throws, so WriteLicenseToFolder can move on to the next folder.
        ''' </summary>
        Friend Shared Sub WriteLicenseFile(ByVal folder As String, ByVal licenseName As String, ByVal data As String)
            IO.File.WriteAllBytes(IO.Path.Combine(folder, licenseName), System.Text.Encoding.Unicode.GetBytes(data))
        End Sub

        Friend Shared Function ReadFileBytes(ByVal path As String) As Byte()
            Return IO.File.ReadAllBytes(path)
        End Function

        ''' <summary>
        ''' The public key is RSA key XML of keySize bits. Key text that is not a valid key throws.
        ''' </summary>
        Friend Shared Function LoadPublicKey(ByVal publicKey As String, ByVal keySize As Integer) As System.Security.Cryptography.RSACryptoServiceProvider
            Dim rsa As New System.Security.Cryptography.RSACryptoServiceProvider(keySize)
            rsa.FromXmlString(publicKey)
            Return rsa
        End Function

        Friend Shared Function VerifySignedData(ByVal key As System.Security.Cryptography.RSACryptoServiceProvider, ByVal data() As Byte, ByVal signature() As Byte) As Boolean
            Return key.VerifyData(data, "SHA1", signature)
        End Function

#End Region

    End Class
End Namespace
