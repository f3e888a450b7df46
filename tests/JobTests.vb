Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text.RegularExpressions
Imports Activation
Imports LicenseRuntime
Imports Licensing
Imports Xunit

''' <summary>
''' One test a job of the example host.
''' </summary>
Public Class JobTests
    Inherits LicenseTest

    <Fact>
    Public Sub StatusStartsTheTrialAndCountsOneUseARun()
        ' Each run is its own child process pointed at the same temporary application-data folder,
        ' so the second run's count of 2 rests on the trial state the first run saved.
        Dim first = RunExample("status")
        Dim second = RunExample("status")

        Assert.Contains("Event: Initialized", first.Out)
        Assert.Contains("Event: Validated", first.Out)
        Assert.Contains("Status: Valid, TrialDays: 1, UsageCount: 1", first.Out)
        Assert.Contains("UsageCount: 2", second.Out)
    End Sub

    <Fact>
    Public Sub TrialPastBothLimitsLapsesAndEndsTheProcess()
        ' The rule tests show that 32 days expire the trial without legacy mode and that 59 uses
        ' expire it with legacy mode, so this state is past the limits either way.
        WriteTrial(32, 59)

        Dim result = RunExample("status")

        ' Exit code 1 with no Status line means the child ended after the Lapsed and Revoked
        ' events and before it printed the status.
        Assert.Equal(1, result.Code)
        Assert.Contains("Event: Lapsed", result.Out)
        Assert.Contains("Event: Revoked", result.Out)
        Assert.DoesNotContain("Status:", result.Out)
    End Sub

    <Fact>
    Public Sub CodeIsTheSameSixGroupsEachRunAndFlagsRebuildTheGroupsThatAreOff()
        Dim first As String = RunExample("code").Out
        ' The two plain runs must print the same code, so the code is rebuilt the same way each
        ' run rather than drawn anew.
        Dim second As String = RunExample("code").Out
        Dim flagged As String = RunExample("code", "1", "0", "1", "1", "0", "1").Out

        Dim code As String = Regex.Match(first, "Code: (\S+)").Groups(1).Value
        ' Six groups of four uppercase hexadecimal digits joined by hyphens, 29 characters in all.
        Assert.Matches("^[0-9A-F]{4}(-[0-9A-F]{4}){5}$", code)
        Assert.Contains("Code: " & code, second)
        Dim groups() As String = code.Split("-"c)
        Dim flaggedGroups() As String = Regex.Match(flagged, "Code: (\S+)").Groups(1).Value.Split("-"c)
        ' The flags select groups 1 to 5 in turn, then the prefix group 0.
        Assert.Equal({groups(1), groups(3), groups(4), groups(5)}, {flaggedGroups(1), flaggedGroups(3), flaggedGroups(4), flaggedGroups(5)})
        ' With these six flags, groups 1, 3, 4 and 5 keep their value and groups 0 and 2 change.
        Assert.NotEqual(groups(0), flaggedGroups(0))
        Assert.NotEqual(groups(2), flaggedGroups(2))

        ' A stored licence that is refused still leaves the code to ask for a new one.
        LicenseController.ActivateLicenseKey("1234-ABCD")
        ' The helper in this process returns the code the child printed, so both processes build
        ' it from the same inputs.
        Assert.Equal(code, ActivationHelper.ActivateAndGetResult())
    End Sub

    <Fact>
    Public Sub ActivateIsRefusedByTheDeviceAndLeavesTheStatus()
        ' The licence device answers every request with an empty reply, so even a well-formed key
        ' is refused and nothing is stored; the malformed keys below are refused too.
        Assert.False(ActivationHelper.TryActivate("1234-5678"))
        Assert.Null(LicenseController.GetLicenseBytes())
        Assert.False(ActivationHelper.TryActivate("zz"))
        Assert.False(ActivationHelper.TryActivate(""))
        Assert.False(ActivationHelper.TryActivate("-"))
        Assert.Equal(2, RunExample("activate").Code)

        ' A refused activation leaves the licence unlocked and Valid, unlike RegisterLicenseKey,
        ' which the rule tests show locking it as Invalid.
        Assert.False(LicenseController._isLocked)
        Assert.Equal(LicenseStatus.LicenseFeature.Valid, LicenseController.GetLicense().Status)
    End Sub

    <Fact>
    Public Sub RegisterIsRefusedWithTheMessageAndExitCode1()
        Dim result = RunExample("register", "1234-5678")

        Assert.Equal(1, result.Code)
        Assert.DoesNotContain("Status:", result.Out)
    End Sub

    <Fact>
    Public Sub StoreWritesTheKeyFilesAndTheNextRunRefusesTheStoredKey()
        ' X is not a hexadecimal digit, so 1234-ABCX is turned away with code 2, and only
        ' 1234-ABCD is stored.
        Assert.Equal(2, RunExample("store", "1234-ABCX").Code)
        Assert.Equal(0, RunExample("store", "1234-ABCD").Code)

        Dim name As String = TrialLicenseProvider.ResolveStorageName(CryptoFactory.ResourceLookup.GetString(806))
        ' The primary file holds the key's hex digits as raw bytes with the hyphen dropped:
        ' 1234-ABCD becomes 12 34 AB CD.
        Assert.Equal(New Byte() {&H12, &H34, &HAB, &HCD}, File.ReadAllBytes(TrialLicenseProvider.GetPrimaryPath(name)))
        Dim lines() As String = File.ReadAllLines(TrialLicenseProvider.GetTextPath(name))
        ' The text file holds the key as typed on one line and, on the next, the Base64 of those
        ' four bytes after Transform.
        Assert.Equal({"1234-ABCD", Convert.ToBase64String(CryptoFactory.ResourceLookup.Transform(New Byte() {&H12, &H34, &HAB, &HCD}))}, lines)
        Assert.Equal(1, RunExample("status").Code)
    End Sub

    <Fact>
    Public Sub DenyMessagesReturnFalse()
        Assert.False(ActivationHelper.ShowFirstMessageDenied())
        Assert.False(ActivationHelper.ShowSecondMessageDenied())
    End Sub

    <Fact>
    Public Sub ServerCheckIsRefusedByTheServerAsExpired()
        ' Port 0 lets the system pick a free port; the listener stops at once so the server can
        ' bind that port.
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim url As String = "net.tcp://localhost:" & CType(listener.LocalEndpoint, IPEndPoint).Port & "/licence"
        listener.Stop()
        Using server As Process = Start("stubs/LicenseServer", "LicenseServer.exe", {url})
            Try
                ' The server prints its line only after the host is open, so reading it waits
                ' until the endpoint takes calls.
                server.StandardOutput.ReadLine()
                TrialLicenseProvider.Policy.AllowRemoteCheck = True
                TrialLicenseProvider.Policy.ProductEdition = url

                ' The server answers every request with the single byte 1, which comes back as
                ' Expired and locks the licence.
                Assert.Equal(LicenseStatus.LicenseFeature.Expired, LicenseController.GetLicense().Status)
                Assert.True(LicenseController._isLocked)
                Assert.Equal(1, RunExample("server", url).Code)
            Finally
                server.Kill()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub ComponentGetsItsLicenceFromTheProvider()
        Dim result = RunExample("component")

        Assert.Equal(0, result.Code)
        Assert.Contains("Component licensed", result.Out)
    End Sub

End Class
