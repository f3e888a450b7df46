Imports System.ComponentModel
Imports System.Net
Imports System.Numerics
Imports System.ServiceModel

Namespace Licensing
Partial Friend Class TrialLicenseProvider
    Inherits LicenseProvider

    ''' <summary>
    ''' Shared by the trial watchers: each adds one use when its limit is passed.
    ''' </summary>
    Friend Class UsageCounters
        ''' <summary>
        ''' Each trial watcher adds one here the first time its own limit is passed, and never more
        ''' than once. The watchers compare the total with MaxUses when the policy allows legacy
        ''' mode; otherwise the first use counted is enough.
        ''' </summary>
        Friend UseCount As Integer
        ''' <summary>
        ''' StartTrialWatchers sets this to 2. In legacy mode the trial therefore ends only after
        ''' both the day limit and the use limit have been passed.
        ''' </summary>
        Friend MaxUses As Integer
    End Class

    Friend Class ExitTimerHandler
        ''' <summary>
        ''' Held in a shared field so the timer stays referenced while it waits to fire.
        ''' </summary>
        Friend Shared ExitTimer As System.Threading.Timer
        Friend Sub OnExitTimer(ByVal state As Object)
            Try
                ' Ends the process with exit code 1; any exception is swallowed so the callback
                ' never throws on the timer thread.
                TerminateProcess(GetCurrentProcess(), 1)
            Catch
            End Try
        End Sub
    End Class

    ''' <summary>
    ''' An unsigned number in 32-bit words, least significant first; the arithmetic is done by
    ''' System.Numerics.BigInteger.
    ''' </summary>
    Partial Friend Class BigNumber
        Friend Enum Sign
            Negative = -1
            Zero = 0
            Positive = 1
        End Enum

        ''' <summary>
        ''' From big-endian unsigned bytes.
        ''' </summary>
        Public Sub New(ByVal data() As Byte)
            ' Allocates one word per four bytes plus one, enough for any remainder; for 5 bytes
            ' that is 5 \ 4 + 1 = 2 words.
            Me.New(Sign.Positive, CUInt(data.Length \ 4 + 1))
            For i As Integer = 0 To data.Length - 1
                ' position counts from the last byte, so the last input byte lands in the low byte
                ' of word 0.
                Dim position As Integer = data.Length - 1 - i
                ' Example: for bytes 01 02 03 04 05, the 01 has position 4 and goes to word 1, and
                ' the rest have positions 3 to 0, so word 0 = &H02030405 and word 1 = &H01.
                _words(position \ 4) = _words(position \ 4) Or (CUInt(data(i)) << (8 * (position Mod 4)))
            Next
            ' Drops high zero words, such as the spare word or words from leading zero bytes, but
            ' keeps at least one word, so zero is held as one zero word.
            While _wordCount > 1UI AndAlso _words(CInt(_wordCount) - 1) = 0UI
                _wordCount -= 1UI
            End While
        End Sub

        Private Function ToBigInteger() As BigInteger
            ' One more zero byte keeps the value positive.
            Dim bytes(CInt(_wordCount) * 4) As Byte
            For i As Integer = 0 To CInt(_wordCount) - 1
                ' Each word is written as BitConverter lays it out, least significant word first,
                ' the little-endian order that BigInteger reads.
                BitConverter.GetBytes(_words(i)).CopyTo(bytes, i * 4)
            Next
            Return New BigInteger(bytes)
        End Function

        ''' <summary>
        ''' Big-endian, without leading zeros.
        ''' </summary>
        Friend Function GetBytes() As Byte()
            ' ToByteArray is little-endian and may carry an extra zero sign byte; reversing makes
            ' it big-endian, and the loop below strips that byte along with any other leading
            ' zeros.
            Dim bytes() As Byte = ToBigInteger().ToByteArray()
            Array.Reverse(bytes)
            Dim start As Integer = 0
            While start < bytes.Length AndAlso bytes(start) = 0
                start += 1
            End While
            ' For a value of zero every byte is stripped and the result is an empty array.
            Dim result(bytes.Length - start - 1) As Byte
            Array.Copy(bytes, start, result, 0, result.Length)
            Return result
        End Function

        Friend Function ModPow(ByVal exponent As BigNumber, ByVal modulus As BigNumber) As BigNumber
            ' The result is reversed to big-endian for the byte constructor, whose zero-word trim
            ' removes a leading sign byte.
            Dim bytes() As Byte = BigInteger.ModPow(ToBigInteger(), exponent.ToBigInteger(), modulus.ToBigInteger()).ToByteArray()
            Array.Reverse(bytes)
            Return New BigNumber(bytes)
        End Function

        ''' <summary>
        ''' Comparisons go through BigInteger; only &gt;= and &lt;= are defined, and PublicEncrypt
        ''' and PrivateDecrypt use &gt;= to reject input that is not below the modulus.
        ''' </summary>
        Public Shared Operator >=(ByVal a As BigNumber, ByVal b As BigNumber) As Boolean
            Return a.ToBigInteger() >= b.ToBigInteger()
        End Operator

        Public Shared Operator <=(ByVal a As BigNumber, ByVal b As BigNumber) As Boolean
            Return a.ToBigInteger() <= b.ToBigInteger()
        End Operator
    End Class

    ''' <summary>
    ''' A renewal (2) or release (3) request: the code, the nonce, then the session GUID.
    ''' </summary>
    Private Shared Function BuildSessionRequest(ByVal code As Byte, ByVal nonce As ULong, ByVal sessionGuid As Guid) As Byte()
        ' 25 bytes: byte 0 holds the code, bytes 1 to 8 the nonce as BitConverter writes it, and
        ' bytes 9 to 24 the 16 bytes of the GUID.
        Dim request(24) As Byte
        request(0) = code
        BitConverter.GetBytes(nonce).CopyTo(request, 1)
        sessionGuid.ToByteArray().CopyTo(request, 9)
        Return request
    End Function

    ''' <summary>
    ''' Ends the licence when a renewal is refused.
    ''' </summary>
    Private Shared Sub EndLicense(ByVal messageOptions As LicenseOptions)
        ' The status is set to Expired before HandleExpiredWarning is called.
        LicenseRuntime.LicenseController.GetLicense().SetStatus(LicenseStatus.LicenseFeature.Expired)
        HandleExpiredWarning(messageOptions)
    End Sub

    ''' <summary>
    ''' Renews the licence that ValidateOffline accepted through the licence device.
    ''' </summary>
    Friend Class LicenseHeartbeat
        ''' <summary>
        ''' Stop sets this to Nothing, so it is Nothing once the heartbeat has ended.
        ''' </summary>
        Friend Shared Instance As LicenseHeartbeat
        Friend HeartbeatTimer As System.Threading.Timer
        Private _nonce As ULong
        Private _sessionGuid As Guid
        Private _productName As String
        Private _messageOptions As LicenseOptions

        ''' <summary>
        ''' Only the nonce, session GUID, product name and options are kept, and the same nonce and
        ''' GUID are sent on every check.
        ''' </summary>
        Public Sub New(ByVal nonce As ULong, ByVal tag As Byte(), ByVal sessionGuid As Guid, ByVal tertiaryHeartBeat As Integer, ByVal productName As String, ByVal secondaryHeartBeat As Integer, ByVal messageOptions As LicenseOptions)
            _nonce = nonce
            _sessionGuid = sessionGuid
            _productName = productName
            _messageOptions = messageOptions
        End Sub

        Friend Sub CheckHeartbeat(ByVal state As Object)
            ' The request goes through a KeyedCipher built from the product name, and its output
            ' is read as the reply.
            Dim reply As Byte() = New KeyedCipher(_productName).Transform(BuildSessionRequest(2, _nonce, _sessionGuid))
            ' Ends the licence on no reply, an empty reply or a reply that starts with 1. Any
            ' other first byte, 0 or otherwise, keeps the heartbeat going.
            If reply Is Nothing OrElse reply.Length = 0 OrElse reply(0) = 1 Then
                ' Stopping first disposes the timer, so no further check runs after the licence
                ' ends.
                [Stop]()
                EndLicense(_messageOptions)
            End If
        End Sub

        Friend Sub [Stop]()
            If HeartbeatTimer IsNot Nothing Then HeartbeatTimer.Dispose()
            Instance = Nothing
        End Sub
    End Class

    ''' <summary>
    ''' A session that ValidateOnline opened with the licence server, renewed by its timer.
    ''' </summary>
    Friend Class RemoteLicenseSession
        ''' <summary>
        ''' Keyed by the id given to RegisterSession; every access is made under a lock on the
        ''' dictionary itself.
        ''' </summary>
        Private Shared _sessions As New Dictionary(Of String, RemoteLicenseSession)
        Friend EndpointUrl As String
        Friend Binding As NetTcpBinding
        Friend Credential As NetworkCredential
        Friend ClientId As String
        Friend RenewTimer As System.Threading.Timer
        Private _nonce As ULong
        Private _sessionGuid As Guid
        Private _messageOptions As LicenseOptions
        Private _channel As ILicenseService
        Private _factory As ChannelFactory(Of ILicenseService)

        Public Sub New(ByVal nonce As ULong, ByVal tag As Byte(), ByVal sessionGuid As Guid, ByVal tertiaryHeartBeat As Integer, ByVal endpointUrl As String, ByVal secondaryHeartBeat As Integer, ByVal messageOptions As LicenseOptions, ByVal channel As ILicenseService, ByVal factory As ChannelFactory(Of ILicenseService))
            _nonce = nonce
            _sessionGuid = sessionGuid
            Me.EndpointUrl = endpointUrl
            _messageOptions = messageOptions
            _channel = channel
            _factory = factory
            ' The session GUID in text form is the id passed to RaiseConnectionEvents on each
            ' successful renewal.
            ClientId = sessionGuid.ToString()
        End Sub

        ''' <summary>
        ''' A reply that starts with 0 keeps the session; any other reply or a fault ends the
        ''' licence.
        ''' </summary>
        Friend Sub Notify(ByVal state As Object)
            Try
                ' Sends renewal code 2 with the same nonce and GUID each time; an exception from
                ' the channel is swallowed and handled like a refusal.
                Dim reply As Byte() = _channel.ValidateRequest(BuildSessionRequest(2, _nonce, _sessionGuid))
                If reply IsNot Nothing AndAlso reply.Length > 0 AndAlso reply(0) = 0 Then
                    LicenseRuntime.LicenseController.RaiseConnectionEvents(ClientId)
                    Return
                End If
            Catch
            End Try
            ' Disposing the renew timer stops further renewals of this session before the licence
            ' is ended.
            If RenewTimer IsNot Nothing Then RenewTimer.Dispose()
            EndLicense(_messageOptions)
        End Sub

        Friend Shared Sub RegisterSession(ByVal id As String, ByVal session As RemoteLicenseSession)
            SyncLock _sessions
                ' Assigning by key replaces any session already stored under the same id.
                _sessions(id) = session
            End SyncLock
        End Sub

        Private Shared Function GetSessions() As List(Of RemoteLicenseSession)
            SyncLock _sessions
                ' Returns a copy, so callers can call Notify or the service without holding the
                ' lock.
                Return New List(Of RemoteLicenseSession)(_sessions.Values)
            End SyncLock
        End Function

        Friend Shared Sub RenewAllSessions()
            For Each session As RemoteLicenseSession In GetSessions()
                ' Runs each renewal on the calling thread, one after another; a refused session
                ' ends the licence, but the loop still goes on.
                session.Notify(Nothing)
            Next
        End Sub

        ''' <summary>
        ''' When closing, releases each session with the server and closes its channel factory.
        ''' </summary>
        Friend Shared Sub NotifyAllSessions(ByVal closing As Boolean)
            ' Does nothing unless the program is closing.
            If Not closing Then Return
            For Each session As RemoteLicenseSession In GetSessions()
                Try
                    ' Sends release code 3 and ignores the reply. An exception skips closing that
                    ' session's factory, but the loop goes on with the next session.
                    session._channel.ValidateRequest(BuildSessionRequest(3, session._nonce, session._sessionGuid))
                    session._factory.Close()
                Catch
                End Try
            Next
        End Sub
    End Class

    ''' <summary>
    ''' Once the startup hooks have run, refreshes the stored machine keys in the background.
    ''' </summary>
    Friend Class PollingHost
        Friend Shared PollTimer As System.Threading.Timer
        Friend Shared Sub OnPoll(ByVal state As Object)
            ' Until the startup hooks have run, returns and leaves the timer to fire again.
            If Not _initializedHandled Then Return
            ' The timer is disposed before the work starts, so no later tick starts the refresh
            ' again.
            PollTimer.Dispose()
            Dim worker As New BackgroundWorker
            AddHandler worker.DoWork, AddressOf OnBackgroundWork
            ' OnBackgroundWork runs on a thread-pool thread, outside this timer callback.
            worker.RunWorkerAsync()
        End Sub
    End Class

End Class
End Namespace
