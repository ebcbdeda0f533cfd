Imports ETradeAPI1.Market
Imports ETradeAPI1.OAuth
Imports Xunit

''' <summary>
''' The signing rules of OAuthBase, and MarketData's choice of symbols.
''' </summary>
<Collection("Back end")>
Public Class OAuthTests

    ReadOnly oauth As New OAuthBase

    <Fact>
    Public Sub TheSignatureIsTheOneOpensslGivesForTheSameBaseStringAndKey()
        ' printf '%s' 'GET&http%3A%2F%2F127.0.0.1%3A8080%2Fbeta%2Fuser%2Fprofile%2Forderlist%2F123&count%3D25%26oauth_nonce%3Dn0nce%26oauth_signature_method%3DHMAC-SHA1%26oauth_timestamp%3D1300000000%26oauth_token%3Dtok%26oauth_version%3D1.0%26tki_userkey%3Dkey' |
        '   openssl dgst -sha1 -hmac 'c%26s&ts' -binary | base64
        Dim normalizedUrl As String = Nothing
        Dim normalizedRequestParameters As String = Nothing
        ' The query pair count=25 and the tki_userkey pair made from "key" join the oauth_* pairs
        ' in the sorted base string, and the ampersand in secret "c&s" is percent-encoded in the
        ' signing key.
        Dim signature As String = oauth.GenerateSignature(New Uri("http://127.0.0.1:8080/beta/user/profile/orderlist/123?count=25"), "key", "c&s", "tok", "ts",
                                                          "GET", "1300000000", "n0nce", normalizedUrl, normalizedRequestParameters, Nothing)
        Assert.Equal("IlCyUKAw6Y9M7+nD8mdfgL2VAik=", signature)
        ' The normalized URL keeps scheme, host, port and path and drops the query, whose pairs
        ' went into the parameter string instead.
        Assert.Equal("http://127.0.0.1:8080/beta/user/profile/orderlist/123", normalizedUrl)
    End Sub

    <Fact>
    Public Sub UrlEncodeKeepsOnlyTheUnreservedCharacters()
        ' Space becomes %20 rather than a plus, hex digits are upper case, and the one non-ASCII
        ' character becomes its two UTF-8 bytes.
        Assert.Equal("AZaz09-._~%20%21%2A%27%28%29%2B%2F%3D%26%C3%A9", oauth.UrlEncode("AZaz09-._~ !*'()+/=&" & ChrW(233)))
    End Sub

    <Fact>
    Public Sub QuotesAreForTheListOrElseTheArrayAndNeitherIsRefused()
        Dim market As New MarketData
        ' A non-empty comma list wins, so the array's AAPL must not appear.
        Dim listed As String = market.GetQuotes("sample_access_token", "sample_token_secret", "ALL", {"AAPL"}, "CSCO,GOOG")
        Assert.Contains("symbol=""GOOG""", listed)
        Assert.DoesNotContain("AAPL", listed)
        ' With an empty list the array is used; only both empty throws.
        Assert.Contains("symbol=""AAPL""", market.GetQuotes("sample_access_token", "sample_token_secret", "ALL", {"AAPL"}, ""))
        Assert.Throws(Of ArgumentException)(Function() market.GetQuotes("sample_access_token", "sample_token_secret", "ALL", {}, ""))
    End Sub
End Class
