Imports System.Security.Cryptography
Imports LicenseRuntime
Imports Licensing
Imports Xunit

''' <summary>
''' The rules that the jobs rest on: the trial state, the key builders, the generator, the
''' signature check, the trial watchers and the refusals of the licence device.
''' </summary>
Public Class RuleTests
    Inherits LicenseTest

    <Fact>
    Public Sub TrialStateReadsBackWholeWithTheSameKey()
        ' Each field gets an edge value, such as the largest ULong, backslashes in text and a
        ' false flag, so the round trip shows that none is lost or split.
        Dim state As New TrialLicenseProvider.LicenseDateState()
        state.IssueDate = New Date(2000, 12, 31)
        state.StartDate = New Date(2026, 1, 5)
        state.ProductCount = 3
        state.MajorVersion = 42
        state.TrialDays = 17
        state.GraceDays = 2
        state.MachineId = ULong.MaxValue
        state.IsActive = False
        state.CustomerName = "name"
        state.Company = "a\b\c"
        state.Email = "e"
        Dim text As String = state.SerializeEncrypted(TrialLicenseProvider.CipherKey, TrialLicenseProvider.CipherIv)

        Dim read As New TrialLicenseProvider.LicenseDateState()
        Assert.True(read.TryDeserialize(text, TrialLicenseProvider.CipherKey, TrialLicenseProvider.CipherIv))

        ' ExpiryDate is never set here and reads back as 1700-01-01.
        Assert.Equal({"20001231", "20260105", "17000101"}, {Stamp(read.IssueDate), Stamp(read.StartDate), Stamp(read.ExpiryDate)})
        Assert.Equal({3, 42, 17, 2}, {read.ProductCount, read.MajorVersion, read.TrialDays, read.GraceDays})
        Assert.Equal(ULong.MaxValue, read.MachineId)
        Assert.False(read.IsActive)
        Assert.Equal({"name", "a\b\c", "e"}, {read.CustomerName, read.Company, read.Email})
        ' Swapping key and IV throws a CryptographicException instead of returning False.
        Assert.ThrowsAny(Of CryptographicException)(Function() read.TryDeserialize(text, TrialLicenseProvider.CipherIv, TrialLicenseProvider.CipherKey))
    End Sub

    Private Shared Function Stamp(ByVal value As Date) As String
        Return value.ToString("yyyyMMdd")
    End Function

    <Fact>
    Public Sub ParseDateReadsFixedPositions()
        Dim state As New TrialLicenseProvider.LicenseDateState()
        Assert.Equal(New Date(2000, 12, 31), state.ParseDate("20001231"))
        ' Year, month and day are read at fixed places, so a seven-character string throws rather
        ' than parses.
        Assert.ThrowsAny(Of ArgumentException)(Function() state.ParseDate("2000123"))
    End Sub

    <Fact>
    Public Sub FormatLicenseKeyAgreesWithAFreshBuild()
        Dim full As String = TrialLicenseProvider.BuildLicenseKey(True, True, True, True, True, True, False)

        Assert.Matches("^[0-9A-F]{4}(-[0-9A-F]{4}){5}$", full)
        ' Formatting the full key with a flag set must give the text of a fresh build with that
        ' set; the two sets are complements, so every group is checked both on and off.
        Assert.Equal(TrialLicenseProvider.BuildLicenseKey(True, False, True, False, True, False, False), TrialLicenseProvider.FormatLicenseKey(full, True, False, True, False, True, False))
        Assert.Equal(TrialLicenseProvider.BuildLicenseKey(False, True, False, True, False, True, False), TrialLicenseProvider.FormatLicenseKey(full, False, True, False, True, False, True))
    End Sub

    <Fact>
    Public Sub GeneratorMethodsDrawOneSequence()
        Dim generator As New TrialLicenseProvider()
        ' Reseeding with 12345 before each call replays the same words, so every method below is
        ' checked against the two words drawn here.
        generator.SeedState(12345)
        Dim first As UInteger = generator.NextUInt()
        Dim second As UInteger = generator.NextUInt()
        ' Clearing the top bit gives a value from 0 to 2147483647.
        Dim masked As Integer = CInt(first And &H7FFFFFFFUI)

        generator.SeedState(12345)
        Dim bytes(5) As Byte
        generator.NextBytes(bytes)
        ' Six bytes take the first word whole and the first two bytes of the second, in
        ' BitConverter order.
        Assert.Equal(BitConverter.GetBytes(first).Concat(BitConverter.GetBytes(second).Take(2)), bytes)
        generator.SeedState(12345)
        Assert.Equal(masked, generator.NextPositiveInt())
        generator.SeedState(12345)
        ' NextDouble is the masked word over 2^31, so it stays below 1.
        Assert.Equal(masked / 2147483648.0, generator.NextDouble())
        generator.SeedState(12345)
        Assert.Equal(CInt(Fix(masked / 2147483648.0 * 10)), generator.NextIntBelow(10))
        generator.SeedState(12345)
        ' NextIntRange(-5, 5) adds the lower bound to the same truncated draw as NextIntBelow(10),
        ' so 5 itself is never returned.
        Assert.Equal(-5 + CInt(Fix(masked / 2147483648.0 * 10)), generator.NextIntRange(-5, 5))
        ' A range wider than Int32.MaxValue scales the whole word; this seed draws 2429199452.
        generator.SeedState(Integer.MaxValue)
        ' Worked: 2429199452 / 4294967296 * 4294967295 truncates to 2429199451, and adding
        ' Integer.MinValue gives 281715803.
        Assert.Equal(CInt(Integer.MinValue + Fix(2429199452.0 / 4294967296.0 * UInteger.MaxValue)), generator.NextIntRange(Integer.MinValue, Integer.MaxValue))
        ' A negative seed is taken as its 32 bits.
        generator.SeedState(-1)
        ' -1 is taken as 4294967295.
        Assert.Equal(273327196UI, generator.NextUInt())

        Dim bits As New TrialLicenseProvider()
        bits.SeedState(1)
        ' This draw leaves the rest of seed 1's first word unread.
        bits.NextBool()
        ' Reseeding starts the bits of a new word again.
        bits.SeedState(12345)
        For bit As Integer = 31 To 0 Step -1
            ' NextBool takes the word's bits from the highest down and is True where the bit is 0.
            Assert.Equal(((first >> bit) And 1UI) = 0UI, bits.NextBool())
        Next

        ' A negative bound, or an upper end below the lower, throws.
        Assert.ThrowsAny(Of Exception)(Function() generator.NextIntBelow(-1))
        Assert.ThrowsAny(Of Exception)(Function() generator.NextIntRange(5, 4))
    End Sub

    <Fact>
    Public Sub LicenseCatalogVerifiesASignatureOfTheKeyPair()
        Using pair As New RSACryptoServiceProvider(2048)
            Dim catalog As New TrialLicenseProvider.LicenseCatalog(2048)
            catalog.ImportParameters(pair.ExportParameters(False))
            Dim content() As Byte = System.Text.Encoding.UTF8.GetBytes("licence")
            ' The pair's private half signs with MD5 as the hash; the catalog holds only the
            ' public half.
            Dim signature() As Byte = pair.SignData(content, "MD5")

            Assert.True(TrialLicenseProvider.VerifyData(catalog, content, signature))
            signature(10) = CByte(signature(10) Xor 1)
            ' Flipping one bit of the signature, or checking it against other content, must fail.
            Assert.False(TrialLicenseProvider.VerifyData(catalog, content, signature))
            Assert.False(TrialLicenseProvider.VerifyData(catalog, System.Text.Encoding.UTF8.GetBytes("changed"), pair.SignData(content, "MD5")))
            Assert.Equal(pair.ExportParameters(False).Modulus, catalog.ExportParameters(False).Modulus)
        End Using
    End Sub

    <Fact>
    Public Sub LicenceDeviceRefusesEveryLicence()
        Dim status As LicenseStatus.LicenseFeature
        ' KeyedCipher.Transform returns an empty reply for every request, so the offline check
        ' fails and sets the status to Invalid.
        Assert.False(TrialLicenseProvider.ValidateOffline(TrialLicenseProvider.CipherKey, TrialLicenseProvider.CipherIv, {1, 2, 3}, TrialLicenseProvider.Policy, TrialLicenseProvider.Policy, status, True))
        Assert.Equal(LicenseStatus.LicenseFeature.Invalid, status)
    End Sub

    <Fact>
    Public Sub RefusedRegistrationLocksTheLicenceAsInvalid()
        Dim lapsed As Integer = 0
        ' Lapsed is a Shared event, so the handler is removed in Finally, or it would keep
        ' counting in later tests.
        Dim handler As LicenseController.LicenseLapsedHandler = Sub() lapsed += 1
        AddHandler LicenseController.Lapsed, handler
        Try
            LicenseController.RegisterLicenseKey("not a key")

            Assert.Equal(LicenseStatus.LicenseFeature.Invalid, LicenseController.GetLicense().Status)
            Assert.True(LicenseController._isLocked)
            ' One refused registration raises Lapsed exactly once.
            Assert.Equal(1, lapsed)
        Finally
            RemoveHandler LicenseController.Lapsed, handler
        End Try
    End Sub

    ''' <summary>
    ''' Legacy on: 32 days with 59 uses expire, and 32 days alone stay valid. Legacy off: 32 days
    ''' alone expire. Sync on: 1 day with 59 uses gives TrialExpiredSync.
    ''' </summary>
    <Theory>
    <InlineData(True, False, 32, 59, CInt(LicenseStatus.LicenseFeature.TrialExpired))>
    <InlineData(True, False, 32, 0, CInt(LicenseStatus.LicenseFeature.Valid))>
    <InlineData(False, False, 32, 0, CInt(LicenseStatus.LicenseFeature.TrialExpired))>
    <InlineData(False, True, 1, 59, CInt(LicenseStatus.LicenseFeature.TrialExpiredSync))>
    Public Sub TrialEndsWhenItsLimitsArePassed(ByVal legacy As Boolean, ByVal sync As Boolean, ByVal days As Integer, ByVal uses As Integer, ByVal expected As Integer)
        TrialLicenseProvider.Policy.AllowLegacyMode = legacy
        TrialLicenseProvider.Policy.AllowSync = sync
        WriteTrial(days, uses)

        Dim info As LicenseInfo = LicenseController.GetLicense()
        ' The watchers run on another thread, and loading adds one use to the written count;
        ' WaitFor gives up after 10 seconds without failing, so the asserts below decide the test.
        WaitFor(Function() info.UsageCount = uses + 1 AndAlso info.Status = CType(expected, LicenseStatus.LicenseFeature))
        ' Both watchers take the lock: once it is free again, both have checked.
        Threading.Thread.Sleep(500)
        ' Holding SyncRoot keeps a watcher from changing the count or the status between the two
        ' reads.
        SyncLock TrialLicenseProvider.SyncRoot
            Assert.Equal(uses + 1, info.UsageCount)
            Assert.Equal(CType(expected, LicenseStatus.LicenseFeature), info.Status)
        End SyncLock
    End Sub

End Class
