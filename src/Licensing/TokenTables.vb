Namespace Licensing
Friend Class TokenTables
    Friend Class TypeHandles
        ''' <summary>
        ''' The handle of the type that has this metadata token in this module.
        ''' </summary>
        Friend Shared Function GetHandle(ByVal token As Integer) As RuntimeTypeHandle
            Return GetType(TypeHandles).Module.ResolveType(token).TypeHandle
        End Function
    End Class
End Class
End Namespace
