Imports System.ComponentModel
Imports System.Security.Cryptography
Imports System.Threading
Imports System.Xml

Namespace Licensing
Partial Friend Class TrialLicenseProvider
    Inherits LicenseProvider
    ''' <summary>
    ''' Checks the trial's day count at once and then every minute. When the days used pass the
    ''' policy's length, it counts one use, then expires the trial, saves the licence, shows the
    ''' message and may end the process.
    ''' </summary>
    Private Class TrialExpiryWatcher
        ''' <summary>
        ''' Set by StartTrialWatchers and cleared by Stop, so a new set of watchers can stop the
        ''' previous ones.
        ''' </summary>
        Friend Shared Instance As TrialExpiryWatcher
        Friend CheckTimer As System.Threading.Timer
        Private _policy As LicenseOptions
        Private _state As LicenseDateState
        Friend Counter As UsageCounters
        ''' <summary>
        ''' Keeps this watcher from adding to Counter more than once, although its timer fires every
        ''' minute.
        ''' </summary>
        Private _hasCounted As Boolean
        Private _ownerType As Type
        Private _cipherKey As Byte() = New Byte(-1) {}
        Private _cipherIv As Byte() = New Byte(-1) {}
        Public Sub New(ByVal policy As LicenseOptions, ByVal state As LicenseDateState, ByVal ownerType As Type, ByVal cipherKey As Byte(), ByVal cipherIv As Byte())
            _policy = policy
            _state = state
            _ownerType = ownerType
            _cipherKey = cipherKey
            _cipherIv = cipherIv
        End Sub
        Public Sub [Stop]()
            If CheckTimer IsNot Nothing Then CheckTimer.Dispose()
            Instance = Nothing
        End Sub
        Friend Sub CheckExpiry(ByVal state As Object)
            Dim previousDays As Integer
            Dim today As DateTime
            Dim remaining As Integer
            Dim message As String
            ' This is the same lock Validate takes, so a check never runs in the middle of a
            ' validation or of the other watcher's check.
            SyncLock TrialLicenseProvider.SyncRoot
                previousDays = _state.TrialDays
                ' The condition holds whenever at least one whole day separates now from
                ' StartDate, in either direction. TimeSpan.Days truncates, so 23 hours counts as 0
                ' and nothing is saved.
                If previousDays <> _state.TrialDays + Math.Abs(DateTime.Now.Subtract(_state.StartDate).Days) Then
                    ' Days are added only when now is later than StartDate; if the clock has gone
                    ' back, StartDate is reset to today and no days are added.
                    If DateTime.Now.CompareTo(_state.StartDate) > 0 Then _state.TrialDays += Math.Abs(DateTime.Now.Subtract(_state.StartDate).Days)
                    today = New DateTime(DateTime.Now.Year, DateTime.Now.Month, DateTime.Now.Day)
                    ' Example: TrialDays 5 with StartDate three days ago at midnight gives
                    ' TrialDays 8 and StartDate today, so later checks on the same day add
                    ' nothing.
                    _state.StartDate = today
                    ' Saved to the all-users folder from GetLicensePath(True), the same folder
                    ' StartTrialWatchers loads the state from.
                    TrialLicenseProvider.SaveState(_state, _ownerType, True, Nothing)
                End If
                LicenseRuntime.LicenseController.GetLicense().SetTrialDays(_state.TrialDays)
                ' The test is strictly greater: with a length of 30 days the trial still runs on
                ' day 30 and ends once 31 days are counted.
                If _state.TrialDays > _policy.TrialLengthDays Then
                    If Not _hasCounted Then
                        Counter.UseCount += 1
                        _hasCounted = True
                    End If
                    ' In legacy mode the trial ends only when Counter reaches MaxUses, so both
                    ' watchers must have counted; otherwise the first use counted by either
                    ' watcher is enough.
                    If (_policy.AllowLegacyMode AndAlso Counter.MaxUses <= Counter.UseCount) OrElse (Not _policy.AllowLegacyMode AndAlso Counter.UseCount > 0) Then
                        Try
                            If _policy IsNot Nothing AndAlso _policy.AllowSync Then
                                LicenseRuntime.LicenseController.GetLicense().SetStatus(LicenseStatus.LicenseFeature.TrialExpiredSync)
                            Else
                                LicenseRuntime.LicenseController.GetLicense().SetStatus(LicenseStatus.LicenseFeature.TrialExpired)
                            End If
                            ' The licence data is written back to wherever it is stored, disk or
                            ' the external assembly, so the expired status persists.
                            If LicenseRuntime.LicenseController.GetLicense().GetStorageKind() = HostKind.StorageKind.HDD Then LicenseRuntime.LicenseController.GetLicense().SaveToDisk(LicenseRuntime.LicenseController.GetLicense().GetLicenseData())
                            If LicenseRuntime.LicenseController.GetLicense().GetStorageKind() = HostKind.StorageKind.ExternalAssembly Then LicenseRuntime.LicenseController.GetLicense().SaveToAssembly(LicenseRuntime.LicenseController.GetLicense().GetLicenseData())
                            ' Stops the minute checks. An exception thrown before this point is
                            ' swallowed by the outer Catch, the timer keeps running, and the same
                            ' steps are tried again at the next check.
                            CheckTimer.Dispose()
                            If _policy.AllowCaching Then
                                ' Days left for the message, clamped to 0; with 31 days used out
                                ' of 30 it shows 0 rather than -1.
                                remaining = _policy.TrialLengthDays - _state.TrialDays
                                If remaining < 0 Then remaining = 0
                                ' The template is taken from SupportPhone, and each setting-key
                                ' placeholder is replaced by the days used, the trial length or
                                ' the days left.
                                message = _policy.SupportPhone
                                message = message.Replace(TrialLicenseProvider.SettingKeys.SettingKey15, _state.TrialDays.ToString())
                                message = message.Replace(TrialLicenseProvider.SettingKeys.SettingKey18, _policy.TrialLengthDays.ToString())
                                message = message.Replace(TrialLicenseProvider.SettingKeys.SettingKey16, remaining.ToString())
                                If _policy.AllowDiagnostics Then
                                    ' When _timerEnabled is set, starts a timer that ends the
                                    ' process after _timerDueTime and then tries again every 30000
                                    ' ms. The main window is disabled before the message is shown.
                                    If TrialLicenseProvider._timerEnabled Then TrialLicenseProvider.ExitTimerHandler.ExitTimer = New System.Threading.Timer(New TimerCallback(AddressOf New TrialLicenseProvider.ExitTimerHandler().OnExitTimer), Nothing, TrialLicenseProvider._timerDueTime, 30000)
                                    Try
                                        TrialLicenseProvider.EnableWindow(Process.GetCurrentProcess().MainWindowHandle, False)
                                    Catch
                                    End Try
                                End If
                                TrialLicenseProvider.ShowMessage(message)
                            End If
                            If _policy.AllowDiagnostics Then
                                Try
                                    ' With AllowDiagnostics the process is ended right after the
                                    ' message, or at once when AllowCaching shows none.
                                    TrialLicenseProvider.TerminateProcess(TrialLicenseProvider.GetCurrentProcess(), 1)
                                Catch
                                End Try
                                Return
                            End If
                        Catch
                        End Try
                    End If
                End If
            End SyncLock
        End Sub
    End Class
    ''' <summary>
    ''' Counts one run of the program when its timer fires once. When the runs reach the policy's
    ''' limit, it counts one use and expires the trial under the same rules as TrialExpiryWatcher.
    ''' </summary>
    Private Class UsageLimitWatcher
        Friend Shared Instance As UsageLimitWatcher
        Friend CheckTimer As System.Threading.Timer
        Private _policy As LicenseOptions
        Private _state As LicenseDateState
        Friend Counter As UsageCounters
        ''' <summary>
        ''' Keeps this watcher from adding to Counter more than once.
        ''' </summary>
        Private _hasCounted As Boolean
        Private _ownerType As Type
        Private _cipherKey As Byte() = New Byte(-1) {}
        Private _cipherIv As Byte() = New Byte(-1) {}
        Public Sub [Stop]()
            If CheckTimer IsNot Nothing Then CheckTimer.Dispose()
            Instance = Nothing
        End Sub
        Public Sub New(ByVal policy As LicenseOptions, ByVal state As LicenseDateState, ByVal ownerType As Type, ByVal cipherKey As Byte(), ByVal cipherIv As Byte())
            _policy = policy
            _state = state
            _ownerType = ownerType
            _cipherKey = cipherKey
            _cipherIv = cipherIv
        End Sub
        ''' <summary>
        ''' Called once per start, since StartTrialWatchers gives this timer no period.
        ''' </summary>
        Friend Sub CheckUsage(ByVal state As Object)
            Dim remaining As Integer
            Dim message As String
            SyncLock TrialLicenseProvider.SyncRoot
                ' MajorVersion holds the run count in the saved state; it is raised and saved
                ' before the limit is checked, so this run already counts.
                _state.MajorVersion += 1
                LicenseRuntime.LicenseController.GetLicense().SetUsageCount(_state.MajorVersion)
                TrialLicenseProvider.SaveState(_state, _ownerType, True, Nothing)
                ' The test is >=: with TimeoutSeconds 10, the tenth run, which raises MajorVersion
                ' from 9 to 10, counts the use.
                If _state.MajorVersion >= _policy.TimeoutSeconds Then
                    If Not _hasCounted Then
                        Counter.UseCount += 1
                        _hasCounted = True
                    End If
                    ' Same rule as in CheckExpiry: legacy mode waits for Counter to reach MaxUses;
                    ' otherwise the first counted use ends the trial.
                    If (_policy.AllowLegacyMode AndAlso Counter.MaxUses <= Counter.UseCount) OrElse (Not _policy.AllowLegacyMode AndAlso Counter.UseCount > 0) Then
                        If _policy IsNot Nothing AndAlso _policy.AllowSync Then
                            LicenseRuntime.LicenseController.GetLicense().SetStatus(LicenseStatus.LicenseFeature.TrialExpiredSync)
                        Else
                            LicenseRuntime.LicenseController.GetLicense().SetStatus(LicenseStatus.LicenseFeature.TrialExpired)
                        End If
                        If LicenseRuntime.LicenseController.GetLicense().GetStorageKind() = HostKind.StorageKind.HDD Then LicenseRuntime.LicenseController.GetLicense().SaveToDisk(LicenseRuntime.LicenseController.GetLicense().GetLicenseData())
                        If LicenseRuntime.LicenseController.GetLicense().GetStorageKind() = HostKind.StorageKind.ExternalAssembly Then LicenseRuntime.LicenseController.GetLicense().SaveToAssembly(LicenseRuntime.LicenseController.GetLicense().GetLicenseData())
                        ' The timer has no period, so disposing it only releases it.
                        CheckTimer.Dispose()
                        If _policy.AllowPreview Then
                            ' Runs left for the message, clamped to 0.
                            remaining = _policy.TimeoutSeconds - _state.MajorVersion
                            If remaining < 0 Then remaining = 0
                            ' The template is taken from ValidationUrl, with its placeholders
                            ' replaced by the runs used, the run limit and the runs left.
                            message = _policy.ValidationUrl
                            message = message.Replace(TrialLicenseProvider.SettingKeys.SettingKey25, _state.MajorVersion.ToString())
                            message = message.Replace(TrialLicenseProvider.SettingKeys.SettingKey26, _policy.TimeoutSeconds.ToString())
                            message = message.Replace(TrialLicenseProvider.SettingKeys.SettingKey17, remaining.ToString())
                            If _policy.AllowDiagnostics Then
                                ' Same exit timer and window disabling as in CheckExpiry.
                                If TrialLicenseProvider._timerEnabled Then TrialLicenseProvider.ExitTimerHandler.ExitTimer = New System.Threading.Timer(New TimerCallback(AddressOf New TrialLicenseProvider.ExitTimerHandler().OnExitTimer), Nothing, TrialLicenseProvider._timerDueTime, 30000)
                                Try
                                    TrialLicenseProvider.EnableWindow(Process.GetCurrentProcess().MainWindowHandle, False)
                                Catch
                                End Try
                            End If
                            TrialLicenseProvider.ShowMessage(message)
                        End If
                        If _policy.AllowDiagnostics Then
                            Try
                                ' With AllowDiagnostics the process is ended after any message;
                                ' exceptions from the call are swallowed.
                                TrialLicenseProvider.TerminateProcess(TrialLicenseProvider.GetCurrentProcess(), 1)
                            Catch
                            End Try
                        End If
                    End If
                End If
            End SyncLock
        End Sub
    End Class
    ''' <summary>
    ''' LicenseManager reads this attribute to pick TrialLicenseProvider as the provider for this
    ''' type.
    ''' </summary>
    <LicenseProvider(GetType(TrialLicenseProvider))>
    Private Class LicenseValidator
        Private Sub ValidateLicense()
            ' LicenseManager.Validate asks the provider named by the given type's
            ' LicenseProviderAttribute for a licence and throws LicenseException when the provider
            ' returns Nothing.
            LicenseManager.Validate(Type.GetTypeFromHandle(TokenTables.TypeHandles.GetHandle(33554452)))
        End Sub
    End Class
    ''' <summary>
    ''' The licence that Validate hands back. Its key text is the given key, the session id or an
    ''' empty string, depending on which path granted it.
    ''' </summary>
    Private Class ProductLicense
        Inherits License
        Private _owner As Object
        Private _keyText As String
        Public Sub New(ByVal owner As Object, ByVal keyText As String)
            _owner = owner
            _keyText = keyText
        End Sub
        Public Overrides ReadOnly Property LicenseKey() As String
            Get
                Return _keyText
            End Get
        End Property
        ''' <summary>
        ''' Nothing to release: the licence holds only the owner and the text.
        ''' </summary>
        Public Overrides Sub Dispose()
        End Sub
    End Class
    ''' <summary>
    ''' An RSA key that does raw modular exponentiation and checks licence signatures. Encrypt and
    ''' decrypt apply no padding.
    ''' </summary>
    Friend Class LicenseCatalog
        Inherits System.Security.Cryptography.RSA
        Private Const BlockTypeSign As Integer = 1
        Private Const BlockTypeEncrypt As Integer = 2
        ''' <summary>
        ''' Key size in bytes; every input to PublicEncrypt and PrivateDecrypt, and every signature,
        ''' must be exactly this long.
        ''' </summary>
        Friend _keySizeBytes As Integer
        Friend Modulus As BigNumber
        Friend Exponent As BigNumber
        Friend PrimeP As BigNumber
        Friend PrimeQ As BigNumber
        Friend ExponentP As BigNumber
        Friend ExponentQ As BigNumber
        Friend Coefficient As BigNumber
        Friend PrivateExponent As BigNumber
        ''' <summary>
        ''' The 18 bytes that VerifyHash expects between the zero separator and the 16-byte hash.
        ''' </summary>
        Friend Shared Md5DigestInfoPrefix() As Byte = New Byte(17) {48, 32, 48, 12, 6, 8, 42, 134, 72, 134, 247, 13, 2, 0, 5, 0, 4, 16}
        Public Sub New()
            MyBase.New()
            ' The default is 2048 bits, which is 256 bytes.
            _keySizeBytes = 2048 \ 8
        End Sub
        Public Sub New(ByVal keySize As Integer)
            MyBase.New()
            ' keySize is given in bits; 1024 gives 128 bytes.
            _keySizeBytes = keySize \ 8
        End Sub
        Public Overrides Sub FromXmlString(ByVal xmlString As String)
            Dim sr As New System.IO.StringReader(xmlString)
            Dim xr As New XmlTextReader(sr)
            ' A DTD in the XML makes the reader throw.
            xr.DtdProcessing = DtdProcessing.Prohibit
            ' All fields are cleared first, so an element missing from the XML leaves its value
            ' Nothing and no value from an earlier key remains.
            PrimeP = Nothing
            PrimeQ = Nothing
            ExponentP = Nothing
            ExponentQ = Nothing
            Coefficient = Nothing
            PrivateExponent = Nothing
            Modulus = Nothing
            Exponent = Nothing
            Dim name As String
            ' MoveToContent skips whitespace, comments and declarations; the loop ends at the end
            ' of the input.
            While xr.MoveToContent() <> XmlNodeType.None
                If xr.NodeType <> XmlNodeType.Element Then
                    If xr.NodeType <> XmlNodeType.EndElement Then
                        ' Only elements and end elements are accepted here; any other node throws.
                        Throw New ArgumentException()
                    End If
                    xr.ReadEndElement()
                    Continue While
                End If
                ' Names are matched without regard to case against resource strings, and the first
                ' match reads the element's text as Base64.
                name = xr.Name
                If ReadKeyElement(xr, name, CryptoFactory.ResourceLookup.GetString(9628), Modulus) Then Continue While
                If ReadKeyElement(xr, name, CryptoFactory.ResourceLookup.GetString(9646), Exponent) Then Continue While
                If ReadKeyElement(xr, name, CryptoFactory.ResourceLookup.GetString(9666), PrimeP) Then Continue While
                If ReadKeyElement(xr, name, CryptoFactory.ResourceLookup.GetString(9672), PrimeQ) Then Continue While
                If ReadKeyElement(xr, name, CryptoFactory.ResourceLookup.GetString(9678), ExponentP) Then Continue While
                If ReadKeyElement(xr, name, CryptoFactory.ResourceLookup.GetString(9686), ExponentQ) Then Continue While
                If ReadKeyElement(xr, name, CryptoFactory.ResourceLookup.GetString(9694), Coefficient) Then Continue While
                If ReadKeyElement(xr, name, CryptoFactory.ResourceLookup.GetString(4542), PrivateExponent) Then Continue While
                ' unknown element
                xr.ReadString()
            End While
        End Sub
        Public Overrides Sub ImportParameters(ByVal parameters As RSAParameters)
            ' Modulus and Exponent are always converted; each private value only when present,
            ' otherwise it becomes Nothing.
            Modulus = New BigNumber(parameters.Modulus)
            Exponent = New BigNumber(parameters.Exponent)
            PrimeP = If(Not Object.ReferenceEquals(parameters.P, Nothing), New BigNumber(parameters.P), Nothing)
            PrimeQ = If(Not Object.ReferenceEquals(parameters.Q, Nothing), New BigNumber(parameters.Q), Nothing)
            ExponentP = If(Not Object.ReferenceEquals(parameters.DP, Nothing), New BigNumber(parameters.DP), Nothing)
            ExponentQ = If(Not Object.ReferenceEquals(parameters.DQ, Nothing), New BigNumber(parameters.DQ), Nothing)
            Coefficient = If(Not Object.ReferenceEquals(parameters.InverseQ, Nothing), New BigNumber(parameters.InverseQ), Nothing)
            PrivateExponent = If(Not Object.ReferenceEquals(parameters.D, Nothing), New BigNumber(parameters.D), Nothing)
        End Sub
        Public Overrides Function ExportParameters(ByVal bIncludePrivateParams As Boolean) As RSAParameters
            Dim rsaParams As New RSAParameters()
            rsaParams.Modulus = Modulus.GetBytes()
            rsaParams.Exponent = Exponent.GetBytes()
            ' When private values are requested, all six must be loaded, since GetBytes is called
            ' on each one.
            If bIncludePrivateParams Then
                rsaParams.P = PrimeP.GetBytes()
                rsaParams.Q = PrimeQ.GetBytes()
                rsaParams.DP = ExponentP.GetBytes()
                rsaParams.DQ = ExponentQ.GetBytes()
                rsaParams.InverseQ = Coefficient.GetBytes()
                rsaParams.D = PrivateExponent.GetBytes()
            End If
            Return rsaParams
        End Function
        Public Function PublicEncrypt(ByVal data() As Byte) As Byte()
            ' Input must be exactly the key size; shorter input is not padded here.
            If data.Length <> _keySizeBytes Then Throw New ArgumentException(CryptoFactory.ResourceLookup.GetString(9714))
            If Object.ReferenceEquals(Modulus, Nothing) Then Throw New ArgumentException(CryptoFactory.ResourceLookup.GetString(9786))
            Dim c As New BigNumber(data)
            ' The value must be below the modulus; a signature that is not throws here instead of
            ' making VerifyHash return False.
            If c >= Modulus Then Throw New ArgumentException(CryptoFactory.ResourceLookup.GetString(9812))
            c = c.ModPow(Exponent, Modulus)
            Dim odata As Byte() = c.GetBytes()
            ' GetBytes drops leading zeros, so the result is padded back to key size; a 255-byte
            ' result for a 256-byte key gets one zero byte in front.
            Return PadToLength(odata, _keySizeBytes)
        End Function
        Public Function PrivateDecrypt(ByVal data() As Byte) As Byte()
            If data.Length <> _keySizeBytes Then Throw New ArgumentException(CryptoFactory.ResourceLookup.GetString(9714))
            If Object.ReferenceEquals(PrivateExponent, Nothing) Then Throw New ArgumentException(CryptoFactory.ResourceLookup.GetString(9858))
            Dim c As New BigNumber(data)
            If c >= Modulus Then Throw New ArgumentException(CryptoFactory.ResourceLookup.GetString(9812))
            ' Same steps as PublicEncrypt, using the private exponent.
            c = c.ModPow(PrivateExponent, Modulus)
            Dim odata As Byte() = c.GetBytes()
            Return PadToLength(odata, _keySizeBytes)
        End Function
        Public Function VerifyHash(ByVal hash() As Byte, ByVal signature() As Byte) As Boolean
            Dim sigsize As Integer = signature.Length
            If sigsize <> _keySizeBytes Then
                Return False
            End If
            ' Raising the signature to the public exponent gives the padded block at full key
            ' size, so indices 0 and 1 always exist.
            Dim paddedHash As Byte() = PublicEncrypt(signature)
            If paddedHash(0) <> 0 OrElse paddedHash(1) <> 1 Then
                Return False
            End If
            Dim hashLength As Integer = paddedHash.Length
            ' After 00 01 the block must hold only &HFF bytes up to a zero separator; any other
            ' byte ends the loop and the check fails.
            For i As Integer = 2 To hashLength - 2
                Dim b As Byte = paddedHash(i)
                If b = 0 Then
                    ' Moves past the separator; Visual Basic allows changing the For variable, and
                    ' the Return statements below end the loop.
                    i += 1
                    ' Example: for a 256-byte block with &HFF at indices 2 to 220 and the zero at
                    ' 221, i becomes 222 and 256 - 222 = 34 bytes remain: 18 prefix bytes and 16
                    ' hash bytes.
                    Dim count As Integer = hashLength - i
                    If count <> 16 + 18 Then
                        Return False
                    End If
                    ' ADVAPI/Mono use alg OID while PKCS#11 use raw (i.e. unpadded) hash
                    If paddedHash(i + 13) <> &H5 Then
                        Return False
                    End If
                    ' The byte at i + 13 must be 5; it is then zeroed in the block before the
                    ' comparison with Md5DigestInfoPrefix.
                    paddedHash(i + 13) = &H0
                    If Not BytesEqual(paddedHash, i, Md5DigestInfoPrefix, 0, 18) Then
                        Return False
                    End If
                    ' The last 16 bytes must equal hash, so hash must hold at least 16 bytes.
                    Return BytesEqual(paddedHash, i + 18, hash, 0, 16)
                ElseIf b <> &HFF Then
                    Exit For
                End If
            Next i
            Return False
        End Function
        Public Function VerifyData(ByVal hash() As Byte, ByVal signature() As Byte) As Boolean
            ' hash holds hex digits as ASCII, the way TrialLicenseProvider.VerifyData builds it;
            ' FromHex turns them back into raw bytes before the check.
            Dim unhexh As Byte() = CryptoFactory.ResourceLookup.FromHex(hash)
            Return VerifyHash(unhexh, signature)
        End Function
        Public Overrides Function EncryptValue(ByVal rgb() As Byte) As Byte()
            ' Raw RSA with the public key and no padding.
            Return PublicEncrypt(rgb)
        End Function
        Public Overrides Function DecryptValue(ByVal rgb() As Byte) As Byte()
            Return PrivateDecrypt(rgb)
        End Function
        Public Overrides ReadOnly Property KeyExchangeAlgorithm() As String
            Get
                Return CryptoFactory.ResourceLookup.GetString(9900)
            End Get
        End Property
        Public Overrides ReadOnly Property SignatureAlgorithm() As String
            Get
                Return CryptoFactory.ResourceLookup.GetString(9934)
            End Get
        End Property
        Public Overrides Property KeySize() As Integer
            Get
                Return _keySizeBytes * 8
            End Get
            Set
                ' The size is fixed when the key is built; any attempt to set it throws.
                Throw New ArgumentException()
            End Set
        End Property
        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            ' Drops the references to every key value.
            Modulus = Nothing
            Exponent = Nothing
            PrimeP = Nothing
            PrimeQ = Nothing
            ExponentP = Nothing
            ExponentQ = Nothing
            Coefficient = Nothing
            PrivateExponent = Nothing
        End Sub
        ''' <summary>
        ''' There are no bounds checks, so callers must make sure both ranges exist, as VerifyHash
        ''' does by checking the 34-byte length first.
        ''' </summary>
        Private Function BytesEqual(ByVal array1() As Byte, ByVal a1_offset As Integer, ByVal array2() As Byte, ByVal a2_offset As Integer, ByVal count As Integer) As Boolean
            For i As Integer = 0 To count - 1
                If array1(i + a1_offset) <> array2(i + a2_offset) Then
                    Return False
                End If
            Next
            Return True
        End Function
        Friend Function PadToLength(ByVal data() As Byte, ByVal size As Integer) As Byte()
            Dim length As Integer = data.Length
            ' Input that is already at least size bytes long is returned as is: the same array,
            ' not a copy.
            If length >= size Then
                Return data
            End If
            Dim output(size - 1) As Byte
            Dim start As Integer = size - length
            For i As Integer = 0 To start - 1
                output(i) = 0
            Next
            Array.Copy(data, 0, output, start, length)
            Return output
        End Function
        ' it would be nice if XML had a IndexOf(string)
        Private Function ReadKeyElement(ByVal reader As XmlReader, ByVal given As String, ByVal expected As String, ByRef value As BigNumber) As Boolean
            ' The comparison ignores case; when the names differ, it returns False without reading
            ' anything.
            If String.Compare(given, expected, True) <> 0 Then
                Return False
            End If
            Dim base64 As String = reader.ReadString()
            ' Invalid Base64 throws a FormatException out of FromXmlString.
            Dim p() As Byte = Convert.FromBase64String(base64)
            ' The decoded bytes are big-endian, which is what the byte constructor expects.
            value = New BigNumber(p)
            Return True
        End Function
    End Class
    Partial Friend Class BigNumber
        ''' <summary>
        ''' At least one word; the byte constructor's trim never goes below 1.
        ''' </summary>
        Private _wordCount As UInteger = 1UI
        Private _words() As UInteger
        Public Sub New(ByVal x As Sign, ByVal s As UInteger)
            ' Allocates s zeroed words and counts them all; the byte constructor trims the count
            ' afterwards.
            _words = New UInteger(CInt(s) - 1) {}
            _wordCount = s
        End Sub
        Public Sub New(ByVal value As BigNumber)
            ' Cloning the array keeps the copy independent of value.
            _words = CType(value._words.Clone(), UInteger())
            _wordCount = value._wordCount
        End Sub
        Public Sub New(ByVal value As BigNumber, ByVal trimSize As UInteger)
            ' trimSize must be at least value's word count, or the copy runs past the end of the
            ' new array.
            _words = New UInteger(CInt(trimSize) - 1) {}
            ' Words above value's count stay zero.
            For i As UInteger = 0 To value._wordCount - 1
                _words(i) = value._words(i)
            Next
            _wordCount = value._wordCount
        End Sub
    End Class
End Class
End Namespace
