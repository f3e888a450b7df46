' Holds the shared license state and the events that tell the host about it. GetLicense validates
' on first use and then runs RunStartupHooks, which invokes marked methods in this assembly once
' and raises Validated; the Register methods validate again with supplied key text or bytes.
' Lapsed, Revoked and Validated are raised only after a handler is attached: if none is attached
' yet, a two-second timer polls until one is and then stops itself. ActivateLicense stores a key
' in the license context and in files, and the timer and validation paths run under
' TrialLicenseProvider.SyncRoot.
Imports System.ComponentModel
Imports System.IO
Imports System.Reflection
Imports Licensing

Namespace LicenseRuntime
Friend Class LicenseController

    Public Delegate Sub ConnectionClosedHandler(ByVal connectionID As String)
    Public Delegate Sub LicenseLapsedHandler()
    Public Delegate Sub LicenseRevokedHandler()
    Public Delegate Sub ConnectionOpenedHandler(ByVal connectionID As String)
    Friend Delegate Sub LicenseChangedHandler()

    ''' <summary>
    ''' Single shared license object that every GetLicense call returns.
    ''' </summary>
    Private Shared Instance As New LicenseInfo
    Friend Shared _isEvaluated As Boolean = False
    Friend Shared _isLocked As Boolean = False

    ''' <summary>
    ''' Poll timers; Nothing means no polling is in progress. In this class they are created and
    ''' cleared only while SyncRoot is held.
    ''' </summary>
    Friend Shared ValidationTimer As System.Threading.Timer = Nothing
    Friend Shared RecheckTimer As System.Threading.Timer = Nothing

    ''' <summary>
    ''' Makes the attribute scan in RunStartupHooks run once per process; it is set before scanning,
    ''' so a scan that fails is not retried.
    ''' </summary>
    Friend Shared _isScanned As Boolean = False

    Friend Shared Event Validated As LicenseChangedHandler
    Friend Shared Event Initialized As LicenseChangedHandler
    Public Shared Event Lapsed As LicenseLapsedHandler
    Public Shared Event Revoked As LicenseRevokedHandler
    Public Shared Event ConnectionOpened As ConnectionOpenedHandler
    Public Shared Event ConnectionClosed As ConnectionClosedHandler

    ''' <summary>
    ''' Raises opened and then closed for the same ID within one call.
    ''' </summary>
    Friend Shared Sub RaiseConnectionEvents(ByVal connectionID As String)
        RaiseEvent ConnectionOpened(connectionID)
        RaiseEvent ConnectionClosed(connectionID)
    End Sub

    Friend Shared Sub EnforceLicense()
        SyncLock TrialLicenseProvider.SyncRoot

            ' LapsedEvent and RevokedEvent are the events' implicit delegate fields; a non-Nothing
            ' value means a handler is attached, so raising now will be heard.
            If LapsedEvent IsNot Nothing OrElse RevokedEvent IsNot Nothing Then
                If RecheckTimer IsNot Nothing Then
                    RecheckTimer.Change(-1, -1)
                    RecheckTimer = Nothing
                End If
                RaiseEvent Lapsed()

                RaiseEvent Revoked()
            ElseIf RecheckTimer Is Nothing Then
                ' With no listener yet, this polls every 2000 ms; for example, a handler attached
                ' 3 s later is served by the tick at 4 s.
                RecheckTimer = New System.Threading.Timer(AddressOf RecheckLicense, Nothing, 2000, 2000)
            End If

        End SyncLock
    End Sub

    Friend Shared Sub RecheckLicense(ByVal sender As Object)
        SyncLock TrialLicenseProvider.SyncRoot

            ' The timer check makes this fire once: the first tick that sees a handler clears
            ' RecheckTimer, so any later tick does nothing.
            If LapsedEvent IsNot Nothing OrElse RevokedEvent IsNot Nothing Then
                If RecheckTimer IsNot Nothing Then
                    RecheckTimer.Change(-1, -1)
                    RecheckTimer = Nothing

                    RaiseEvent Lapsed()

                    RaiseEvent Revoked()
                End If
            End If

        End SyncLock
    End Sub


    Friend Shared Sub RunStartupHooks()
        If CryptoFactory.ResourceLookup.CheckFlag(84) Then
            Return
        End If


        If _isScanned = False Then
            _isScanned = True

            RaiseEvent Initialized()


            Dim attributeName As String = CryptoFactory.ResourceLookup.GetString(10208)
            Dim feature As String = CryptoFactory.ResourceLookup.GetString(10288)

            ' Any exception, whether from loading types or from an invoked method, ends the rest
            ' of the scan without being reported.
            Try

                ' Finds types that carry an attribute whose full type name equals attributeName
                ' and whose Feature equals feature. It then invokes each public method of such a
                ' type that is marked the same way, passing no target and no arguments, so only
                ' static, parameterless methods succeed.
                For Each ty In GetType(LicenseController).Assembly.GetTypes()
                    Dim attributes As Object() = ty.GetCustomAttributes(False)

                    Dim marked As Boolean = False

                    For i = 0 To attributes.Length - 1

                        If attributes(i).[GetType]().FullName = attributeName AndAlso DirectCast(attributes(i), ObfuscationAttribute).Feature = feature Then
                            marked = True
                            Exit For
                        End If
                    Next

                    If marked Then
                        For Each mi As MethodInfo In ty.GetMethods()
                            attributes = mi.GetCustomAttributes(False)

                            For i = 0 To attributes.Length - 1

                                If attributes(i).[GetType]().FullName = attributeName AndAlso DirectCast(attributes(i), ObfuscationAttribute).Feature = feature Then
                                    mi.Invoke(Nothing, New Object(-1) {})
                                End If
                            Next
                        Next
                    End If
                Next
            Catch

            End Try
        End If

        SyncLock TrialLicenseProvider.SyncRoot

            ' Same deferral as in EnforceLicense, but for Validated: the event is raised now if
            ' someone listens, otherwise a two-second poll starts.
            If ValidatedEvent IsNot Nothing Then
                If ValidationTimer IsNot Nothing Then
                    ValidationTimer.Change(-1, -1)
                    ValidationTimer = Nothing
                End If
                RaiseEvent Validated()

            ElseIf ValidationTimer Is Nothing Then
                ValidationTimer = New System.Threading.Timer(AddressOf CheckValidatedState, Nothing, 2000, 2000)
            End If

        End SyncLock
    End Sub


    Friend Shared Sub CheckValidatedState(ByVal sender As Object)
        SyncLock TrialLicenseProvider.SyncRoot

            If ValidatedEvent IsNot Nothing Then
                If ValidationTimer IsNot Nothing Then
                    ValidationTimer.Change(-1, -1)
                    ValidationTimer = Nothing
                    RaiseEvent Validated()
                End If

            End If

        End SyncLock
    End Sub

    Public Shared Function GetLicense() As LicenseInfo
        SyncLock TrialLicenseProvider.SyncRoot

            ' Validate sets these flags, so only the first call validates; later calls return
            ' what that check found.
            If Not _isEvaluated AndAlso Not _isLocked Then
                Dim MainLic As New TrialLicenseProvider
                ' Runs while SyncRoot is held, so concurrent first calls do not validate twice.
                MainLic.Validate(LicenseManager.CurrentContext, GetType(LicenseController), Nothing, True, False, False, False, "", "", Nothing, False, False, False)
                RunStartupHooks()
            End If

            Return Instance

        End SyncLock
    End Function

    Public Shared Sub ActivateLicenseKey(ByVal [key] As String)

        ' Text keys are decoded to bytes, and the text is kept so that it can be written beside
        ' them.
        ActivateLicense(TrialLicenseProvider.DecodeKey([key]), [key])

    End Sub

    Public Shared Sub ActivateLicenseData(ByVal [key] As Byte())

        ActivateLicense([key], Nothing)

    End Sub

    Public Shared Sub ActivateLicense(ByVal [key] As Byte(), ByVal licenseText As String)
        If CryptoFactory.ResourceLookup.CheckFlag(88) Then
            Exit Sub
        End If

        Dim context As LicenseContext
        Try
            context = LicenseManager.CurrentContext

            If (context IsNot Nothing) Then
                ' Stored as Base64 against this type; failures here are ignored so that file
                ' storage still runs.
                context.SetSavedLicenseKey(GetType(LicenseController), Convert.ToBase64String([key]))
            End If
        Catch
        End Try

        Dim storageName As String = TrialLicenseProvider.ResolveStorageName(CryptoFactory.ResourceLookup.GetString(806))
        Dim keyPath As String
        Dim textPath As String
        Dim fallbackPath As String

        Try
            keyPath = TrialLicenseProvider.GetPrimaryPath(storageName)
            TrialLicenseProvider.WriteKey(keyPath, [key])
            ' The text file has two lines: the key text, then the Base64 of the transformed key
            ' bytes. Only activations that supply key text write it.
            If (licenseText IsNot Nothing) Then
                textPath = TrialLicenseProvider.GetTextPath(storageName)
                Dim arrLic(0 To 1) As String
                arrLic(0) = licenseText
                arrLic(1) = Convert.ToBase64String(CryptoFactory.ResourceLookup.Transform([key]))
                File.WriteAllLines(textPath, arrLic)
            End If
        Catch ex As Exception
            ' Reached if any primary write fails, including the text file after the key itself was
            ' written, so the key may end up in both places; a failure here is silently dropped.
            Try
                fallbackPath = TrialLicenseProvider.GetFallbackPath(storageName)
                TrialLicenseProvider.WriteKey(fallbackPath, [key])
            Catch

            End Try


        End Try
    End Sub

    Public Shared Function GetLicenseBytes() As Byte()
        Return TrialLicenseProvider.CurrentKey
    End Function

    Public Shared Sub RegisterLicenseKey(ByVal licenseKey As String)

        SyncLock TrialLicenseProvider.SyncRoot

            Dim MainLic As New TrialLicenseProvider
            ' Unlike GetLicense, this validates on every call with the supplied key text and then
            ' runs the startup hooks again; the attribute scan itself still runs at most once.
            MainLic.Validate(LicenseManager.CurrentContext, GetType(LicenseController), Nothing, True, True, False, False, "", licenseKey, Nothing, False, False, False)
            RunStartupHooks()

        End SyncLock

    End Sub

    Public Shared Sub RegisterLicenseData(ByVal licenseData() As Byte)

        SyncLock TrialLicenseProvider.SyncRoot

            Dim MainLic As New TrialLicenseProvider
            ' Same as RegisterLicenseKey, but the license is passed as raw bytes instead of text.
            MainLic.Validate(LicenseManager.CurrentContext, GetType(LicenseController), Nothing, True, True, False, False, "", "", licenseData, False, False, False)
            RunStartupHooks()

        End SyncLock

    End Sub

End Class
End Namespace
