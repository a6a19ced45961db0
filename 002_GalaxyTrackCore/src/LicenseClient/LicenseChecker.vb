' Wraps KeyLicenseProvider for callers. One method refreshes the provider state and builds a
' report inside the provider's cache lock. The other runs a key validation with every request
' option switched on and copies six results back through ByRef flags. Both reorder flags between
' caller and provider, so argument positions matter when editing either side.
Namespace LicenseClient

    Friend Class LicenseChecker

        Public Shared Function BuildLicenseReport(ByVal flag1 As Boolean, ByVal flag2 As Boolean, ByVal flag3 As Boolean, ByVal flag4 As Boolean, ByVal flag5 As Boolean, ByVal flag6 As Boolean) As String
            SyncLock Licensing.KeyLicenseProvider.CacheLock
                ' The refresh and the report both run inside the same SyncLock, so the report is
                ' built from the state this call just refreshed.
                Licensing.KeyLicenseProvider.RefreshState(False)
                ' Arguments go out in the order 1, 3, 4, 2, 5, 6, so the caller's flag2 lands in
                ' the provider's fourth position.
                Return Licensing.KeyLicenseProvider.CreateReport(flag1, flag3, flag4, flag2, flag5, flag6)
            End SyncLock
        End Function

        Public Shared Sub ReadLicenseFlags(ByVal defaultMode As String, ByRef flag1 As Boolean, _
                               ByRef flag2 As Boolean, ByRef flag3 As Boolean, _
                               ByRef flag4 As Boolean, ByRef flag5 As Boolean, _
                               ByRef flag6 As Boolean)
            Dim request As New Licensing.KeyLicenseProvider.KeyCheckRequest
            request.AllowReactivation = True
            request.ShowExpiryWarning = True
            request.RequireActivation = True
            request.AllowSharing = True
            request.AllowNetworkAccess = True
            request.LogUsage = True
            request.DefaultMode = defaultMode
            Dim result1 As Boolean = False
            Dim result2 As Boolean = False
            Dim result3 As Boolean = False
            Dim result4 As Boolean = False
            Dim result5 As Boolean = False
            Dim result6 As Boolean = False
            Licensing.KeyLicenseProvider.ValidateLicenseKey(0, request, _
                                           result1, result2, result3, result4, result5, result6)
            flag1 = result1
            ' Results 3 and 4 swap on the way back: the provider's fourth result becomes flag3 and
            ' its third becomes flag4.
            flag3 = result4
            flag2 = result2
            flag4 = result3
            flag5 = result5
            flag6 = result6
        End Sub
    End Class
End Namespace
