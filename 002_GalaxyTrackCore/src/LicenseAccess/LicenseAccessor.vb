' Shortcuts to the shared LicenseState from LicenseRuntime.LicenseHolder and to its effective
' status, as computed by GetEffectiveStatus.
Namespace LicenseAccess
    Friend Module LicenseAccessor

        Public Function GetLicenseState() As LicenseStorage.LicenseState
            Return LicenseRuntime.LicenseHolder.GetInstance()
        End Function
        Public Function GetCurrentStatus() As IntelliLock.Licensing.LicenseStatus
            Return LicenseRuntime.LicenseHolder.GetInstance().GetEffectiveStatus()
        End Function
    End Module
End Namespace
