' Stand-in for the hidden string and setting table of CryptoFactory.ResourceLookup. The real
' table is not part of these sources and is not decoded here: each string is its own id as text,
' except the few values that a data format of this code needs, and no hidden setting is set.
Namespace Licensing
Partial Friend Class CryptoFactory
    Partial Friend Class ResourceLookup
        Friend Shared Function GetString(ByVal id As Integer) As String
            Select Case id
                Case 462 ' separator between key groups
                    Return "-"
                Case 2128 ' two hexadecimal digits a byte
                    Return "X2"
                Case 2136 ' the first group of a key without its prefix part
                    Return id.ToString() & GetString(462)
                Case 686 ' separator of the stored machine keys
                    Return "\"
                Case 4598 ' separator of the trial state's fields
                    Return "|"
                Case 4604 ' four-digit year
                    Return "0000"
                Case 4612 ' two-digit month and day
                    Return "00"
            End Select
            Return id.ToString()
        End Function

        Friend Shared Function CheckFlag(ByVal id As Integer) As Boolean
            Return False
        End Function
    End Class
End Class
End Namespace
