Imports System.ServiceModel

Namespace Licensing
''' <summary>
''' The licence server's contract: a request goes out as bytes and the reply comes back as bytes.
''' </summary>
<ServiceContract()>
Friend Interface ILicenseService
    <OperationContract()>
    Function ValidateRequest(ByVal request As Byte()) As Byte()
End Interface
End Namespace
