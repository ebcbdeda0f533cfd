Namespace Market
''' <summary>
''' Market calls, signed with OAuth 1.0 HMAC-SHA1 and sent the way Orders.GetOrderList sends its GET.
''' Each returns the server's raw response text; a failure status reaches the caller as a
''' WebException.
''' </summary>
Public Class MarketData
    Dim oauth As OAuth.OAuthBase = New OAuth.OAuthBase

    ''' <summary>
    ''' Quotes for the comma list symbolList, or for the symbols array when the list is empty.
    ''' </summary>
    Public Function GetQuotes(ByVal oauth_access_token As String, ByVal oauth_access_secret As String, ByVal detailFlag As String, ByVal symbols() As String, ByVal symbolList As String) As String
        '/quote/{Symbol,Symbol,...}?detailFlag={DetailFlag}
        If (String.IsNullOrEmpty(symbolList)) Then
            If (symbols Is Nothing OrElse symbols.Length = 0) Then
                Throw New ArgumentException("symbols cannot be empty")
            End If
            symbolList = String.Join(",", symbols)
        End If
        Dim uri As New Uri(TKMarketUrl & "quote/" & symbolList & "?detailFlag=" & detailFlag)
        Dim timeStamp As String = oauth.GenerateTimeStamp()
        Dim nonceStr As String = oauth.GenerateNonce()
        Dim normalizedUrl As String = Nothing
        Dim normalizedRequestParameters As String = Nothing
        Dim verifier As String = Nothing

        Dim signature = oauth.GenerateSignature(uri, tki_userkey, oauth_consumer_secret, oauth_access_token, oauth_access_secret, "GET", timeStamp, nonceStr, normalizedUrl, normalizedRequestParameters, verifier)
        Dim finalUrl = uri.ToString() + "&tki_userkey=" + tki_userkey + "&oauth_token=" + oauth.UrlEncode(oauth_access_token) + "&oauth_timestamp=" + timeStamp + "&oauth_nonce=" + nonceStr + "&oauth_version=1.0&oauth_signature_method=HMAC-SHA1&oauth_signature=" + oauth.UrlEncode(signature)
        Return oauth.MakeHTTPCall(New Uri(finalUrl), "GET", Nothing, "", timeStamp, signature)
    End Function

End Class
End Namespace
