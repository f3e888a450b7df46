' Stand-in for the licence device that ValidateOffline and LicenseHeartbeat ask to answer a request
' signed with the vendor's key. No device can be had here: every request is refused with an empty
' reply.
Namespace Licensing
Partial Friend Class TrialLicenseProvider
    Friend Class KeyedCipher
        Public Sub New(ByVal productName As String)
        End Sub

        Friend Function Transform(ByVal request() As Byte) As Byte()
            Return New Byte(-1) {}
        End Function
    End Class
End Class
End Namespace
