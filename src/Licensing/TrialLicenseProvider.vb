' Checks and enforces a product license in one of two ways: by passing a request through a keyed
' cipher (offline), or by sending it to a NetTcp WCF service (online). When the signed reply is
' accepted, it keeps a heartbeat or a renewable session running. Both validation paths send a
' fresh 8-byte random nonce with a UTF-16 tag, and accept a reply only if its signature verifies,
' its status byte is zero and it echoes the nonce. Any other outcome sets Expired or Invalid and,
' unless suppressed, calls HandleExpiredWarning or HandleFailure, which can show a message,
' disable the main window and end the process. EnsureLicense loads or rebuilds cached key, edition
' and contact values, saves them, and starts a shared 500 ms polling timer once. An instance
' xorshift128 generator shares four state words across all Next* methods, and these stay zero
' until SeedState is called.
Imports System.ServiceModel
Imports System.ComponentModel
Imports System.Timers
Imports System.Net
Imports System.Security.Cryptography

Namespace Licensing
Partial Friend Class TrialLicenseProvider
    Inherits LicenseProvider

    ''' <summary>
    ''' Compared with GetActivationCode() in EnsureLicense; a match forces the stored values to be
    ''' rebuilt and saved rather than taken from loaded state.
    ''' </summary>
    Private Const ActivationCode As Integer = 1718264361
    ''' <summary>
    ''' Equals 2^-31, so a 31-bit value (0 to 2^31-1) multiplied by this lands in [0, 1).
    ''' </summary>
    Private Const UnitScale As Double = 4.656612873077393E-10
    ''' <summary>
    ''' Equals 2^-32, used only for ranges wider than Int32.MaxValue, where the full unsigned 32-bit
    ''' word is scaled into [0, 1).
    ''' </summary>
    Private Const UnsignedScale As Double = 2.3283064365386963E-10
    ''' <summary>
    ''' Fixed starting values for the other three generator words; only the first word comes from
    ''' the seed in SeedState.
    ''' </summary>
    Private Const SeedB As UInteger = 842502087UI
    Private Const SeedC As UInteger = 3579807591UI
    Private Const SeedD As UInteger = 273326509UI
    ''' <summary>
    ''' Top bit of a 32-bit word; NextBool starts reading a fresh word here and walks the mask down
    ''' to bit 0.
    ''' </summary>
    Private Const HighBit As UInteger = 2147483648UI

    ''' <summary>
    ''' The four xorshift128 state words; every Next* call advances them, so all calls on one
    ''' instance draw from one shared sequence.
    ''' </summary>
    Private _rngStateA As UInteger
    Private _rngStateB As UInteger
    Private _rngStateC As UInteger
    Private _rngStateD As UInteger
    ''' <summary>
    ''' Word drawn by NextBool and consumed one bit per call, as selected by _bitMask.
    ''' </summary>
    Private _randomBits As UInteger
    ''' <summary>
    ''' Time of the previous CheckClockTamper tick; it holds DateTime's default value until the
    ''' first tick stores DateTime.Now.
    ''' </summary>
    Private Shared _lastCheckTime As DateTime
    ''' <summary>
    ''' Set when ValidateOnline adds the ProcessExit handler, so later calls skip adding it again.
    ''' </summary>
    Private Shared _exitHookInstalled As Boolean
    ''' <summary>
    ''' Filled by EnsureLicense, either from the backslash-separated Company field of loaded state
    ''' or from BuildLicenseKey and BuildAlternateLicenseKey.
    ''' </summary>
    Private Shared CachedLicenseKey As String
    Private Shared CachedLicenseKeyAlt As String
    Private Shared _productEdition As String
    ''' <summary>
    ''' Starts empty; EnsureLicense sets it from decoded state or from the first non-empty of
    ''' _overrideContact, _storedContact and _defaultContact.
    ''' </summary>
    Private Shared _productContact As String = ""
    ''' <summary>
    ''' Makes EnsureLicense run its body once per process, except on the closing path.
    ''' </summary>
    Private Shared _licenseChecked As Boolean
    ''' <summary>
    ''' Read and set only inside SyncLock _syncLock, so the polling timer is created at most once.
    ''' </summary>
    Private Shared _pollingStarted As Boolean
    Private Shared _syncLock As New Object
    Private Shared _initializedHandled As Boolean
    ''' <summary>
    ''' When True, HandleFailure and HandleExpiredWarning start an exit timer that first fires after
    ''' _timerDueTime milliseconds and then every 30 seconds.
    ''' </summary>
    Friend Shared _timerEnabled As Boolean
    Friend Shared _timerDueTime As Integer
    Private Shared _defaultContact As String
    Private Shared _overrideContact As String
    Private Shared _storedContact As String
    ''' <summary>
    ''' Starts at 1 so the first NextBool call draws a new word.
    ''' </summary>
    Private _bitMask As UInteger = 1UI

    ''' <summary>
    ''' Returns the folder holding this assembly. A design-time ITypeResolutionService from the
    ''' context takes priority; otherwise the CodeBase is used with resource prefix 468 removed;
    ''' otherwise the module's full path is used. Only the directory part is returned.
    ''' </summary>
    Friend Shared Function GetLicenseDirectory(context As LicenseContext) As String
        Dim directory As String = Nothing

        If context IsNot Nothing Then
            Dim resolver = DirectCast(context.GetService(GetType(System.ComponentModel.Design.ITypeResolutionService)), System.ComponentModel.Design.ITypeResolutionService)
            ' GetService returns Nothing when the context offers no such service, which leaves
            ' directory Nothing and falls through to CodeBase.
            If resolver IsNot Nothing Then directory = System.IO.Path.GetDirectoryName(resolver.GetPathOfAssembly(GetType(TrialLicenseProvider).Assembly.GetName()))
        End If

        If directory IsNot Nothing Then Return directory

        directory = GetType(TrialLicenseProvider).Assembly.CodeBase

        If directory.StartsWith(CryptoFactory.ResourceLookup.GetString(468)) Then
            ' Replace removes every occurrence of the prefix text in the path, not only the
            ' leading one.
            directory = directory.Replace(CryptoFactory.ResourceLookup.GetString(468), "")
        Else
            ' When CodeBase lacks the expected prefix it is not used; the module's own file path
            ' is taken instead.
            directory = GetType(TrialLicenseProvider).Module.FullyQualifiedName
        End If

        Return System.IO.Path.GetDirectoryName(directory)
    End Function

    ''' <summary>
    ''' And with the Long mask keeps the seed's 32 bits as they are, so -1 becomes 4294967295
    ''' instead of failing in CUInt. If this is never called, all four words stay zero and every
    ''' draw is zero.
    ''' </summary>
    Friend Sub SeedState(ByVal seed As Integer)
        _rngStateA = CUInt(seed And &HFFFFFFFFL)
        _rngStateB = SeedB
        _rngStateC = SeedC
        _rngStateD = SeedD
        ' Discards any half-used NextBool word, so the bit sequence restarts with the new seed.
        _bitMask = 1UI
    End Sub

    ''' <summary>
    ''' Returns 0 to Int32.MaxValue - 1: the low 31 bits of the new word, with 2147483647 rejected
    ''' by drawing again.
    ''' </summary>
    Friend Function NextInt() As Integer
        ' One xorshift128 step: mix the first word into t, move the four words down one place, and
        ' fold t into the last word. The same four lines recur in every Next* method.
        Dim t As UInteger = _rngStateA Xor (_rngStateA << 11)
        _rngStateA = _rngStateB
        _rngStateB = _rngStateC
        _rngStateC = _rngStateD
        _rngStateD = _rngStateD Xor (_rngStateD >> 19) Xor (t Xor (t >> 8))

        Dim x As UInteger = _rngStateD And 2147483647UI
        ' Recursion rather than a loop; each retry advances the state once more.
        If (x = 2147483647UI) Then Return NextInt()

        Return CInt(x)
    End Function

    ''' <summary>
    ''' Returns 0 up to upperBound - 1 by scaling 31 random bits into [0, 1) and multiplying. For
    ''' example, a masked value of 2^30 gives 0.5, and 0.5 times 10 truncates to 5. An upperBound of
    ''' 0 always yields 0; a negative one throws before the state moves.
    ''' </summary>
    Friend Function NextIntBelow(ByVal upperBound As Integer) As Integer
        If (upperBound < 0) Then _
            Throw New Exception(CryptoFactory.ResourceLookup.GetString(488) & upperBound.ToString() & CryptoFactory.ResourceLookup.GetString(514))

        Dim t As UInteger = _rngStateA Xor (_rngStateA << 11)
        _rngStateA = _rngStateB
        _rngStateB = _rngStateC
        _rngStateC = _rngStateD
        _rngStateD = _rngStateD Xor (_rngStateD >> 19) Xor (t Xor (t >> 8))

        Return CInt(Fix(UnitScale * CInt(Integer.MaxValue And _rngStateD) * upperBound))
    End Function

    ''' <summary>
    ''' Returns upperBound for any core result outside lowerBound..upperBound, so callers only ever
    ''' receive an in-range value.
    ''' </summary>
    Friend Function NextIntRange(ByVal lowerBound As Integer, ByVal upperBound As Integer) As Integer
        Dim result As Integer = NextRangeCore(lowerBound, upperBound)
        If result < lowerBound OrElse result > upperBound Then Return upperBound
        Return result
    End Function

    ''' <summary>
    ''' Returns lowerBound up to, but below, upperBound; equal bounds give a range of 0 and return
    ''' lowerBound. Reversed bounds throw before the state is advanced.
    ''' </summary>
    Private Function NextRangeCore(ByVal lowerBound As Integer, ByVal upperBound As Integer) As Integer

        If (lowerBound > upperBound) Then _
            Throw New Exception(CryptoFactory.ResourceLookup.GetString(566))

        Dim t As UInteger = _rngStateA Xor (_rngStateA << 11)
        _rngStateA = _rngStateB
        _rngStateB = _rngStateC
        _rngStateC = _rngStateD

        ' Computed as Long because the difference can exceed Int32 range; for example, -2147483648
        ' to 2147483647 gives 4294967295.
        Dim range As Long = CLng(upperBound) - CLng(lowerBound)

        ' A range past Int32.MaxValue scales the full 32-bit word by 1/2^32 over that Long
        ' difference.
        If range > Integer.MaxValue Then
            _rngStateD = _rngStateD Xor (_rngStateD >> 19) Xor (t Xor (t >> 8))
            ' Example: the word 2^31 times 2^-32 is 0.5, and 0.5 times 4294967295 truncates to
            ' 2147483647; added to -2147483648 this gives -1.
            Return CInt(lowerBound + Fix(UnsignedScale * _rngStateD * range))
        End If

        _rngStateD = _rngStateD Xor (_rngStateD >> 19) Xor (t Xor (t >> 8))
        ' Here the range fits in Int32, so this matches NextIntBelow: lowerBound 5, range 10 and
        ' masked word 2^30 give 5 + 5 = 10.
        Return lowerBound + CInt(Fix(UnitScale * CInt(Integer.MaxValue And _rngStateD) * range))
    End Function

    ''' <summary>
    ''' Returns a value in [0, 1); the largest 31-bit value, 2^31-1, times 2^-31 stays just below 1.
    ''' </summary>
    Friend Function NextDouble() As Double
        Dim t As UInteger = _rngStateA Xor (_rngStateA << 11)
        _rngStateA = _rngStateB
        _rngStateB = _rngStateC
        _rngStateC = _rngStateD
        _rngStateD = _rngStateD Xor (_rngStateD >> 19) Xor (t Xor (t >> 8))

        Return UnitScale * CInt(Integer.MaxValue And _rngStateD)
    End Function

    ''' <summary>
    ''' Fills the buffer four bytes per step, low byte first. It works on local copies of the state
    ''' and stores them back once at the end.
    ''' </summary>
    Friend Sub NextBytes(ByVal buffer() As Byte)
        Dim a As UInteger = _rngStateA
        Dim b As UInteger = _rngStateB
        Dim c As UInteger = _rngStateC
        Dim d As UInteger = _rngStateD
        Dim i As Integer = 0
        Dim t As UInteger
        ' The loop runs while at least four bytes remain. For example, length 6 writes bytes 0-3
        ' in the loop and leaves i at 4 for the tail.
        Dim loopCount As Integer = buffer.Length - 3

        While (i < loopCount)
            t = a Xor (a << 11)
            a = b
            b = c
            c = d
            d = d Xor (d >> 19) Xor (t Xor (t >> 8))
            buffer(i) = CByte(d And &HFFUI)
            buffer(i + 1) = CByte((d >> 8) And &HFFUI)
            buffer(i + 2) = CByte((d >> 16) And &HFFUI)
            buffer(i + 3) = CByte((d >> 24) And &HFFUI)
            i += 4
        End While

        ' One extra step covers 1 to 3 leftover bytes, using the low bytes of the new word and
        ' discarding the rest. An empty buffer skips both the loop and the tail and leaves the
        ' state unchanged.
        If (i < buffer.Length) Then
            t = a Xor (a << 11)
            a = b
            b = c
            c = d
            d = d Xor (d >> 19) Xor (t Xor (t >> 8))
            buffer(i) = CByte(d And &HFFUI)
            i += 1
            If (i < buffer.Length) Then
                buffer(i) = CByte((d >> 8) And &HFFUI)
                i += 1
                If (i < buffer.Length) Then
                    buffer(i) = CByte((d >> 16) And &HFFUI)
                    i += 1
                    If (i < buffer.Length) Then buffer(i) = CByte((d >> 24) And &HFFUI)
                End If
            End If
        End If

        _rngStateA = a
        _rngStateB = b
        _rngStateC = c
        _rngStateD = d
    End Sub

    ''' <summary>
    ''' Returns the whole 32-bit word, so every value, including 0 and UInteger.MaxValue, can occur.
    ''' </summary>
    Friend Function NextUInt() As UInteger
        Dim t As UInteger = _rngStateA Xor (_rngStateA << 11)
        _rngStateA = _rngStateB
        _rngStateB = _rngStateC
        _rngStateC = _rngStateD
        _rngStateD = _rngStateD Xor (_rngStateD >> 19) Xor (t Xor (t >> 8))

        Return _rngStateD
    End Function

    ''' <summary>
    ''' Takes the low 31 bits with no rejection, so Int32.MaxValue can be returned here although
    ''' NextInt never returns it.
    ''' </summary>
    Friend Function NextPositiveInt() As Integer
        Dim t As UInteger = _rngStateA Xor (_rngStateA << 11)
        _rngStateA = _rngStateB
        _rngStateB = _rngStateC
        _rngStateC = _rngStateD
        _rngStateD = _rngStateD Xor (_rngStateD >> 19) Xor (t Xor (t >> 8))

        Return CInt(Integer.MaxValue And _rngStateD)
    End Function

    ''' <summary>
    ''' Hands out one word's 32 bits one call at a time, from bit 31 down to bit 0, returning True
    ''' when the bit is clear. A new word is drawn only once the mask is back at 1.
    ''' </summary>
    Friend Function NextBool() As Boolean
        If (_bitMask = 1UI) Then
            Dim t As UInteger = _rngStateA Xor (_rngStateA << 11)
            _rngStateA = _rngStateB
            _rngStateB = _rngStateC
            _rngStateC = _rngStateD
            _rngStateD = _rngStateD Xor (_rngStateD >> 19) Xor (t Xor (t >> 8))
            _randomBits = _rngStateD
            _bitMask = HighBit
            Return (_randomBits And _bitMask) = 0UI
        End If
        ' Example: after a draw the mask is 2^31; the 31st shift brings it to 1, that call tests
        ' bit 0, and the following call draws a new word.
        _bitMask = (_bitMask >> 1)
        Return (_randomBits And _bitMask) = 0UI
    End Function

    ''' <summary>
    ''' Timer tick handler. FILETIME ticks are 100 ns, so 10000000 is one second. If this tick comes
    ''' less than one second from the previous one, in either direction, the process ends with exit
    ''' code 1.
    ''' </summary>
    Private Shared Sub CheckClockTamper(ByVal source As Object, ByVal e As ElapsedEventArgs)
        If (Math.Abs(DateTime.Now.ToFileTimeUtc() - _lastCheckTime.ToFileTimeUtc()) < 10000000L) Then
            TerminateProcess(GetCurrentProcess(), 1)
        End If

        ' Stored after the check, so each tick is compared with the one before it.
        _lastCheckTime = DateTime.Now
    End Sub

    ''' <summary>
    ''' Compares count bytes starting at the two offsets. A range running past either array returns
    ''' False instead of throwing, and a count of 0 returns True.
    ''' </summary>
    Private Shared Function BytesEqual(array1 As Byte(), array2 As Byte(), offset1 As Integer, offset2 As Integer, count As Integer) As Boolean
        If offset1 + count > array1.Length OrElse offset2 + count > array2.Length Then
            Return False
        End If

        For i As Integer = 0 To count - 1
            If array1(offset1 + i) <> array2(offset2 + i) Then
                Return False
            End If
        Next

        Return True
    End Function

    ''' <summary>
    ''' Handles an Invalid result. AllowExtensions decides whether ProxyHost is shown as the
    ''' message, and AllowDiagnostics decides whether the window is disabled and the process
    ''' terminated. With only AllowDiagnostics set, the process ends without any message.
    ''' </summary>
    Private Shared Sub HandleFailure(messageOptions As LicenseOptions)
        If messageOptions.AllowExtensions Then
            Dim failureMessage = messageOptions.ProxyHost
            If messageOptions.AllowDiagnostics Then
                If _timerEnabled Then
                    Dim exitHandler As New ExitTimerHandler()
                    ' The timer is created before the window is disabled and ShowMessage is
                    ' called, so its schedule does not depend on when ShowMessage returns.
                    ExitTimerHandler.ExitTimer = New System.Threading.Timer(New System.Threading.TimerCallback(AddressOf exitHandler.OnExitTimer), Nothing, _timerDueTime, 30000)
                End If
                Try
                    ' A failure to disable the window is ignored, so the message and the
                    ' termination still happen.
                    EnableWindow(Process.GetCurrentProcess().MainWindowHandle, False)
                Catch
                End Try
            End If
            ShowMessage(failureMessage)
        End If
        If messageOptions.AllowDiagnostics Then
            Try
                ' When a message is shown, this runs only after ShowMessage returns.
                TerminateProcess(GetCurrentProcess(), 1)
            Catch
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Same sequence as HandleFailure, but for an Expired result: it is gated by AllowSharedSeats
    ''' and shows ProxyDomain instead.
    ''' </summary>
    Private Shared Sub HandleExpiredWarning(messageOptions As LicenseOptions)
        If messageOptions.AllowSharedSeats Then
            Dim warningMessage = messageOptions.ProxyDomain
            If messageOptions.AllowDiagnostics Then
                If _timerEnabled Then
                    Dim exitHandler As New ExitTimerHandler()
                    ExitTimerHandler.ExitTimer = New System.Threading.Timer(New System.Threading.TimerCallback(AddressOf exitHandler.OnExitTimer), Nothing, _timerDueTime, 30000)
                End If
                Try
                    EnableWindow(Process.GetCurrentProcess().MainWindowHandle, False)
                Catch
                End Try
            End If
            ShowMessage(warningMessage)
        End If
        If messageOptions.AllowDiagnostics Then
            Try
                TerminateProcess(GetCurrentProcess(), 1)
            Catch
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Validates through KeyedCipher instead of a network service. The reply is decrypted in CBC
    ''' mode with key and iv, signature-checked, and must echo the nonce; success replaces the
    ''' LicenseHeartbeat instance. Any exception, such as bad padding or a short message, ends in
    ''' the Catch as Invalid.
    ''' </summary>
    Friend Shared Function ValidateOffline(key As Byte(), iv As Byte(), payload As Byte(), productOptions As LicenseOptions, messageOptions As LicenseOptions, ByRef status As LicenseStatus.LicenseFeature, preventMsgOnFail As Boolean) As Boolean
        Try
            Dim truenonce = New Byte(7) {}
            Using nonceGenerator As RandomNumberGenerator = RandomNumberGenerator.Create()
                nonceGenerator.GetBytes(truenonce)
            End Using
            ' The same 8 random bytes read as a UInt64; the heartbeat receives this value together
            ' with the tag sent here.
            Dim nonceValue = BitConverter.ToUInt64(truenonce, 0)
            Dim tagBytes = Text.Encoding.Unicode.GetBytes(BuildLicenseKey(True, True, True, True, True, True, True))
            Dim keyTag = GetKeyTag()

            ' A non-empty GetKeyTag value that differs from resource string 632 replaces the built
            ' key as the request tag.
            If keyTag IsNot Nothing AndAlso keyTag.Length > 0 AndAlso keyTag <> CryptoFactory.ResourceLookup.GetString(632) Then tagBytes = Text.Encoding.Unicode.GetBytes(keyTag)

            Dim lengthBytes = BitConverter.GetBytes(payload.Length)
            ' Layout: byte 0 = 0, bytes 1-8 nonce, byte 9 tag length, bytes 10-13 payload length,
            ' then the tag, then the payload. A 20-byte tag and a 100-byte payload give 134 bytes,
            ' with the payload starting at 34. Tags over 255 bytes make Convert.ToByte throw,
            ' which lands in the Catch.
            Dim true_request = New Byte(13 + tagBytes.Length + payload.Length) {}
            true_request(0) = 0
            Array.Copy(truenonce, 0, true_request, 1, 8)
            true_request(9) = Convert.ToByte(tagBytes.Length)
            Array.Copy(lengthBytes, 0, true_request, 10, 4)
            Array.Copy(tagBytes, 0, true_request, 14, tagBytes.Length)
            Array.Copy(payload, 0, true_request, 14 + tagBytes.Length, payload.Length)
            Dim cipher = New TrialLicenseProvider.KeyedCipher(productOptions.ProductName)
            Dim response = cipher.Transform(true_request)

            ' A leading 1 means expired and is tested before the empty check; the AndAlso chain
            ' already guards against Nothing.
            If response IsNot Nothing AndAlso response.Length > 0 AndAlso response(0) = 1 Then
                status = LicenseStatus.LicenseFeature.Expired
                If Not preventMsgOnFail Then HandleExpiredWarning(messageOptions)

                Return False
            End If

            If response Is Nothing OrElse response.Length = 0 Then
                status = LicenseStatus.LicenseFeature.Invalid
                If Not preventMsgOnFail Then HandleFailure(messageOptions)

                Return False
            End If

            Dim aryReturn = New Byte(-1) {}
            Dim aesAlg = CryptoFactory.ResourceLookup.CreateAlgorithm()
            aesAlg.Mode = CipherMode.CBC
            Dim decryptor = aesAlg.CreateDecryptor(key, iv)
            Dim srDecrypt = New IO.MemoryStream()
            Dim csDecrypt = New CryptoStream(srDecrypt, decryptor, CryptoStreamMode.Write)
            csDecrypt.Write(response, 0, response.Length)
            ' The decrypted output is complete in srDecrypt only after FlushFinalBlock processes
            ' the last block.
            csDecrypt.FlushFinalBlock()
            aryReturn = srDecrypt.ToArray()
            srDecrypt.Close()
            csDecrypt.Close()

            ' The decrypted blob holds an Int32 signature length, then the signature bytes, then
            ' the message, which is everything that remains.
            If messageOptions.VerifySignature(aryReturn) Then
                Dim resultStream = New IO.MemoryStream(aryReturn)
                Dim resultR = New IO.BinaryReader(resultStream)
                resultStream.Position = 0
                Dim sig = resultR.ReadBytes(resultR.ReadInt32())
                Dim message = resultR.ReadBytes(CInt(resultStream.Length - 4 - sig.Length))
                resultR.Close()
                ' Message layout: byte 0 status (0 accepted, anything else expired), bytes 1-8
                ' nonce echo, 9-24 session GUID, then Int32 values at 25 and 29. A message shorter
                ' than 33 bytes throws in BitConverter and ends as Invalid.
                If message.Length > 0 AndAlso message(0) = 0 Then
                    ' A reply whose nonce does not match the one just sent is rejected as Invalid.
                    If BytesEqual(truenonce, message, 0, 1, 8) Then
                        Dim guidBytes = New Byte(15) {}
                        Array.Copy(message, 9, guidBytes, 0, 16)
                        Dim sessionGuid = New Guid(guidBytes)
                        Dim tertiaryHeartBeat = BitConverter.ToInt32(message, 25)
                        Dim secondaryHeartBeat = BitConverter.ToInt32(message, 29)
                        If TrialLicenseProvider.LicenseHeartbeat.Instance IsNot Nothing Then
                            ' Any previous heartbeat is stopped before the shared Instance
                            ' reference is replaced.
                            TrialLicenseProvider.LicenseHeartbeat.Instance.Stop()
                        End If

                        TrialLicenseProvider.LicenseHeartbeat.Instance = New TrialLicenseProvider.LicenseHeartbeat(nonceValue, tagBytes, sessionGuid, tertiaryHeartBeat, productOptions.ProductName, secondaryHeartBeat, messageOptions)
                        ' The interval is in seconds and is multiplied by 1000 for both the first
                        ' tick and the period, so 30 becomes 30000. An overflow here throws after
                        ' Instance has already been replaced and is reported as Invalid.
                        TrialLicenseProvider.LicenseHeartbeat.Instance.HeartbeatTimer = New System.Threading.Timer(New System.Threading.TimerCallback(AddressOf TrialLicenseProvider.LicenseHeartbeat.Instance.CheckHeartbeat), Nothing, secondaryHeartBeat * 1000, secondaryHeartBeat * 1000)

                        Return True
                    Else
                        status = LicenseStatus.LicenseFeature.Invalid
                        If Not preventMsgOnFail Then HandleFailure(messageOptions)

                        Return False
                    End If
                Else
                    status = LicenseStatus.LicenseFeature.Expired
                    If Not preventMsgOnFail Then HandleExpiredWarning(messageOptions)

                    Return False
                End If
            Else
                status = LicenseStatus.LicenseFeature.Invalid
                If Not preventMsgOnFail Then HandleFailure(messageOptions)

                Return False
            End If

        Catch
            status = LicenseStatus.LicenseFeature.Invalid
            If Not preventMsgOnFail Then HandleFailure(messageOptions)

            Return False
        End Try
    End Function

    ''' <summary>
    ''' Tells every registered session about the shutdown and swallows any error, since the process
    ''' is ending.
    ''' </summary>
    Private Shared Sub OnProcessExit(sender As Object, e As EventArgs)
        Try
            TrialLicenseProvider.RemoteLicenseSession.NotifyAllSessions(True)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Sends the request over NetTcp to ILicenseService.ValidateRequest at the URI in
    ''' serviceOptions.ProductEdition and signature-checks the reply without decrypting it. On
    ''' success a RemoteLicenseSession is registered and its ClientId is returned in sessionID.
    ''' </summary>
    Friend Shared Function ValidateOnline(key As Byte(), iv As Byte(), serviceOptions As LicenseOptions, messageOptions As LicenseOptions, ByRef status As LicenseStatus.LicenseFeature, preventMsgOnFail As Boolean, sdkFlagEnableHeartBeatImmediately As Boolean, <System.Runtime.InteropServices.Out()> ByRef sessionID As String, ssmode As SecurityMode, ByVal cred As System.Net.NetworkCredential) As Boolean
        ' Set before the Try, so every failing return, including the Catch, leaves sessionID
        ' empty.
        sessionID = ""

        Try
            If Not _exitHookInstalled Then
                _exitHookInstalled = True
                AddHandler AppDomain.CurrentDomain.ProcessExit, AddressOf OnProcessExit
            End If

            Dim truenonce = New Byte(7) {}
            Using nonceGenerator As RandomNumberGenerator = RandomNumberGenerator.Create()
                nonceGenerator.GetBytes(truenonce)
            End Using
            Dim nonceValue = BitConverter.ToUInt64(truenonce, 0)
            Dim tagBytes = Text.Encoding.Unicode.GetBytes(BuildLicenseKey(True, True, True, True, True, True, True))
            Dim keyTag = GetKeyTag()

            If keyTag IsNot Nothing AndAlso keyTag.Length > 0 AndAlso keyTag <> CryptoFactory.ResourceLookup.GetString(632) Then tagBytes = Text.Encoding.Unicode.GetBytes(keyTag)

            Dim name = Text.Encoding.Unicode.GetBytes(Environment.MachineName)
            ' Layout: byte 0 = 0, bytes 1-8 nonce, byte 9 tag length, the tag, one byte of name
            ' length, then the UTF-16 machine name. A 20-byte tag and the name PC01 (8 bytes) give
            ' 39 bytes, with the length at 30 and the name at 31-38.
            Dim true_request = New Byte(10 + tagBytes.Length + name.Length) {}
            true_request(0) = 0
            Array.Copy(truenonce, 0, true_request, 1, 8)
            true_request(9) = Convert.ToByte(tagBytes.Length)
            Array.Copy(tagBytes, 0, true_request, 10, tagBytes.Length)
            true_request(10 + tagBytes.Length) = Convert.ToByte(name.Length)
            Array.Copy(name, 0, true_request, 11 + tagBytes.Length, name.Length)
            Dim endpoint = New EndpointAddress(New Uri(serviceOptions.ProductEdition), New System.ServiceModel.Channels.AddressHeader() {})
            Dim tcpBinding = New NetTcpBinding(ssmode)
            ' The session below gets a second binding built with the same mode and limit, so a
            ' change here should be matched there.
            tcpBinding.MaxConnections = 4500
            Dim cFactory As ChannelFactory(Of ILicenseService) = New ChannelFactory(Of ILicenseService)(tcpBinding, endpoint)

            ' Windows credentials are set only when a credential is supplied.
            If cred IsNot Nothing Then cFactory.Credentials.Windows.ClientCredential = cred

            Dim channel As ILicenseService = cFactory.CreateChannel()
            ' The channel and factory stay open here; on success both are passed to the new
            ' session.
            Dim response = channel.ValidateRequest(true_request)

            If response IsNot Nothing AndAlso response.Length > 0 AndAlso response(0) = 1 Then
                status = LicenseStatus.LicenseFeature.Expired
                If Not preventMsgOnFail Then HandleExpiredWarning(messageOptions)

                Return False
            End If

            If response Is Nothing OrElse response.Length = 0 Then
                status = LicenseStatus.LicenseFeature.Invalid
                If Not preventMsgOnFail Then HandleFailure(messageOptions)

                Return False
            End If

            Dim aryReturn = response

            If messageOptions.VerifySignature(aryReturn) Then
                Dim resultStream = New IO.MemoryStream(aryReturn)
                Dim resultR = New IO.BinaryReader(resultStream)
                resultStream.Position = 0
                Dim sig = resultR.ReadBytes(resultR.ReadInt32())
                Dim message = resultR.ReadBytes(CInt(resultStream.Length - 4 - sig.Length))
                resultR.Close()

                If message.Length > 0 AndAlso message(0) = 0 Then
                    If BytesEqual(truenonce, message, 0, 1, 8) Then
                        Dim guidBytes = New Byte(15) {}
                        Array.Copy(message, 9, guidBytes, 0, 16)
                        Dim sessionGuid = New Guid(guidBytes)
                        Dim tertiaryHeartBeat = BitConverter.ToInt32(message, 25)
                        Dim secondaryHeartBeat = BitConverter.ToInt32(message, 29)

                        ' When the flag is set, existing sessions are renewed before the new
                        ' session is registered.
                        If sdkFlagEnableHeartBeatImmediately Then TrialLicenseProvider.RemoteLicenseSession.RenewAllSessions()

                        Dim newSession As TrialLicenseProvider.RemoteLicenseSession = New TrialLicenseProvider.RemoteLicenseSession(nonceValue, tagBytes, sessionGuid, tertiaryHeartBeat, serviceOptions.ProductEdition, secondaryHeartBeat, messageOptions, channel, cFactory)

                        newSession.EndpointUrl = serviceOptions.ProductEdition
                        ' The session receives its own binding with the same security mode and
                        ' connection limit, along with the endpoint URL and credential.
                        newSession.Binding = New NetTcpBinding(ssmode)
                        newSession.Binding.MaxConnections = 4500
                        newSession.Credential = cred
                        ' Registered under its ClientId, the same value returned through
                        ' sessionID.
                        TrialLicenseProvider.RemoteLicenseSession.RegisterSession(newSession.ClientId, newSession)
                        ' Notify first runs after one full interval of secondaryHeartBeat seconds
                        ' and then repeats at that interval.
                        newSession.RenewTimer = New System.Threading.Timer(New System.Threading.TimerCallback(AddressOf newSession.Notify), Nothing, secondaryHeartBeat * 1000, secondaryHeartBeat * 1000)
                        sessionID = newSession.ClientId

                        Return True
                    Else
                        status = LicenseStatus.LicenseFeature.Invalid
                        If Not preventMsgOnFail Then HandleFailure(messageOptions)

                        Return False
                    End If
                Else
                    status = LicenseStatus.LicenseFeature.Expired
                    If Not preventMsgOnFail Then HandleExpiredWarning(messageOptions)

                    Return False
                End If
            Else
                status = LicenseStatus.LicenseFeature.Invalid
                If Not preventMsgOnFail Then HandleFailure(messageOptions)

                Return False
            End If

        Catch
            status = LicenseStatus.LicenseFeature.Invalid
            If Not preventMsgOnFail Then HandleFailure(messageOptions)

            Return False
        End Try
    End Function

    ''' <summary>
    ''' BackgroundWorker DoWork handler that runs EnsureLicense on the closing path.
    ''' </summary>
    Private Shared Sub OnBackgroundWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs)
        EnsureLicense(True)
    End Sub

    ''' <summary>
    ''' Loads stored state and takes key, edition and contact from it when present; otherwise it
    ''' rebuilds and saves them, then starts polling after a successful load. With onclosing, the
    ''' parse and the polling are both skipped, so the closing path always rebuilds and saves.
    ''' </summary>
    Friend Shared Sub EnsureLicense(onclosing As Boolean)
        If Not _licenseChecked OrElse onclosing Then
            _licenseChecked = True
            Dim licenseFolder = ""
            Dim time_to_initialize = False
            Dim state As TrialLicenseProvider.LicenseDateState = Nothing

            Try
                licenseFolder = GetLicensePath(False)
                LoadLicenseState(state, Nothing, licenseFolder)

                LoadLicenseState(state, Type.GetTypeFromHandle(TokenTables.TypeHandles.GetHandle(33554452)), licenseFolder)

                LoadLicenseState(state, Nothing, licenseFolder)

                If Not onclosing AndAlso state IsNot Nothing AndAlso state.Company IsNot Nothing AndAlso state.Company.Length > 0 Then
                    Dim company As String = state.Company
                    Dim separators() As Char = New Char(0) {}
                    separators(0) = "\"c
                    ' Company holds three backslash-separated parts: key, alternate key and
                    ' edition. Empty parts are dropped, so A\\C yields two items and spliter(2)
                    ' throws; the Catch then leaves time_to_initialize False, so the values are
                    ' rebuilt.
                    Dim spliter() As String = company.Split(separators, StringSplitOptions.RemoveEmptyEntries)
                    CachedLicenseKey = spliter(0).Trim()
                    CachedLicenseKeyAlt = spliter(1).Trim()
                    _productEdition = spliter(2).Trim()
                    ' Email is Base64 of UTF-16 text; invalid Base64 also lands in the Catch.
                    _productContact = System.Text.Encoding.Unicode.GetString(Convert.FromBase64String(state.Email))
                    time_to_initialize = True
                End If
            Catch
            End Try

            ' A matching activation code overrides a successful load and forces the
            ' rebuild-and-save branch.
            If GetActivationCode() = ActivationCode Then time_to_initialize = False

            If Not time_to_initialize Then
                CachedLicenseKey = BuildLicenseKey(True, True, True, True, True, True, False)
                CachedLicenseKeyAlt = BuildAlternateLicenseKey(True, True, True, True, True, True, False)
                _productEdition = BuildLicenseKey(True, True, True, True, True, True, False)

                ' Contact priority is override, then stored, then default; if all three are empty,
                ' _productContact keeps its earlier value.
                If _overrideContact IsNot Nothing AndAlso _overrideContact.Length > 0 Then
                    _productContact = _overrideContact

                ElseIf _storedContact IsNot Nothing AndAlso _storedContact.Length > 0 Then
                    _productContact = _storedContact

                ElseIf _defaultContact IsNot Nothing AndAlso _defaultContact.Length > 0 Then
                    _productContact = _defaultContact

                End If

                If state Is Nothing Then state = New TrialLicenseProvider.LicenseDateState()
                ' The three parts are joined with resource separator 686, and Email is written
                ' with the same Base64-of-UTF-16 encoding the load branch decodes.
                state.Company = CachedLicenseKey & CryptoFactory.ResourceLookup.GetString(686) & CachedLicenseKeyAlt & CryptoFactory.ResourceLookup.GetString(686) & _productEdition
                state.Email = Convert.ToBase64String(System.Text.Encoding.Unicode.GetBytes(_productContact))
                SaveState(state, Type.GetTypeFromHandle(TokenTables.TypeHandles.GetHandle(33554452)), False, licenseFolder)
            End If

            ' Only the polling start is locked; the load and save above run outside the lock.
            SyncLock _syncLock

                If Not onclosing Then

                    If time_to_initialize AndAlso Not _pollingStarted Then
                        _pollingStarted = True
                        ' OnPoll first fires after 500 ms and then every 500 ms, and PollTimer
                        ' keeps the timer referenced.
                        TrialLicenseProvider.PollingHost.PollTimer = New System.Threading.Timer(New System.Threading.TimerCallback(AddressOf TrialLicenseProvider.PollingHost.OnPoll), Nothing, 500, 500)
                        ' Subscribed in the same guarded block as the timer, so OnInitialized is
                        ' added only once.
                        AddHandler LicenseRuntime.LicenseController.Initialized, AddressOf OnInitialized
                    End If

                End If

            End SyncLock
        End If
    End Sub

    ''' <summary>
    ''' Unsubscribes itself on the first Initialized event, and the flag makes later calls do
    ''' nothing; a failure to unsubscribe is ignored.
    ''' </summary>
    Private Shared Sub OnInitialized()
        If Not _initializedHandled Then
            _initializedHandled = True

            Try
                RemoveHandler LicenseRuntime.LicenseController.Initialized, AddressOf OnInitialized
            Catch
            End Try
        End If
    End Sub

End Class
End Namespace
