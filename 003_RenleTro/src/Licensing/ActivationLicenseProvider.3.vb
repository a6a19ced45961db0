Imports System.CodeDom.Compiler
Imports System.ComponentModel
Imports System.IO
Imports System.Text
Imports System.Threading
Imports System.Web.Services
Imports System.Web.Services.Description
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace Licensing
    Partial Friend Class ActivationLicenseProvider
        Inherits LicenseProvider

        Partial Friend Class LicenseOptions

#Region " Deserialization "

            ''' <summary>
            ''' Parses a byte blob laid out as a 32-bit length, that many leading bytes, then UTF-16
            ''' text of alternating key|value tokens, and assigns each recognised value to a
            ''' property. It returns False if any step throws, such as a bad length, bad Base64, a
            ''' non-numeric integer or a malformed date, and True otherwise. Properties already
            ''' assigned before the failing token keep their new values.
            ''' </summary>
            Friend Function ReadLicenseData(ByVal e As Byte()) As Boolean
                Try
                    Dim p As New MemoryStream(e)
                    Dim q As New BinaryReader(p)
                    p.Position = 0

                    ' The Int32 prefix sets the size of the leading block r, which is read but not
                    ' used further here. If the stream is shorter than the prefix, ReadBytes
                    ' returns fewer bytes, so r.Length, not the prefix, drives the next step.
                    Dim r() As Byte = q.ReadBytes(q.ReadInt32())
                    ' The payload is everything after the prefix and r. For example, a 100-byte
                    ' blob with prefix 20 leaves 100 - 4 - 20 = 76 bytes, which is 38 UTF-16
                    ' characters. A negative prefix makes ReadBytes throw, so the function returns
                    ' False.
                    Dim s() As Byte = q.ReadBytes(CInt(p.Length - 4 - r.Length))
                    q.Close()

                    ' Encoding.Unicode is UTF-16 little-endian, so the bytes must have been
                    ' produced with that same encoding to decode correctly.
                    Dim t As String = System.Text.Encoding.Unicode.GetString(s, 0, s.Length)

                    ' Both collections are emptied so a reload does not merge with earlier
                    ' entries. Scalar properties whose keys are absent from the payload keep
                    ' whatever value they had before.
                    MyClass.Entries.Clear()
                    MyClass.Properties.Clear()
                    ' Tokens are consumed in pairs: u(2k) is the key and u(2k+1) the value. The
                    ' integer division drops an unpaired trailing token, so 7 tokens give 3 pairs.
                    ' Free text travels as Base64, whose alphabet has no "|", so it cannot break
                    ' the pairing.
                    Dim u() As String = t.Split("|"c)
                    For v As Integer = 0 To u.Length \ 2 - 1
                        ' The key text on each Case line is what the payload must contain, and the
                        ' property on the same line is what it sets; the two are worded
                        ' differently, so go by the pairing shown, not by the names. Keys that
                        ' match no Case are skipped. A key that appears twice lets its later value
                        ' overwrite the earlier one.
                        Select Case u(v * 2)
                            ' Each value passes through one of four parsers: ParseFlag, ParseInt,
                            ' ParseDate or DecodeBase64Text. Any exception from them ends the
                            ' whole parse through the Catch.
                            Case "ValidationMessage" : AllowPrint = MyClass.ParseFlag(u(v * 2 + 1))
                            Case "EnforceDateExpired" : AllowShare = MyClass.ParseFlag(u(v * 2 + 1))
                            Case "LicenseToken" : DisplayName = MyClass.DecodeBase64Text(u(v * 2 + 1))
                            Case "LicenseUserID" : Description = MyClass.DecodeBase64Text(u(v * 2 + 1))
                            Case "EnforceFunctionality" : ShowBanner = MyClass.ParseFlag(u(v * 2 + 1))
                            Case "EnforceCustomer" : AllowTrial = MyClass.ParseFlag(u(v * 2 + 1))
                            Case "EnforceDateInstalled" : AllowOffline = MyClass.ParseFlag(u(v * 2 + 1))
                            Case "EnforceLicenseUserID" : AllowExport = MyClass.ParseFlag(u(v * 2 + 1))
                            Case "EnforceCPUCount" : ShowWatermark = MyClass.ParseFlag(u(v * 2 + 1))
                            Case "EnforceCPUID" : AllowUpdates = MyClass.ParseFlag(u(v * 2 + 1))
                            Case "EnforceCPUModel" : AllowTelemetry = MyClass.ParseFlag(u(v * 2 + 1))
                            Case "EnforceDrives" : AllowAutoRenew = MyClass.ParseFlag(u(v * 2 + 1))
                            Case "EnforceEthernetMACs" : AllowSync = MyClass.ParseFlag(u(v * 2 + 1))
                            Case "EnforceHardDiskFree" : AllowBackup = MyClass.ParseFlag(u(v * 2 + 1))
                            Case "EnforceHardDiskSize" : AllowPlugins = MyClass.ParseFlag(u(v * 2 + 1))
                            Case "EnforceHostName" : ServerAddress = MyClass.DecodeBase64Text(u(v * 2 + 1))
                            Case "EnforceLocalIP" : AllowCrashReports = MyClass.ParseFlag(u(v * 2 + 1))
                            Case "EnforceMotherboard" : AllowNetworkAccess = MyClass.ParseFlag(u(v * 2 + 1))
                            Case "EnforceMotherboardSerialNumberBase64" : AllowLocalCache = MyClass.ParseFlag(u(v * 2 + 1))
                            Case "EnforceOS" : AllowDiagnostics = MyClass.ParseFlag(u(v * 2 + 1))
                            Case "EnforceOSUser" : SupportUrl = MyClass.DecodeBase64Text(u(v * 2 + 1))
                            Case "EnforceRamFree" : AllowGracePeriod = MyClass.ParseFlag(u(v * 2 + 1))
                            Case "EnforceRamTotal" : TrialDays = MyClass.ParseInt(u(v * 2 + 1))
                            Case "EnforceVideoDriverName" : StartPage = MyClass.DecodeBase64Text(u(v * 2 + 1))
                            Case "EnforceVideoRamTotal" : MaxRetries = MyClass.ParseInt(u(v * 2 + 1))
                            Case "EnforceWANIP" : RetryDelay = MyClass.ParseInt(u(v * 2 + 1))
                            Case "LicenseRequested" : AllowReactivation = MyClass.ParseFlag(u(v * 2 + 1))
                            Case "LicenseRequestedBy" : RequireSignature = MyClass.ParseFlag(u(v * 2 + 1))
                            Case "MachineCountFound" : GracePeriodDays = MyClass.ParseInt(u(v * 2 + 1))
                            Case "LicenseUserName" : AllowRemoteCheck = MyClass.ParseFlag(u(v * 2 + 1))
                            Case "LicenseDateProduced" : NextCheckDate = MyClass.ParseDate(u(v * 2 + 1))
                            Case "EnforceFunctionalityKey" : AllowDowngrade = MyClass.ParseFlag(u(v * 2 + 1))
                            Case "MaximumMachinesAllowed" : CacheHours = MyClass.ParseInt(u(v * 2 + 1))
                            Case "DateExpiredOverride" : AllowCaching = MyClass.ParseFlag(u(v * 2 + 1))
                            Case "MachineCount" : CheckIntervalDays = MyClass.ParseInt(u(v * 2 + 1))
                            Case "CheckMaximumMachines" : AllowProxy = MyClass.ParseFlag(u(v * 2 + 1))
                            Case "EnforceMotherboardRAID" : TimeoutSeconds = MyClass.ParseInt(u(v * 2 + 1))
                            Case "EnforceMotherboardRAIDBase64" : AllowCompression = MyClass.ParseFlag(u(v * 2 + 1))
                            Case "EnforceUISerialNumberBase64" : ApiVersion = MyClass.ParseInt(u(v * 2 + 1))
                            Case "LicenseAlreadyActivated" : AllowAnonymous = MyClass.ParseFlag(u(v * 2 + 1))
                            Case "LicenseActivationMethodCustomer" : AllowMultiSeat = MyClass.ParseFlag(u(v * 2 + 1))
                            Case "LicenseActivationMethodPerson" : AllowFloating = MyClass.ParseFlag(u(v * 2 + 1))
                            Case "EnforceOSUserName" : AllowHeartbeat = MyClass.ParseFlag(u(v * 2 + 1))
                            Case "EnforceOSVersion" : AllowOfflineActivation = MyClass.ParseFlag(u(v * 2 + 1))
                            Case "EnforceTimeZone" : AllowOnlineActivation = MyClass.ParseFlag(u(v * 2 + 1))
                            Case "EnforceCurrentTime" : AllowPhoneRecovery = MyClass.ParseFlag(u(v * 2 + 1))
                            Case "EnforceEthernetMACIPs" : AllowKeyReset = MyClass.ParseFlag(u(v * 2 + 1))
                            Case "EnforceHardDiskVolumes" : AllowTransfer = MyClass.ParseFlag(u(v * 2 + 1))
                            Case "EnforceHardDiskVolumeNames" : AllowLicenseUpgrade = MyClass.ParseFlag(u(v * 2 + 1))
                            Case "EnforceBIOSReleaseDate" : AllowLicenseDowngrade = MyClass.ParseFlag(u(v * 2 + 1))
                            Case "EnforceBIOSVersion" : AllowEvaluation = MyClass.ParseFlag(u(v * 2 + 1))
                            Case "EnforceComputerManufacturer" : AllowBetaChannel = MyClass.ParseFlag(u(v * 2 + 1))
                            Case "EnforceComputerModel" : AllowPreviewFeatures = MyClass.ParseFlag(u(v * 2 + 1))
                            Case "EnforceComputerSerialNumber" : AllowSilentInstall = MyClass.ParseFlag(u(v * 2 + 1))
                            Case "EnforceDisplayCount" : AllowAutomaticActivation = MyClass.ParseFlag(u(v * 2 + 1))
                            Case "EnforceDisplayCurrentResolution" : AllowDeactivation = MyClass.ParseFlag(u(v * 2 + 1))
                            Case "ValidationMessageBase64" : WelcomeMessage = MyClass.DecodeBase64Text(u(v * 2 + 1))
                            Case "ValidationMessageCategoryBase64" : ExpiredMessage = MyClass.DecodeBase64Text(u(v * 2 + 1))
                            Case "LicenseCompanyNameBase64" : TrialMessage = MyClass.DecodeBase64Text(u(v * 2 + 1))
                            Case "LicenseRequestedByBase64" : InvalidKeyMessage = MyClass.DecodeBase64Text(u(v * 2 + 1))
                            Case "LicenseUserNameBase64" : NetworkErrorMessage = MyClass.DecodeBase64Text(u(v * 2 + 1))
                            Case "LicenseActivationMethodBase64" : ActivationSuccessMessage = MyClass.DecodeBase64Text(u(v * 2 + 1))
                            Case "LicenseActivationLocationBase64" : RenewalMessage = MyClass.DecodeBase64Text(u(v * 2 + 1))
                            Case "LicenseActivationDenied_ReasonBase64" : UpgradeMessage = MyClass.DecodeBase64Text(u(v * 2 + 1))
                            Case "EnforcedPropertiesListBase64" : SupportMessage = MyClass.DecodeBase64Text(u(v * 2 + 1))
                            Case "ModuleName_Control_UICoreBase64" : ContactMessage = MyClass.DecodeBase64Text(u(v * 2 + 1))
                            Case "ModuleName_Control_StatusMessageBase64" : DeactivationMessage = MyClass.DecodeBase64Text(u(v * 2 + 1))
                            ' This key comes from a resource lookup rather than a literal. Select
                            ' Case evaluates the expression each time matching reaches this Case,
                            ' so the lookup runs once per pair that gets this far.
                            Case Resources2.StringLookup.GetString(17086) : AllowCustomMessages = MyClass.ParseFlag(u(v * 2 + 1))
                            Case "DayOffset" : ReminderDays = MyClass.ParseInt(u(v * 2 + 1))
                            Case "MachineRegistrationKey" : CustomMessage = MyClass.DecodeBase64Text(u(v * 2 + 1))
                            Case "TokenKey" : FooterText = MyClass.DecodeBase64Text(u(v * 2 + 1))
                            ' Unlike the other keys, this value is Base64 text that itself holds a
                            ' second level of name|value pairs, which are added to Properties
                            ' rather than to a single field.
                            Case Resources2.StringLookup.GetString(17230)
                                'Custom properties are stored as name|value pairs inside this field.
                                Dim strData As String = MyClass.DecodeBase64Text(u(v * 2 + 1))
                                ' The inner split uses the same pairing rule as the outer one, so
                                ' an unpaired trailing token is ignored.
                                Dim strParts() As String = strData.Split("|"c)
                                For y As Integer = 0 To strParts.Length \ 2 - 1
                                    ' Before being added, both the name and the value have every
                                    ' occurrence of one looked-up string replaced by another.
                                    MyClass.Properties.Add(strParts(y * 2).Replace(Resources2.StringLookup.GetString(17260), Resources2.StringLookup.GetString(12266)), strParts(y * 2 + 1).Replace(Resources2.StringLookup.GetString(17260), Resources2.StringLookup.GetString(12266)))
                                Next
                        End Select
                    Next

                    ' This check runs after the loop so that it sees every flag in the payload,
                    ' whatever order the keys arrived in. If any of these six flags ended up True,
                    ' AllowAnonymous is forced to False, even if a later key had set it. Or on
                    ' Booleans evaluates all six operands.
                    If RequireSignature Or _
                        AllowRemoteCheck Or _
                        AllowDowngrade Or _
                        AllowCaching Or _
                        AllowProxy Or _
                        AllowCompression Then
                        AllowAnonymous = False
                    End If

                Catch
                    Return False
                End Try

                Return True
            End Function

            ''' <summary>
            ''' Returns True only for an exact match with this single-character string. Any other
            ''' value, including "", "1" or "True", gives False. VB string comparison treats Nothing
            ''' as "", so Nothing also gives False rather than throwing.
            ''' </summary>
            Friend Function ParseFlag(ByVal e As String) As Boolean
                If e = "Ī" Then Return True
                Return False
            End Function

            Friend Function ParseInt(ByVal e As String) As Integer
                ' Convert.ToInt32 throws FormatException for empty or non-numeric text and
                ' OverflowException outside the Int32 range, and returns 0 for Nothing. Those
                ' exceptions reach ReadLicenseData's Catch.
                Return Convert.ToInt32(e)
            End Function

            ''' <summary>
            ''' Empty input returns "" without decoding. Otherwise the Base64 bytes are read as
            ''' UTF-16 and surrounding whitespace is trimmed. Invalid Base64 throws FormatException.
            ''' </summary>
            Friend Function DecodeBase64Text(ByVal e As String) As String
                If e.Length = 0 Then Return ""
                Dim t As Byte() = Convert.FromBase64String(e)
                Return Encoding.Unicode.GetString(t, 0, t.Length).Trim
            End Function

            ''' <summary>
            ''' Expects the first eight characters to be digits: four for the year, two for the
            ''' month and two for the day. Anything after them is ignored. Input shorter than eight
            ''' characters makes Substring throw, and an impossible month or day makes the DateTime
            ''' constructor throw ArgumentOutOfRangeException.
            ''' </summary>
            Friend Function ParseDate(ByVal e As String) As DateTime
                Dim t As String = e.Substring(0, 4)
                Dim nt As String = e.Substring(4, 2)
                Dim ot As String = e.Substring(6, 2)

                Return New DateTime(Convert.ToInt32(t), Convert.ToInt32(nt), Convert.ToInt32(ot))
            End Function

#End Region

            ''' <summary>
            ''' Constant helpers with no state. They do not consult any parsed license data.
            ''' </summary>
            Friend Shared Function ReturnTrue() As Boolean
                Return True
            End Function

            Friend Shared Function ReturnFalse() As Boolean
                Return False
            End Function

        End Class

#Region " Activation Service Definitions "

        ''' <summary>
        ''' Holds an ActivationService bound to the endpoint URL given at construction. The field is
        ''' typed Object, so each call casts it back before use.
        ''' </summary>
        Friend Class ActivationGateway

            Private _activationProxy As Object

            Public Sub New(ByVal e As String)
                _activationProxy = New ActivationService(e)
            End Sub

            ''' <summary>
            ''' Synchronous: it blocks until the SOAP response arrives. Network and SOAP faults
            ''' surface as exceptions to the caller.
            ''' </summary>
            Public Function ActivateLicense(ByVal e() As Byte) As Byte()
                Return CType(_activationProxy, ActivationService).Activate(e)
            End Function
        End Class

        ''' <summary>
        ''' SOAP client for a single Activate operation that sends and receives byte arrays as
        ''' base64Binary elements. It offers blocking, Begin/End and event-based asynchronous forms
        ''' of the same call.
        ''' </summary>
        <GeneratedCode("wsdl", "2.0.50727.42")> _
        <DebuggerStepThrough()> _
        <WebServiceBinding(Name:="ActivationServiceSoap", [Namespace]:="http://tempuri.org/")> _
        <DesignerCategory("code")> _
        Friend Class ActivationService
            Inherits SoapHttpClientProtocol

            Private _activateCompletedCallback As SendOrPostCallback

            Public Event ActivateCompleted As ActivateCompletedEventHandler

            Public Sub New(ByVal e As String)
                MyBase.New()
                ' The Url is set after the base constructor, and every call on this instance goes
                ' to that address.
                Me.Url = e
            End Sub

            <SoapDocumentMethod("http://tempuri.org/Activate", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=SoapBindingUse.Literal, ParameterStyle:=SoapParameterStyle.Wrapped)> _
            Public Function Activate(<XmlElement(DataType:="base64Binary")> ByVal license() As Byte) As <XmlElement(DataType:="base64Binary")> Byte()
                ' Invoke serialises the argument for the operation described by the
                ' SoapDocumentMethod attribute. The first element of the result array is the
                ' returned byte array.
                Dim results() As Object = Me.Invoke("Activate", New Object() {license})
                Return CType(results(0), Byte())
            End Function

            ''' <summary>
            ''' BeginActivate and EndActivate are a pair: the IAsyncResult returned here must be
            ''' passed to EndActivate, which waits for completion and rethrows any error.
            ''' </summary>
            Public Function BeginActivate(ByVal e() As Byte, ByVal p As AsyncCallback, ByVal q As Object) As IAsyncResult
                Dim end_nvoke As IAsyncResult = BeginInvoke("Activate", New Object() {e}, p, q)
                Return end_nvoke
            End Function

            Public Function EndActivate(ByVal e As IAsyncResult) As Byte()
                Dim results() As Object = Me.EndInvoke(e)
                Return CType(results(0), Byte())
            End Function

            Public Overloads Sub ActivateAsync(ByVal e() As Byte)
                Me.ActivateAsyncWithState(e, Nothing)
            End Sub

            ''' <summary>
            ''' The completion delegate is created on first use and then reused. InvokeAsync posts
            ''' completion to OnActivateCompleted, tagged with the user state p.
            ''' </summary>
            Public Overloads Sub ActivateAsyncWithState(ByVal e() As Byte, ByVal p As Object)
                If (Me._activateCompletedCallback Is Nothing) Then
                    _activateCompletedCallback = AddressOf OnActivateCompleted
                End If
                Me.InvokeAsync("Activate", New Object() {e}, _activateCompletedCallback, p)
            End Sub

            Private Sub OnActivateCompleted(ByVal e As Object)
                ' The event is raised only when a handler is attached; otherwise the completion is
                ' dropped. ActivateCompletedEvent is the hidden backing field that VB generates
                ' for the event.
                If Not (Me.ActivateCompletedEvent Is Nothing) Then
                    Dim invokeArgs As InvokeCompletedEventArgs = CType(e, InvokeCompletedEventArgs)
                    RaiseEvent ActivateCompleted(Me, New ActivateCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
                End If
            End Sub

            ''' <summary>
            ''' Passes straight to the base class. To cancel a pending ActivateAsyncWithState call,
            ''' the state object must be the same one passed to that call.
            ''' </summary>
            Public Shadows Sub CancelAsync(ByVal e As Object)
                MyBase.CancelAsync(e)
            End Sub
        End Class

        <GeneratedCode("wsdl", "2.0.50727.42")> _
        <DebuggerStepThrough()> _
        <DesignerCategory("code")> _
        Friend Class ActivateCompletedEventArgs
            Inherits AsyncCompletedEventArgs

            ''' <summary>
            ''' Keeps the raw Invoke result array; the Activate response is its first element.
            ''' </summary>
            Private _results() As Object

            Friend Sub New(ByVal e() As Object, ByVal p As System.Exception, ByVal q As Boolean, ByVal r As Object)
                MyBase.New(p, q, r)
                Me._results = e
            End Sub

            Public Function GetResult() As Byte()
                ' Before reading the result, this throws InvalidOperationException if the call was
                ' cancelled, or TargetInvocationException wrapping the stored error if it failed.
                ' A failed call therefore never returns a byte array.
                Me.RaiseExceptionIfNecessary()
                Return CType(Me._results(0), Byte())
            End Function

        End Class

        <GeneratedCode("wsdl", "2.0.50727.42")> _
        Friend Delegate Sub ActivateCompletedEventHandler(ByVal sender As Object, ByVal e As ActivateCompletedEventArgs)

#End Region

#Region " Licensing Check Timer "

        ''' <summary>
        ''' Shared state for a timer whose callback performs a single license check and then
        ''' disposes the timer.
        ''' </summary>
        Private Class ValidationTimerHolder

            Friend Shared RefreshTimer As System.Threading.Timer
            Private Shared _timerStarted As Boolean = False
            Private Shared _syncLock As New Object

            ''' <summary>
            ''' The lock together with _timerStarted ensures that overlapping callbacks on
            ''' thread-pool threads run CheckLicense at most once. While LicenseCheckEnabled is
            ''' False, the flag stays False, so a later tick can still perform the check.
            ''' </summary>
            Friend Shared Sub OnTimerElapsed(ByVal e As Object)
                SyncLock _syncLock
                    If (_timerStarted = False) AndAlso ActivationLicenseProvider.LicenseCheckEnabled Then
                        ' The flag is set before the check. If CheckLicense throws, no later tick
                        ' retries it, and StopTimer on the next line is skipped.
                        _timerStarted = True
                        ActivationLicenseProvider.CheckLicense(True)
                        StopTimer()
                    End If
                End SyncLock
            End Sub

            Public Shared Sub StopTimer()
                ' The timer is disposed and the reference cleared. A second call finds Nothing and
                ' does nothing.
                If (Not ValidationTimerHolder.RefreshTimer Is Nothing) Then ValidationTimerHolder.RefreshTimer.Dispose()
                ValidationTimerHolder.RefreshTimer = Nothing
            End Sub
        End Class

#End Region

    End Class
End Namespace
