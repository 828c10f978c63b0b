' Finds the root URL of a web data service by probing a URL and each of its parent paths over
' HTTP, and records how the service authenticates and which OData or DBGate version it speaks.
' GetPotentialServiceUrls turns a URL into candidate addresses from longest to shortest. The
' probing DiscoverServiceUrl overload downloads each candidate in turn, classifies the responses
' by status code, content type and headers, and picks one of them as the service URL.
' GetODataVersion and its helpers then read the version from headers, from metadata content, or
' from one more $metadata request. Results are kept in a shared dictionary under every candidate
' that led to the discovered service. Culture-name checks, used to prefer service paths that end
' in a culture segment, are memoized in a second dictionary.
Imports System.Globalization
Imports Galtario.Helpers
Imports System.Text

Namespace WebAuth
    Friend NotInheritable Class ServiceUrlDiscoverer
        Private Sub New()
        End Sub

        ''' <summary>
        ''' User agent sent on later probes once a response carrying a DBGate version header has
        ''' arrived for a request that had no user agent of its own.
        ''' </summary>
        Friend Shared Property DefaultUserAgent As String

        ''' <summary>
        ''' Maps each probed candidate URL to the ServiceUrlData discovered for it. Keys are
        ''' compared ordinally and case-sensitively by the default string comparer. Several keys can
        ''' share one instance, and only the key equal to its ServiceUrl is the service root itself.
        ''' </summary>
        Private Shared ReadOnly CachedServiceUrls As New Dictionary(Of String, ServiceUrlData)

        Friend Shared Function GetPotentialServiceUrls(url As Uri) As IList(Of String)
            Dim list As New List(Of String)

            If url Is Nothing Then
                Return list
            End If

            Dim s As String = url.AbsoluteUri
            'length without Query and Fragment:
            Dim l As Integer = s.Length - (If(url.Query Is Nothing, 0, url.Query.Length)) - (If(url.Fragment Is Nothing, 0, url.Fragment.Length))
            If l < s.Length Then
                s = s.Substring(0, l)
            End If
            'url.Segments contains url.LocalPath split into segments preserving the slash character
            Dim segs As String() = url.Segments
            Dim lastSegment As String = segs(segs.Length - 1)
            Dim hasStandardPaths As Boolean = If(lastSegment(0) = "$", True, lastSegment.IndexOf("."c) > 0)
            Dim i = segs.Length - 1
            While i >= 0
                If hasStandardPaths Then
                    hasStandardPaths = False
                Else
                    list.Add(s)
                End If
                ' Trimming happens after the add, so the string left by the final pass, with the
                ' leading slash removed, is never listed, and the root keeps its slash.
                s = s.Substring(0, s.Length - segs(i).Length)
                i -= 1
            End While

            Return list
        End Function

        ''' <summary>
        ''' With exact set, a cache hit counts only when the stored ServiceUrl equals the key,
        ''' meaning the URL is itself a discovered root and not a longer path that led to one.
        ''' Otherwise the string is parsed and resolved through the Uri overload, and a string that
        ''' cannot be parsed yields Nothing.
        ''' </summary>
        Friend Shared Function GetKnownServiceUrl(url As String, exact As Boolean) As ServiceUrlData
            If String.IsNullOrEmpty(url) Then Return Nothing
            If exact Then
                Dim v As ServiceUrlData = Nothing
                Return If(CachedServiceUrls.TryGetValue(url, v) AndAlso v.ServiceUrl = url, v, Nothing)
            Else
                Try
                    Return GetKnownServiceUrl(New Uri(url), exact)
                Catch ex As Exception
                    'url might be malformed, ignore
                    Return Nothing
                End Try
            End If
        End Function

        ''' <summary>
        ''' The loose branch looks up only the first, longest candidate. DiscoverServiceUrl stores
        ''' that key on every discovery it performs, so any URL already probed maps back to its
        ''' service.
        ''' </summary>
        Friend Shared Function GetKnownServiceUrl(url As Uri, exact As Boolean) As ServiceUrlData
            If url Is Nothing Then Return Nothing
            Dim v As ServiceUrlData = Nothing
            If exact Then
                Dim s As String = url.ToString
                Return If(CachedServiceUrls.TryGetValue(s, v) AndAlso v.ServiceUrl = s, v, Nothing)
            Else
                Dim list = GetPotentialServiceUrls(url)
                If list.Count = 0 Then Return Nothing
                Return If(CachedServiceUrls.TryGetValue(list(0), v), v, Nothing)
            End If
        End Function

        Friend Shared Sub DiscoverServiceUrl(url As String, ByRef serviceUrl As String, ByRef statusCode As Integer, ByRef authMethod As HttpAuthenticationMethod, ByRef odataVersion As Integer?, ByRef dbgateVersion As Integer?, log As StringBuilder)
            ' Parsing happens here without a guard, so a malformed string throws instead of
            ' returning quietly.
            DiscoverServiceUrl(New Uri(url), serviceUrl, statusCode, authMethod, odataVersion, dbgateVersion, log)
        End Sub

        Friend Shared Sub DiscoverServiceUrl(url As Uri, ByRef serviceUrl As String, ByRef statusCode As Integer, ByRef authMethod As HttpAuthenticationMethod, ByRef odataVersion As Integer?, ByRef dbgateVersion As Integer?, log As StringBuilder)
            Dim t As ServiceUrlData = Nothing
            DiscoverServiceUrl(url, t, log)
            serviceUrl = t.ServiceUrl
            statusCode = t.StatusCode
            authMethod = t.AuthMethod
            odataVersion = t.ODataVersion
            dbgateVersion = t.DBGateVersion
        End Sub

        Friend Shared Sub DiscoverServiceUrl(url As String, ByRef t As ServiceUrlData, log As StringBuilder)
            DiscoverServiceUrl(New Uri(url), t, log)
        End Sub

        ''' <summary>
        ''' A cache hit on the longest candidate returns the stored data without any network
        ''' request. Otherwise the candidates are probed, and the new data is stored under each
        ''' candidate from the longest down to and including the discovered service URL. Shorter
        ''' parent paths are not stored.
        ''' </summary>
        Friend Shared Sub DiscoverServiceUrl(url As Uri, ByRef t As ServiceUrlData, log As StringBuilder)
            Dim potentialUrls = GetPotentialServiceUrls(url)

            If potentialUrls.Count = 0 Then Return

            If CachedServiceUrls.TryGetValue(potentialUrls(0), t) Then Return

            t = New ServiceUrlData
            With t
                DiscoverServiceUrl(potentialUrls, .ServiceUrl, .StatusCode, .AuthMethod, .ODataVersion, .DBGateVersion, log)
                For Each s In potentialUrls
                    CachedServiceUrls(s) = t
                    If s = t.ServiceUrl Then Return
                Next
            End With
        End Sub

        ''' <summary>
        ''' Probes the candidates longest first and stops early when a response settles the choice;
        ''' otherwise it chooses by a fixed priority after all probes. Each variable remembers the
        ''' latest probe of one kind, so that later responses can be weighed against earlier ones.
        ''' When a log is given, it is cleared first and then receives one line per probe plus a
        ''' summary line.
        ''' </summary>
        Friend Shared Sub DiscoverServiceUrl(potentialUrls As IList(Of String), ByRef serviceUrl As String, ByRef statusCode As Integer, ByRef authMethod As HttpAuthenticationMethod, ByRef odataVersion As Integer?, ByRef dbgateVersion As Integer?, log As StringBuilder)
            If log IsNot Nothing Then log.Clear()
            If potentialUrls.Count = 0 Then Return

            Dim logger As String = Nothing
            If log IsNot Nothing Then
                Dim maxLen As Integer = potentialUrls(0).Length
                ' Column width is the first candidate's length, with a minimum of 45; since the
                ' first candidate is the longest, every URL fits. Placeholders 2 to 6 are the
                ' content type, the authenticate header, the OData version, the location and a
                ' newline.
                logger = "{0,-" + (If(maxLen < 45, 45, maxLen)).ToString(CultureInfo.InvariantCulture) + "} {1,3} {2}{3}{4}{5}{6}"
            End If

            Dim result As DownloadParameters = Nothing
            Dim lastResult As DownloadParameters = Nothing
            Dim okResult As DownloadParameters = Nothing
            Dim redirectResult As DownloadParameters = Nothing
            Dim unauthorizedResult As DownloadParameters = Nothing
            Dim notFoundResult As DownloadParameters = Nothing
            Dim jsonXmlResult As DownloadParameters = Nothing
            Dim odataResult As DownloadParameters = Nothing
            Dim dbgateResult As DownloadParameters = Nothing
            Dim odataCultureResult As DownloadParameters = Nothing
            Dim dbgateCultureResult As DownloadParameters = Nothing
            Dim tempResult As DownloadParameters = Nothing
            ' Reset here and set at most once, by the first login redirect or 401 seen while it is
            ' still None.
            authMethod = HttpAuthenticationMethod.None
            Dim userAgent As String = Nothing

            For Each url In potentialUrls
                tempResult = New DownloadParameters(url, DownloadResult.Contents)
                If Not String.IsNullOrEmpty(userAgent) Then
                    tempResult.UserAgent = userAgent
                End If
                NetHelper.Download(tempResult)
                Select Case tempResult.StatusCode
                    Case 302
                        redirectResult = tempResult
                        ' A 302 to a login page marks forms authentication. The redirect is only
                        ' remembered, and probing continues with the next shorter candidate.
                        If authMethod = HttpAuthenticationMethod.None AndAlso tempResult.IsAuthenticationRedirect Then
                            authMethod = HttpAuthenticationMethod.Forms
                        End If
                    Case 301
                        ' A permanent redirect ends probing only when an earlier login redirect or
                        ' 401 exists, and then that earlier response is used; otherwise the 301 is
                        ' passed over.
                        If redirectResult?.IsAuthenticationRedirect Then
                            result = redirectResult
                            Exit For
                        ElseIf unauthorizedResult IsNot Nothing Then
                            result = unauthorizedResult
                            Exit For
                        End If
                    Case 401
                        unauthorizedResult = tempResult
                        If authMethod = HttpAuthenticationMethod.None Then
                            'probably Windows/Kerberos/NTLM, Basic or OAuth2
                            If tempResult.Authenticate?.IndexOf("NTLM") >= 0 Then
                                authMethod = HttpAuthenticationMethod.Windows
                            ElseIf tempResult.Authenticate?.StartsWith("Basic ", StringComparison.OrdinalIgnoreCase) Then
                                authMethod = HttpAuthenticationMethod.Basic
                            Else
                                authMethod = HttpAuthenticationMethod.OAuth2
                            End If
                        End If
                    Case 403
                        ' A 403 ends probing and reports the previous candidate's response, which
                        ' is one segment longer, or this response when it is the first probe.
                        If lastResult Is Nothing Then
                            result = tempResult
                            Exit For
                        Else
                            result = lastResult
                            Exit For
                        End If
                    Case 404
                        notFoundResult = tempResult
                        ' A 404 ends probing only after both a 200 and an OData or DBGate response
                        ' have been seen; otherwise it is kept as a low-priority fallback.
                        If okResult IsNot Nothing AndAlso (odataResult IsNot Nothing OrElse dbgateResult IsNot Nothing) Then
                            Exit For
                        End If
                    Case 200
                        ' A success that follows a login redirect or a 401 stops probing, and the
                        ' earlier response is reported instead.
                        If redirectResult?.IsAuthenticationRedirect Then
                            result = redirectResult
                            Exit For
                        End If
                        If unauthorizedResult IsNot Nothing Then
                            result = unauthorizedResult
                            Exit For
                        End If
                        'an XML result after an OData Atom result: exit and use it
                        If If(odataResult Is Nothing, False, tempResult.ResponseContentType?.IndexOf("application/xml") >= 0) AndAlso odataResult.ResponseContentType?.IndexOf("application/atom+xml") >= 0 Then
                            odataResult = tempResult
                            result = tempResult
                            Exit For
                        End If
                        'keep JSON or XML result; if an html result arrives after it, exit and use the JSON or XML result
                        If tempResult.ResponseContentType?.IndexOf("json") > 0 OrElse tempResult.ResponseContentType?.IndexOf("xml") > 0 Then
                            jsonXmlResult = tempResult
                        ElseIf tempResult.ResponseContentType?.IndexOf("text/html") >= 0 AndAlso jsonXmlResult IsNot Nothing Then
                            result = jsonXmlResult
                            Exit For
                        End If
                        okResult = tempResult
                End Select

                ' Early exits skip this line and the header checks below, so after the loop
                ' tempResult differs from lastResult exactly when probing stopped early.
                lastResult = tempResult

                'check OData and DBGate headers
                If Not String.IsNullOrEmpty(tempResult.ResponseODataVersion) OrElse Not String.IsNullOrEmpty(tempResult.ResponseDataServiceVersion) OrElse tempResult.ResponseContentType?.IndexOf("odata.") >= 0 OrElse tempResult.ResponseContentType?.IndexOf("application/atom+xml") >= 0 Then
                    If EndsWithCulture(odataResult) Then
                        odataCultureResult = odataResult
                    End If
                    odataResult = tempResult
                ElseIf Not String.IsNullOrEmpty(tempResult.ResponseDBGateVersion) Then
                    If EndsWithCulture(dbgateResult) Then
                        dbgateCultureResult = dbgateResult
                    End If
                    dbgateResult = tempResult
                    If String.IsNullOrEmpty(tempResult.UserAgent) Then
                        userAgent = DefaultUserAgent
                    End If
                End If

                If log IsNot Nothing Then log.AppendFormat(CultureInfo.InvariantCulture, logger, tempResult.Url, tempResult.StatusCode, If(tempResult.StatusCode = 200, tempResult.ResponseContentType, Nothing), tempResult.Authenticate, tempResult.ResponseODataVersion, tempResult.Location, Environment.NewLine)
            Next

            ' When nothing stopped the loop, the choice follows this priority: OData (culture path
            ' first), DBGate (likewise), login redirect, 401, JSON or XML, 404, plain 200, and
            ' finally the last probe.
            If result Is Nothing Then
                If odataResult IsNot Nothing Then
                    result = odataCultureResult
                    If result Is Nothing Then
                        result = odataResult
                    End If
                ElseIf dbgateResult IsNot Nothing Then
                    result = dbgateCultureResult
                    If result Is Nothing Then
                        result = dbgateResult
                    End If
                ElseIf redirectResult?.IsAuthenticationRedirect Then
                    result = redirectResult
                ElseIf unauthorizedResult IsNot Nothing Then
                    result = unauthorizedResult
                ElseIf jsonXmlResult IsNot Nothing Then
                    result = jsonXmlResult
                ElseIf notFoundResult IsNot Nothing Then
                    result = notFoundResult
                ElseIf okResult IsNot Nothing Then
                    result = okResult
                Else
                    result = lastResult
                End If
            ElseIf tempResult IsNot lastResult Then
                ' After an early exit the final probe was not logged inside the loop, so it is
                ' logged here.
                If log IsNot Nothing Then log.AppendFormat(CultureInfo.InvariantCulture, logger, tempResult.Url, tempResult.StatusCode, If(tempResult.StatusCode = 200, tempResult.ResponseContentType, Nothing), tempResult.Authenticate, tempResult.ResponseODataVersion, tempResult.Location, Environment.NewLine)
            End If

            serviceUrl = result.Url.ToString
            statusCode = result.StatusCode
            Dim dataResult As DownloadParameters
            ' Versions come from the OData response if there is one, else from the DBGate one,
            ' whichever response became the service URL. With neither, both versions stay Nothing.
            dataResult = If(odataResult, dbgateResult)
            GetODataVersion(dataResult, odataVersion, dbgateVersion)

            If log IsNot Nothing Then log.AppendFormat(CultureInfo.InvariantCulture, "-> {0} {1}{2}{3}", serviceUrl, authMethod.ToString, If(odataVersion IsNot Nothing, " OData V" + odataVersion.ToString, If(dbgateVersion IsNot Nothing, " DBGate V" + dbgateVersion.ToString, "")), Environment.NewLine)
        End Sub

        ''' <summary>
        ''' Extract the OData version of a service from response headers
        ''' </summary>
        Friend Shared Function GetODataVersionByHeaders(p As DownloadParameters, ByRef odataVersion As Integer?, ByRef dbgateVersion As Integer?) As Boolean
            ' Both outputs are cleared first, and only the first header present is used, in the
            ' order DBGate, OData-Version, DataServiceVersion.
            odataVersion = Nothing
            dbgateVersion = Nothing
            If p Is Nothing Then Return False
            Dim v As Version = Nothing
            If Not String.IsNullOrEmpty(p.ResponseDBGateVersion) Then
                ' Version.TryParse needs at least major.minor, so 2.1 gives 2. An unparsable value
                ' leaves dbgateVersion Nothing, yet the function still returns True.
                If Version.TryParse(p.ResponseDBGateVersion, v) Then
                    dbgateVersion = v.Major
                End If
            ElseIf Not String.IsNullOrEmpty(p.ResponseODataVersion) Then
                ' Semicolons are stripped so that a value such as 4.0; parses; any value that
                ' still fails to parse counts as 4.
                If Version.TryParse(p.ResponseODataVersion.Replace(";", ""), v) Then
                    odataVersion = v.Major
                Else
                    odataVersion = 4
                End If
            ElseIf Not String.IsNullOrEmpty(p.ResponseDataServiceVersion) Then
                ' The older DataServiceVersion header alone is read as version 3 without parsing
                ' its value.
                odataVersion = 3
            Else
                Return False
            End If
            Return True
        End Function

        ''' <summary>
        ''' Try to extract the ODataVersion from the contents of metadata.
        ''' </summary>
        ''' <returns>True if successful, False otherwise</returns>
        Friend Shared Function GetODataVersionByContents(p As DownloadParameters, ByRef odataVersion As Integer?) As Boolean
            If p Is Nothing Then
                Return False
            End If
            ' Only a 200 whose actual URL contains /$metadata after position 0, and whose body has
            ' an edmx element after its first character, counts. A DataServiceVersion attribute
            ' then means version 3, and its absence means version 4. On False, odataVersion is
            ' left as it was.
            If p.StatusCode = 200 AndAlso Not String.IsNullOrEmpty(p.Content) AndAlso p.ActualUrl?.IndexOf("/$metadata", StringComparison.Ordinal) > 0 Then
                If p.Content.IndexOf("<edmx", StringComparison.OrdinalIgnoreCase) > 0 Then
                    Dim pos As Integer = p.Content.IndexOf("DataServiceVersion=", StringComparison.Ordinal)
                    odataVersion = If(pos > 0, 3, 4)
                    Return True
                End If
            End If
            Return False
        End Function

        ''' <summary>
        ''' Determine target OData Version 
        ''' </summary>
        Friend Shared Function GetODataVersion(p As DownloadParameters, ByRef odataVersion As Integer?, ByRef dbgateVersion As Integer?) As Boolean
            odataVersion = Nothing
            dbgateVersion = Nothing

            If p Is Nothing Then
                Return False
            End If

            ' Check headers, then contents; otherwise request $metadata to get odata version
            If GetODataVersionByHeaders(p, odataVersion, dbgateVersion) Then Return True

            If GetODataVersionByContents(p, odataVersion) Then Return True

            Dim uri As String = p.Url.ToString + "$metadata"
            Dim pm As New DownloadParameters(uri, DownloadResult.Contents) With {.Accept = "application/xml"}
            NetHelper.Download(pm)
            Return GetODataVersionByContents(pm, odataVersion)
        End Function

        Private Shared Function EndsWithCulture(p As DownloadParameters) As Boolean
            Return EndsWithCulture(p?.Url)
        End Function

        Private Shared Function EndsWithCulture(url As Uri) As Boolean
            If url Is Nothing Then
                Return False
            End If
            ' Only the last segment is tested, and IsCulture drops its trailing slash, so a path
            ' ending in de-DE/ matches.
            Dim segs As String() = url.Segments
            Return IsCulture(segs(segs.Length - 1))
        End Function

        ''' <summary>
        ''' Memo of culture lookups by name, including failures stored as Nothing, so a rejected
        ''' name is not looked up again.
        ''' </summary>
        Private Shared ReadOnly CulturesByNames As New Dictionary(Of String, CultureInfo)
        Private Shared ReadOnly Digits As Char() = {"0"c, "1"c, "2"c, "3"c, "4"c, "5"c, "6"c, "7"c, "8"c, "9"c}

        Friend Shared Function IsCulture(s As String) As Boolean
            If String.IsNullOrEmpty(s) Then Return False
            If s(s.Length - 1) = "/"c Then
                s = s.Substring(0, s.Length - 1)
            End If
            Return GetCultureInfoSafe(s) IsNot Nothing
        End Function

        Friend Shared Function GetCultureInfoSafe(name As String) As CultureInfo
            ' Rejects names that are shorter than 2 characters, contain a digit after the first
            ' character or any underscore, are longer than 3 characters without a hyphen, are
            ' unknown, or map to an unspecified custom culture. So Items and v2 fail, while en and
            ' de-DE pass.
            If String.IsNullOrEmpty(name) OrElse name.Length < 2 Then
                Return Nothing
            End If

            Dim ci As CultureInfo = Nothing
            If CulturesByNames.TryGetValue(name, ci) Then Return ci

            If name.IndexOfAny(Digits) > 0 OrElse name.IndexOf("_"c) >= 0 Then
                CulturesByNames(name) = Nothing
                Return Nothing
            End If

            'names longer than 3 characters but with no hyphen are not supported
            If name.Length > 3 AndAlso name.IndexOf("-"c) < 0 Then
                CulturesByNames(name) = Nothing
                Return Nothing
            End If

            Try
                ci = CultureInfo.GetCultureInfo(name)
                'Unspecified custom culture returned: check if name matches english name for culture
                If ci.LCID = 4096 Then
                    If ci.EnglishName = name OrElse ci.ThreeLetterWindowsLanguageName = "ZZZ" Then
                        'Name equals the English name for the culture or unknown language
                        'Means not a valid (3-letters) iso language name
                        ci = Nothing
                    End If
                End If
            Catch ex As CultureNotFoundException
                ci = Nothing
            End Try
            ' Successes and caught failures alike are memoized.
            CulturesByNames(name) = ci
            Return ci
        End Function

    End Class
End Namespace
