' Sends authenticated HTTP requests for account data (profile, summary, balances) and alerts to a
' remote API and returns each server reply as raw text. Two signing styles are used. The account
' methods put TKI_ headers on a POST, holding an HMAC-MD5 signature computed over Base64 of the
' body followed by a Unix timestamp, keyed with the user secret. The alert methods get an OAuth
' signature from the shared OAuthBase field and send the call through its MakeHTTPCall. State is
' shared through globals such as gblAccountDefault, which GetAccountPositions and
' GetAccountBalance reload while xxGetAccountBalance and constructGetBalanceXML only read it, so
' one of the first two must run before them.
Imports System.Net
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports ETradeAPI1.OAuth

Namespace Account
    Public Class Accounts

        ''' <summary>
        ''' One OAuthBase per Accounts instance, shared by xxGetAccountBalance, GetAlerts and
        ''' DeleteAlert for timestamps, nonces, signatures, URL encoding and the HTTP call itself.
        ''' </summary>
        Dim oauth As New OAuthBase

        ''' <summary>
        ''' Posts an empty, header-signed request to user/profile and returns the reply body as
        ''' read.
        ''' </summary>
        Public Function GetAccountList(ByVal oauth_access_token As String, _
                                        ByVal oauth_access_secret As String) As String
            Dim api_key As String = "YOUR_API_KEY"
            Dim sig_str As String
            Dim input As Byte()
            Dim bytes As Byte()
            Dim data As Byte()
            Dim request As WebRequest
            Dim response As WebResponse
            Dim requestStream As IO.Stream
            Dim responseStream As IO.Stream
            Dim reader As IO.StreamReader
            Dim responseFromServer As String
            Dim sig As String
            Dim timestamp As String
            Dim params As String
            Dim userkey As String
            Dim usersecret As String
            ' The user key goes out in a header, while the user secret never leaves the process
            ' and is only the HMAC key.
            userkey = gblTKUserKey
            usersecret = gblTKUserSecret
            params = ""
            ' Whole seconds since the Unix epoch; Math.Round rounds halves to even, so 12.5
            ' becomes 12 and 13.5 becomes 14, and the Double is turned into a digit string on
            ' assignment.
            timestamp = Math.Round(DateTime.UtcNow.Subtract(New DateTime(1970, 1, 1, 0, 0, 0, 0)).TotalSeconds)
            ' With an empty params and timestamp "12", the UTF-8 bytes of "12" encode to "MTI=",
            ' and that Base64 text is what gets hashed.
            sig_str = Convert.ToBase64String(UTF8Encoding.UTF8.GetBytes(params & timestamp))
            Dim hmac As New HMACMD5(ASCIIEncoding.ASCII.GetBytes(usersecret))
            input = Encoding.ASCII.GetBytes(sig_str)
            data = hmac.ComputeHash(input)
            ' MD5 gives 16 bytes, so BitConverter yields text like "0A-FF-..." that becomes
            ' "0aff..." after removing dashes and lowercasing, 32 hex characters in all.
            sig = System.BitConverter.ToString(data)
            sig = sig.Replace("-", "")
            sig = sig.ToLower()

            Dim baseAddr As Uri
            baseAddr = New Uri(TKApiUrl & "user/profile")

            request = WebRequest.Create(baseAddr)
            bytes = System.Text.Encoding.UTF8.GetBytes(params)
            request.Method = "POST"
            request.Headers.Add("TKI_USERKEY", userkey)
            request.Headers.Add("TKI_APPKEY", api_key)
            request.Headers.Add("TKI_TIMESTAMP", timestamp)
            request.Headers.Add("TKI_SIGNATURE", sig)
            request.ContentType = "application/xml"
            ' Params is empty here, so ContentLength is 0, and opening and closing the request
            ' stream with no write is consistent with it; closing it with fewer bytes than
            ' ContentLength raises an error.
            request.ContentLength = bytes.Length
            requestStream = request.GetRequestStream()
            requestStream.Close()
            response = request.GetResponse()
            responseStream = response.GetResponseStream()
            reader = New StreamReader(responseStream)
            ' The whole body is read into one string, then the reader, stream and response are
            ' closed in reverse order of opening.
            responseFromServer = reader.ReadToEnd()
            reader.Close()
            responseStream.Close()
            response.Close()
            Return responseFromServer
        End Function

        ''' <summary>
        ''' Sends the same empty-body signed POST as GetAccountList, but to user/summary, and also
        ''' reloads the default account global as a side effect.
        ''' </summary>
        Public Function GetAccountPositions(ByVal oauth_access_token As String, _
                                        ByVal oauth_access_secret As String, _
                                        ByVal accountNo As String, _
                                        ByVal count As String, _
                                        ByVal marker As String, _
                                        ByVal symbol As String, _
                                        ByVal typeCode As String, _
                                        ByVal callOrPut As String, _
                                        ByVal strikePrice As String, _
                                        ByVal expirationYear As String, _
                                        ByVal expirationMonth As String, _
                                        ByVal expirationDay As String) As String
            Dim api_key As String = "YOUR_API_KEY"
            Dim sig_str As String
            Dim input As Byte()
            Dim bytes As Byte()
            Dim data As Byte()
            Dim request As WebRequest
            Dim response As WebResponse
            Dim requestStream As IO.Stream
            Dim responseStream As IO.Stream
            Dim reader As IO.StreamReader
            Dim responseFromServer As String
            Dim timestamp As String
            Dim params As String
            Dim userkey As String
            Dim usersecret As String
            Dim sig As String
            userkey = gblTKUserKey
            usersecret = gblTKUserSecret
            ' Refreshes gblAccountDefault from the TKACCOUNTDEFAULT variable; xxGetAccountBalance
            ' and constructGetBalanceXML read this value later without reloading it.
            gblAccountDefault = GetTradeKingVariable("TKACCOUNTDEFAULT")
            params = ""
            timestamp = Math.Round(DateTime.UtcNow.Subtract(New DateTime(1970, 1, 1, 0, 0, 0, 0)).TotalSeconds)

            sig_str = Convert.ToBase64String(UTF8Encoding.UTF8.GetBytes(params & timestamp))
            Dim hmac As New HMACMD5(ASCIIEncoding.ASCII.GetBytes(usersecret))
            input = Encoding.ASCII.GetBytes(sig_str)
            data = hmac.ComputeHash(input)
            sig = System.BitConverter.ToString(data)
            sig = sig.Replace("-", "")
            sig = sig.ToLower()
            Dim baseAddr As Uri
            baseAddr = New Uri(TKApiUrl & "user/summary")

            request = WebRequest.Create(baseAddr)
            bytes = System.Text.Encoding.UTF8.GetBytes(params)
            request.Method = "POST"
            request.Headers.Add("TKI_USERKEY", userkey)
            request.Headers.Add("TKI_APPKEY", api_key)
            request.Headers.Add("TKI_TIMESTAMP", timestamp)
            request.Headers.Add("TKI_SIGNATURE", sig)
            request.ContentType = "application/xml"
            request.ContentLength = bytes.Length
            requestStream = request.GetRequestStream()
            requestStream.Close()
            response = request.GetResponse()
            responseStream = response.GetResponseStream()
            reader = New StreamReader(responseStream)
            responseFromServer = reader.ReadToEnd()
            reader.Close()
            responseStream.Close()
            response.Close()
            Return responseFromServer
        End Function

        ''' <summary>
        ''' Private, and called only by xxGetAccountBalance. The body holds the default account,
        ''' as the text that xxGetAccountBalance signs does.
        ''' </summary>
        Private Function constructGetBalanceXML() As String
            Dim sb As StringBuilder = New StringBuilder()

            ' With a default account of "ABC" the body is
            ' "<request><account>ABC</account></request>", byte for byte the params text that
            ' xxGetAccountBalance signs.
            sb.Append("<request><account>" & gblAccountDefault & "</account></request>" _
                      )

            Return sb.ToString
        End Function

        ''' <summary>
        ''' Posts the default account as an XML body to account/balances, signing that body together
        ''' with the timestamp.
        ''' </summary>
        Public Function GetAccountBalance(ByVal oauth_access_token As String, _
                                                ByVal oauth_access_secret As String, _
                                                ByVal accountNo As String) As String
            Dim api_key As String = "YOUR_API_KEY"
            Dim sig_str As String
            Dim input As Byte()
            Dim bytes As Byte()
            Dim data As Byte()
            Dim requestStream As IO.Stream
            Dim responseStream As IO.Stream
            Dim timestamp As String
            Dim userkey As String
            Dim usersecret As String
            Dim sig As String
            Dim reader As IO.StreamReader
            Dim responseFromServer As String

            userkey = gblTKUserKey
            usersecret = gblTKUserSecret
            ' The account is reloaded just before it is used, so the signed text and the body both
            ' use the current default account.
            gblAccountDefault = GetTradeKingVariable("TKACCOUNTDEFAULT")
            ' This string is both the request body and the first part of the signed text, so the
            ' server can recompute the signature from what it receives.
            Dim params As String = "<request><account>" & gblAccountDefault & "</account></request>"

            timestamp = Math.Round(DateTime.UtcNow.Subtract(New DateTime(1970, 1, 1, 0, 0, 0, 0)).TotalSeconds)
            sig_str = Convert.ToBase64String(UTF8Encoding.UTF8.GetBytes(params & timestamp))
            Dim hmac As New HMACMD5(ASCIIEncoding.ASCII.GetBytes(usersecret))
            input = Encoding.ASCII.GetBytes(sig_str)
            data = hmac.ComputeHash(input)
            sig = System.BitConverter.ToString(data)
            sig = sig.Replace("-", "")
            sig = sig.ToLower()

            Dim request As WebRequest = WebRequest.Create(TKApiUrl & "account/balances")
            bytes = System.Text.Encoding.UTF8.GetBytes(params)

            request.Method = "POST"
            request.Headers.Add("TKI_USERKEY", userkey)
            request.Headers.Add("TKI_APPKEY", api_key)
            request.Headers.Add("TKI_TIMESTAMP", timestamp)
            request.Headers.Add("TKI_SIGNATURE", sig)
            request.ContentType = "application/xml"
            request.ContentLength = bytes.Length
            requestStream = request.GetRequestStream()
            ' This is the only method here that writes a body; ContentLength was set to exactly
            ' bytes.Length, so this single write fills it.
            requestStream.Write(bytes, 0, bytes.Length)
            requestStream.Close()
            Dim Response As WebResponse = request.GetResponse()
            responseStream = Response.GetResponseStream
            reader = New StreamReader(responseStream)
            responseFromServer = reader.ReadToEnd
            ' The reply is also echoed to the console before being returned.
            Console.WriteLine(responseFromServer)
            reader.Close()
            responseStream.Close()
            Response.Close()
            Return responseFromServer

        End Function

        ''' <summary>
        ''' Builds the same balance request as GetAccountBalance but hands it to the shared
        ''' OAuthBase.MakeHTTPCall with the TKI values packed into one comma-separated string.
        ''' </summary>
        Public Function xxGetAccountBalance(ByVal oauth_access_token As String, _
                                                ByVal oauth_access_secret As String, _
                                                ByVal accountNo As String) As String
            Dim baseAddr As Uri

            Dim api_key As String
            Dim otherHeader As String
            Dim sig_str As String
            Dim params As String

            Dim timeStamp As Double
            Dim result As String = Nothing
            Dim normalizedRequestParameters As String
            Dim sig As String
            Dim hash As Byte()
            Dim input As Byte()
            Dim hmac As HMACMD5

            api_key = "YOUR_API_KEY"

            Dim userkey As String = gblTKUserKey
            Dim usersecret As String = gblTKUserSecret
            ' Uses gblAccountDefault as it stands, so a call made before GetAccountPositions or
            ' GetAccountBalance has set it signs whatever value the global holds.
            params = "<request><account>" & gblAccountDefault & "</account></request>"

            ' CInt also rounds halves to even; the Double then holds a whole number, so the
            ' concatenation below and CStr both give plain digits with no decimal point.
            timeStamp = CInt((DateTime.UtcNow - New DateTime(1970, 1, 1, 0, 0, 0, 0)).TotalSeconds)
            sig_str = Convert.ToBase64String(UTF8Encoding.UTF8.GetBytes(params & timeStamp))
            hmac = New HMACMD5(ASCIIEncoding.ASCII.GetBytes(usersecret))
            input = Encoding.ASCII.GetBytes(sig_str)
            hash = hmac.ComputeHash(input)
            sig = System.BitConverter.ToString(hash)
            sig = sig.Replace("-", "")
            sig = sig.ToLower()

            baseAddr = New Uri(TKApiUrl & "account/balances")

            ' Produces text such as
            ' "TKI_USERKEY=u,TKI_APPKEY=k,TKI_TIMESTAMP=12,TKI_SIGNATURE=0aff...", with the same
            ' timestamp and signature also passed to MakeHTTPCall as separate arguments.
            otherHeader = "TKI_USERKEY=" & userkey & ",TKI_APPKEY=" & api_key & ",TKI_TIMESTAMP=" & CStr(timeStamp) & ",TKI_SIGNATURE=" & sig

            ' The body is rebuilt from gblAccountDefault, so it equals params only while that
            ' global is unchanged between the two reads.
            normalizedRequestParameters = constructGetBalanceXML()
            Try
                result = oauth.MakeHTTPCall(baseAddr, "POST", otherHeader, normalizedRequestParameters, timeStamp, sig)
            Catch e As WebException
                ' A WebException with no response is rethrown as it is.
                If e.Response IsNot Nothing Then
                    ' When the server sent an error reply, the rethrow runs the Finally, which
                    ' closes that reply before the WebException leaves this method.
                    Dim response As HttpWebResponse = Nothing
                    Try
                        response = DirectCast(e.Response, HttpWebResponse)
                        Throw e

                    Finally
                        If response IsNot Nothing Then
                            response.Close()
                        End If
                    End Try
                Else
                    Throw e
                End If
            End Try

            ' Only reached when MakeHTTPCall returned normally, because every path in the catch
            ' rethrows.
            Return result.ToString
        End Function

        ''' <summary>
        ''' Sends an empty-body signed POST to user/summary, like GetAccountPositions, but leaves
        ''' gblAccountDefault untouched.
        ''' </summary>
        Public Function xGetAccountBalance(ByVal oauth_access_token As String, _
                                                ByVal oauth_access_secret As String, _
                                                ByVal accountNo As String) As String
            Dim api_key As String = "YOUR_API_KEY"
            Dim sig_str As String
            Dim input As Byte()
            Dim responseStream As IO.Stream
            Dim bytes As Byte()
            Dim data As Byte()
            Dim request As WebRequest
            Dim response As WebResponse
            Dim requestStream As IO.Stream
            Dim reader As IO.StreamReader
            Dim responseFromServer As String
            Dim timestamp As String
            Dim params As String
            Dim userkey As String
            Dim usersecret As String
            Dim sig As String
            userkey = gblTKUserKey
            usersecret = gblTKUserSecret
            params = ""
            timestamp = Math.Round(DateTime.UtcNow.Subtract(New DateTime(1970, 1, 1, 0, 0, 0, 0)).TotalSeconds)

            sig_str = Convert.ToBase64String(UTF8Encoding.UTF8.GetBytes(params & timestamp))
            Dim hmac As New HMACMD5(ASCIIEncoding.ASCII.GetBytes(usersecret))
            input = Encoding.ASCII.GetBytes(sig_str)
            data = hmac.ComputeHash(input)
            sig = System.BitConverter.ToString(data)
            sig = sig.Replace("-", "")
            sig = sig.ToLower()
            Dim baseAddr As Uri
            baseAddr = New Uri(TKApiUrl & "user/summary")

            request = WebRequest.Create(baseAddr)
            bytes = System.Text.Encoding.UTF8.GetBytes(params)
            request.Method = "POST"
            request.Headers.Add("TKI_USERKEY", userkey)
            request.Headers.Add("TKI_APPKEY", api_key)
            request.Headers.Add("TKI_TIMESTAMP", timestamp)
            request.Headers.Add("TKI_SIGNATURE", sig)
            request.ContentType = "application/xml"
            request.ContentLength = bytes.Length
            requestStream = request.GetRequestStream()
            requestStream.Close()
            response = request.GetResponse()
            responseStream = response.GetResponseStream()
            reader = New StreamReader(responseStream)
            responseFromServer = reader.ReadToEnd()
            reader.Close()
            responseStream.Close()
            response.Close()
            Return responseFromServer
        End Function

        Public Function GetAlerts(ByVal oauth_access_token As String, _
                                  ByVal oauth_access_secret As String, _
                                  ByVal alertId As String) As String
            ' An alertId of "7" gives the path alerts/7, while a null or empty id keeps the bare
            ' alerts path.
            Dim baseAddr As String = TKAccountsUrl & "alerts"
            If Not String.IsNullOrEmpty(alertId) Then
                baseAddr += "/" & alertId
            End If

            Dim requestUri As New Uri(baseAddr)
            ' Each call takes a fresh timestamp and nonce from the shared oauth object, and the
            ' same two values must reappear in the query string below for the signature to match.
            Dim timestamp As String = oauth.GenerateTimeStamp
            Dim nonce As String = oauth.GenerateNonce
            Dim normalizedUrl As String = Nothing
            Dim normalizedRequestParameters As String = Nothing
            Dim signatureBase As String = Nothing
            ' The URI is signed before the OAuth query fields are appended, and tki_userkey and
            ' oauth_consumer_secret come from globals rather than from parameters.
            Dim oauth_signature As String = oauth.GenerateSignature(requestUri, tki_userkey, oauth_consumer_secret, oauth_access_token, oauth_access_secret, _
                             "GET", timestamp, nonce, normalizedUrl, normalizedRequestParameters, signatureBase)

            ' The token and signature pass through oauth.UrlEncode, while the timestamp and nonce
            ' go in as generated; the query declares version 1.0 and HMAC-SHA1 alongside them.
            Dim fullHTTPget As String = requestUri.ToString & "?tki_userkey=" & tki_userkey & "&oauth_token=" + oauth.UrlEncode(oauth_access_token) + "&oauth_timestamp=" + timestamp + "&oauth_nonce=" + nonce + "&oauth_version=1.0&oauth_signature_method=HMAC-SHA1&oauth_signature=" + oauth.UrlEncode(oauth_signature)

            Dim responseText As String = Nothing
            Try
                ' The header and body arguments are empty strings because every authentication
                ' value travels in the URL.
                responseText = oauth.MakeHTTPCall(New Uri(fullHTTPget), "GET", "", "", timestamp, oauth_signature)
            Catch e As WebException
                ' When there is no error response the exception is rethrown as it is.
                If e.Response IsNot Nothing Then
                    ' As in xxGetAccountBalance, any error reply is closed by the Finally while
                    ' the same exception propagates.
                    Dim response As HttpWebResponse = Nothing
                    Try
                        response = DirectCast(e.Response, HttpWebResponse)
                        Throw e

                    Finally
                        If response IsNot Nothing Then
                            response.Close()
                        End If
                    End Try
                Else
                    Throw e
                End If
            End Try

            Return responseText
        End Function

        ''' <summary>
        ''' Signs a DELETE for one alert and sends the OAuth values in a header string rather than
        ''' in the URL.
        ''' </summary>
        Public Function DeleteAlert(ByVal oauth_access_token As String, _
                          ByVal oauth_access_secret As String, _
                          ByVal alertId As String) As String

            ' An empty string is rejected like Nothing, because otherwise the path would end in
            ' "alerts/" and name no alert.
            If String.IsNullOrEmpty(alertId) Then
                Throw New ArgumentNullException("alertId")
            End If

            Dim baseAddr As String = TKAccountsUrl & "alerts/" & alertId
            Dim requestUri As New Uri(baseAddr)
            Dim timestamp As String = oauth.GenerateTimeStamp
            Dim nonce As String = oauth.GenerateNonce
            Dim normalizedUrl As String = Nothing
            Dim normalizedRequestParameters As String = Nothing
            Dim signatureBase As String = Nothing
            Dim oauth_signature As String = oauth.GenerateSignature(requestUri, tki_userkey, oauth_consumer_secret, oauth_access_token, oauth_access_secret, _
                             "DELETE", timestamp, nonce, normalizedUrl, normalizedRequestParameters, signatureBase)

            ' The header is comma-separated with an empty realm; only the signature is
            ' URL-encoded, and the token and user key are inserted as given.
            Dim Authorization As String = "OAuth realm=,oauth_signature=" & oauth.UrlEncode(oauth_signature) & ",oauth_nonce=" & nonce & ",oauth_timestamp=" & timestamp & ",oauth_version=1.0,oauth_signature_method=HMAC-SHA1,oauth_token=" & oauth_access_token & ",tki_userkey=" & tki_userkey

            Dim responseText As String = Nothing
            Try
                ' The request goes to the unquoted base address, and the header string is passed
                ' where GetAlerts passes an empty string.
                responseText = oauth.MakeHTTPCall(New Uri(baseAddr), "DELETE", Authorization, "", timestamp, oauth_signature)
            Catch e As WebException
                ' With no error response the exception is rethrown as it is.
                If e.Response IsNot Nothing Then
                    ' The error reply is released in the Finally before the rethrown exception
                    ' reaches the caller.
                    Dim response As HttpWebResponse = Nothing
                    Try
                        response = DirectCast(e.Response, HttpWebResponse)
                        Throw e

                    Finally
                        If response IsNot Nothing Then
                            response.Close()
                        End If
                    End Try
                Else
                    Throw e
                End If
            End Try

            ' Reached only after a successful call, and returns the text MakeHTTPCall gave back.
            Return responseText
        End Function

    End Class
End Namespace
