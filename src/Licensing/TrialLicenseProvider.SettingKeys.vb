' Holds the key names used in license records and settings, each loaded once from ResourceLookup
' by a shared constructor. That constructor runs before the first access to any shared member of
' SettingKeys, so LicenseDateState and LicenseOptions read filled values. The Inherits clause here
' makes the whole partial TrialLicenseProvider a System.ComponentModel.LicenseProvider.
Namespace Licensing
Partial Friend Class TrialLicenseProvider
    Inherits System.ComponentModel.LicenseProvider

    Partial Friend Class SettingKeys
        ''' <summary>
        ''' ProductCountKey through EmailKey name the twelve fields that LicenseDateState writes and
        ''' reads. They must be distinct, since TryDeserialize's ElseIf chain assigns a duplicated
        ''' key only to the first matching field.
        ''' </summary>
        Friend Shared SettingKey01 As String, SettingKey02 As String, SettingKey03 As String, SettingKey04 As String, SettingKey05 As String, SettingKey06 As String, SettingKey07 As String, SettingKey08 As String, SettingKey09 As String, SettingKey10 As String, SettingKey11 As String, SettingKey12 As String, SettingKey13 As String, SettingKey14 As String, SettingKey15 As String, SettingKey16 As String, SettingKey17 As String, SettingKey18 As String, SettingKey19 As String, SettingKey20 As String, SettingKey21 As String, SettingKey22 As String, SettingKey23 As String, SettingKey24 As String, SettingKey25 As String, SettingKey26 As String, ProductCountKey As String, MajorVersionKey As String, TrialDaysKey As String, GraceDaysKey As String, MachineIdKey As String, IssueDateKey As String, StartDateKey As String, CustomerNameKey As String, ExpiryDateKey As String, IsActiveKey As String, CompanyKey As String, EmailKey As String, SettingKey27 As String, SettingKey28 As String
        ''' <summary>
        ''' Each key comes from a fixed resource index. Changing an index changes the stored key
        ''' name, so records written under the old name would no longer match on read and those
        ''' fields would keep their defaults.
        ''' </summary>
        Shared Sub New()
            SettingKey01 = CryptoFactory.ResourceLookup.GetString(3554)
            SettingKey02 = CryptoFactory.ResourceLookup.GetString(3600)
            SettingKey03 = CryptoFactory.ResourceLookup.GetString(3616)
            SettingKey04 = CryptoFactory.ResourceLookup.GetString(3666)
            SettingKey05 = CryptoFactory.ResourceLookup.GetString(3706)
            SettingKey06 = CryptoFactory.ResourceLookup.GetString(3744)
            SettingKey07 = CryptoFactory.ResourceLookup.GetString(3776)
            SettingKey08 = CryptoFactory.ResourceLookup.GetString(3814)
            SettingKey09 = CryptoFactory.ResourceLookup.GetString(3856)
            SettingKey10 = CryptoFactory.ResourceLookup.GetString(3898)
            SettingKey11 = CryptoFactory.ResourceLookup.GetString(3936)
            SettingKey12 = CryptoFactory.ResourceLookup.GetString(3974)
            SettingKey13 = CryptoFactory.ResourceLookup.GetString(4020)
            SettingKey14 = CryptoFactory.ResourceLookup.GetString(4054)
            SettingKey15 = CryptoFactory.ResourceLookup.GetString(4116)
            SettingKey16 = CryptoFactory.ResourceLookup.GetString(4148)
            SettingKey17 = CryptoFactory.ResourceLookup.GetString(4174)
            SettingKey18 = CryptoFactory.ResourceLookup.GetString(4204)
            SettingKey19 = CryptoFactory.ResourceLookup.GetString(4228)
            SettingKey20 = CryptoFactory.ResourceLookup.GetString(4266)
            SettingKey21 = CryptoFactory.ResourceLookup.GetString(4298)
            SettingKey22 = CryptoFactory.ResourceLookup.GetString(4340)
            SettingKey23 = CryptoFactory.ResourceLookup.GetString(4376)
            SettingKey24 = CryptoFactory.ResourceLookup.GetString(4414)
            SettingKey25 = CryptoFactory.ResourceLookup.GetString(4448)
            SettingKey26 = CryptoFactory.ResourceLookup.GetString(4484)
            ' These twelve lookups feed the LicenseDateState field names, while SettingKey14 above
            ' is read by LicenseOptions as its ReminderTextKey default.
            ProductCountKey = CryptoFactory.ResourceLookup.GetString(4512)
            MajorVersionKey = CryptoFactory.ResourceLookup.GetString(4518)
            TrialDaysKey = CryptoFactory.ResourceLookup.GetString(4524)
            GraceDaysKey = CryptoFactory.ResourceLookup.GetString(4530)
            MachineIdKey = CryptoFactory.ResourceLookup.GetString(4536)
            IssueDateKey = CryptoFactory.ResourceLookup.GetString(4542)
            StartDateKey = CryptoFactory.ResourceLookup.GetString(4548)
            CustomerNameKey = CryptoFactory.ResourceLookup.GetString(4554)
            ExpiryDateKey = CryptoFactory.ResourceLookup.GetString(4560)
            IsActiveKey = CryptoFactory.ResourceLookup.GetString(4566)
            CompanyKey = CryptoFactory.ResourceLookup.GetString(4572)
            EmailKey = CryptoFactory.ResourceLookup.GetString(4578)
            SettingKey27 = CryptoFactory.ResourceLookup.GetString(4584)
            SettingKey28 = CryptoFactory.ResourceLookup.GetString(4592)
        End Sub
    End Class

End Class
End Namespace
