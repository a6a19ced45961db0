' Holds one license state: expiry, trial and runtime limits, counters, server settings, activation
' flags, a hardware identifier, custom data and several status values. Most members are plain
' field accessors. The license-data pair locks KeyLicenseProvider.StorageLock and loads a key
' candidate from the registry, from all locations for this type and from common data. It then
' either reads the candidate's customer name with a token substitution, or rewrites that name and
' persists the candidate. GetEffectiveStatus lets a floating-license failure override the stored
' status whenever floating mode is enabled.
Namespace LicenseStorage
    Friend Class LicenseState

        ''' <summary>
        ''' Friend constructor, so only code in this assembly can create instances; LicenseAccessor
        ''' reaches the shared one through LicenseRuntime.LicenseHolder.
        ''' </summary>
        Friend Sub New()
        End Sub

        ''' <summary>
        ''' Starts at the moment of construction, so a fresh state carries an expiration of "now"
        ''' until a real date is assigned.
        ''' </summary>
        Private _expirationDate As Date = Date.Now
        Public Property ExpirationDate() As DateTime
            Get
                Return _expirationDate
            End Get
            Set(ByVal value As DateTime)
                _expirationDate = value
            End Set
        End Property

        ''' <summary>
        ''' Boolean fields without initializers start False and Integer fields start 0 until a
        ''' setter runs.
        ''' </summary>
        Private _trial As Boolean
        Public Function GetTrial() As Boolean
            Return _trial
        End Function
        Public Sub SetTrial(ByVal value As Boolean)
            _trial = value
        End Sub

        Private _offline As Boolean
        Public Function GetOffline() As Boolean
            Return _offline
        End Function
        Public Sub SetOffline(ByVal value As Boolean)
            _offline = value
        End Sub

        ''' <summary>
        ''' These setters store whatever they are given, with no range check, so negative values or
        ''' counts above their limits are kept as is.
        ''' </summary>
        Private _expirationDays As Integer
        Public Property ExpirationDays() As Integer
            Get
                Return _expirationDays
            End Get
            Set(ByVal value As Integer)
                _expirationDays = value
            End Set
        End Property

        Private _executionLimit As Integer
        Public Function GetExecutionLimit() As Integer
            Return _executionLimit
        End Function
        Public Sub SetExecutionLimit(ByVal value As Integer)
            _executionLimit = value
        End Sub

        Private _executions As Integer
        Public Property Executions() As Integer
            Get
                Return _executions
            End Get
            Set(ByVal value As Integer)
                _executions = value
            End Set
        End Property

        Private _maxInstances As Integer
        Public Function GetMaxInstances() As Integer
            Return _maxInstances
        End Function
        Public Sub SetMaxInstances(ByVal value As Integer)
            _maxInstances = value
        End Sub

        Private _maxRuntime As Integer
        Public Function GetMaxRuntime() As Integer
            Return _maxRuntime
        End Function
        Public Sub SetMaxRuntime(ByVal value As Integer)
            _maxRuntime = value
        End Sub

        Private _locked As Boolean
        Public Function GetLocked() As Boolean
            Return _locked
        End Function
        Public Sub SetLocked(ByVal value As Boolean)
            _locked = value
        End Sub

        Private _revoked As Boolean
        Public Function GetRevoked() As Boolean
            Return _revoked
        End Function
        Public Sub SetRevoked(ByVal value As Boolean)
            _revoked = value
        End Sub

        Private _runtime As Integer
        Public Property Runtime() As Integer
            Get
                Return _runtime
            End Get
            Set(ByVal value As Integer)
                _runtime = value
            End Set
        End Property

        Private _global As Boolean
        Public Function GetGlobal() As Boolean
            Return _global
        End Function
        Public Sub SetGlobal(ByVal value As Boolean)
            _global = value
        End Sub

        Private _globalTime As Integer
        Public Property GlobalTime() As Integer
            Get
                Return _globalTime
            End Get
            Set(ByVal value As Integer)
                _globalTime = value
            End Set
        End Property

        Private _globalHitCount As Integer
        Public Function GetGlobalHitCount() As Integer
            Return _globalHitCount
        End Function
        Public Sub SetGlobalHitCount(ByVal value As Integer)
            _globalHitCount = value
        End Sub

        Private _instances As Integer
        Public Property Instances() As Integer
            Get
                Return _instances
            End Get
            Set(ByVal value As Integer)
                _instances = value
            End Set
        End Property

        Private _protected As Boolean
        Public Function GetProtected() As Boolean
            Return _protected
        End Function
        Public Sub SetProtected(ByVal value As Boolean)
            _protected = value
        End Sub

        Private _silent As Boolean
        Public Function GetSilent() As Boolean
            Return _silent
        End Function
        Public Sub SetSilent(ByVal value As Boolean)
            _silent = value
        End Sub

        Private _synced As Boolean
        Public Function GetSynced() As Boolean
            Return _synced
        End Function
        Public Sub SetSynced(ByVal value As Boolean)
            _synced = value
        End Sub


        ''' <summary>
        ''' Returns the stored customer name. The candidate starts as Nothing and is handed in turn
        ''' to the registry loader, the all-locations loader for this type and the common-data
        ''' loader. Each loader sees what the previous one produced.
        ''' </summary>
        Public Function GetLicenseData() As String
            Try
                SyncLock Licensing.KeyLicenseProvider.StorageLock
                    ' The getter and setter begin with the same call, then load from the same
                    ' sources in the same order; a change to one sequence should be mirrored in
                    ' the other.
                    Licensing.KeyLicenseProvider.CreateLicenseKey(True)
                    Dim candidate As Licensing.KeyLicenseProvider.KeyCandidate = Nothing
                    Licensing.KeyLicenseProvider.LoadFromRegistry(candidate, Nothing, True)
                    Licensing.KeyLicenseProvider.LoadFromAllLocations(candidate, Me.[GetType](), Nothing)
                    Licensing.KeyLicenseProvider.LoadFromCommonData(candidate, Nothing, True)

                    ' If no source yields a candidate, a new empty one is used so the
                    ' customer-name access has an object.
                    If candidate Is Nothing Then
                        candidate = New Licensing.KeyLicenseProvider.KeyCandidate
                    End If
                    ' Replaces one localized token with another. SetLicenseData applies the
                    ' reverse replacement, so a value written by the setter comes back unchanged
                    ' unless it already contained the token the setter inserts.
                    Return candidate.CustomerName.Replace(Localization.Messages.GetString(19276), Localization.Messages.GetString(14288))
                End SyncLock
            Catch
            End Try
            ' Reached only when something inside the Try threw, so callers cannot tell a load
            ' failure from an empty customer name.
            Return ""
        End Function
        ''' <summary>
        ''' Runs the same locked load sequence as the getter, then overwrites the candidate's
        ''' customer name and persists the whole candidate for this type.
        ''' </summary>
        Public Sub SetLicenseData(ByVal value As String)
            Try
                SyncLock Licensing.KeyLicenseProvider.StorageLock
                    Licensing.KeyLicenseProvider.CreateLicenseKey(True)
                    Dim candidate As Licensing.KeyLicenseProvider.KeyCandidate = Nothing
                    Licensing.KeyLicenseProvider.LoadFromRegistry(candidate, Nothing, True)
                    Licensing.KeyLicenseProvider.LoadFromAllLocations(candidate, Me.[GetType](), Nothing)
                    Licensing.KeyLicenseProvider.LoadFromCommonData(candidate, Nothing, True)
                    If candidate Is Nothing Then
                        candidate = New Licensing.KeyLicenseProvider.KeyCandidate
                    End If
                    ' Applies the inverse of the getter's substitution. A Nothing value throws
                    ' here, and like any other failure in the block it is swallowed, so nothing is
                    ' persisted and the caller is not told.
                    candidate.CustomerName = value.Replace(Localization.Messages.GetString(14288), Localization.Messages.GetString(19276))
                    Licensing.KeyLicenseProvider.PersistLicense(candidate, Me.[GetType](), True, Nothing)
                End SyncLock
            Catch
            End Try
        End Sub

        ''' <summary>
        ''' Backing flag shared by the FloatingLicense property and the Get/SetFloatingMode pair. It
        ''' is separate from _floatingEnabled, which is the flag GetEffectiveStatus consults.
        ''' </summary>
        Private _floatingLicense As Boolean
        Public Property FloatingLicense() As Boolean
            Get
                Return _floatingLicense
            End Get
            Set(ByVal value As Boolean)
                _floatingLicense = value
            End Set
        End Property

        Public Function GetFloatingMode() As Boolean
            Return FloatingLicense
        End Function
        Public Sub SetFloatingMode(ByVal value As Boolean)
            FloatingLicense = value
        End Sub

        ''' <summary>
        ''' The server name and the server URL both start from the same localized entry and change
        ''' independently afterwards.
        ''' </summary>
        Private _licenseServer As String = Localization.Messages.GetString(10912)
        Public Property LicenseServer() As String
            Get
                Return _licenseServer
            End Get
            Set(ByVal value As String)
                _licenseServer = value
            End Set
        End Property

        Private _serverUrl As String = Localization.Messages.GetString(10912)
        Public Function GetServerUrl() As String
            Return _serverUrl
        End Function
        Public Sub SetServerUrl(ByVal value As String)
            _serverUrl = value
        End Sub

        ''' <summary>
        ''' In a class, Dim declares private fields, so these seven flags are private and start
        ''' False.
        ''' </summary>
        Dim _activated As Boolean
        Dim _registered As Boolean
        Dim _trusted As Boolean
        Dim _verified As Boolean
        Dim _machineBound As Boolean
        Dim _networkAllowed As Boolean
        Dim _remote As Boolean

        Public Function GetActivated() As Boolean
            Return _activated
        End Function
        Public Sub SetActivated(ByVal value As Boolean)
            _activated = value
        End Sub

        Public Function GetRegistered() As Boolean
            Return _registered
        End Function
        Public Sub SetRegistered(ByVal value As Boolean)
            _registered = value
        End Sub

        Public Function GetTrusted() As Boolean
            Return _trusted
        End Function
        Public Sub SetTrusted(ByVal value As Boolean)
            _trusted = value
        End Sub

        Public Function GetVerified() As Boolean
            Return _verified
        End Function
        Public Sub SetVerified(ByVal value As Boolean)
            _verified = value
        End Sub

        Public Function GetMachineBound() As Boolean
            Return _machineBound
        End Function
        Public Sub SetMachineBound(ByVal value As Boolean)
            _machineBound = value
        End Sub

        Public Function GetNetworkAllowed() As Boolean
            Return _networkAllowed
        End Function
        Public Sub SetNetworkAllowed(ByVal value As Boolean)
            _networkAllowed = value
        End Sub

        Public Function GetRemote() As Boolean
            Return _remote
        End Function
        Public Sub SetRemote(ByVal value As Boolean)
            _remote = value
        End Sub

        ''' <summary>
        ''' Starts as KeyLicenseProvider.ConfigKeys.DefaultModeKey until a caller assigns another
        ''' identifier.
        ''' </summary>
        Private _hardwareId As String = Licensing.KeyLicenseProvider.ConfigKeys.DefaultModeKey
        Public Property HardwareID() As String
            Get
                Return _hardwareId
            End Get
            Set(ByVal value As String)
                _hardwareId = value
            End Set
        End Property

        ''' <summary>
        ''' The getter returns the live SortedList, so a caller's edits change this state directly.
        ''' The setter replaces the list and accepts Nothing.
        ''' </summary>
        Private _customData As New System.Collections.SortedList
        Public Function GetCustomData() As System.Collections.SortedList
            Return _customData
        End Function
        Public Sub SetCustomData(ByVal value As System.Collections.SortedList)
            _customData = value
        End Sub

        ''' <summary>
        ''' Stored status written by SetStatus and returned by GetEffectiveStatus unless a floating
        ''' failure overrides it.
        ''' </summary>
        Private _status As IntelliLock.Licensing.LicenseStatus
        ''' <summary>
        ''' With _floatingEnabled True and _floatingStatus set to FloatingLicenseServerTimeout, the
        ''' timeout is returned even if _status holds a valid status. If floating is disabled, or
        ''' _floatingStatus is not one of the four failure values checked below, _status is
        ''' returned.
        ''' </summary>
        Public Function GetEffectiveStatus() As IntelliLock.Licensing.LicenseStatus
            If Me._floatingEnabled Then
                If Me._floatingStatus = IntelliLock.Licensing.LicenseStatus.ServerValidationFailed Or _
                Me._floatingStatus = IntelliLock.Licensing.LicenseStatus.FloatingLicenseUserExceeded Or _
                Me._floatingStatus = IntelliLock.Licensing.LicenseStatus.FloatingLicenseServerTimeout Or _
                Me._floatingStatus = IntelliLock.Licensing.LicenseStatus.FloatingLicenseServerError Then
                    Return Me._floatingStatus
                End If
            End If
            Return _status
        End Function
        ''' <summary>
        ''' Writes only _status, so an active floating override stays in force until
        ''' _floatingEnabled or _floatingStatus changes.
        ''' </summary>
        Public Sub SetStatus(ByVal value As IntelliLock.Licensing.LicenseStatus)
            _status = value
        End Sub

        ''' <summary>
        ''' The last, server and location values are stored only; nothing in this class derives them
        ''' or compares them.
        ''' </summary>
        Private _lastStatus As IntelliLock.Licensing.LicenseStatus
        Public Function GetLastStatus() As IntelliLock.Licensing.LicenseStatus
            Return _lastStatus
        End Function
        Public Sub SetLastStatus(ByVal value As IntelliLock.Licensing.LicenseStatus)
            _lastStatus = value
        End Sub

        Private _serverStatus As IntelliLock.Licensing.LicenseStatus
        Public Function GetServerStatus() As IntelliLock.Licensing.LicenseStatus
            Return _serverStatus
        End Function
        Public Sub SetServerStatus(ByVal value As IntelliLock.Licensing.LicenseStatus)
            _serverStatus = value
        End Sub

        Private _location As IntelliLock.Licensing.LicenseLocation
        Public Function GetLocation() As IntelliLock.Licensing.LicenseLocation
            Return _location
        End Function
        Public Sub SetLocation(ByVal value As IntelliLock.Licensing.LicenseLocation)
            _location = value
        End Sub

        Private _cached As Boolean
        Public Function GetCached() As Boolean
            Return _cached
        End Function
        Public Sub SetCached(ByVal value As Boolean)
            _cached = value
        End Sub
        ''' <summary>
        ''' Friend, so other code in the assembly writes these directly. Within this class they are
        ''' read only by GetEffectiveStatus.
        ''' </summary>
        Friend _floatingStatus As IntelliLock.Licensing.LicenseStatus
        Friend _floatingEnabled As Boolean
    End Class
End Namespace
