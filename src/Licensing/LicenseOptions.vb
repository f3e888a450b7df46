' Carries option flags, limits, URLs and other settings, most with literal defaults and several
' string defaults loaded from ResourceLookup when an instance is created. VerifySignature checks a
' length-prefixed signed blob with an RSA provider from TrialLicenseProvider. ReadSizedBlock reads
' a block prefixed by a one-byte length while advancing an offset held by the caller.
' SharedCatalog is a single LicenseCatalog for all instances.
Imports System.IO
Imports System.Security.Cryptography
Namespace Licensing
Partial Friend Class TrialLicenseProvider
    Partial Friend Class LicenseOptions

        Friend NoticeText As String = ""
        ''' <summary>
        ''' FeatureList and ExtraProperties are untyped collections created empty with each
        ''' instance.
        ''' </summary>
        Friend FeatureList As New ArrayList
        Friend AllowOffline As Boolean = True
        Friend AllowTrial As Boolean = True

        Friend CheckOnStartup As Boolean
        Friend EnforceExpiry As Boolean

        Friend EditLocked As Boolean
        Friend ProductName As String = "", ProductEdition As String = ""

        Friend AllowExport As Boolean
        Friend AllowPrint As Boolean

        Friend AllowNetworkUse As Boolean = True
        Friend AllowBackup As Boolean

        Friend AllowUpdates As Boolean

        Friend AllowImport As Boolean = True

        Friend AllowSharing As Boolean
        Friend AllowReporting As Boolean
        Friend AllowSync As Boolean

        Friend ContactUrl As String = ""
        Friend AllowSupport As Boolean = True
        Friend AllowAnalytics As Boolean
        Friend AllowPlugins As Boolean
        ''' <summary>
        ''' Defaults drawn from ResourceLookup are fetched once per new instance, in declaration
        ''' order alongside the literal defaults.
        ''' </summary>
        Friend LicenseTypeName As String = CryptoFactory.ResourceLookup.GetString(4662)
        Friend AllowScripting As Boolean
        Friend WarningDays As Integer = 28

        ''' <summary>
        ''' Reading SettingKeys.SettingKey14 here runs the SettingKeys shared constructor first if
        ''' it has not yet run, so the key is populated before it is copied.
        ''' </summary>
        Friend ReminderTextKey As String = SettingKeys.SettingKey14
        Friend MaxUsers As Integer = 5

        Friend MaxDevices As Integer
        Friend AllowRemoteCheck As Boolean
        Friend AllowRoaming As Boolean
        Friend TrialLengthDays As Integer = 31
        Friend RequireActivation As Boolean
        ''' <summary>
        ''' Defaults to one day after construction, including the current time of day.
        ''' </summary>
        Friend NextCheckDate As Date = DateTime.Now.AddDays(1)

        Friend AllowOfflineGrace As Boolean, CheckIntervalDays As Integer = 20
        Friend AllowDowngrade As Boolean
        Friend RetryCount As Integer = 10

        Friend AllowRollback As Boolean, TimeoutSeconds As Integer = 60
        Friend AllowMigration As Boolean

        Friend MinimumVersion As Integer = 1

        Friend AllowBeta As Boolean

        Friend AllowLegacyMode As Boolean = True
        Friend AllowTelemetry As Boolean = True
        Friend AllowCrashReport As Boolean = True
        Friend AllowDiagnostics As Boolean = True

        Friend AllowLogging As Boolean = True
        Friend AllowCaching As Boolean = True
        Friend AllowAutomation As Boolean = True

        Friend AllowProxy As Boolean = True
        Friend AllowCertificatePinning As Boolean = True
        Friend AllowSignedUpdates As Boolean = True
        Friend AllowPatching As Boolean = True
        Friend AllowPreview As Boolean = True

        Friend AllowCustomization As Boolean
        Friend AllowExtensions As Boolean = True
        Friend AllowMultiSession As Boolean = True
        Friend AllowSharedSeats As Boolean = True

        Friend SupportPhone As String = CryptoFactory.ResourceLookup.GetString(4680)
        Friend WebsiteUrl As String = CryptoFactory.ResourceLookup.GetString(4992)
        Friend PurchaseUrl As String = CryptoFactory.ResourceLookup.GetString(5214)

        Friend RenewalUrl As String = CryptoFactory.ResourceLookup.GetString(5642)
        Friend ActivationUrl As String = CryptoFactory.ResourceLookup.GetString(5912)

        Friend ValidationUrl As String = CryptoFactory.ResourceLookup.GetString(6086)

        Friend ReleaseNotesUrl As String = CryptoFactory.ResourceLookup.GetString(6420)
        Friend HelpUrl As String = CryptoFactory.ResourceLookup.GetString(6474)
        Friend ProxyHost As String = CryptoFactory.ResourceLookup.GetString(6636)
        Friend ProxyUser As String = CryptoFactory.ResourceLookup.GetString(6828)

        Friend ProxyDomain As String = CryptoFactory.ResourceLookup.GetString(7014)

        Friend AllowHeartbeat As Boolean = True
        Friend HeartbeatDays As Integer = 90

        Friend LicenseSignature As String = ""

        Friend CertificateName As String = CryptoFactory.ResourceLookup.GetString(7124)
        Friend ExtraProperties As New Hashtable

        ''' <summary>
        ''' Expects a little-endian Int32 signature length, then the signature bytes, then the
        ''' signed content filling the rest. For a 300-byte blob with prefix 256, the content is 300
        ''' - 4 - 256 = 40 bytes. Exceptions, such as from a negative length prefix, give False
        ''' rather than propagating.
        ''' </summary>
        Friend Function VerifySignature(ByVal data() As Byte) As Boolean
            Try
                Dim stream As New MemoryStream(data)
                Dim reader As New BinaryReader(stream)
                stream.Position = 0
                Dim signature() As Byte = reader.ReadBytes(reader.ReadInt32)
                Dim content() As Byte = reader.ReadBytes(CInt(stream.Length - 4 - signature.Length))
                reader.Close()
                ' The RSA provider is built from resource string 806 with size 2048, and the
                ' result is whatever TrialLicenseProvider.VerifyData reports for the content and
                ' signature.
                If TrialLicenseProvider.VerifyData(TrialLicenseProvider.CreateRsaProvider(CryptoFactory.ResourceLookup.GetString(806), 2048), content, signature) Then
                    Return True
                End If
                Return False
            Catch
                Return False
            End Try
        End Function
        ''' <summary>
        ''' Reads a block whose length is the single byte at offset, so blocks hold 0 to 255 bytes.
        ''' With data(0) = 3 and offset 0, it copies bytes 1-3 and moves offset to 4. A zero length
        ''' yields an empty array and advances offset by 1, and a length past the end makes
        ''' Array.Copy throw.
        ''' </summary>
        Private Shared Function ReadSizedBlock(ByRef offset As Integer, ByVal data() As Byte) As Byte()
            Dim block(CInt(data(offset)) - 1) As Byte
            Array.Copy(data, offset + 1, block, 0, block.Length)
            offset = offset + 1 + block.Length
            Return block
        End Function
        ''' <summary>
        ''' Shared, so every LicenseOptions instance sees the same catalog.
        ''' </summary>
        Friend Shared SharedCatalog As LicenseCatalog
    End Class
End Class
End Namespace
