' Runs license validation on demand and reports or applies its outcome. Each activation method
' takes TrialLicenseProvider.SyncRoot, builds a fresh TrialLicenseProvider and calls Validate with
' different inputs. It then sends one status feature through LicenseController.GetLicense() with
' SetStatus, RefreshStatus and ApplyStatus, in that order. LastResult is shared text that the
' query methods clear before validating and return afterwards.
Imports LicenseRuntime
Imports Licensing

Namespace Activation
Friend Class ActivationHelper

    ''' <summary>
    ''' Shows a looked-up message and always returns False, so a caller can show the message and
    ''' deny in one expression.
    ''' </summary>
    Public Shared Function ShowFirstMessageDenied() As Boolean
        TrialLicenseProvider.ShowMessage(CryptoFactory.ResourceLookup.GetString(10330))
        Return False
    End Function
    Public Shared Function ShowSecondMessageDenied() As Boolean
        TrialLicenseProvider.ShowMessage(CryptoFactory.ResourceLookup.GetString(10462))
        Return False
    End Function

    ''' <summary>
    ''' Shared across calls and threads; in this class it is reset and read only while SyncRoot is
    ''' held, so the value returned belongs to the latest call.
    ''' </summary>
    Friend Shared LastResult As String = ""
    Public Shared Function ActivateAndGetResult() As String

        SyncLock TrialLicenseProvider.SyncRoot

            ' Cleared first so that text left by an earlier call is not returned when this
            ' validation leaves none.
            LastResult = ""
            Dim MainLic As New TrialLicenseProvider
            MainLic.Validate(Nothing, GetType(LicenseController), Nothing, True, False, True, False, "", "", Nothing, False, False, False)
            ' GetLicense also locks SyncRoot; the lock is re-entrant on the same thread, so
            ' calling it while the lock is held does not deadlock.
            LicenseController.GetLicense().SetStatus(LicenseStatus.LicenseFeature.ActivationQuery)
            LicenseController.GetLicense().RefreshStatus(LicenseStatus.LicenseFeature.ActivationQuery)
            LicenseController.GetLicense().ApplyStatus(LicenseStatus.LicenseFeature.ActivationQuery)

            Return LastResult

        End SyncLock

    End Function

    Public Shared Function ActivateWithFlags(ByVal option1 As Boolean, ByVal option2 As Boolean, ByVal option3 As Boolean, ByVal option4 As Boolean, ByVal option5 As Boolean, ByVal option6 As Boolean) As String

        SyncLock TrialLicenseProvider.SyncRoot

            LastResult = ""
            Dim MainLic As New TrialLicenseProvider
            ' Same steps as ActivateAndGetResult, except that the key argument is built from the
            ' six flags instead of being empty.
            MainLic.Validate(Nothing, GetType(LicenseController), Nothing, True, False, True, False, TrialLicenseProvider.BuildLicenseKeyByMode(option1, option2, option3, option4, option5, option6), "", Nothing, False, False, False)
            LicenseController.GetLicense().SetStatus(LicenseStatus.LicenseFeature.ActivationQuery)
            LicenseController.GetLicense().RefreshStatus(LicenseStatus.LicenseFeature.ActivationQuery)
            LicenseController.GetLicense().ApplyStatus(LicenseStatus.LicenseFeature.ActivationQuery)

            Return LastResult

        End SyncLock

    End Function

    Public Shared Function TryActivate(ByVal licenseKey As String) As Boolean

        SyncLock TrialLicenseProvider.SyncRoot

            Dim mainL As New TrialLicenseProvider
            Dim license As Object = mainL.Validate(Nothing, GetType(LicenseController), Nothing, True, False, False, True, licenseKey, "", Nothing, False, False, False)

            ' A Nothing result from Validate means the key was not accepted, and no status feature
            ' is applied.
            If license IsNot Nothing Then
                LicenseController.GetLicense().SetStatus(LicenseStatus.LicenseFeature.KeyActivation)
                LicenseController.GetLicense().RefreshStatus(LicenseStatus.LicenseFeature.KeyActivation)
                LicenseController.GetLicense().ApplyStatus(LicenseStatus.LicenseFeature.KeyActivation)

                Return True
            Else
                Return False
            End If

        End SyncLock

    End Function
End Class
End Namespace
