' Builds license key strings out of hashed seed values, and offers helpers that read assembly
' metadata, find the running executable's path and show a message to the user.
' BuildLicenseKeyByMode picks the standard or the alternate builder by comparing the key mode
' string. Both builders hold LockObject and return a reformatted cached key when one is long
' enough; otherwise they assemble six groups in a fixed order. Each group is either two bytes from
' a hash of a seed or, when its flag is off, two bytes from a hash of the key text built so far,
' so later groups depend on earlier ones. FormatLicenseKey follows the same group order but copies
' enabled groups out of an existing key at fixed offsets.
Imports System.ComponentModel

Namespace Licensing
    Partial Friend Class TrialLicenseProvider
        Inherits LicenseProvider

        ''' <summary>
        ''' Shared by BuildLicenseKey and BuildAlternateLicenseKey, so a cached-key read and a full
        ''' key assembly never interleave across threads.
        ''' </summary>
        Friend Shared LockObject As New Object  'object used to lock the static variables.
        ''' <summary>
        ''' Stays Nothing until GetEntryAssemblyPath first gets through without an exception; after
        ''' that every call returns this same value and nothing here resets it.
        ''' </summary>
        Private Shared CachedBasePath As String

        ''' <summary>
        ''' valueType selects which metadata to read, and the first matching If returns. A type not
        ''' listed falls through to the empty string at the end.
        ''' </summary>
        Private Function GetAssemblyAttributeValue(ByVal assembly As System.Reflection.Assembly, ByVal valueType As Type) As String
            Try
                If (valueType Is GetType(System.Reflection.AssemblyCompanyAttribute)) Then
                    ' GetCustomAttributes is called with inherit False; when the attribute is
                    ' absent the array is empty, so index (0) throws and the Catch below returns
                    ' the empty string.
                    Dim rAtt As System.Reflection.AssemblyCompanyAttribute = CType(assembly.GetCustomAttributes(valueType, False)(0), System.Reflection.AssemblyCompanyAttribute)
                    Return rAtt.Company.ToString()
                End If
                If (valueType Is GetType(System.Reflection.AssemblyCopyrightAttribute)) Then
                    Dim rAtt As System.Reflection.AssemblyCopyrightAttribute = CType(assembly.GetCustomAttributes(valueType, False)(0), System.Reflection.AssemblyCopyrightAttribute)
                    Return rAtt.Copyright.ToString()
                End If
                If (valueType Is GetType(System.Reflection.AssemblyDescriptionAttribute)) Then
                    Dim rAtt As System.Reflection.AssemblyDescriptionAttribute = CType(assembly.GetCustomAttributes(valueType, False)(0), System.Reflection.AssemblyDescriptionAttribute)
                    Return rAtt.Description.ToString()
                End If
                If (valueType Is GetType(System.Reflection.AssemblyProductAttribute)) Then
                    Dim rAtt As System.Reflection.AssemblyProductAttribute = CType(assembly.GetCustomAttributes(valueType, False)(0), System.Reflection.AssemblyProductAttribute)
                    Return rAtt.Product.ToString()
                End If
                If (valueType Is GetType(System.Reflection.AssemblyTitleAttribute)) Then
                    Dim rAtt As System.Reflection.AssemblyTitleAttribute = CType(assembly.GetCustomAttributes(valueType, False)(0), System.Reflection.AssemblyTitleAttribute)
                    Return rAtt.Title.ToString()
                End If
                If (valueType Is GetType(System.Reflection.AssemblyTrademarkAttribute)) Then
                    Dim rAtt As System.Reflection.AssemblyTrademarkAttribute = CType(assembly.GetCustomAttributes(valueType, False)(0), System.Reflection.AssemblyTrademarkAttribute)
                    Return rAtt.Trademark.ToString()
                End If
                If (valueType Is GetType(System.Version)) Then
                    Dim version As System.Version = assembly.GetName().Version
                    ' The two resource strings are removed from the version text before it is
                    ' returned; a Nothing version makes ToString throw and also ends in the empty
                    ' string.
                    Return version.ToString().Replace(CryptoFactory.ResourceLookup.GetString(1966), "").Replace(CryptoFactory.ResourceLookup.GetString(1974), "")
                End If
                If (valueType Is GetType(System.Reflection.AssemblyName)) Then
                    Return assembly.GetName().Name
                End If
            Catch
                ' Any failure, including a missing attribute, gives the same empty string as an
                ' attribute whose value is empty, so callers cannot tell the two apart.
                Return ""
            End Try
            Return ""
        End Function

        'shows the message to the user
        Friend Shared Sub ShowMessage(message As String)
            ' The outer Try swallows everything, so ShowMessage never throws; it tries three
            ' channels in turn and stops at the first that works.
            Try
                Try
                    'try to show the message using a type of this assembly that carries the message attribute.
                    Dim types As Type() = GetType(TrialLicenseProvider).Assembly.GetTypes()

                    ' Every type in this assembly is scanned, and the first type carrying an
                    ' attribute whose full type name equals the compared string receives the
                    ' message. GetTypes can throw on types that fail to load; that exception lands
                    ' in the empty Catch and the MessageBox path runs instead.
                    For Each t As Type In types
                        For Each k As Object In t.GetCustomAttributes(False)

                            If k.GetType().FullName = "YkFLOR2IUbQFdGaDex.GcxLFoQvqcOLusNYKY" Then
                                ' The target is Nothing, so the member named by resource 1980 is
                                ' invoked as a shared method with the message as its only
                                ' argument. The Return keeps the MessageBox and console channels
                                ' from also showing the message.
                                t.InvokeMember(CryptoFactory.ResourceLookup.GetString(1980), Reflection.BindingFlags.InvokeMethod, Nothing, Nothing, New Object() {message})
                                Return
                            End If

                        Next
                    Next

                Catch

                End Try

                'the above method of showing the message might fail.
                'in such cases we just use the MessageBox class to show it.

                Try

                    ' Reached when no type carried the attribute or the invocation threw; if
                    ' MessageBox itself throws, the message goes to ReportError, wrapped between
                    ' two resource strings.
                    MessageBox.Show(message)

                Catch
                    'we could not show the message even with MessageBox,
                    'so now we just report it.

                    Call ReportError(CryptoFactory.ResourceLookup.GetString(2006) & message & CryptoFactory.ResourceLookup.GetString(2086))

                End Try

            Catch

            End Try

        End Sub

        ''' <summary>
        ''' Last channel: standard error, with no further fallback; an exception from here is
        ''' swallowed by ShowMessage's outer Try when called from there.
        ''' </summary>
        Friend Shared Sub ReportError(es As String)
            'we are unable to show the message using any interactive method.
            Console.Error.WriteLine(es)
        End Sub

        ''' <summary>
        ''' Works out the path once and caches it in CachedBasePath. Any exception returns the empty
        ''' string without setting the cache, so the next call tries again.
        ''' </summary>
        Private Shared Function GetEntryAssemblyPath() As String
            Try
                ' Only the first successful call does the work; later calls skip straight to the
                ' Return.
                If CachedBasePath Is Nothing Then
                    Dim executable As System.Reflection.Assembly = System.Reflection.Assembly.GetEntryAssembly()
                    ' GetEntryAssembly can return Nothing, for example when the process did not
                    ' start from a managed executable, so the native module path is used instead.
                    If executable Is Nothing Then
                        Try
                            ' A 260-character buffer; a longer module path would be cut at the
                            ' buffer size.
                            Dim sb As System.Text.StringBuilder = New System.Text.StringBuilder(260)
                            ' With a zero module handle, GetModuleFileName reports the file of the
                            ' current process's executable.
                            GetModuleFileName(IntPtr.Zero, sb, sb.Capacity)
                            CachedBasePath = System.IO.Path.GetFullPath(sb.ToString())
                        Catch
                            Dim codeBase As String = executable.EscapedCodeBase
                            Dim url As Uri = New Uri(codeBase)
                            If url.Scheme = CryptoFactory.ResourceLookup.GetString(2116) Then
                                CachedBasePath = ToLocalPath(codeBase)
                            Else
                                CachedBasePath = url.ToString()
                            End If
                        End Try
                    Else
                        ' EscapedCodeBase gives the location as an escaped URI, which is parsed
                        ' here so its scheme can be checked.
                        Dim codeBase As String = executable.EscapedCodeBase
                        Dim url As Uri = New Uri(codeBase)
                        ' Uri.Scheme is normalised to lower case, so the compared resource string
                        ' must be in that form to match. A match goes through ToLocalPath, and any
                        ' other scheme keeps the full URI text.
                        If url.Scheme = CryptoFactory.ResourceLookup.GetString(2116) Then
                            CachedBasePath = ToLocalPath(codeBase)
                        Else
                            CachedBasePath = url.ToString()
                        End If
                    End If
                End If

                ' Either the value cached now or by an earlier call.
                Return CachedBasePath
            Catch
                Return ""
            End Try
        End Function

        Friend Shared Function ToLocalPath(ByVal codeBase As String) As String
            Dim url As Uri = New Uri(codeBase)
            Return url.LocalPath & url.Fragment
        End Function

        'builds the license key from the selected parts
        Friend Shared Function BuildLicenseKey(i0 As Boolean, i1 As Boolean, i2 As Boolean, i3 As Boolean, i4 As Boolean, i5 As Boolean, i6 As Boolean) As String
            ' The whole build runs under LockObject. The Returns inside SyncLock still release the
            ' lock.
            SyncLock LockObject

                ' With i6 set and a cached key of at least 29 characters, the groups come from
                ' that key. 29 is the end of FormatLicenseKey's last slice, characters 25 to 28,
                ' so a shorter cache falls through to a full build.
                If i6 AndAlso CachedLicenseKey IsNot Nothing AndAlso CachedLicenseKey.Length >= 29 Then Return FormatLicenseKey(CachedLicenseKey, i0, i1, i2, i3, i4, i5)


                Dim result As String = ""
                ' Prefix group: with i4 set it comes from GetPrefixSeed; otherwise it is a fixed
                ' resource string.
                If i4 Then
                    ' Unicode.GetBytes yields UTF-16 little-endian bytes, so every group depends
                    ' on that encoding; switching encodings would change every key. Across both
                    ' builders the hash bytes used go up to index 15, so ComputeHash must return
                    ' at least 16 bytes.
                    Dim s2 As Byte() = CryptoFactory.ResourceLookup.ComputeHash(System.Text.Encoding.Unicode.GetBytes(GetPrefixSeed()))
                    ' Each group is two hash bytes formatted with the same format string. Seeded
                    ' groups always take bytes 3 and 11, so only the seed tells them apart.
                    result = s2(3).ToString(CryptoFactory.ResourceLookup.GetString(2128))
                    result &= s2(11).ToString(CryptoFactory.ResourceLookup.GetString(2128)) & CryptoFactory.ResourceLookup.GetString(462)
                Else
                    ' No separator is added after this constant, unlike the seeded branch, which
                    ' appends resource 462.
                    result = CryptoFactory.ResourceLookup.GetString(2136)
                End If

                ' With i0 off, the group is chained: it hashes the text built so far, so it
                ' changes whenever the prefix changes.
                If i0 Then
                    Dim s2 As Byte() = CryptoFactory.ResourceLookup.ComputeHash(System.Text.Encoding.Unicode.GetBytes(GetSeed1()))
                    result &= s2(3).ToString(CryptoFactory.ResourceLookup.GetString(2128))
                    result &= s2(11).ToString(CryptoFactory.ResourceLookup.GetString(2128)) & CryptoFactory.ResourceLookup.GetString(462)

                Else

                    ' The chained hash covers everything appended up to this point. Each disabled
                    ' position uses its own byte pair: 6 and 7 here, then 15 and 7, 2 and 14, 1
                    ' and 9, and finally 6 and 8.
                    Dim s2 As Byte() = CryptoFactory.ResourceLookup.ComputeHash(System.Text.Encoding.Unicode.GetBytes(result))
                    result &= s2(6).ToString(CryptoFactory.ResourceLookup.GetString(2128))
                    result &= s2(7).ToString(CryptoFactory.ResourceLookup.GetString(2128)) & CryptoFactory.ResourceLookup.GetString(462)

                End If

                ' Same pattern for the second group, with GetSeed2 and chained bytes 15 and 7.
                If i1 Then
                    Dim s2 As Byte() = CryptoFactory.ResourceLookup.ComputeHash(System.Text.Encoding.Unicode.GetBytes(GetSeed2()))
                    result &= s2(3).ToString(CryptoFactory.ResourceLookup.GetString(2128))
                    result &= s2(11).ToString(CryptoFactory.ResourceLookup.GetString(2128)) & CryptoFactory.ResourceLookup.GetString(462)

                Else

                    Dim s2 As Byte() = CryptoFactory.ResourceLookup.ComputeHash(System.Text.Encoding.Unicode.GetBytes(result))
                    result &= s2(15).ToString(CryptoFactory.ResourceLookup.GetString(2128))
                    result &= s2(7).ToString(CryptoFactory.ResourceLookup.GetString(2128)) & CryptoFactory.ResourceLookup.GetString(462)

                End If

                ' Third group: GetSeed3 or chained bytes 2 and 14.
                If i2 Then
                    Dim s2 As Byte() = CryptoFactory.ResourceLookup.ComputeHash(System.Text.Encoding.Unicode.GetBytes(GetSeed3()))
                    result &= s2(3).ToString(CryptoFactory.ResourceLookup.GetString(2128))
                    result &= s2(11).ToString(CryptoFactory.ResourceLookup.GetString(2128)) & CryptoFactory.ResourceLookup.GetString(462)

                Else

                    Dim s2 As Byte() = CryptoFactory.ResourceLookup.ComputeHash(System.Text.Encoding.Unicode.GetBytes(result))
                    result &= s2(2).ToString(CryptoFactory.ResourceLookup.GetString(2128))
                    result &= s2(14).ToString(CryptoFactory.ResourceLookup.GetString(2128)) & CryptoFactory.ResourceLookup.GetString(462)

                End If

                ' Fourth group: GetSeed4 or chained bytes 1 and 9; this is the only place the
                ' alternate builder differs in the assembly steps.
                If i3 Then
                    Dim s2 As Byte() = CryptoFactory.ResourceLookup.ComputeHash(System.Text.Encoding.Unicode.GetBytes(GetSeed4()))
                    result &= s2(3).ToString(CryptoFactory.ResourceLookup.GetString(2128))
                    result &= s2(11).ToString(CryptoFactory.ResourceLookup.GetString(2128)) & CryptoFactory.ResourceLookup.GetString(462)

                Else

                    Dim s2 As Byte() = CryptoFactory.ResourceLookup.ComputeHash(System.Text.Encoding.Unicode.GetBytes(result))
                    result &= s2(1).ToString(CryptoFactory.ResourceLookup.GetString(2128))
                    result &= s2(9).ToString(CryptoFactory.ResourceLookup.GetString(2128)) & CryptoFactory.ResourceLookup.GetString(462)

                End If

                ' Final group: neither branch appends a separator, so the key ends with this
                ' group's characters.
                If i5 Then
                    Dim s2 As Byte() = CryptoFactory.ResourceLookup.ComputeHash(System.Text.Encoding.Unicode.GetBytes(GetSeed5()))
                    result &= s2(3).ToString(CryptoFactory.ResourceLookup.GetString(2128))
                    result &= s2(11).ToString(CryptoFactory.ResourceLookup.GetString(2128))

                Else
                    Dim s2 As Byte() = CryptoFactory.ResourceLookup.ComputeHash(System.Text.Encoding.Unicode.GetBytes(result))
                    result &= s2(6).ToString(CryptoFactory.ResourceLookup.GetString(2128))
                    result &= s2(8).ToString(CryptoFactory.ResourceLookup.GetString(2128))

                End If

                ' With every flag set, the result is the prefix group and five more groups, each
                ' group followed by the separator except the last.
                Return result

            End SyncLock

        End Function

        'gets the key tag.
        Friend Shared Function GetKeyTag() As String
            Return CryptoFactory.ResourceLookup.GetString(632)
        End Function

        'gets the key mode.
        Friend Shared Function GetKeyMode() As String
            ' BuildLicenseKeyByMode compares this value with resource 2158 to decide which builder
            ' runs.
            Return CryptoFactory.ResourceLookup.GetString(2150)
        End Function

        'builds the license key with the method that the key mode selects
        Friend Shared Function BuildLicenseKeyByMode(ifr As Boolean, csr As Boolean, etdr As Boolean, dur As Boolean, sfwd As Boolean, hotf As Boolean) As String

            ' i6 is always passed as True, so a cached key of sufficient length is always reused
            ' through FormatLicenseKey.
            If GetKeyMode() = CryptoFactory.ResourceLookup.GetString(2158) Then
                ' Arguments map by position: ifr, csr, etdr and dur to i0 through i3, sfwd to i4
                ' (the prefix) and hotf to i5 (the last group).
                Return BuildAlternateLicenseKey(ifr, csr, etdr, dur, sfwd, hotf, True)
            Else
                Return BuildLicenseKey(ifr, csr, etdr, dur, sfwd, hotf, True)
            End If

        End Function

        'builds the alternate license key from the selected parts
        Friend Shared Function BuildAlternateLicenseKey(i0 As Boolean, i1 As Boolean, i2 As Boolean, i3 As Boolean, i4 As Boolean, i5 As Boolean, i6 As Boolean) As String
            ' Identical to BuildLicenseKey except that it reads CachedLicenseKeyAlt and seeds the
            ' fourth group with GetAlternateSeed4. A change to the group layout or byte choices in
            ' one builder must be made in both, and in FormatLicenseKey, or the keys stop lining
            ' up.
            SyncLock LockObject

                If i6 AndAlso CachedLicenseKeyAlt IsNot Nothing AndAlso CachedLicenseKeyAlt.Length >= 29 Then Return FormatLicenseKey(CachedLicenseKeyAlt, i0, i1, i2, i3, i4, i5)


                Dim result As String = ""
                If i4 Then
                    Dim s2 As Byte() = CryptoFactory.ResourceLookup.ComputeHash(System.Text.Encoding.Unicode.GetBytes(GetPrefixSeed()))
                    result = s2(3).ToString(CryptoFactory.ResourceLookup.GetString(2128))
                    result &= s2(11).ToString(CryptoFactory.ResourceLookup.GetString(2128)) & CryptoFactory.ResourceLookup.GetString(462)
                Else
                    result = CryptoFactory.ResourceLookup.GetString(2136)
                End If

                If i0 Then
                    Dim s2 As Byte() = CryptoFactory.ResourceLookup.ComputeHash(System.Text.Encoding.Unicode.GetBytes(GetSeed1()))
                    result &= s2(3).ToString(CryptoFactory.ResourceLookup.GetString(2128))
                    result &= s2(11).ToString(CryptoFactory.ResourceLookup.GetString(2128)) & CryptoFactory.ResourceLookup.GetString(462)

                Else

                    Dim s2 As Byte() = CryptoFactory.ResourceLookup.ComputeHash(System.Text.Encoding.Unicode.GetBytes(result))
                    result &= s2(6).ToString(CryptoFactory.ResourceLookup.GetString(2128))
                    result &= s2(7).ToString(CryptoFactory.ResourceLookup.GetString(2128)) & CryptoFactory.ResourceLookup.GetString(462)

                End If

                If i1 Then
                    Dim s2 As Byte() = CryptoFactory.ResourceLookup.ComputeHash(System.Text.Encoding.Unicode.GetBytes(GetSeed2()))
                    result &= s2(3).ToString(CryptoFactory.ResourceLookup.GetString(2128))
                    result &= s2(11).ToString(CryptoFactory.ResourceLookup.GetString(2128)) & CryptoFactory.ResourceLookup.GetString(462)

                Else

                    Dim s2 As Byte() = CryptoFactory.ResourceLookup.ComputeHash(System.Text.Encoding.Unicode.GetBytes(result))
                    result &= s2(15).ToString(CryptoFactory.ResourceLookup.GetString(2128))
                    result &= s2(7).ToString(CryptoFactory.ResourceLookup.GetString(2128)) & CryptoFactory.ResourceLookup.GetString(462)

                End If

                If i2 Then
                    Dim s2 As Byte() = CryptoFactory.ResourceLookup.ComputeHash(System.Text.Encoding.Unicode.GetBytes(GetSeed3()))
                    result &= s2(3).ToString(CryptoFactory.ResourceLookup.GetString(2128))
                    result &= s2(11).ToString(CryptoFactory.ResourceLookup.GetString(2128)) & CryptoFactory.ResourceLookup.GetString(462)

                Else

                    Dim s2 As Byte() = CryptoFactory.ResourceLookup.ComputeHash(System.Text.Encoding.Unicode.GetBytes(result))
                    result &= s2(2).ToString(CryptoFactory.ResourceLookup.GetString(2128))
                    result &= s2(14).ToString(CryptoFactory.ResourceLookup.GetString(2128)) & CryptoFactory.ResourceLookup.GetString(462)

                End If

                If i3 Then
                    ' The only seed that differs from BuildLicenseKey.
                    Dim s2 As Byte() = CryptoFactory.ResourceLookup.ComputeHash(System.Text.Encoding.Unicode.GetBytes(GetAlternateSeed4()))
                    result &= s2(3).ToString(CryptoFactory.ResourceLookup.GetString(2128))
                    result &= s2(11).ToString(CryptoFactory.ResourceLookup.GetString(2128)) & CryptoFactory.ResourceLookup.GetString(462)

                Else

                    Dim s2 As Byte() = CryptoFactory.ResourceLookup.ComputeHash(System.Text.Encoding.Unicode.GetBytes(result))
                    result &= s2(1).ToString(CryptoFactory.ResourceLookup.GetString(2128))
                    result &= s2(9).ToString(CryptoFactory.ResourceLookup.GetString(2128)) & CryptoFactory.ResourceLookup.GetString(462)

                End If

                If i5 Then
                    Dim s2 As Byte() = CryptoFactory.ResourceLookup.ComputeHash(System.Text.Encoding.Unicode.GetBytes(GetSeed5()))
                    result &= s2(3).ToString(CryptoFactory.ResourceLookup.GetString(2128))
                    result &= s2(11).ToString(CryptoFactory.ResourceLookup.GetString(2128))

                Else
                    Dim s2 As Byte() = CryptoFactory.ResourceLookup.ComputeHash(System.Text.Encoding.Unicode.GetBytes(result))
                    result &= s2(6).ToString(CryptoFactory.ResourceLookup.GetString(2128))
                    result &= s2(8).ToString(CryptoFactory.ResourceLookup.GetString(2128))

                End If

                Return result

            End SyncLock

        End Function

        ''' <summary>
        ''' Rebuilds a key from an existing key s: enabled groups are copied from s, and disabled
        ''' groups are recomputed with the same chained hashing and byte pairs the builders use. A
        ''' copied group is taken as is, whichever seed produced it. When e5 is set, s must be at
        ''' least 29 characters or Substring throws.
        ''' </summary>
        Friend Shared Function FormatLicenseKey(s As String, e0 As Boolean, e1 As Boolean, e2 As Boolean, e3 As Boolean, e4 As Boolean, e5 As Boolean) As String

            Dim result As String = ""
            If e4 Then
                ' The slices at 0, 5, 10, 15, 20 and 25 assume four characters per group, each
                ' followed by a one-character separator that is skipped.
                result = s.Substring(0, 4) & CryptoFactory.ResourceLookup.GetString(462)

            Else
                result = CryptoFactory.ResourceLookup.GetString(2136)

            End If

            If e0 Then
                result &= s.Substring(5, 4) & CryptoFactory.ResourceLookup.GetString(462)

            Else
                ' The chained hash covers the rebuilt text, not s, so a disabled group matches the
                ' builders' output only when the groups before it match too.
                Dim s2 As Byte() = CryptoFactory.ResourceLookup.ComputeHash(System.Text.Encoding.Unicode.GetBytes(result))
                result &= s2(6).ToString(CryptoFactory.ResourceLookup.GetString(2128))
                result &= s2(7).ToString(CryptoFactory.ResourceLookup.GetString(2128)) & CryptoFactory.ResourceLookup.GetString(462)

            End If

            If e1 Then
                result &= s.Substring(10, 4) & CryptoFactory.ResourceLookup.GetString(462)

            Else
                Dim s2 As Byte() = CryptoFactory.ResourceLookup.ComputeHash(System.Text.Encoding.Unicode.GetBytes(result))
                result &= s2(15).ToString(CryptoFactory.ResourceLookup.GetString(2128))
                result &= s2(7).ToString(CryptoFactory.ResourceLookup.GetString(2128)) & CryptoFactory.ResourceLookup.GetString(462)

            End If

            If e2 Then
                result &= s.Substring(15, 4) & CryptoFactory.ResourceLookup.GetString(462)

            Else
                Dim s2 As Byte() = CryptoFactory.ResourceLookup.ComputeHash(System.Text.Encoding.Unicode.GetBytes(result))
                result &= s2(2).ToString(CryptoFactory.ResourceLookup.GetString(2128))
                result &= s2(14).ToString(CryptoFactory.ResourceLookup.GetString(2128)) & CryptoFactory.ResourceLookup.GetString(462)

            End If

            If e3 Then
                result &= s.Substring(20, 4) & CryptoFactory.ResourceLookup.GetString(462)

            Else
                Dim s2 As Byte() = CryptoFactory.ResourceLookup.ComputeHash(System.Text.Encoding.Unicode.GetBytes(result))
                result &= s2(1).ToString(CryptoFactory.ResourceLookup.GetString(2128))
                result &= s2(9).ToString(CryptoFactory.ResourceLookup.GetString(2128)) & CryptoFactory.ResourceLookup.GetString(462)

            End If

            If e5 Then
                ' The last slice covers characters 25 to 28 and, like the builders' final group,
                ' gets no separator.
                result &= s.Substring(25, 4)

            Else
                Dim s2 As Byte() = CryptoFactory.ResourceLookup.ComputeHash(System.Text.Encoding.Unicode.GetBytes(result))
                result &= s2(6).ToString(CryptoFactory.ResourceLookup.GetString(2128))
                result &= s2(8).ToString(CryptoFactory.ResourceLookup.GetString(2128))

            End If

            Return result

        End Function

    End Class
End Namespace
