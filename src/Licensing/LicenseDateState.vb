' Holds one license record's dates, counts, machine id and customer details, and converts it to
' and from an encrypted Base64 string. SerializeEncrypted writes each field as a key/value pair
' into the shared _serializedText buffer through AppendField and AppendValue. It then encodes the
' text as UTF-16, encrypts it in CBC mode and returns Base64. TryDeserialize reverses those steps,
' splits the text on '|' and assigns each recognised key through the Parse helpers. Both
' directions need the same key, IV and SettingKeys names, and the pairs only line up when the
' separator from resource 4598 is that same character.
Imports System.Security.Cryptography
Imports System.IO
Namespace Licensing
Partial Friend Class TrialLicenseProvider
    Friend Class LicenseDateState
        ''' <summary>
        ''' Issue and start dates default to the current local date with the time part dropped,
        ''' taken when the instance is created. A record whose text lacks those keys keeps these
        ''' values after TryDeserialize.
        ''' </summary>
        Friend IssueDate As Date = New Date(DateTime.Now.Year, DateTime.Now.Month, DateTime.Now.Day)
        Friend StartDate As Date = New Date(DateTime.Now.Year, DateTime.Now.Month, DateTime.Now.Day)
        ''' <summary>
        ''' Expiry defaults to year 1700, so a record that never sets it carries a date far in the
        ''' past.
        ''' </summary>
        Friend ExpiryDate As Date = New Date(1700, 1, 1)
        ''' <summary>
        ''' TrialDays starts at 1 while the other numbers start at 0. MachineId is ULong, so
        ''' AppendValue writes it through its ULong branch and ParseULong reads it back.
        ''' </summary>
        Friend ProductCount As Integer, MajorVersion As Integer, TrialDays As Integer = 1, MachineId As ULong, GraceDays As Integer
        Friend CustomerName As String = ""
        Friend IsActive As Boolean = True
        Friend Company As String = ""
        Friend Email As String = ""

        ''' <summary>
        ''' Working buffer for SerializeEncrypted. It is reset at the start of each call, built up
        ''' by AppendField and AppendValue, and finally replaced by the Base64 result, so after a
        ''' call it holds the last string returned.
        ''' </summary>
        Private _serializedText As String = ""

        ''' <summary>
        ''' Returns True when every pair parses and False when a value fails to convert. Fields are
        ''' assigned in place on this instance.
        ''' </summary>
        Friend Function TryDeserialize(ByVal text As String, ByVal key() As Byte, ByVal iv() As Byte) As Boolean
            ' Base64 decoding and decryption run before the Try. Bad Base64, a wrong key or IV, or
            ' bad padding therefore raises an exception to the caller instead of returning False.
            Dim encrypted() As Byte = Convert.FromBase64String(text)
            Dim algorithm As SymmetricAlgorithm = CryptoFactory.ResourceLookup.CreateAlgorithm()
            algorithm.Mode = CipherMode.CBC
            Dim decryptor As ICryptoTransform = algorithm.CreateDecryptor(key, iv)
            Dim buffer As New MemoryStream
            Dim decryptStream As New CryptoStream(buffer, decryptor, CryptoStreamMode.Write)
            decryptStream.Write(encrypted, 0, encrypted.Length)
            ' FlushFinalBlock processes the last cipher block and its padding; without it the
            ' buffer would lack the final plaintext bytes.
            decryptStream.FlushFinalBlock()
            Dim plain() As Byte = buffer.ToArray
            buffer.Close()
            decryptStream.Close()
            ' Decoded as UTF-16 to match Encoding.Unicode.GetBytes in SerializeEncrypted; the text
            ' parameter is reused to hold the plaintext.
            text = System.Text.Encoding.Unicode.GetString(plain, 0, plain.Length)
            Try ' ランタイムで例外が発生するかもしれないので、Tryしておく 
                Dim index As Integer, parts() As String = text.Split(CChar("|"))
                ' Parts are read as key/value pairs at even/odd indices. With 5 parts the bound is
                ' 5 \ 2 - 1 = 1, so pairs (0,1) and (2,3) are read and part 4 is ignored.
                For index = 0 To parts.Length \ 2 - 1
                    ' Each key is compared against the SettingKeys names. Keys that match none are
                    ' skipped, and the order of pairs in the text does not matter.
                    If parts(index * 2) = SettingKeys.ProductCountKey Then
                        ProductCount = ParseInt(parts(index * 2 + 1))
                    ElseIf parts(index * 2) = SettingKeys.MajorVersionKey Then
                        MajorVersion = ParseInt(parts(index * 2 + 1))
                    ElseIf parts(index * 2) = SettingKeys.TrialDaysKey Then
                        TrialDays = ParseInt(parts(index * 2 + 1))
                    ElseIf parts(index * 2) = SettingKeys.GraceDaysKey Then
                        GraceDays = ParseInt(parts(index * 2 + 1))
                    ElseIf parts(index * 2) = SettingKeys.MachineIdKey Then
                        MachineId = ParseULong(parts(index * 2 + 1))
                    ElseIf parts(index * 2) = SettingKeys.IssueDateKey Then
                        IssueDate = ParseDate(parts(index * 2 + 1))
                    ElseIf parts(index * 2) = SettingKeys.StartDateKey Then
                        StartDate = ParseDate(parts(index * 2 + 1))
                    ElseIf parts(index * 2) = SettingKeys.ExpiryDateKey Then
                        ExpiryDate = ParseDate(parts(index * 2 + 1))
                    ElseIf parts(index * 2) = SettingKeys.IsActiveKey Then
                        IsActive = ParseFlag(parts(index * 2 + 1))
                    ElseIf parts(index * 2) = SettingKeys.CustomerNameKey Then
                        ' Text fields take the value verbatim, so a value containing the '|'
                        ' separator would shift every later pair.
                        CustomerName = parts(index * 2 + 1)
                    ElseIf parts(index * 2) = SettingKeys.CompanyKey Then
                        Company = parts(index * 2 + 1)
                    ElseIf parts(index * 2) = SettingKeys.EmailKey Then
                        Email = parts(index * 2 + 1)
                    End If
                Next
            Catch
                ' Fields assigned before the failing pair keep their new values; the fields after
                ' it keep their previous values.
                Return False
            End Try
            Return True
        End Function
        ''' <summary>
        ''' Only the exact resource string 692, the same one AppendValue writes for True, reads as
        ''' True. Any other text, including an empty value, gives False.
        ''' </summary>
        Friend Function ParseFlag(ByVal value As String) As Boolean
            If value = CryptoFactory.ResourceLookup.GetString(692) Then
                Return True
            Else
                Return False
            End If
        End Function
        ''' <summary>
        ''' Convert.ToInt32 throws on non-numeric or out-of-range text, which TryDeserialize turns
        ''' into a False result.
        ''' </summary>
        Friend Function ParseInt(ByVal value As String) As Integer
            Return Convert.ToInt32(value)
        End Function
        Friend Function ParseULong(ByVal value As String) As ULong
            Return Convert.ToUInt64(value)
        End Function
        ''' <summary>
        ''' Reads characters 0-3 as the year, 4-5 as the month and 6-7 as the day. A string shorter
        ''' than eight characters throws ArgumentOutOfRangeException, and an impossible month or day
        ''' throws from the Date constructor.
        ''' </summary>
        Friend Function ParseDate(ByVal value As String) As Date
            '  年号をセット 
            Dim year As String = value.Substring(0, 4)
            '  月をセット 
            Dim month As String = value.Substring(4, 2)
            '  日をセット 
            Dim day As String = value.Substring(6, 2)
            '  日付をセット 
            Return New Date(Convert.ToInt32(year), Convert.ToInt32(month), Convert.ToInt32(day))
        End Function
        ''' <summary>
        ''' Writes the fields in a fixed order starting with the product count. TryDeserialize
        ''' matches by key, so the order only affects the exact bytes produced.
        ''' </summary>
        Friend Function SerializeEncrypted(ByVal key() As Byte, ByVal iv() As Byte) As String
            _serializedText = ""
            AppendField(SettingKeys.ProductCountKey)
            AppendValue(ProductCount)

            AppendField(SettingKeys.MajorVersionKey)
            AppendValue(MajorVersion)

            AppendField(SettingKeys.TrialDaysKey)
            AppendValue(TrialDays)

            AppendField(SettingKeys.GraceDaysKey)
            AppendValue(GraceDays)

            AppendField(SettingKeys.MachineIdKey)
            AppendValue(MachineId)

            AppendField(SettingKeys.IssueDateKey)
            AppendValue(IssueDate)

            AppendField(SettingKeys.StartDateKey)
            AppendValue(StartDate)

            AppendField(SettingKeys.ExpiryDateKey)
            AppendValue(ExpiryDate)

            AppendField(SettingKeys.IsActiveKey)
            AppendValue(IsActive)

            AppendField(SettingKeys.CustomerNameKey)
            AppendValue(CustomerName)

            AppendField(SettingKeys.CompanyKey)
            AppendValue(Company)

            AppendField(SettingKeys.EmailKey)
            AppendValue(Email)
            ' The UTF-16 bytes are encrypted with the same algorithm factory and CBC mode that
            ' TryDeserialize uses, so the same key and IV must be passed to both.
            Dim plain() As Byte = System.Text.Encoding.Unicode.GetBytes(_serializedText)
            Dim algorithm As SymmetricAlgorithm = CryptoFactory.ResourceLookup.CreateAlgorithm()
            algorithm.Mode = CipherMode.CBC
            Dim encryptor As ICryptoTransform = algorithm.CreateEncryptor(key, iv)
            Dim buffer As New MemoryStream
            Dim encryptStream As New CryptoStream(buffer, encryptor, CryptoStreamMode.Write)
            encryptStream.Write(plain, 0, plain.Length)
            encryptStream.FlushFinalBlock()
            Dim encrypted() As Byte = buffer.ToArray
            buffer.Close()
            encryptStream.Close()
            ' Base64 makes the ciphertext storable as text and is the form TryDeserialize expects.
            _serializedText = Convert.ToBase64String(encrypted)
            Return _serializedText
        End Function
        ''' <summary>
        ''' Puts the separator before every field name except the first. The text therefore begins
        ''' directly with the first key and runs key, separator, value, separator, key and so on.
        ''' </summary>
        Friend Sub AppendField(ByVal name As String)
            If _serializedText.Length > 0 Then _serializedText += CryptoFactory.ResourceLookup.GetString(4598)
            _serializedText += name
        End Sub
        ''' <summary>
        ''' Always writes the separator first, then formats the value by its runtime type. Calling
        ''' it without a preceding AppendField would break the key/value alternation.
        ''' </summary>
        Friend Sub AppendValue(ByVal value As Object)
            _serializedText += CryptoFactory.ResourceLookup.GetString(4598)
            If TypeOf value Is Integer Then
                _serializedText += CType(value, Integer).ToString
            ElseIf TypeOf value Is Date Then
                ' Year, month and day are each formatted with resource format strings and
                ' concatenated with no separator between them. ParseDate reads them back by
                ' position as 4, 2 and 2 characters.
                _serializedText += CType(value, Date).Year.ToString(CryptoFactory.ResourceLookup.GetString(4604)) + CType(value, Date).Month.ToString(CryptoFactory.ResourceLookup.GetString(4612)) + CType(value, Date).Day.ToString(CryptoFactory.ResourceLookup.GetString(4612))
            ElseIf TypeOf value Is ULong Then
                _serializedText += CType(value, ULong).ToString
            ElseIf TypeOf value Is [String] Then
                _serializedText += value.ToString
            ElseIf TypeOf value Is Boolean Then
                If CType(value, Boolean) Then
                    ' True and False are written as resource strings 692 and 4620; ParseFlag only
                    ' checks for 692.
                    _serializedText += CryptoFactory.ResourceLookup.GetString(692)
                Else
                    _serializedText += CryptoFactory.ResourceLookup.GetString(4620)
                End If
            Else
                ' Any other value type, such as Long or Double, raises an exception;
                ' SerializeEncrypted only passes the handled types.
                Throw New Exception(CryptoFactory.ResourceLookup.GetString(4626))
            End If
        End Sub
    End Class

End Class
End Namespace
