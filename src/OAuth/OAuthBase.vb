Namespace OAuth
    ''' <summary>
    ''' OAuth 1.0 signing (HMAC-SHA1) and the HTTP call behind every OAuth request. The consumer key
    ''' travels and is signed under the name tki_userkey, as the callers send it.
    ''' </summary>
    Public Class OAuthBase

        Const UnreservedChars As String = "ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz0123456789-._~"

        ''' <summary>
        ''' Whole seconds since 1970-01-01 UTC.
        ''' </summary>
        Public Function GenerateTimeStamp() As String
            Return CLng(Math.Floor((DateTime.UtcNow - New DateTime(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc)).TotalSeconds)).ToString
        End Function

        Public Function GenerateNonce() As String
            Return Guid.NewGuid.ToString("N")
        End Function

        ''' <summary>
        ''' RFC 3986 percent-encoding of the UTF-8 bytes: only the unreserved characters stay, the
        ''' rest become %XX with upper-case hex, so "a b&amp;c" gives "a%20b%26c".
        ''' </summary>
        Public Function UrlEncode(ByVal value As String) As String
            Dim sb As New Text.StringBuilder
            For Each b As Byte In Text.Encoding.UTF8.GetBytes(value & "")
                If UnreservedChars.IndexOf(ChrW(b)) >= 0 Then
                    sb.Append(ChrW(b))
                Else
                    sb.Append("%" & b.ToString("X2"))
                End If
            Next
            Return sb.ToString
        End Function

        ''' <summary>
        ''' The base string is METHOD&amp;url&amp;parameters: the URL without its query, and the URI's
        ''' own query together with the OAuth parameters the callers send, sorted by name and value.
        ''' The key is consumerSecret&amp;tokenSecret; the result is Base64.
        ''' </summary>
        Public Function GenerateSignature(ByVal url As Uri, ByVal consumerKey As String, ByVal consumerSecret As String, _
                                          ByVal token As String, ByVal tokenSecret As String, ByVal httpMethod As String, _
                                          ByVal timeStamp As String, ByVal nonce As String, ByRef normalizedUrl As String, _
                                          ByRef normalizedRequestParameters As String, ByVal verifier As String) As String
            ' Each parameter as its encoded "name=value"
            Dim parameters As New List(Of String)
            Dim add = Sub(name As String, value As String) parameters.Add(UrlEncode(name) & "=" & UrlEncode(value))
            For Each pair As String In url.Query.TrimStart("?"c).Split("&"c)
                If pair <> "" Then
                    Dim parts() As String = pair.Split(New Char() {"="c}, 2)
                    add(Uri.UnescapeDataString(parts(0)), If(parts.Length > 1, Uri.UnescapeDataString(parts(1)), ""))
                End If
            Next
            add("tki_userkey", consumerKey)
            add("oauth_token", token)
            add("oauth_timestamp", timeStamp)
            add("oauth_nonce", nonce)
            add("oauth_version", "1.0")
            add("oauth_signature_method", "HMAC-SHA1")
            If Not String.IsNullOrEmpty(verifier) Then
                add("oauth_verifier", verifier)
            End If

            normalizedUrl = url.Scheme & "://" & url.Host
            If Not url.IsDefaultPort Then
                normalizedUrl &= ":" & url.Port
            End If
            normalizedUrl &= url.AbsolutePath
            normalizedRequestParameters = String.Join("&", parameters.OrderBy(Function(p) p.Substring(0, p.IndexOf("="c)), StringComparer.Ordinal) _
                                                              .ThenBy(Function(p) p, StringComparer.Ordinal))

            Dim signatureBase As String = httpMethod.ToUpper & "&" & UrlEncode(normalizedUrl) & "&" & UrlEncode(normalizedRequestParameters)
            Dim hmac As New Security.Cryptography.HMACSHA1(Text.Encoding.ASCII.GetBytes(UrlEncode(consumerSecret) & "&" & UrlEncode(tokenSecret)))
            Return Convert.ToBase64String(hmac.ComputeHash(Text.Encoding.ASCII.GetBytes(signatureBase)))
        End Function

        ''' <summary>
        ''' Sends the request and returns the answer text. A non-empty header goes out as the
        ''' Authorization header and a non-empty body as UTF-8 XML; the signed values are already in
        ''' the header or the URL. A failure status reaches the caller as a WebException.
        ''' </summary>
        Public Function MakeHTTPCall(ByVal url As Uri, ByVal httpMethod As String, ByVal header As String, ByVal body As String, _
                                     ByVal timeStamp As String, ByVal signature As String) As String
            Dim request As Net.WebRequest = Net.WebRequest.Create(url)
            request.Method = httpMethod
            If Not String.IsNullOrEmpty(header) Then
                request.Headers.Add("Authorization", header)
            End If
            If Not String.IsNullOrEmpty(body) Then
                Dim bytes As Byte() = Text.Encoding.UTF8.GetBytes(body)
                request.ContentType = "application/xml"
                request.ContentLength = bytes.Length
                Using requestStream As IO.Stream = request.GetRequestStream()
                    requestStream.Write(bytes, 0, bytes.Length)
                End Using
            End If
            Using response As Net.WebResponse = request.GetResponse(), reader As New IO.StreamReader(response.GetResponseStream())
                Return reader.ReadToEnd()
            End Using
        End Function

        ''' <summary>
        ''' Asks the broker for a new access token with a signed GET, and hands the new pair back
        ''' through token and tokenSecret and into cttk.ini, so the retry and later calls use it.
        ''' Returns the answer, "oauth_token=...&amp;oauth_token_secret=...".
        ''' </summary>
        Public Function RenewAccessToken(ByRef token As String, ByRef tokenSecret As String) As String
            Dim url As New Uri(TKApiUrl & "oauth/renew_access_token")
            Dim timeStamp As String = GenerateTimeStamp()
            Dim nonce As String = GenerateNonce()
            Dim signature As String = GenerateSignature(url, tki_userkey, oauth_consumer_secret, token, tokenSecret, "GET", timeStamp, nonce, Nothing, Nothing, Nothing)
            Dim answer As String = RetrieveWebPage(url.ToString & "?tki_userkey=" & tki_userkey & "&oauth_token=" & UrlEncode(token) & "&oauth_timestamp=" & timeStamp & "&oauth_nonce=" & nonce & "&oauth_version=1.0&oauth_signature_method=HMAC-SHA1&oauth_signature=" & UrlEncode(signature))
            token = RetrieveHtmlValue(answer, "oauth_token")
            tokenSecret = RetrieveHtmlValue(answer, "oauth_token_secret")
            WriteTradeKingVariable("oauth_token", token)
            WriteTradeKingVariable("oauth_token_secret", tokenSecret)
            Return answer
        End Function

    End Class
End Namespace
