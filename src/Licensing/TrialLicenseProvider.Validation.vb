Imports System.ComponentModel
Imports System.IO
Imports System.ServiceModel
Imports System.Threading

Namespace Licensing
Partial Friend Class TrialLicenseProvider
    Inherits LicenseProvider

    ''' <summary>
    ''' Every check takes this lock.
    ''' </summary>
    Friend Shared SyncRoot As New Object
    ''' <summary>
    ''' The licensing policy in force; the host program may set its fields before the first check.
    ''' </summary>
    Friend Shared Policy As New LicenseOptions
    Friend Shared CipherKey As Byte() = CryptoFactory.ResourceLookup.ComputeHash(System.Text.Encoding.Unicode.GetBytes(GetKeyTag()))
    Friend Shared CipherIv As Byte() = CryptoFactory.ResourceLookup.ComputeHash(CipherKey)
    ''' <summary>
    ''' The licence in force and the key text that Validate last took.
    ''' </summary>
    Friend Shared CurrentKey As Byte()
    Friend Shared CurrentKeyText As String = ""

    Public Overrides Function GetLicense(ByVal context As LicenseContext, ByVal type As Type, ByVal instance As Object, ByVal allowExceptions As Boolean) As License
        Return Validate(context, type, instance, allowExceptions, False, False, False, "", "", Nothing, False, False, False)
    End Function

    ''' <summary>
    ''' Checks, in this order, a licence given or stored, the licence server when the policy allows
    ''' a remote check, else the trial. Returns Nothing when a licence is refused.
    ''' </summary>
    Friend Function Validate(ByVal context As LicenseContext, ByVal type As Type, ByVal instance As Object, ByVal allowExceptions As Boolean, ByVal register As Boolean, ByVal activationQuery As Boolean, ByVal keyActivation As Boolean, ByVal key As String, ByVal licenseKey As String, ByVal licenseData As Byte(), ByVal preventMsgOnFail As Boolean, ByVal sdkFlagEnableHeartBeatImmediately As Boolean, ByVal onclosing As Boolean) As License
        SyncLock SyncRoot
            EnsureLicense(onclosing)

            If activationQuery Then
                CurrentKeyText = If(key = "", BuildLicenseKeyByMode(True, True, True, True, True, True), key)
                Return New ProductLicense(instance, CurrentKeyText)
            End If

            Dim status As LicenseStatus.LicenseFeature
            Dim text As String = ""
            Dim data As Byte() = Nothing
            Dim decoded As Boolean = True
            Try
                If register AndAlso licenseData IsNot Nothing Then
                    data = licenseData
                ElseIf register Then
                    text = licenseKey
                    data = DecodeKey(licenseKey)
                ElseIf keyActivation Then
                    If key = "" Then Return Nothing
                    text = key
                    data = DecodeKey(key)
                Else
                    data = ReadStoredKey(context)
                End If
            Catch
                decoded = False
            End Try
            If data IsNot Nothing AndAlso data.Length = 0 Then data = Nothing
            ' A given key that holds no bytes is refused as undecodable.
            If data Is Nothing AndAlso text <> "" Then decoded = False

            Dim sessionID As String = ""
            If data IsNot Nothing OrElse Not decoded Then
                ' A stored licence or licence data brings no text: the text taken before, such as a
                ' code that a query is about to hand on, stays.
                If text <> "" Then CurrentKeyText = text
                status = LicenseStatus.LicenseFeature.Invalid
                If decoded AndAlso ValidateOffline(CipherKey, CipherIv, data, Policy, Policy, status, preventMsgOnFail OrElse keyActivation) Then
                    CurrentKey = data
                    LicenseRuntime.LicenseController._isEvaluated = True
                    Return New ProductLicense(instance, text)
                End If
                ' A refused activation leaves the status and the licence in force as they were.
                If keyActivation Then Return Nothing
            ElseIf Policy.AllowRemoteCheck Then
                If ValidateOnline(CipherKey, CipherIv, Policy, Policy, status, preventMsgOnFail, sdkFlagEnableHeartBeatImmediately, sessionID, SecurityMode.None, Nothing) Then
                    LicenseRuntime.LicenseController._isEvaluated = True
                    Return New ProductLicense(instance, sessionID)
                End If
            Else
                LicenseRuntime.LicenseController._isEvaluated = True
                StartTrialWatchers(type)
                Return New ProductLicense(instance, "")
            End If

            LicenseRuntime.LicenseController._isEvaluated = True
            LicenseRuntime.LicenseController._isLocked = True
            LicenseRuntime.LicenseController.GetLicense().SetStatus(status)
            Return Nothing
        End SyncLock
    End Function

    ''' <summary>
    ''' The context's saved key, else the primary key file, else the fallback file.
    ''' </summary>
    Private Shared Function ReadStoredKey(ByVal context As LicenseContext) As Byte()
        If context IsNot Nothing Then
            Dim saved As String = context.GetSavedLicenseKey(GetType(LicenseRuntime.LicenseController), Nothing)
            If Not String.IsNullOrEmpty(saved) Then Return Convert.FromBase64String(saved)
        End If
        Dim name As String = ResolveStorageName(CryptoFactory.ResourceLookup.GetString(806))
        If File.Exists(GetPrimaryPath(name)) Then Return File.ReadAllBytes(GetPrimaryPath(name))
        If File.Exists(GetFallbackPath(name)) Then Return File.ReadAllBytes(GetFallbackPath(name))
        Return Nothing
    End Function

    ''' <summary>
    ''' Loads the trial state of the type and starts both watchers on one shared counter; the
    ''' expiry is checked at once and every minute, the use is counted once.
    ''' </summary>
    Private Shared Sub StartTrialWatchers(ByVal type As Type)
        Dim state As LicenseDateState = Nothing
        LoadLicenseState(state, type, GetLicensePath(True))
        If state Is Nothing Then state = New LicenseDateState
        If TrialExpiryWatcher.Instance IsNot Nothing Then TrialExpiryWatcher.Instance.Stop()
        If UsageLimitWatcher.Instance IsNot Nothing Then UsageLimitWatcher.Instance.Stop()
        Dim counter As New UsageCounters
        counter.MaxUses = 2
        Dim expiry As New TrialExpiryWatcher(Policy, state, type, CipherKey, CipherIv)
        expiry.Counter = counter
        TrialExpiryWatcher.Instance = expiry
        expiry.CheckTimer = New Timer(AddressOf expiry.CheckExpiry, Nothing, 0, 60000)
        Dim usage As New UsageLimitWatcher(Policy, state, type, CipherKey, CipherIv)
        usage.Counter = counter
        UsageLimitWatcher.Instance = usage
        usage.CheckTimer = New Timer(AddressOf usage.CheckUsage, Nothing, 0, Timeout.Infinite)
    End Sub

    Friend Shared Function DecodeKey(ByVal text As String) As Byte()
        Return CryptoFactory.ResourceLookup.FromHex(System.Text.Encoding.ASCII.GetBytes(text.Replace(CryptoFactory.ResourceLookup.GetString(462), "")))
    End Function

    Private Shared Function ToHex(ByVal data As Byte()) As String
        Return BitConverter.ToString(data).Replace("-", "")
    End Function

    Friend Shared Function ResolveStorageName(ByVal text As String) As String
        Return ToHex(CryptoFactory.ResourceLookup.ComputeHash(System.Text.Encoding.Unicode.GetBytes(text)))
    End Function

    Friend Shared Function GetPrimaryPath(ByVal name As String) As String
        Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), name & ".key")
    End Function

    Friend Shared Function GetTextPath(ByVal name As String) As String
        Return Path.ChangeExtension(GetPrimaryPath(name), ".txt")
    End Function

    Friend Shared Function GetFallbackPath(ByVal name As String) As String
        Return Path.Combine(Path.GetTempPath(), name & ".key")
    End Function

    Friend Shared Sub WriteKey(ByVal keyPath As String, ByVal data As Byte())
        Directory.CreateDirectory(Path.GetDirectoryName(keyPath))
        File.WriteAllBytes(keyPath, data)
    End Sub

    ''' <summary>
    ''' The folder of the state files, the user's or the one for all users.
    ''' </summary>
    Friend Shared Function GetLicensePath(ByVal allUsers As Boolean) As String
        Dim folder As Environment.SpecialFolder = If(allUsers, Environment.SpecialFolder.CommonApplicationData, Environment.SpecialFolder.ApplicationData)
        Return Path.Combine(Environment.GetFolderPath(folder), ResolveStorageName(CryptoFactory.ResourceLookup.GetString(806)))
    End Function

    Private Shared Function GetStatePath(ByVal type As Type, ByVal folder As String) As String
        Return Path.Combine(folder, ResolveStorageName(If(type Is Nothing, GetKeyTag(), type.FullName)))
    End Function

    ''' <summary>
    ''' Reads the state file of the type, or of the product when type is Nothing, into state; a
    ''' missing file leaves state as it is.
    ''' </summary>
    Friend Shared Sub LoadLicenseState(ByRef state As LicenseDateState, ByVal type As Type, ByVal folder As String)
        Dim statePath As String = GetStatePath(type, folder)
        If Not File.Exists(statePath) Then Return
        If state Is Nothing Then state = New LicenseDateState
        state.TryDeserialize(File.ReadAllText(statePath), CipherKey, CipherIv)
    End Sub

    Friend Shared Sub SaveState(ByVal state As LicenseDateState, ByVal type As Type, ByVal allUsers As Boolean, ByVal folder As String)
        If folder Is Nothing Then folder = GetLicensePath(allUsers)
        Directory.CreateDirectory(folder)
        File.WriteAllText(GetStatePath(type, folder), state.SerializeEncrypted(CipherKey, CipherIv))
    End Sub

    Friend Shared Function VerifyData(ByVal provider As LicenseCatalog, ByVal content As Byte(), ByVal signature As Byte()) As Boolean
        Return provider.VerifyData(System.Text.Encoding.ASCII.GetBytes(ToHex(CryptoFactory.ResourceLookup.ComputeHash(content))), signature)
    End Function

    Friend Shared Function CreateRsaProvider(ByVal xml As String, ByVal keySize As Integer) As LicenseCatalog
        If LicenseOptions.SharedCatalog Is Nothing Then
            Dim catalog As New LicenseCatalog(keySize)
            catalog.FromXmlString(xml)
            LicenseOptions.SharedCatalog = catalog
        End If
        Return LicenseOptions.SharedCatalog
    End Function

    Friend Shared Function GetActivationCode() As Integer
        Return BitConverter.ToInt32(CryptoFactory.ResourceLookup.ComputeHash(System.Text.Encoding.Unicode.GetBytes(GetKeyTag())), 0)
    End Function

    ' The seeds of the key groups: properties of this machine that stay the same from run to run.
    Friend Shared Function GetPrefixSeed() As String
        Return GetKeyTag()
    End Function

    Friend Shared Function GetSeed1() As String
        Return Environment.MachineName
    End Function

    Friend Shared Function GetSeed2() As String
        Return Environment.ProcessorCount.ToString() & Environment.OSVersion.Platform.ToString()
    End Function

    Friend Shared Function GetSeed3() As String
        Return Environment.OSVersion.VersionString
    End Function

    ''' <summary>
    ''' The address of the first running network adapter that is not loopback, else empty.
    ''' </summary>
    Friend Shared Function GetSeed4() As String
        For Each adapter As System.Net.NetworkInformation.NetworkInterface In System.Net.NetworkInformation.NetworkInterface.GetAllNetworkInterfaces()
            If adapter.OperationalStatus = System.Net.NetworkInformation.OperationalStatus.Up AndAlso adapter.NetworkInterfaceType <> System.Net.NetworkInformation.NetworkInterfaceType.Loopback Then Return adapter.GetPhysicalAddress().ToString()
        Next
        Return ""
    End Function

    Friend Shared Function GetAlternateSeed4() As String
        Return Environment.SystemDirectory
    End Function

    Friend Shared Function GetSeed5() As String
        Return Environment.UserDomainName
    End Function

End Class
End Namespace
