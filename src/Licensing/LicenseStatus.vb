Namespace Licensing
Friend Class LicenseStatus
    ''' <summary>
    ''' Valid comes first, so a status that no check has set reads as Valid.
    ''' </summary>
    Friend Enum LicenseFeature
        Valid
        ActivationQuery
        KeyActivation
        Invalid
        Expired
        TrialExpired
        TrialExpiredSync
    End Enum
End Class
End Namespace
