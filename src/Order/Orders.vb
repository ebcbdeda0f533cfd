' Sends trading orders and order-list queries to a remote order service, signing each request with
' OAuth 1.0 HMAC-SHA1. Each of the four preview and place methods turns an EquityOrderRequest or
' OptionOrderRequest into an XML body through the matching private builder, whose requestType
' argument picks the outer preview or place element. It then signs the target URI and POSTs the
' body, with the signature carried in a header string handed to MakeHTTPCall. GetOrderList instead
' builds a query URL, signs it for GET and puts the OAuth values in the query string. Every method
' uses the one OAuthBase held by the instance and returns the raw response text, letting a
' WebException propagate.
Namespace Order
Public Class Orders
    ''' <summary>
    ''' One OAuthBase per Orders instance supplies the timestamps, nonces, signatures, URL encoding
    ''' and HTTP call for every method below.
    ''' </summary>
    Dim oauth As OAuth.OAuthBase = New OAuth.OAuthBase
    ''' <summary>
    ''' The builders write member names, not numeric values, into the XML, so renaming a member
    ''' changes what is sent; an unassigned orderAction holds the first member, BUY.
    ''' </summary>
    Public Enum EquityOrderAction
        BUY
        SELL
        BUY_TO_COVER
        SELL_SHORT
    End Enum
    ''' <summary>
    ''' MARKET_ON_CLOSE exists only here and not in OptionPriceType. [STOP] is bracketed because
    ''' Stop is a VB keyword, and ToString still yields STOP.
    ''' </summary>
    Public Enum EquityPriceType
        MARKET
        LIMIT
        STOP_LIMIT
        MARKET_ON_CLOSE
        [STOP]
    End Enum
    ''' <summary>
    ''' The brackets let the keywords True and False serve as member names, so ToString gives the
    ''' lowercase text true or false for the XML. Because [true] is the first member (value 0), a
    ''' request whose reserveOrder is never assigned is sent as true.
    ''' </summary>
    Public Enum ReserveOrder
        [true]
        [false]
    End Enum
    ''' <summary>
    ''' AUTO is the first member, so an unassigned equity routingDestination is sent as AUTO.
    ''' </summary>
    Public Enum EquityOrderRoutingDestination
        [AUTO]
        ARCA
        NSDQ
        NYSE
    End Enum
    ''' <summary>
    ''' An unassigned equity orderTerm is GOOD_UNTIL_CANCEL, the first member.
    ''' </summary>
    Public Enum EquityOrderTerm
        GOOD_UNTIL_CANCEL
        GOOD_FOR_DAY
        IMMEDIATE_OR_CANCEL
        FILL_OR_KILL
    End Enum
    ''' <summary>
    ''' Only the equity XML carries a marketSession element; option requests have no such field.
    ''' </summary>
    Public Enum MarketSession
        REGULAR
        EXTENDED
    End Enum
    ''' <summary>
    ''' As with ReserveOrder, an unassigned allOrNone defaults to [true] and is written as true.
    ''' </summary>
    Public Enum AllOrNone
        [true]
        [false]
    End Enum
    Public Enum OptionOrderAction
        BUY_OPEN
        SELL_OPEN
        BUY_CLOSE
        SELL_CLOSE
    End Enum
    ''' <summary>
    ''' [CALL] is bracketed since Call is a keyword; the option builder writes CALL or PUT inside
    ''' symbolInfo.
    ''' </summary>
    Public Enum CALLORPUT
        [CALL]
        PUT
    End Enum
    ''' <summary>
    ''' These names match EquityOrderTerm, but this is a separate type, so a value of one is not
    ''' assignable to the other without a conversion.
    ''' </summary>
    Public Enum OptionOrderTerm
        GOOD_UNTIL_CANCEL
        GOOD_FOR_DAY
        IMMEDIATE_OR_CANCEL
        FILL_OR_KILL
    End Enum
    Public Enum OptionPriceType
        MARKET
        LIMIT
        STOP_LIMIT
        [STOP]
    End Enum
    Public Enum OptionOrderRoutingDestination
        [AUTO]
        AMEX
        BOX
        CBOE
        ISE
        NOM
        NYSE
        PHX
    End Enum
    ''' <summary>
    ''' Builds the equity body by string concatenation in a fixed element order. requestType is
    ''' compared with Like, and since "preview" and "place" hold no wildcard characters, each
    ''' matches only that text under the file's Option Compare setting. Any other value gets no
    ''' outer element, leaving just the EquityOrderRequest element as the result. Field values are
    ''' inserted as they stand, so a Nothing string field yields an empty element.
    ''' </summary>
    Private Function constructEquityOrderXML(ByVal requestType As String, ByVal orderRequest As EquityOrderRequest) As String
        Dim sb As New System.Text.StringBuilder
        If (requestType Like "preview") Then
            sb.Append("<PreviewEquityOrder xmlns=""http://order.etws.etrade.com"">")
        ElseIf (requestType Like "place") Then
            sb.Append("<PlaceEquityOrder xmlns=""http://order.etws.etrade.com"">")
        End If
        sb.Append("<EquityOrderRequest>")
        sb.Append("<accountId>" + orderRequest.accountId + "</accountId>")
        ' Numeric fields are joined with "&", so an unset price is sent as "0" rather than as an
        ' empty element. Prices are written with a decimal point whatever the culture.
        sb.Append("<limitPrice>" & orderRequest.limitPrice.ToString(Globalization.CultureInfo.InvariantCulture) & "</limitPrice>")
        sb.Append("<stopPrice>" & orderRequest.stopPrice.ToString(Globalization.CultureInfo.InvariantCulture) & "</stopPrice>")
        ' stopLimitPrice is always sent empty; neither request class has a field for it.
        sb.Append("<stopLimitPrice></stopLimitPrice>")
        sb.Append("<clientOrderId>" + orderRequest.clientOrderId + "</clientOrderId>")
        ' An enum's ToString gives its member name, e.g. AllOrNone.[false] becomes
        ' <allOrNone>false</allOrNone>.
        sb.Append("<allOrNone>" + orderRequest.allOrNone.ToString + "</allOrNone>")
        ' Quantities are integers, so & renders them without decimals, e.g. 100 becomes
        ' <quantity>100</quantity>.
        sb.Append("<quantity>" & orderRequest.quantity & "</quantity>")
        sb.Append("<reserveOrder>" + orderRequest.reserveOrder.ToString + "</reserveOrder>")
        ' The value comes from the field spelled reserverQuantity but is written under the element
        ' name reserveQuantity.
        sb.Append("<reserveQuantity>" & orderRequest.reserverQuantity & "</reserveQuantity>")
        sb.Append("<symbol>" + orderRequest.symbol + "</symbol>")
        sb.Append("<orderAction>" + orderRequest.orderAction.ToString + "</orderAction>")
        sb.Append("<priceType>" + orderRequest.priceType.ToString + "</priceType>")
        sb.Append("<routingDestination>" + orderRequest.routingDestination.ToString + "</routingDestination>")
        ' marketSession is the one element present here but absent from the option body.
        sb.Append("<marketSession>" + orderRequest.marketsession.ToString + "</marketSession>")
        sb.Append("<orderTerm>" + orderRequest.orderTerm.ToString + "</orderTerm>")
        sb.Append("</EquityOrderRequest>")
        ' The closing tag uses the same Like test as the opening one, so the outer element is
        ' closed exactly when it was opened.
        If (requestType Like "preview") Then
            sb.Append("</PreviewEquityOrder>")
        ElseIf (requestType Like "place") Then
            sb.Append("</PlaceEquityOrder>")
        End If
        Return sb.ToString()
    End Function
    ''' <summary>
    ''' Mirrors constructEquityOrderXML, except that symbol, call or put, strike and expiration are
    ''' nested inside symbolInfo and no marketSession is written.
    ''' </summary>
    Private Function constructOptionOrderXML(ByVal requestType As String, ByVal orderRequest As OptionOrderRequest) As String
        Dim sb As New System.Text.StringBuilder
        If (requestType Like "preview") Then
            sb.Append("<PreviewOptionOrder xmlns=""http://order.etws.etrade.com"">")
        ElseIf (requestType Like "place") Then
            sb.Append("<PlaceOptionOrder xmlns=""http://order.etws.etrade.com"">")
        End If
        sb.Append("<OptionOrderRequest>")
        sb.Append("<accountId>" + orderRequest.accountId + "</accountId>")
        sb.Append("<limitPrice>" & orderRequest.limitPrice.ToString(Globalization.CultureInfo.InvariantCulture) & "</limitPrice>")
        sb.Append("<stopPrice>" & orderRequest.stopPrice.ToString(Globalization.CultureInfo.InvariantCulture) & "</stopPrice>")
        sb.Append("<stopLimitPrice></stopLimitPrice>")
        sb.Append("<clientOrderId>" + orderRequest.clientOrderId + "</clientOrderId>")
        sb.Append("<allOrNone>" + orderRequest.allOrNone.ToString + "</allOrNone>")
        sb.Append("<quantity>" & orderRequest.quantity & "</quantity>")
        sb.Append("<reserveOrder>" + orderRequest.reserveOrder.ToString + "</reserveOrder>")
        sb.Append("<reserveQuantity>" & orderRequest.reserverQuantity & "</reserveQuantity>")
        sb.Append("<symbolInfo>")
        sb.Append("<symbol>" + orderRequest.symbol + "</symbol>")
        sb.Append("<callOrPut>" + orderRequest.callOrPut.ToString + "</callOrPut>")
        ' A strike of 150 is written as 150, since Double formatting drops a trailing .0.
        sb.Append("<strikePrice>" & orderRequest.strikePrice.ToString(Globalization.CultureInfo.InvariantCulture) & "</strikePrice>")
        ' Expiration parts go out as separate unpadded integers, e.g. a March 7 expiry is month 3
        ' and day 7, not 03 and 07.
        sb.Append("<expirationYear>" & orderRequest.expirationYear & "</expirationYear>")
        sb.Append("<expirationMonth>" & orderRequest.expirationMonth & "</expirationMonth>")
        sb.Append("<expirationDay>" & orderRequest.expirationDay & "</expirationDay>")
        sb.Append("</symbolInfo>")
        sb.Append("<orderAction>" + orderRequest.orderAction.ToString + "</orderAction>")
        sb.Append("<priceType>" + orderRequest.priceType.ToString + "</priceType>")
        sb.Append("<routingDestination>" + orderRequest.routingDestination.ToString + "</routingDestination>")
        sb.Append("<orderTerm>" + orderRequest.orderTerm.ToString + "</orderTerm>")
        sb.Append("</OptionOrderRequest>")
        If (requestType Like "preview") Then
            sb.Append("</PreviewOptionOrder>")
        ElseIf (requestType Like "place") Then
            sb.Append("</PlaceOptionOrder>")
        End If
        Return sb.ToString()
    End Function
    ''' <summary>
    ''' Signs and POSTs a preview of an equity order and returns the response text unparsed. The
    ''' signature comes from the URI, method, keys, timestamp and nonce; the XML body is not an
    ''' argument to GenerateSignature.
    ''' </summary>
    Public Function PreviewEquityOrder(ByVal oauth_access_token As String, ByVal oauth_access_secret As String, ByVal orderRequest As EquityOrderRequest) As String
        ' The endpoint name is appended with no separator, so TKOrderUrl needs to end with one.
        Dim url As String = TKOrderUrl & "previewequityorder"

        Dim uri As New Uri(url)
        ' The same timestamp and nonce are used for the signature, the header and the HTTP call;
        ' fresh values generated later would differ from the signed ones.
        Dim timeStamp As String = oauth.GenerateTimeStamp()
        Dim nonceStr As String = oauth.GenerateNonce()
        ' These three start as Nothing and are passed to GenerateSignature along with the other
        ' inputs.
        Dim normalizedUrl As String = Nothing
        Dim normalizedRequestParameters As String = Nothing
        Dim verifier As String = Nothing

        Dim signature = oauth.GenerateSignature(uri, tki_userkey, oauth_consumer_secret, oauth_access_token, oauth_access_secret, "POST", timeStamp, nonceStr, normalizedUrl, normalizedRequestParameters, verifier)
        ' Only the signature is URL-encoded here; the token, nonce, timestamp and user key go in
        ' unchanged, and realm is left empty.
        Dim headerInfo = "OAuth realm=,oauth_signature=" + oauth.UrlEncode(signature) + ",oauth_nonce=" + nonceStr + ",oauth_timestamp=" + timeStamp + ",oauth_version=1.0,oauth_signature_method=HMAC-SHA1,oauth_token=" + oauth_access_token + ",tki_userkey=" + tki_userkey
        Dim xml = constructEquityOrderXML("preview", orderRequest)
        Dim responseStr As String = Nothing
        Try
            ' timeStamp and signature are handed on again alongside the header that already
            ' contains them.
            responseStr = oauth.MakeHTTPCall(uri, "POST", headerInfo, xml, timeStamp, signature)
        Catch webEx As System.Net.WebException
            ' This exception will be raised if the server didn't return 200 - OK
            If webEx.Response IsNot Nothing Then
                ' A failure that carries a response is rethrown, and the Using closes that
                ' response on the way out. One without a response, such as a failed connection,
                ' is rethrown as it is.
                Using errorResponse = DirectCast(webEx.Response, System.Net.HttpWebResponse)
                    Throw webEx
                End Using
            Else
                Throw webEx
            End If

        End Try

        Return responseStr
    End Function
    ''' <summary>
    ''' Same flow as PreviewEquityOrder against the previewoptionorder endpoint, with the body built
    ''' by constructOptionOrderXML.
    ''' </summary>
    Public Function PreviewOptionOrder(ByVal oauth_access_token As String, ByVal oauth_access_secret As String, ByVal orderRequest As OptionOrderRequest) As String
        Dim url As String = TKOrderUrl & "previewoptionorder"

        Dim uri As New Uri(url)
        Dim timeStamp As String = oauth.GenerateTimeStamp()
        Dim nonceStr As String = oauth.GenerateNonce()
        Dim normalizedUrl As String = Nothing
        Dim normalizedRequestParameters As String = Nothing
        Dim verifier As String = Nothing

        Dim signature = oauth.GenerateSignature(uri, tki_userkey, oauth_consumer_secret, oauth_access_token, oauth_access_secret, "POST", timeStamp, nonceStr, normalizedUrl, normalizedRequestParameters, verifier)
        Dim headerInfo = "OAuth realm=,oauth_signature=" + oauth.UrlEncode(signature) + ",oauth_nonce=" + nonceStr + ",oauth_timestamp=" + timeStamp + ",oauth_version=1.0,oauth_signature_method=HMAC-SHA1,oauth_token=" + oauth_access_token + ",tki_userkey=" + tki_userkey
        Dim xml = constructOptionOrderXML("preview", orderRequest)
        Dim responseStr As String = Nothing
        Try
            responseStr = oauth.MakeHTTPCall(uri, "POST", headerInfo, xml, timeStamp, signature)
        Catch webEx As System.Net.WebException
            ' This exception will be raised if the server didn't return 200 - OK
            If webEx.Response IsNot Nothing Then
                ' As in PreviewEquityOrder, the Using disposes the error response when the rethrow
                ' leaves the block.
                Using errorResponse = DirectCast(webEx.Response, System.Net.HttpWebResponse)
                    Throw webEx
                End Using
            Else
                Throw webEx
            End If

        End Try

        Return responseStr
    End Function

    ''' <summary>
    ''' Same signing and POST as PreviewEquityOrder; only the endpoint and the outer
    ''' PlaceEquityOrder element differ.
    ''' </summary>
    Public Function PlaceEquityOrder(ByVal oauth_access_token As String, ByVal oauth_access_secret As String, ByVal orderRequest As EquityOrderRequest) As String
        Dim url As String = TKOrderUrl & "placeequityorder"
        Dim uri As New Uri(url)
        Dim timeStamp As String = oauth.GenerateTimeStamp()
        Dim nonceStr As String = oauth.GenerateNonce()
        Dim normalizedUrl As String = Nothing
        Dim normalizedRequestParameters As String = Nothing
        Dim verifier As String = Nothing

        Dim signature = oauth.GenerateSignature(uri, tki_userkey, oauth_consumer_secret, oauth_access_token, oauth_access_secret, "POST", timeStamp, nonceStr, normalizedUrl, normalizedRequestParameters, verifier)
        Dim headerInfo = "OAuth realm=,oauth_signature=" + oauth.UrlEncode(signature) + ",oauth_nonce=" + nonceStr + ",oauth_timestamp=" + timeStamp + ",oauth_version=1.0,oauth_signature_method=HMAC-SHA1,oauth_token=" + oauth_access_token + ",tki_userkey=" + tki_userkey
        Dim xml = constructEquityOrderXML("place", orderRequest)
        Dim responseStr As String = Nothing
        Try
            responseStr = oauth.MakeHTTPCall(uri, "POST", headerInfo, xml, timeStamp, signature)
        Catch webEx As System.Net.WebException
            ' This exception will be raised if the server didn't return 200 - OK
            If webEx.Response IsNot Nothing Then
                Using errorResponse = DirectCast(webEx.Response, System.Net.HttpWebResponse)
                    Throw webEx
                End Using
            Else
                Throw webEx
            End If

        End Try

        Return responseStr
    End Function
    ''' <summary>
    ''' Same signing and POST as PreviewOptionOrder, sent to placeoptionorder with a
    ''' PlaceOptionOrder outer element.
    ''' </summary>
    Public Function PlaceOptionOrder(ByVal oauth_access_token As String, ByVal oauth_access_secret As String, ByVal orderRequest As OptionOrderRequest) As String
        Dim url As String = TKOrderUrl & "placeoptionorder"
        Dim uri As New Uri(url)
        Dim timeStamp As String = oauth.GenerateTimeStamp()
        Dim nonceStr As String = oauth.GenerateNonce()
        Dim normalizedUrl As String = Nothing
        Dim normalizedRequestParameters As String = Nothing
        Dim verifier As String = Nothing

        Dim signature = oauth.GenerateSignature(uri, tki_userkey, oauth_consumer_secret, oauth_access_token, oauth_access_secret, "POST", timeStamp, nonceStr, normalizedUrl, normalizedRequestParameters, verifier)
        Dim headerInfo = "OAuth realm=,oauth_signature=" + oauth.UrlEncode(signature) + ",oauth_nonce=" + nonceStr + ",oauth_timestamp=" + timeStamp + ",oauth_version=1.0,oauth_signature_method=HMAC-SHA1,oauth_token=" + oauth_access_token + ",tki_userkey=" + tki_userkey
        Dim xml = constructOptionOrderXML("place", orderRequest)
        Dim responseStr As String = Nothing
        Try
            responseStr = oauth.MakeHTTPCall(uri, "POST", headerInfo, xml, timeStamp, signature)
        Catch webEx As System.Net.WebException
            ' This exception will be raised if the server didn't return 200 - OK
            If webEx.Response IsNot Nothing Then
                Using errorResponse = DirectCast(webEx.Response, System.Net.HttpWebResponse)
                    Throw webEx
                End Using
            Else
                Throw webEx
            End If

        End Try

        Return responseStr
    End Function

    ''' <summary>
    ''' Lists orders for one account, with marker and count as optional query parameters. For
    ''' accountNo 123, marker abc and count 25 the URL ends orderlist/123?marker=abc&amp;count=25;
    ''' with no marker it ends orderlist/123?count=25, and a count of 0 or less leaves the count
    ''' parameter out.
    ''' </summary>
    Public Function GetOrderList(ByVal oauth_access_token As String, ByVal oauth_access_secret As String, ByVal accountNo As String, ByVal marker As String, ByVal count As Integer) As String
        '/orderlist/{AccountIdkey}?marker={Marker}&count={Count}
        Dim url As String = TKOrderUrl & "orderlist"
        ' The check runs before any URL is built, so an empty account never produces a request.
        If (String.IsNullOrEmpty(accountNo)) Then
            Throw New ArgumentException("accountNo cannot be empty")
        End If
        url = url + "/" + accountNo
        If (Not String.IsNullOrEmpty(marker)) Then
            url = url + "?marker=" + oauth.UrlEncode(marker)
        End If

        If (count > 0) Then
            ' The ? test decides whether count is the first or the second query parameter.
            If (url.Contains("?")) Then
                url = url & "&count=" & count
            Else
                url = url & "?count=" & count
            End If
        End If

        Dim uri As New Uri(url)
        Dim timeStamp As String = oauth.GenerateTimeStamp()
        Dim nonceStr As String = oauth.GenerateNonce()
        Dim normalizedUrl As String = Nothing
        Dim normalizedRequestParameters As String = Nothing
        Dim verifier As String = Nothing

        ' The signature covers the URI including marker and count, so both must be in the URI
        ' before this call.
        Dim signature = oauth.GenerateSignature(uri, tki_userkey, oauth_consumer_secret, oauth_access_token, oauth_access_secret, "GET", timeStamp, nonceStr, normalizedUrl, normalizedRequestParameters, verifier)
        ' headerInfo stays Nothing because the OAuth values travel in the query string instead.
        Dim headerInfo As String = Nothing
        Dim responseStr As String = Nothing
        Dim finalUrl = uri.ToString()
        ' The separator is chosen again here: & if marker or count already opened a query,
        ' otherwise ?.
        If (url.Contains("?")) Then
            finalUrl = finalUrl + "&tki_userkey=" + tki_userkey + "&oauth_token=" + oauth.UrlEncode(oauth_access_token) + "&oauth_timestamp=" + timeStamp + "&oauth_nonce=" + nonceStr + "&oauth_version=1.0&oauth_signature_method=HMAC-SHA1&oauth_signature=" + oauth.UrlEncode(signature)
        Else
            finalUrl = finalUrl + "?tki_userkey=" + tki_userkey + "&oauth_token=" + oauth.UrlEncode(oauth_access_token) + "&oauth_timestamp=" + timeStamp + "&oauth_nonce=" + nonceStr + "&oauth_version=1.0&oauth_signature_method=HMAC-SHA1&oauth_signature=" + oauth.UrlEncode(signature)
        End If
        Try

            ' A GET with an empty body, sent to the URL carrying the OAuth parameters.
            responseStr = oauth.MakeHTTPCall(New Uri(finalUrl), "GET", headerInfo, "", timeStamp, signature)
        Catch webEx As System.Net.WebException
            ' This exception will be raised if the server didn't return 200 - OK. It is rethrown
            ' with any response left open: the caller reads its WWW-Authenticate header, then closes it.
            Throw webEx

        End Try

        Return responseStr
    End Function

    ''' <summary>
    ''' Plain field holder read by constructEquityOrderXML; unassigned numbers are 0 and unassigned
    ''' enums hold their first members.
    ''' </summary>
    Public Class EquityOrderRequest
        Public accountId As String
        Public clientOrderId As String
        ''' <summary>
        ''' Prices are Double and written in invariant culture; 0 is sent when a price is not set.
        ''' </summary>
        Public limitPrice As Double
        Public previewId As String
        Public stopPrice As Double
        Public allOrNone As AllOrNone
        Public quantity As Integer
        Public reserveOrder As ReserveOrder
        Public reserverQuantity As Integer
        Public symbol As String
        Public orderAction As EquityOrderAction
        Public priceType As EquityPriceType
        Public orderTerm As EquityOrderTerm
        Public marketsession As MarketSession
        Public routingDestination As EquityOrderRoutingDestination
    End Class
    ''' <summary>
    ''' Like EquityOrderRequest, but with the option contract fields and without marketsession.
    ''' </summary>
    Public Class OptionOrderRequest
        Public accountId As String
        Public clientOrderId As String
        Public limitPrice As Double
        Public previewId As String
        Public stopPrice As Double
        Public allOrNone As AllOrNone
        Public quantity As Integer
        Public reserveOrder As ReserveOrder
        Public reserverQuantity As Integer
        Public symbol As String
        Public callOrPut As CALLORPUT
        ''' <summary>
        ''' The strike goes into symbolInfo in invariant culture, like the prices.
        ''' </summary>
        Public strikePrice As Double
        Public expirationYear As Integer
        Public expirationMonth As Integer
        Public expirationDay As Integer
        Public orderAction As OptionOrderAction
        Public priceType As OptionPriceType
        Public orderTerm As OptionOrderTerm
        Public routingDestination As OptionOrderRoutingDestination
    End Class

End Class
End Namespace
