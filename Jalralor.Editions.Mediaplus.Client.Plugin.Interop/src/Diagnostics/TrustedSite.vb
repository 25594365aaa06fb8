' Decides whether a URL is listed as trusted by reading the Internet Settings ZoneMap keys of the
' Windows registry, under both the current user and local machine hives and in both the plain and
' the Policies locations. IsUrlInTrustedSiteList parses the URL and chooses the IP or DNS path
' from the host type. It then calls CheckForIpUrlType or CheckForDnsUrlType once per location
' until one returns True. The IP path scans every subkey of Ranges through CheckForIpSubKey, while
' the DNS path walks the Domains or EscDomains tree through CheckForDnsSubKey, which trims the
' matched key name off the host, and accepts the scheme through CheckForScheme. Every method
' writes a BEGIN/END trace with indentation and wraps unexpected errors into
' WindowsApplicationException with its own error number, while exceptions already wrapped pass
' through unchanged.
Imports System.Runtime.InteropServices
Imports System.Reflection
Imports Jalralor.Editions.Common.Exceptions
Imports Microsoft
Imports Microsoft.Win32
Imports System.IO
Imports System.Xml.Serialization

Namespace Diagnostics

    ''' <summary>
    ''' Holds only shared members and keeps no state between calls, so every check reads the
    ''' registry afresh.
    ''' </summary>
    Friend NotInheritable Class TrustedSite

#Region "Private enumerations"

        ''' <summary>
        ''' Error Number
        ''' </summary>
        ''' <remarks>
        ''' Range : 2 000 000 to 2 999 999
        ''' </remarks>
        Private Enum enuExceptionNumber
            '-- Diagnostics path
            IsUrlInTrustedSiteList_Error = 2000006
            ''' <summary>
            ''' Each private check has its own number, so the ErrorNumber on a wrapped exception
            ''' shows which method first caught the failure.
            ''' </summary>
            CheckForDnsUrlType_Error = 2000007
            CheckForIpUrlType_Error = 2000008
            CheckForIpSubKey_Error = 2000009
            CheckForDnsSubKey_Error = 2000010
            CheckForScheme_Error = 2000011
        End Enum

#End Region

#Region "Friend functions"

#Region "Other functions"

        ''' <summary>
        ''' Is the URL in TrustedSite list ?
        ''' </summary>
        ''' <param name="url">The uri of the page to check</param>
        ''' <returns>True : It's in the list - False : we can't validate that it's in the list</returns>
        ''' <remarks></remarks>
        Friend Shared Function IsUrlInTrustedSiteList(ByVal url As String) As Boolean

            ' Every exit path, including each Return and each Catch, must call Trace.Unindent
            ' exactly once to balance this Indent, which is why the END lines are repeated
            ' throughout the method.
            Trace.WriteLine(String.Format("BEGIN : {0} : {1}", GetType(TrustedSite).ToString, MethodBase.GetCurrentMethod.ToString))
            Trace.Indent()

            Trace.TraceInformation(String.Format("Parameter {0} : {1}", "url", url))

            Dim bResult As Boolean = False

            Try
                ' A relative or malformed string makes the Uri constructor throw, and that
                ' exception is reported through the general Catch as IsUrlInTrustedSiteList_Error.
                Dim iurl As New Uri(url)

                'The url can be an IP or a DNS - we will check for the correct type
                Select Case iurl.HostNameType
                    ' Only IPv4 hosts take this path, and the four lookups run in this order:
                    ' user, machine, user policies, machine policies; the first True skips the
                    ' rest.
                    Case UriHostNameType.IPv4

                        '1st step - with the current user hive
                        bResult = CheckForIpUrlType(iurl, True, False)
                        If bResult = False Then
                            '2nd step - with the Local Machine hive
                            bResult = CheckForIpUrlType(iurl, False, False)
                        End If

                        If bResult = False Then
                            '3rd step - with the current user hive - policies
                            bResult = CheckForIpUrlType(iurl, True, True)
                        End If

                        If bResult = False Then
                            '4th step - with the Local Machine hive - policies
                            bResult = CheckForIpUrlType(iurl, False, True)
                        End If

                        Trace.TraceInformation(String.Format("Returned value : {0}", bResult))

                        Trace.Unindent()
                        Trace.WriteLine(String.Format("END : {0} : {1}", GetType(TrustedSite).ToString, MethodBase.GetCurrentMethod.ToString))

                        Return bResult

                    ' Eight lookups alternate Domains and EscDomains across the same four
                    ' locations; the first two rely on the optional defaults of
                    ' CheckForDnsUrlType, which are the current user and the non-policy path.
                    Case UriHostNameType.Dns

                        '1st step - with the current user hive and a classic check "Domains" key
                        bResult = CheckForDnsUrlType(iurl, "Domains")

                        If bResult = False Then
                            '2nd step - with the current user hive and a classic check for the "EscDomains" key
                            bResult = CheckForDnsUrlType(iurl, "EscDomains")
                        End If

                        If bResult = False Then
                            '3rd step - with the Local Machine hive and a classic check "Domains" key
                            bResult = CheckForDnsUrlType(iurl, "Domains", False, False)
                        End If

                        If bResult = False Then
                            '4th step - with the Local Machine hive and a classic check for the "EscDomains" key
                            bResult = CheckForDnsUrlType(iurl, "EscDomains", False, False)
                        End If

                        If bResult = False Then
                            '5th step - with the current user hive and the policies "Domains" key
                            bResult = CheckForDnsUrlType(iurl, "Domains", True, True)
                        End If

                        If bResult = False Then
                            '6th step - with the current user hive and the policies "EscDomains" key
                            bResult = CheckForDnsUrlType(iurl, "EscDomains", True, True)
                        End If

                        If bResult = False Then
                            '7th step - with the Local Machine hive and the policies "Domains" key
                            bResult = CheckForDnsUrlType(iurl, "Domains", False, True)
                        End If

                        If bResult = False Then
                            '8th step - with the Local Machine hive and the policies "EscDomains" key
                            bResult = CheckForDnsUrlType(iurl, "EscDomains", False, True)
                        End If

                        Trace.TraceInformation(String.Format("Returned value : {0}", bResult))

                        Trace.Unindent()
                        Trace.WriteLine(String.Format("END : {0} : {1}", GetType(TrustedSite).ToString, MethodBase.GetCurrentMethod.ToString))

                        Return bResult

                    ' IPv6, Basic and Unknown host types are never looked up in the registry and
                    ' always give False.
                    Case Else
                        Trace.TraceInformation(String.Format("Returned value : {0}", False))
                        Trace.Unindent()
                        Trace.WriteLine(String.Format("END : {0} : {1}", GetType(TrustedSite).ToString, MethodBase.GetCurrentMethod.ToString))

                        Return False
                End Select


            Catch ex As WindowsApplicationException
                ' Exceptions already wrapped by a helper are rethrown as they are, so the helper's
                ' error number and Data entries survive; only the trace indentation is unwound
                ' here.
                Trace.Unindent()
                Trace.WriteLine(String.Format("END : {0} : {1}", GetType(TrustedSite).ToString, MethodBase.GetCurrentMethod.ToString))
                Throw

            Catch ex As Exception
                ' Any other failure, for example a bad URL string, is wrapped with the original
                ' url kept in Data for diagnosis.
                Dim exNew As New WindowsApplicationException("Une erreur est survenue durant la vérification du site de confiance", ex)
                exNew.Data.Add("url", url)
                exNew.ErrorNumber = enuExceptionNumber.IsUrlInTrustedSiteList_Error
                Trace.TraceError("Error : " & exNew.ToString())
                Trace.Unindent()
                Trace.WriteLine(String.Format("END : {0} : {1}", GetType(TrustedSite).ToString, MethodBase.GetCurrentMethod.ToString))
                Throw exNew
            End Try

        End Function

#End Region

#End Region

#Region "Private functions"

        ''' <summary>
        ''' Opens ZoneMap\NameDomain under the chosen hive and matches the host on two levels: first
        ''' a domain key whose name equals the host or ends it after a dot, then one child key
        ''' matching the remaining prefix. For example, UserKey False and CheckInPolicies True with
        ''' "EscDomains" read HKLM\Software\Policies\Microsoft\Windows\CurrentVersion\Internet
        ''' Settings\ZoneMap\EscDomains.
        ''' </summary>
        Private Shared Function CheckForDnsUrlType(ByVal url As Uri, Optional ByVal NameDomain As String = "Domains", Optional ByVal UserKey As Boolean = True, Optional ByVal CheckInPolicies As Boolean = False) As Boolean

            Dim RkRangeType As RegistryKey = Nothing
            Dim rkCurent As RegistryKey = Nothing
            Dim sUrlHost As String
            Dim sSuffix As String = ""

            Trace.WriteLine(String.Format("BEGIN : {0} : {1}", GetType(TrustedSite).ToString, MethodBase.GetCurrentMethod.ToString))
            Trace.Indent()

            Trace.TraceInformation(String.Format("Parameter {0} : {1}", "url", url.AbsoluteUri))

            Try

                'Check the key registry to watch.

                If CheckInPolicies = True Then
                    ' The suffix goes between "Software\" and "Microsoft", so one path template
                    ' serves both the plain layout and the Policies layout.
                    sSuffix = "Policies\"
                End If

                If UserKey = True Then
                    RkRangeType = Registry.CurrentUser.OpenSubKey("Software\" & sSuffix & "Microsoft\Windows\CurrentVersion\Internet Settings\ZoneMap\" & NameDomain, False)
                Else
                    RkRangeType = Registry.LocalMachine.OpenSubKey("Software\" & sSuffix & "Microsoft\Windows\CurrentVersion\Internet Settings\ZoneMap\" & NameDomain, False)
                End If

                ' A missing key only means nothing is configured at this location, so it gives
                ' False rather than an error, and the caller moves on to the next location.
                If RkRangeType Is Nothing = True Then
                    Trace.TraceInformation(String.Format("Returned value : {0}", False))
                    Trace.Unindent()
                    Trace.WriteLine(String.Format("END : {0} : {1}", GetType(TrustedSite).ToString, MethodBase.GetCurrentMethod.ToString))

                    Return False
                End If

                sUrlHost = url.Host

                'First look for the root DNS key matching the end of the host name
                rkCurent = CheckForDnsSubKey(RkRangeType, sUrlHost)

                'If no root key matches, we return false
                If rkCurent Is Nothing = True Then
                    Trace.TraceInformation(String.Format("Returned value : {0}", False))
                    Trace.Unindent()
                    Trace.WriteLine(String.Format("END : {0} : {1}", GetType(TrustedSite).ToString, MethodBase.GetCurrentMethod.ToString))

                    Return False
                Else
                    'We are in a root DNS key. We must have the check for the scheme at this level
                    If CheckForScheme(rkCurent, url.Scheme.ToLower) = True Then
                        Trace.TraceInformation(String.Format("Returned value : {0}", True))
                        Trace.Unindent()
                        Trace.WriteLine(String.Format("END : {0} : {1}", GetType(TrustedSite).ToString, MethodBase.GetCurrentMethod.ToString))

                        Return True
                    End If
                End If


                'if the load key has a subkey, we look for it
                If rkCurent.SubKeyCount > 0 Then
                    ' The parent handle is closed as soon as the child lookup returns, because
                    ' rkCurent is reassigned and the Finally block only closes the newest handle.
                    Dim rkDomain As RegistryKey = rkCurent
                    ' The remaining prefix is matched the same way. For example, "a.www" matches a
                    ' child key "www", and an empty prefix left by an exact domain match finds no
                    ' child.
                    rkCurent = CheckForDnsSubKey(rkDomain, sUrlHost)
                    rkDomain.Close()
                End If

                'If no sub key matches, we return false
                If rkCurent Is Nothing = True Then
                    Trace.TraceInformation(String.Format("Returned value : {0}", False))
                    Trace.Unindent()
                    Trace.WriteLine(String.Format("END : {0} : {1}", GetType(TrustedSite).ToString, MethodBase.GetCurrentMethod.ToString))

                    Return False
                End If

                'We have the key. Let's check the schemes available
                Dim bresult As Boolean
                ' The result now depends only on the scheme values of the matched child key.
                bresult = CheckForScheme(rkCurent, url.Scheme.ToLower)
                Trace.TraceInformation(String.Format("Returned value : {0}", bresult))
                Trace.Unindent()
                Trace.WriteLine(String.Format("END : {0} : {1}", GetType(TrustedSite).ToString, MethodBase.GetCurrentMethod.ToString))

                Return bresult

            Catch ex As WindowsApplicationException
                ' A helper has already wrapped this error, so it is rethrown without adding a
                ' second layer.
                Trace.Unindent()
                Trace.WriteLine(String.Format("END : {0} : {1}", GetType(TrustedSite).ToString, MethodBase.GetCurrentMethod.ToString))
                Throw

            Catch ex As Exception
                Dim exNew As New WindowsApplicationException("Une erreur est survenue durant la vérification du site de confiance pour une uri de type DNS", ex)
                exNew.Data.Add("url", url.AbsoluteUri)
                exNew.ErrorNumber = enuExceptionNumber.CheckForDnsUrlType_Error
                Trace.TraceError("Error : " & exNew.ToString())
                Trace.Unindent()
                Trace.WriteLine(String.Format("END : {0} : {1}", GetType(TrustedSite).ToString, MethodBase.GetCurrentMethod.ToString))
                Throw exNew

            Finally
                ' Runs on every path, including the early Returns, so no registry handle opened
                ' here stays open.
                If RkRangeType IsNot Nothing Then RkRangeType.Close()
                If rkCurent IsNot Nothing Then rkCurent.Close()

            End Try

        End Function

        ''' <summary>
        ''' Opens ZoneMap\Ranges under the chosen hive (with "Policies\" inserted the same way as in
        ''' the DNS lookup) and returns True as soon as any subkey describes the URL's host with an
        ''' accepted scheme.
        ''' </summary>
        Private Shared Function CheckForIpUrlType(ByVal url As Uri, Optional ByVal UserKey As Boolean = True, Optional ByVal CheckInPolicies As Boolean = False) As Boolean

            Dim RkRangeType As RegistryKey = Nothing
            Dim sSubKeyName As String
            Dim sSuffix As String = ""

            Trace.WriteLine(String.Format("BEGIN : {0} : {1}", GetType(TrustedSite).ToString, MethodBase.GetCurrentMethod.ToString))
            Trace.Indent()

            Trace.TraceInformation(String.Format("Parameter {0} : {1}", "url", url.AbsoluteUri))

            Try
                'Check the key registry to watch
                If CheckInPolicies = True Then
                    sSuffix = "Policies\"
                End If

                If UserKey = True Then
                    RkRangeType = Registry.CurrentUser.OpenSubKey("Software\" & sSuffix & "Microsoft\Windows\CurrentVersion\Internet Settings\ZoneMap\Ranges", False)
                Else
                    RkRangeType = Registry.LocalMachine.OpenSubKey("Software\" & sSuffix & "Microsoft\Windows\CurrentVersion\Internet Settings\ZoneMap\Ranges", False)
                End If

                ' Without a Ranges key nothing is configured at this location, so the result is
                ' False rather than an error.
                If RkRangeType Is Nothing = True Then
                    Trace.TraceInformation(String.Format("Returned value : {0}", False))
                    Trace.Unindent()
                    Trace.WriteLine(String.Format("END : {0} : {1}", GetType(TrustedSite).ToString, MethodBase.GetCurrentMethod.ToString))

                    Return False
                End If

                ' Subkeys are tried in the order GetSubKeyNames returns them; the first match ends
                ' the loop, otherwise every range is examined.
                For Each sSubKeyName In RkRangeType.GetSubKeyNames
                    If CheckForIpSubKey(RkRangeType, sSubKeyName, url) = True Then
                        Trace.TraceInformation(String.Format("Returned value : {0}", True))
                        Trace.Unindent()
                        Trace.WriteLine(String.Format("END : {0} : {1}", GetType(TrustedSite).ToString, MethodBase.GetCurrentMethod.ToString))

                        Return True
                    End If
                Next

                Trace.TraceInformation(String.Format("Returned value : {0}", False))
                Trace.Unindent()
                Trace.WriteLine(String.Format("END : {0} : {1}", GetType(TrustedSite).ToString, MethodBase.GetCurrentMethod.ToString))
                Return False

            Catch ex As WindowsApplicationException
                Trace.Unindent()
                Trace.WriteLine(String.Format("END : {0} : {1}", GetType(TrustedSite).ToString, MethodBase.GetCurrentMethod.ToString))
                Throw

            Catch ex As Exception
                Dim exNew As New WindowsApplicationException("Une erreur est survenue durant la vérification du site de confiance pour une uri de type IP", ex)
                exNew.Data.Add("url", url.AbsoluteUri)
                exNew.ErrorNumber = enuExceptionNumber.CheckForIpUrlType_Error
                Trace.TraceError("Error : " & exNew.ToString())
                Trace.Unindent()
                Trace.WriteLine(String.Format("END : {0} : {1}", GetType(TrustedSite).ToString, MethodBase.GetCurrentMethod.ToString))
                Throw exNew

            Finally
                ' The Ranges handle is closed here; each subkey is opened and closed inside
                ' CheckForIpSubKey.
                If RkRangeType IsNot Nothing Then RkRangeType.Close()

            End Try


        End Function

        Private Shared Function CheckForIpSubKey(ByVal baseKey As RegistryKey, ByVal subKeyName As String, ByVal url As Uri) As Boolean

            Dim RkCurrentKey As RegistryKey = Nothing

            Trace.WriteLine(String.Format("BEGIN : {0} : {1}", GetType(TrustedSite).ToString, MethodBase.GetCurrentMethod.ToString))
            Trace.Indent()

            Trace.TraceInformation(String.Format("Parameter {0} : {1}", "baseKey", baseKey.Name))
            Trace.TraceInformation(String.Format("Parameter {0} : {1}", "subKeyName", subKeyName))
            Trace.TraceInformation(String.Format("Parameter {0} : {1}", "url", url.AbsoluteUri))

            Try

                RkCurrentKey = baseKey.OpenSubKey(subKeyName)
                ' If ":Range" is absent, GetValue returns Nothing and ToString throws; this is
                ' wrapped as CheckForIpSubKey_Error and ends the whole lookup. A missing scheme or
                ' "*" value converts to 0 through CType, so it counts as not 2.
                If RkCurrentKey.GetValue(":Range").ToString() = url.Host AndAlso _
                 (CType(RkCurrentKey.GetValue(url.Scheme), Integer) = 2 Or _
                 CType(RkCurrentKey.GetValue("*"), Integer) = 2) Then

                    Trace.TraceInformation(String.Format("Returned value : {0}", True))
                    Trace.Unindent()
                    Trace.WriteLine(String.Format("END : {0} : {1}", GetType(TrustedSite).ToString, MethodBase.GetCurrentMethod.ToString))

                    Return True
                End If

                Trace.TraceInformation(String.Format("Returned value : {0}", False))
                Trace.Unindent()
                Trace.WriteLine(String.Format("END : {0} : {1}", GetType(TrustedSite).ToString, MethodBase.GetCurrentMethod.ToString))

                Return False

            Catch ex As WindowsApplicationException
                Trace.Unindent()
                Trace.WriteLine(String.Format("END : {0} : {1}", GetType(TrustedSite).ToString, MethodBase.GetCurrentMethod.ToString))
                Throw

            Catch ex As Exception
                Dim exNew As New WindowsApplicationException("Une erreur est survenue durant la vérification des valeurs contenue dans une clé Range (url type : IP)", ex)
                exNew.Data.Add("baseKey", baseKey.Name)
                exNew.Data.Add("subKeyName", subKeyName)
                exNew.Data.Add("url", url.AbsoluteUri)
                exNew.ErrorNumber = enuExceptionNumber.CheckForIpSubKey_Error
                Trace.TraceError("Error : " & exNew.ToString())
                Trace.Unindent()
                Trace.WriteLine(String.Format("END : {0} : {1}", GetType(TrustedSite).ToString, MethodBase.GetCurrentMethod.ToString))
                Throw exNew

            Finally
                ' Closes the subkey opened above on both the True and False paths and on error.
                If RkCurrentKey IsNot Nothing Then RkCurrentKey.Close()

            End Try

        End Function

        ''' <summary>
        ''' Returns the first child of baseKey whose name equals subKeyName or is a dot-separated
        ''' suffix of it. The child is opened read-only, and the caller owns it and must close it.
        ''' On a match, subKeyName is trimmed in place to the unmatched prefix; when nothing
        ''' matches, it is left unchanged and Nothing is returned.
        ''' </summary>
        Private Shared Function CheckForDnsSubKey(ByVal baseKey As RegistryKey, ByRef subKeyName As String) As RegistryKey

            Dim sKeyName As String = ""
            Dim RkCurrentKey As RegistryKey = Nothing

            Trace.WriteLine(String.Format("BEGIN : {0} : {1}", GetType(TrustedSite).ToString, MethodBase.GetCurrentMethod.ToString))
            Trace.Indent()

            Trace.TraceInformation(String.Format("Parameter {0} : {1}", "baseKey", baseKey.Name))
            Trace.TraceInformation(String.Format("Parameter {0} : {1}", "subKeyName", subKeyName))


            Try
                For Each sKeyName In baseKey.GetSubKeyNames
                    ' Prefixing the key name with "." keeps a key "example.com" from matching
                    ' "notexample.com"; both comparisons ignore case.
                    If subKeyName.Equals(sKeyName, StringComparison.InvariantCultureIgnoreCase) OrElse _
                     subKeyName.EndsWith("." & sKeyName, StringComparison.InvariantCultureIgnoreCase) = True Then
                        'If host name ends with the registry key name, we have a match and we remove the registry key name from the host name

                        subKeyName = subKeyName.Substring(0, subKeyName.Length - sKeyName.Length)
                        If subKeyName.EndsWith(".") Then
                            subKeyName = subKeyName.Remove(subKeyName.Length - 1, 1)
                        End If

                        ' OpenSubKey with only a name opens the key read-only.
                        RkCurrentKey = baseKey.OpenSubKey(sKeyName)

                        Trace.TraceInformation(String.Format("Returned value : {0}", RkCurrentKey.Name))
                        Trace.Unindent()
                        Trace.WriteLine(String.Format("END : {0} : {1}", GetType(TrustedSite).ToString, MethodBase.GetCurrentMethod.ToString))

                        Return RkCurrentKey
                    End If
                Next

            Catch ex As WindowsApplicationException
                Trace.Unindent()
                Trace.WriteLine(String.Format("END : {0} : {1}", GetType(TrustedSite).ToString, MethodBase.GetCurrentMethod.ToString))
                Throw

            Catch ex As Exception
                Dim exNew As New WindowsApplicationException("Une erreur est survenue durant la vérification des valeurs contenue dans une clé de type DNS (url type : DNS)", ex)
                exNew.Data.Add("baseKey", baseKey.Name)
                ' subKeyName may already have been trimmed when the failure happened, so Data can
                ' hold the shortened host rather than the original.
                exNew.Data.Add("subKeyName", subKeyName)
                exNew.Data.Add("sKeyName", sKeyName)
                exNew.ErrorNumber = enuExceptionNumber.CheckForDnsSubKey_Error
                Trace.TraceError("Error : " & exNew.ToString())
                Trace.Unindent()
                Trace.WriteLine(String.Format("END : {0} : {1}", GetType(TrustedSite).ToString, MethodBase.GetCurrentMethod.ToString))
                Throw exNew

            End Try

            ' Reached only when no child name matched, so the caller receives Nothing.
            Trace.TraceInformation(String.Format("Returned value : {0}", "Nothing"))
            Trace.Unindent()
            Trace.WriteLine(String.Format("END : {0} : {1}", GetType(TrustedSite).ToString, MethodBase.GetCurrentMethod.ToString))
            Return Nothing

        End Function

        Private Shared Function CheckForScheme(ByVal key As RegistryKey, ByVal scheme As String) As Boolean

            Dim sValueName As String = ""

            Trace.WriteLine(String.Format("BEGIN : {0} : {1}", GetType(TrustedSite).ToString, MethodBase.GetCurrentMethod.ToString))
            Trace.Indent()

            Trace.TraceInformation(String.Format("Parameter {0} : {1}", "key", key.Name))
            Trace.TraceInformation(String.Format("Parameter {0} : {1}", "scheme", scheme))


            Try

                For Each sValueName In key.GetValueNames
                    If sValueName.ToLower() = "*" Or sValueName.ToLower() = scheme Then
                        ' A value that cannot be converted to Integer, such as non-numeric text,
                        ' makes CType throw, and the error is wrapped as CheckForScheme_Error with
                        ' the failing value name in Data.
                        If CType(key.GetValue(sValueName), Integer) = 2 Then

                            Trace.TraceInformation(String.Format("Returned value : {0}", True))
                            Trace.Unindent()
                            Trace.WriteLine(String.Format("END : {0} : {1}", GetType(TrustedSite).ToString, MethodBase.GetCurrentMethod.ToString))

                            Return True
                        End If
                    End If
                Next


            Catch ex As WindowsApplicationException
                Trace.Unindent()
                Trace.WriteLine(String.Format("END : {0} : {1}", GetType(TrustedSite).ToString, MethodBase.GetCurrentMethod.ToString))
                Throw

            Catch ex As Exception
                Dim exNew As New WindowsApplicationException("Une erreur est survenue durant la vérification des valeurs de schéma autorisé pour contenue dans une clé de type DNS (url type : DNS)", ex)
                exNew.Data.Add("key", key.Name)
                exNew.Data.Add("scheme", scheme)
                exNew.Data.Add("sValueName", sValueName)
                exNew.ErrorNumber = enuExceptionNumber.CheckForScheme_Error
                Trace.TraceError("Error : " & exNew.ToString())
                Trace.Unindent()
                Trace.WriteLine(String.Format("END : {0} : {1}", GetType(TrustedSite).ToString, MethodBase.GetCurrentMethod.ToString))
                Throw exNew

            End Try

            ' No value named "*" or named like the scheme held 2, or the key had no values at all.
            Trace.TraceInformation(String.Format("Returned value : {0}", False))
            Trace.Unindent()
            Trace.WriteLine(String.Format("END : {0} : {1}", GetType(TrustedSite).ToString, MethodBase.GetCurrentMethod.ToString))
            Return False

        End Function

#End Region

    End Class

End Namespace
