Imports System.ComponentModel
Imports Activation
Imports Licensing

Namespace LicenseRuntime
''' <summary>
''' The one shared object that LicenseController.GetLicense returns: what the checks found.
''' </summary>
Friend Class LicenseInfo

    ''' <summary>
    ''' This holds the enum's first member, Valid, until SetStatus assigns it.
    ''' </summary>
    Private _status As LicenseStatus.LicenseFeature
    Private _trialDays As Integer
    Private _usageCount As Integer

    Public ReadOnly Property Status As LicenseStatus.LicenseFeature
        Get
            Return _status
        End Get
    End Property

    Public ReadOnly Property TrialDays As Integer
        Get
            Return _trialDays
        End Get
    End Property

    Public ReadOnly Property UsageCount As Integer
        Get
            Return _usageCount
        End Get
    End Property

    ''' <summary>
    ''' A status that ends the licence or the trial raises Lapsed and Revoked.
    ''' </summary>
    Friend Sub SetStatus(ByVal feature As LicenseStatus.LicenseFeature)
        _status = feature
        ' Only these four ending statuses call EnforceLicense. Valid, ActivationQuery and
        ' KeyActivation are stored and nothing more happens.
        Select Case feature
            Case LicenseStatus.LicenseFeature.Invalid, LicenseStatus.LicenseFeature.Expired, LicenseStatus.LicenseFeature.TrialExpired, LicenseStatus.LicenseFeature.TrialExpiredSync
                LicenseController.EnforceLicense()
        End Select
    End Sub

    Friend Sub RefreshStatus(ByVal feature As LicenseStatus.LicenseFeature)
        LicenseController.RunStartupHooks()
    End Sub

    ''' <summary>
    ''' Hands on what Validate took: the built code for a query, the accepted key for an activation.
    ''' </summary>
    Friend Sub ApplyStatus(ByVal feature As LicenseStatus.LicenseFeature)
        ' Any other status leaves both the last result and the stored key as they were.
        If feature = LicenseStatus.LicenseFeature.ActivationQuery Then
            ActivationHelper.LastResult = TrialLicenseProvider.CurrentKeyText
        ElseIf feature = LicenseStatus.LicenseFeature.KeyActivation Then
            LicenseController.ActivateLicenseKey(TrialLicenseProvider.CurrentKeyText)
        End If
    End Sub

    Friend Sub SetTrialDays(ByVal days As Integer)
        _trialDays = days
    End Sub

    Friend Sub SetUsageCount(ByVal count As Integer)
        _usageCount = count
    End Sub

    Friend Function GetStorageKind() As HostKind.StorageKind
        ' In design-time use the licence goes to the external assembly store, which SaveToAssembly
        ' writes. At run time it goes to HDD, which SaveToDisk writes.
        If LicenseManager.CurrentContext.UsageMode = LicenseUsageMode.Designtime Then Return HostKind.StorageKind.ExternalAssembly
        Return HostKind.StorageKind.HDD
    End Function

    Friend Function GetLicenseData() As Byte()
        ' An empty array comes back instead of Nothing when no key is held, so callers can read
        ' Length without a null check.
        If TrialLicenseProvider.CurrentKey Is Nothing Then Return New Byte(-1) {}
        Return TrialLicenseProvider.CurrentKey
    End Function

    Friend Sub SaveToDisk(ByVal data As Byte())
        TrialLicenseProvider.WriteKey(TrialLicenseProvider.GetPrimaryPath(TrialLicenseProvider.ResolveStorageName(CryptoFactory.ResourceLookup.GetString(806))), data)
    End Sub

    Friend Sub SaveToAssembly(ByVal data As Byte())
        ' The key is saved as Base64 text under the LicenseController type, because the saved-key
        ' store holds strings.
        LicenseManager.CurrentContext.SetSavedLicenseKey(GetType(LicenseController), Convert.ToBase64String(data))
    End Sub

End Class
End Namespace
