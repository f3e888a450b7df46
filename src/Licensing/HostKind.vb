Namespace Licensing
Friend Class HostKind
    ''' <summary>
    ''' HDD is the first member, so a StorageKind that was never set reads as HDD.
    ''' </summary>
    Friend Enum StorageKind
        HDD
        ExternalAssembly
    End Enum
End Class
End Namespace
