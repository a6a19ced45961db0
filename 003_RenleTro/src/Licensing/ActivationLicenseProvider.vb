' Validates a license key against machine fingerprints, and loads and saves encrypted license
' records in several places: the current user's registry, the folder of an assembly, letter-named
' folders under the Personal folder and qualifying drives, and the common application data folder.
' Every loader decrypts a candidate with the shared Entropy and Salt. It replaces the ByRef
' license only when that is Nothing or the candidate's MachineId is greater, so chained loaders
' keep the highest MachineId found. SaveLicense writes the same serialized record to those places,
' using the same letter walk the readers use. Each location is wrapped in its own Try, so one
' failure does not stop the rest.
Imports System.Management
Imports System.Text
Imports Licensing.ActivationLicenseProvider
Imports Resources2

Namespace Licensing
    Partial Friend Class ActivationLicenseProvider
        Inherits System.ComponentModel.LicenseProvider

        ''' <summary>
        ''' Passed unchanged with Salt to every DecryptAndLoad and EncryptAndSerialize call here, so
        ''' both must be set before any load or save, and the same values serve both directions.
        ''' </summary>
        Friend Shared Entropy As Byte()

        Friend Shared Salt As Byte()

        ''' <summary>
        ''' Serves as the registry subkey prefix and file name, and as the fallback whenever a
        ''' caller passes an empty or Nothing licenseName; AlternateLicenseName is only consulted
        ''' when includeAlternate is True.
        ''' </summary>
        Friend Shared DefaultLicenseName As String

        Friend Shared AlternateLicenseName As String

        ''' <summary>
        ''' Compares options.StartPage as six 4-character segments at offsets 0, 5, 10, 15, 20 and
        ''' 25 of a 29-character key. Each Allow flag decides whether its segment's mismatch is
        ''' counted. RetryDelay is the tolerance for moving on to the alternate, fallback and legacy
        ''' fingerprints, while allowedMismatches decides the result. Example: allowedMismatches 1,
        ''' RetryDelay 0, one differing segment gives 0-1&lt;0, so the alternate is tried; if it
        ''' matches fully, mismatches becomes 0 and True is returned.
        ''' </summary>
        Friend Shared Function ValidateLicenseKey(allowedMismatches As Integer, options As LicenseOptions, ByRef segment2Matches As Boolean, ByRef segment3Matches As Boolean, ByRef segment4Matches As Boolean, ByRef segment5Matches As Boolean, ByRef segment1Matches As Boolean, ByRef segment6Matches As Boolean) As Boolean

            ' The segment outputs are reset up front because they are only ever set True below,
            ' and only from the first fingerprint.
            segment2Matches = False
            segment3Matches = False
            segment4Matches = False
            segment5Matches = False
            segment1Matches = False
            segment6Matches = False

            Dim fingerprint As String = BuildFingerprint(options.AllowTelemetry, options.AllowCrashReports, options.AllowNetworkAccess, options.AllowUpdates, options.AllowAutoRenew, options.AllowSync, True)
            ' A first fingerprint of any other length fails validation outright; StartPage must be
            ' at least 29 characters or the Substring calls throw.
            If fingerprint.Length = 29 Then
                Dim mismatches As Integer = 0
                ' Segment 1 at offset 0 is governed by AllowAutoRenew, segment 2 by
                ' AllowTelemetry, and so on in the order the flags are tested.
                If options.AllowAutoRenew Then
                    If options.StartPage.Substring(0, 4) <> fingerprint.Substring(0, 4) Then
                        mismatches += 1
                    End If
                End If
                If options.StartPage.Substring(0, 4) = fingerprint.Substring(0, 4) Then
                    segment1Matches = True
                End If
                If options.AllowTelemetry Then
                    If options.StartPage.Substring(5, 4) <> fingerprint.Substring(5, 4) Then
                        mismatches += 1
                    End If
                End If
                If options.StartPage.Substring(5, 4) = fingerprint.Substring(5, 4) Then
                    segment2Matches = True
                End If
                If options.AllowCrashReports Then
                    ' In this first pass a segment 3 accepted by IsAcceptedSegment3 counts as a
                    ' match even when it differs from the fingerprint; the later passes compare
                    ' strictly.
                    If options.StartPage.Substring(10, 4) <> fingerprint.Substring(10, 4) AndAlso Not IsAcceptedSegment3(options.StartPage.Substring(10, 4)) Then
                        mismatches += 1
                    End If
                End If
                If options.StartPage.Substring(10, 4) = fingerprint.Substring(10, 4) Then
                    segment3Matches = True
                ElseIf IsAcceptedSegment3(options.StartPage.Substring(10, 4)) Then
                    segment3Matches = True
                End If
                If options.AllowNetworkAccess Then
                    If options.StartPage.Substring(15, 4) <> fingerprint.Substring(15, 4) Then
                        mismatches += 1
                    End If
                End If
                If options.StartPage.Substring(15, 4) = fingerprint.Substring(15, 4) Then
                    segment4Matches = True
                End If
                If options.AllowUpdates Then
                    ' Segment 5 has the same extra acceptance through IsAcceptedSegment5, again
                    ' only in this first pass.
                    If options.StartPage.Substring(20, 4) <> fingerprint.Substring(20, 4) AndAlso Not IsAcceptedSegment5(options.StartPage.Substring(20, 4)) Then
                        mismatches += 1
                    End If
                End If
                If options.StartPage.Substring(20, 4) = fingerprint.Substring(20, 4) Then
                    segment5Matches = True
                ElseIf IsAcceptedSegment5(options.StartPage.Substring(20, 4)) Then
                    segment5Matches = True
                End If
                If options.AllowSync Then
                    If options.StartPage.Substring(25, 4) <> fingerprint.Substring(25, 4) Then
                        mismatches += 1
                    End If
                End If
                If options.StartPage.Substring(25, 4) = fingerprint.Substring(25, 4) Then
                    segment6Matches = True
                End If

                ' A mismatch count above RetryDelay triggers the next fingerprint. For example,
                ' RetryDelay 1 with 2 mismatches gives 1-2 = -1.
                If options.RetryDelay - mismatches < 0 Then
                    fingerprint = BuildAlternateFingerprint(options.AllowTelemetry, options.AllowCrashReports, options.AllowNetworkAccess, options.AllowUpdates, options.AllowAutoRenew, options.AllowSync, True)
                    ' If the alternate fingerprint is not 29 characters, mismatches keeps the
                    ' first-pass count, and that count decides whether the fallback is tried.
                    If fingerprint.Length = 29 Then
                        mismatches = 0
                        If options.AllowAutoRenew Then
                            If options.StartPage.Substring(0, 4) <> fingerprint.Substring(0, 4) Then
                                mismatches += 1
                            End If
                        End If
                        If options.AllowTelemetry Then
                            If options.StartPage.Substring(5, 4) <> fingerprint.Substring(5, 4) Then
                                mismatches += 1
                            End If
                        End If
                        If options.AllowCrashReports Then
                            If options.StartPage.Substring(10, 4) <> fingerprint.Substring(10, 4) Then
                                mismatches += 1
                            End If
                        End If
                        If options.AllowNetworkAccess Then
                            If options.StartPage.Substring(15, 4) <> fingerprint.Substring(15, 4) Then
                                mismatches += 1
                            End If
                        End If
                        If options.AllowUpdates Then
                            If options.StartPage.Substring(20, 4) <> fingerprint.Substring(20, 4) Then
                                mismatches += 1
                            End If
                        End If
                        If options.AllowSync Then
                            If options.StartPage.Substring(25, 4) <> fingerprint.Substring(25, 4) Then
                                mismatches += 1
                            End If
                        End If
                    End If

                    If options.RetryDelay - mismatches < 0 Then
                        ' Same strict six-segment recount against the fallback fingerprint. It is
                        ' reached only when the alternate pass, or the carried-over count, still
                        ' exceeds RetryDelay.
                        fingerprint = BuildFallbackFingerprint(options.AllowTelemetry, options.AllowCrashReports, options.AllowNetworkAccess, options.AllowUpdates, options.AllowAutoRenew, options.AllowSync, True)
                        If fingerprint.Length = 29 Then
                            mismatches = 0
                            If options.AllowAutoRenew Then
                                If options.StartPage.Substring(0, 4) <> fingerprint.Substring(0, 4) Then
                                    mismatches += 1
                                End If
                            End If
                            If options.AllowTelemetry Then
                                If options.StartPage.Substring(5, 4) <> fingerprint.Substring(5, 4) Then
                                    mismatches += 1
                                End If
                            End If
                            If options.AllowCrashReports Then
                                If options.StartPage.Substring(10, 4) <> fingerprint.Substring(10, 4) Then
                                    mismatches += 1
                                End If
                            End If
                            If options.AllowNetworkAccess Then
                                If options.StartPage.Substring(15, 4) <> fingerprint.Substring(15, 4) Then
                                    mismatches += 1
                                End If
                            End If
                            If options.AllowUpdates Then
                                If options.StartPage.Substring(20, 4) <> fingerprint.Substring(20, 4) Then
                                    mismatches += 1
                                End If
                            End If
                            If options.AllowSync Then
                                If options.StartPage.Substring(25, 4) <> fingerprint.Substring(25, 4) Then
                                    mismatches += 1
                                End If
                            End If
                        End If

                        If options.RetryDelay - mismatches < 0 Then
                            ' The legacy fingerprint is compared as a whole string rather than by
                            ' segments. It clears the count only on an exact match that also
                            ' differs from looked-up string 8510; otherwise the previous pass's
                            ' count stands.
                            fingerprint = BuildLegacyFingerprint()
                            If options.StartPage = fingerprint AndAlso fingerprint <> StringLookup.GetString(8510) Then
                                mismatches = 0
                            End If
                        End If

                    End If
                End If


                ' The final verdict uses allowedMismatches, not RetryDelay. With allowedMismatches
                ' 0, one remaining mismatch gives -1 and returns False, yet the segment outputs
                ' stay as set.
                If allowedMismatches - mismatches < 0 Then
                    Return False
                End If
            Else
                Return False
            End If

            Return True

        End Function

        ''' <summary>
        ''' Reads the alternate name before the default. Because a candidate replaces license only
        ''' when its MachineId is strictly greater, the alternate record wins a tie.
        ''' </summary>
        Friend Shared Sub LoadFromRegistry(ByRef license As LicenseData, keyPath As String, includeAlternate As Boolean)

            If includeAlternate Then
                ReadRegistryLicense(license, keyPath, AlternateLicenseName)
            End If
            ReadRegistryLicense(license, keyPath, DefaultLicenseName)

        End Sub

        ''' <summary>
        ''' With keyPath Nothing, the ProductKeyName path is tried first and the VersionKey path
        ''' only if that key is absent. An explicit keyPath replaces both. Any exception from
        ''' opening or decrypting leaves license as it was.
        ''' </summary>
        Friend Shared Sub ReadRegistryLicense(ByRef license As LicenseData, keyPath As String, licenseName As String)
            Try

                Dim productPath As String = LicenseFieldNames.ProductKeyName
                Dim versionPath As String = LicenseFieldNames.VersionKey
                Dim subKey As String = licenseName & StringLookup.GetString(8564)
                Dim root As Microsoft.Win32.RegistryKey = Nothing
                root = Microsoft.Win32.Registry.CurrentUser
                Dim key As Microsoft.Win32.RegistryKey = Nothing
                If keyPath Is Nothing Then
                    key = root.OpenSubKey(productPath & subKey, False)
                    If key Is Nothing Then
                        key = root.OpenSubKey(versionPath & subKey, False)
                    End If
                Else
                    key = root.OpenSubKey(keyPath & subKey, False)
                End If
                If key IsNot Nothing Then
                    Dim candidate As New LicenseData()
                    candidate.DecryptAndLoad(DirectCast(key.GetValue(StringLookup.GetString(8570)), String), Entropy, Salt)
                    ' The first candidate found becomes the license; the comparison that follows
                    ' is then against itself and changes nothing.
                    If license Is Nothing Then license = candidate
                    If candidate.MachineId > license.MachineId Then
                        license = candidate
                    End If
                End If

            Catch
            End Try
        End Sub

        ''' <summary>
        ''' Looks first beside the assembly's file and then in the letter-walk folders. It merges
        ''' into license by the same greater-MachineId rule, so it can be chained after the registry
        ''' and application-data loaders.
        ''' </summary>
        Friend Shared Sub ScanDrivesForLicense(ByRef license As LicenseData, assemblyType As System.Type, licenseName As String)

            Dim name As String = DefaultLicenseName
            If licenseName IsNot Nothing AndAlso licenseName.Length > 0 Then
                name = licenseName
            End If

            Try
                ' The assembly path must be non-empty and name an existing file; its directory is
                ' where SaveLicense writes its copy.
                If StringLookup.GetAssemblyPath(assemblyType.Assembly).ToString().Length > 0 Then
                    If IO.File.Exists(StringLookup.GetAssemblyPath(assemblyType.Assembly).ToString) Then

                        Dim candidate As New LicenseData()
                        Dim content As String = ReadLicenseFromFolder(IO.Path.GetDirectoryName(StringLookup.GetAssemblyPath(assemblyType.Assembly).ToString), name)
                        If content IsNot Nothing AndAlso content.Length > 0 Then
                            candidate.DecryptAndLoad(content, Entropy, Salt)
                            If license Is Nothing Then license = candidate
                            If candidate.MachineId > license.MachineId Then
                                license = candidate
                            End If
                        End If

                    End If
                End If
            Catch
            End Try

            Try
                ' Derives the letter before which the folder walk starts from the first UTF-8 byte
                ' of name. For "S" (83), 83 And 15 = 3, plus 64 gives 67, so the walk begins at D.
                ' An empty name throws here, and the catch skips the whole folder search.
                Dim startLetter As Int32 = System.Text.Encoding.UTF8.GetBytes(name)(0)
                startLetter = startLetter And 255
                If startLetter > 26 Then
                    startLetter = startLetter And 15
                End If
                startLetter += 64

                ' The Personal folder is searched before the drives. A drive is searched only if
                ' it is ready and its format and type strings equal the looked-up values, and a
                ' failing drive is skipped without ending the loop.
                FindLicenseInFolder(Environment.GetFolderPath(Environment.SpecialFolder.Personal), name, startLetter, license)
                Dim drives() As IO.DriveInfo = IO.DriveInfo.GetDrives()
                For Each drive As IO.DriveInfo In drives
                    Try
                        If drive.IsReady AndAlso drive.DriveFormat = StringLookup.GetString(8576) AndAlso drive.DriveType.ToString().ToUpper() = StringLookup.GetString(8588) Then
                            FindLicenseInFolder(drive.Name, name, startLetter, license)
                        End If
                    Catch
                    End Try
                Next

            Catch
            End Try

        End Sub

        ''' <summary>
        ''' Walks the 26 letters starting one past startLetter, wrapping from Z (90) to A (65); for
        ''' startLetter 67 that is D through Z, then A through C. It searches only the root's direct
        ''' subfolders named by the letter plus the looked-up suffix.
        ''' </summary>
        Private Shared Sub FindLicenseInFolder(root As String, licenseName As String, startLetter As Integer, ByRef license As LicenseData)
            Try
                Dim letter As [Byte] = CByte(startLetter)
                ' startLetter is at most 90 from the derivation above, so incrementing to 91
                ' before the wrap cannot overflow the byte.
                For attempt = 0 To 25 Step 1
                    letter += CByte(1)
                    If letter > 90 Then
                        letter = 65
                    End If
                    Dim folders() As String = IO.Directory.GetDirectories(root, System.Text.Encoding.ASCII.GetString(New Byte(0) {letter}) & StringLookup.GetString(8602))
                    If folders IsNot Nothing AndAlso folders.Length > 0 Then
                        Try

                            Dim candidate As New LicenseData()
                            Dim content As String = ReadLicenseFromFolder(folders(0), licenseName)
                            If content IsNot Nothing AndAlso content.Length > 0 Then
                                candidate.DecryptAndLoad(content, Entropy, Salt)
                                If license Is Nothing Then license = candidate
                                If candidate.MachineId > license.MachineId Then
                                    license = candidate
                                End If
                            End If

                            ' The walk stops at the first letter with any matching folder, whether
                            ' or not a record was read or decrypted, and only the first folder
                            ' returned is examined.
                            Exit For
                        Catch
                            Exit For
                        End Try
                    End If

                Next
            Catch
            End Try
        End Sub

        ''' <summary>
        ''' Reads the default name before the alternate, the reverse of LoadFromRegistry, so here
        ''' the default record wins a MachineId tie.
        ''' </summary>
        Friend Shared Sub LoadFromAppData(ByRef license As LicenseData, folder As String, includeAlternate As Boolean)

            ReadLicenseFile(license, folder, DefaultLicenseName)
            If includeAlternate Then
                ReadLicenseFile(license, folder, AlternateLicenseName)
            End If

        End Sub

        ''' <summary>
        ''' The path is plain concatenation of CommonApplicationData, the subfolder and fileName
        ''' with no separator inserted, so a custom folder must carry its own separators. The bytes
        ''' are decoded as UTF-16, matching how SaveLicense writes this file.
        ''' </summary>
        Friend Shared Sub ReadLicenseFile(ByRef license As LicenseData, folder As String, fileName As String)
            Try
                Dim subFolder As String = LicenseFieldNames.LicenseeKey
                If folder IsNot Nothing Then
                    subFolder = folder
                End If
                If IO.File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & subFolder & fileName) Then
                    Dim candidate As New LicenseData()
                    candidate.DecryptAndLoad(System.Text.Encoding.Unicode.GetString(ReadFileBytes(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & subFolder & fileName)), Entropy, Salt)
                    If license Is Nothing Then license = candidate
                    If candidate.MachineId > license.MachineId Then
                        license = candidate
                    End If
                End If

            Catch
            End Try
        End Sub

        ''' <summary>
        ''' Writes the same encrypted record to every location the loaders read. Each write has its
        ''' own Try, so one failure does not stop the rest. Registry keys are written only under the
        ''' ProductKeyName path, which ReadRegistryLicense checks first when keyPath is Nothing.
        ''' </summary>
        Friend Shared Sub SaveLicense(ByRef license As LicenseData, assemblyType As System.Type, includeAlternate As Boolean, licenseName As String)

            Dim name As String = DefaultLicenseName
            If licenseName IsNot Nothing AndAlso licenseName.Length > 0 Then
                name = licenseName
            End If

            ' Case 0 create in CurrentUser
            If includeAlternate Then
                Try
                    Dim productPath As String = LicenseFieldNames.ProductKeyName
                    Dim subKey As String = AlternateLicenseName & StringLookup.GetString(8564)
                    Dim root As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser
                    ' Opens read-only just to test existence, creates the key if missing, then
                    ' reopens it writable, since a key opened with False cannot take SetValue.
                    Dim key As Microsoft.Win32.RegistryKey = root.OpenSubKey(productPath & subKey, False)
                    If key Is Nothing Then
                        root = Microsoft.Win32.Registry.CurrentUser
                        key = root.CreateSubKey(productPath & subKey)
                    End If
                    root = Microsoft.Win32.Registry.CurrentUser
                    key = root.OpenSubKey(productPath & subKey, True)
                    If key IsNot Nothing Then
                        Dim data As String = license.EncryptAndSerialize(Entropy, Salt)
                        key.SetValue(StringLookup.GetString(8570), data)
                        key.Close()
                    End If
                Catch
                End Try
            End If


            ' Case 1 create or overwrite in CurrentUser
            Try
                Dim licensePath As String = LicenseFieldNames.ProductKeyName
                ' Uses the caller's name or the default, so ReadRegistryLicense finds this key
                ' when given the same name.
                Dim licenseSubKey As String = name & StringLookup.GetString(8564)
                Dim userRoot As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser
                Dim licenseKey As Microsoft.Win32.RegistryKey = userRoot.OpenSubKey(licensePath & licenseSubKey, False)
                If licenseKey Is Nothing Then
                    userRoot = Microsoft.Win32.Registry.CurrentUser
                    licenseKey = userRoot.CreateSubKey(licensePath & licenseSubKey)
                End If
                userRoot = Microsoft.Win32.Registry.CurrentUser
                licenseKey = userRoot.OpenSubKey(licensePath & licenseSubKey, True)
                If licenseKey IsNot Nothing Then
                    Dim licenseText As String = license.EncryptAndSerialize(Entropy, Salt)
                    licenseKey.SetValue(StringLookup.GetString(8570), licenseText)
                    licenseKey.Close()
                End If
            Catch
            End Try

            Try
                If StringLookup.GetAssemblyPath(assemblyType.Assembly).ToString().Length > 0 Then
                    If IO.File.Exists(StringLookup.GetAssemblyPath(assemblyType.Assembly).ToString) Then

                        ' Writes beside the assembly's file, the folder ScanDrivesForLicense reads
                        ' first.
                        Dim folderData As String = license.EncryptAndSerialize(Entropy, Salt)
                        WriteLicenseFile(IO.Path.GetDirectoryName(StringLookup.GetAssemblyPath(assemblyType.Assembly).ToString), name, folderData)

                    End If
                End If
            Catch
            End Try

            Try
                ' Must stay identical to the derivation in ScanDrivesForLicense, or the writer and
                ' reader would start their letter walks at different letters.
                Dim startLetter As Int32 = System.Text.Encoding.UTF8.GetBytes(name)(0)
                startLetter = startLetter And 255
                If startLetter > 26 Then
                    startLetter = startLetter And 15
                End If
                startLetter += 64
                ' Serialized once and reused for the Personal folder and every qualifying drive.
                Dim driveData As String = license.EncryptAndSerialize(Entropy, Salt)
                WriteLicenseToFolder(Environment.GetFolderPath(Environment.SpecialFolder.Personal), name, driveData, startLetter)
                Dim drives() As IO.DriveInfo = IO.DriveInfo.GetDrives()
                For Each drive As IO.DriveInfo In drives
                    Try
                        If drive.IsReady AndAlso drive.DriveFormat = StringLookup.GetString(8576) AndAlso drive.DriveType.ToString().ToUpper() = StringLookup.GetString(8588) Then
                            WriteLicenseToFolder(drive.Name, name, driveData, startLetter)
                        End If
                    Catch
                    End Try
                Next


            Catch
            End Try


            ' Case 2 create or overwrite in CommonLocal
            Try

                ' FileMode.Create truncates any existing file. The path matches ReadLicenseFile
                ' when it is called with folder Nothing and fileName equal to name, and the UTF-16
                ' bytes match its decoding.
                Dim stream As New IO.FileStream(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & LicenseFieldNames.LicenseeKey & name, IO.FileMode.Create, IO.FileAccess.ReadWrite)
                Dim bytes As Byte() = Encoding.Unicode.GetBytes(license.EncryptAndSerialize(Entropy, Salt))
                stream.Write(bytes, 0, bytes.Length)
                stream.Close()


            Catch
            End Try

        End Sub

        ''' <summary>
        ''' Uses the same letter walk as FindLicenseInFolder. Unlike the reader, it leaves the walk
        ''' only after a successful WriteLicenseFile, so if writing into one letter's folder throws,
        ''' the next letter with a matching folder is tried.
        ''' </summary>
        Private Shared Sub WriteLicenseToFolder(root As String, licenseName As String, data As String, startLetter As Integer)
            Try
                Dim letter As [Byte] = CByte(startLetter)
                For attempt = 0 To 25 Step 1
                    letter += CByte(1)
                    If letter > 90 Then
                        letter = 65
                    End If
                    Dim folders() As String = IO.Directory.GetDirectories(root, System.Text.Encoding.ASCII.GetString(New Byte(0) {letter}) & StringLookup.GetString(8602))
                    If folders IsNot Nothing AndAlso folders.Length > 0 Then
                        Try
                            WriteLicenseFile(folders(0), licenseName, data)
                            Exit For
                        Catch
                        End Try
                    End If
                Next
            Catch
            End Try
        End Sub

    End Class
End Namespace
