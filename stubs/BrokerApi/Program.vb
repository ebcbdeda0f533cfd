' Stand-in for the broker's web API, which can't be reached from here: a console program on
' HttpListener at 127.0.0.1 serving the endpoints the program calls under /beta/, from the keys,
' tokens, accounts, quotes and alerts in its data file (data.xml beside it unless named). It checks
' the TKI HMAC-MD5 signature and its timestamp (five minutes either way) and the OAuth HMAC-SHA1
' signature, reads a query as a form ("+" is a space), rejects an expired token with
' token_rejected, renews tokens, records orders and deletes alerts in memory. Each answer is one
' line of XML.
' Usage: BrokerApi.exe <port> [data file]
Imports System.Net
Imports System.Security.Cryptography
Imports System.Text

Module Program

    Dim data As XElement

    ''' <summary>
    ''' An answer with an error status; a rejected token also gets the WWW-Authenticate header.
    ''' </summary>
    Class BrokerError
        Inherits Exception
        Public ReadOnly Status As Integer
        Public ReadOnly TokenRejected As Boolean
        Sub New(ByVal status As Integer, ByVal message As String, Optional ByVal tokenRejected As Boolean = False)
            MyBase.New(message)
            Me.Status = status
            Me.TokenRejected = tokenRejected
        End Sub
    End Class

    Sub Main(ByVal args() As String)
        data = XElement.Load(If(args.Length > 1, args(1), IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data.xml")))
        Dim listener As New HttpListener
        listener.Prefixes.Add("http://127.0.0.1:" & args(0) & "/")
        listener.Start()
        Console.WriteLine("Broker API stand-in at http://127.0.0.1:" & args(0) & "/beta/")
        Do
            Dim context As HttpListenerContext = listener.GetContext()
            Dim answer As String
            Try
                Dim body As String = New IO.StreamReader(context.Request.InputStream).ReadToEnd()
                Dim result As Object = Route(context.Request, body)
                answer = If(TypeOf result Is XElement, DirectCast(result, XElement).ToString(SaveOptions.DisableFormatting), result)
            Catch e As Exception
                Dim failure = TryCast(e, BrokerError)
                context.Response.StatusCode = If(failure Is Nothing, 400, failure.Status)
                If failure IsNot Nothing AndAlso failure.TokenRejected Then
                    context.Response.AddHeader("WWW-Authenticate", "OAuth realm="""",oauth_problem=token_rejected")
                End If
                answer = (<error><%= e.Message %></error>).ToString
            End Try
            Dim bytes As Byte() = Encoding.UTF8.GetBytes(answer)
            context.Response.ContentType = "application/xml"
            context.Response.ContentLength64 = bytes.Length
            context.Response.OutputStream.Write(bytes, 0, bytes.Length)
            context.Response.Close()
        Loop
    End Sub

    Function Route(ByVal request As HttpListenerRequest, ByVal body As String) As Object
        Dim path As String = request.Url.AbsolutePath
        If Not path.StartsWith("/beta/") Then
            Throw New BrokerError(404, "no such endpoint")
        End If
        path = path.Substring("/beta/".Length)
        Select Case request.HttpMethod & " " & path
            Case "POST user/profile"
                CheckTki(request, body)
                Return <response><accounts><%= From a In data.<account> Select <account><%= a.@id %></account> %></accounts></response>
            Case "POST user/summary"
                CheckTki(request, body)
                Return <response><%= From a In data.<account> Select <account id=<%= a.@id %>><%= From p In a.<position> Select Position(p) %></account> %></response>
            Case "POST account/balances"
                CheckTki(request, body)
                Return Balances(Find("account", XElement.Parse(body).<account>.Value))
            Case "POST trade/submit"
                CheckTki(request, body)
                Dim fixml = XElement.Parse(XElement.Parse(body).<trade>.<fixml>.Value)
                Dim order = fixml.Elements().First()
                Dim side As String = Choose(Val(order.@Side), "BUY", "SELL", Nothing, Nothing, "SELL_SHORT")
                If side Is Nothing Then
                    Throw New BrokerError(400, "unknown side " & order.@Side)
                End If
                Return <response><%= Record(order.@Acct, order.Elements().First(Function(x) x.Name.LocalName = "Instrmt").@Sym, side, order.Elements().First(Function(x) x.Name.LocalName = "OrdQty").@Qty) %></response>
            Case "GET oauth/renew_access_token"
                Dim expired = CheckOAuth(request, True)
                Dim renewed = <token value=<%= Guid.NewGuid.ToString("N") %> secret=<%= Guid.NewGuid.ToString("N") %>/>
                expired.ReplaceWith(renewed)
                Return "oauth_token=" & renewed.@value & "&oauth_token_secret=" & renewed.@secret
        End Select

        If Not path.StartsWith("user/profile/") Then
            Throw New BrokerError(404, "no such endpoint")
        End If
        CheckOAuth(request, False)
        Dim parts() As String = path.Substring("user/profile/".Length).Split("/"c)
        Dim query = QueryParameters(request.Url)
        Select Case request.HttpMethod & " " & parts(0)
            Case "GET orderlist"
                Dim marker As Integer = Val(If(query.FirstOrDefault(Function(p) p.Key = "marker").Value, "0"))
                Dim count As Integer = Val(If(query.FirstOrDefault(Function(p) p.Key = "count").Value, "10"))
                Dim orders = Find("account", parts(1)).<order>.Where(Function(o) CInt(o.@id) > marker).ToList()
                Return <GetOrderListResponse><orderList><%= orders.Take(count) %></orderList><%= If(orders.Count > count, <marker><%= orders(count - 1).@id %></marker>, Nothing) %></GetOrderListResponse>
            Case "POST previewequityorder", "POST placeequityorder", "POST previewoptionorder", "POST placeoptionorder"
                Return EquityOrOptionOrder(parts(0), XElement.Parse(body))
            Case "GET alerts"
                Return <AlertsResponse><%= If(parts.Length = 1, data.<alert>.ToArray(), {Find("alert", parts(1))}) %></AlertsResponse>
            Case "DELETE alerts"
                Find("alert", parts(1)).Remove()
                Return <DeleteAlertResponse><result>SUCCESS</result><id><%= parts(1) %></id></DeleteAlertResponse>
            Case "GET quote"
                Dim detailFlag = query.FirstOrDefault(Function(p) p.Key = "detailFlag").Value
                Return <QuoteResponse><%= From s In parts(1).Split(","c) Select Quote(s, detailFlag) %></QuoteResponse>
        End Select
        Throw New BrokerError(404, "no such endpoint")
    End Function

    ''' <summary>
    ''' The TKI signature: lower-case hex HMAC-MD5, keyed with the user secret, of the Base64 of the
    ''' body followed by the TKI_TIMESTAMP header, whose Unix seconds must be within five minutes of now.
    ''' </summary>
    Sub CheckTki(ByVal request As HttpListenerRequest, ByVal body As String)
        Dim signed As String = Convert.ToBase64String(Encoding.UTF8.GetBytes(body & request.Headers("TKI_TIMESTAMP")))
        Dim hash As Byte() = New HMACMD5(Encoding.ASCII.GetBytes(data.<consumer>.@secret)).ComputeHash(Encoding.ASCII.GetBytes(signed))
        Dim age As Double = (Date.UtcNow - New Date(1970, 1, 1)).TotalSeconds - Val(request.Headers("TKI_TIMESTAMP"))
        If request.Headers("TKI_USERKEY") <> data.<consumer>.@key OrElse Math.Abs(age) > 300 OrElse
           request.Headers("TKI_SIGNATURE") <> BitConverter.ToString(hash).Replace("-", "").ToLower() Then
            Throw New BrokerError(401, "TKI signature rejected")
        End If
    End Sub

    ''' <summary>
    ''' The OAuth 1.0 HMAC-SHA1 signature over the parameters received in the query and in the
    ''' Authorization header; returns the token's element. An expired token passes only for renewal.
    ''' </summary>
    Function CheckOAuth(ByVal request As HttpListenerRequest, ByVal renewing As Boolean) As XElement
        Dim parameters = QueryParameters(request.Url)
        Dim authorization As String = request.Headers("Authorization")
        If authorization IsNot Nothing AndAlso authorization.StartsWith("OAuth ") Then
            For Each pair As String In authorization.Substring("OAuth ".Length).Split(","c)
                Dim nameValue() As String = pair.Trim().Split(New Char() {"="c}, 2)
                If nameValue(0) <> "realm" Then
                    ' Each value keeps any double quotes around it, because only the name is split
                    ' off and the value is then unescaped. A standard OAuth 1.0 Authorization
                    ' header quotes every value, as in oauth_token="abc", and a server following
                    ' OAuth 1.0 strips those quotes. So here such a header yields token and
                    ' signature values that still carry the quotes, and the token lookup and
                    ' signature check then fail.
                    parameters.Add(New KeyValuePair(Of String, String)(nameValue(0), Uri.UnescapeDataString(nameValue(1))))
                End If
            Next
        End If
        Dim signature As String = parameters.FirstOrDefault(Function(p) p.Key = "oauth_signature").Value
        Dim tokenValue As String = parameters.FirstOrDefault(Function(p) p.Key = "oauth_token").Value
        Dim token = data.<token>.FirstOrDefault(Function(t) t.@value = tokenValue)
        If token Is Nothing OrElse parameters.FirstOrDefault(Function(p) p.Key = "tki_userkey").Value <> data.<consumer>.@key Then
            Throw New BrokerError(401, "unknown key or token")
        End If
        ' The signature is checked, but oauth_timestamp is never compared with the clock and no
        ' nonce is remembered. A repeated request with the same nonce and timestamp therefore
        ' passes again. An OAuth 1.0 HMAC-SHA1 server refuses a nonce, timestamp and token
        ' combination it has already seen.
        Dim signedParameters = From p In parameters Where p.Key <> "oauth_signature"
                               Let name = Uri.EscapeDataString(p.Key), value = Uri.EscapeDataString(p.Value)
                               Order By name, value Select name & "=" & value
        Dim signatureBase As String = request.HttpMethod & "&" & Uri.EscapeDataString(request.Url.GetLeftPart(UriPartial.Path)) & "&" &
                                      Uri.EscapeDataString(String.Join("&", signedParameters))
        Dim key As String = Uri.EscapeDataString(data.<consumer>.@secret) & "&" & Uri.EscapeDataString(token.@secret)
        If signature <> Convert.ToBase64String(New HMACSHA1(Encoding.ASCII.GetBytes(key)).ComputeHash(Encoding.ASCII.GetBytes(signatureBase))) Then
            Throw New BrokerError(401, "OAuth signature rejected")
        End If
        If token.@expired = "true" AndAlso Not renewing Then
            Throw New BrokerError(401, "token expired", True)
        End If
        Return token
    End Function

    Function QueryParameters(ByVal url As Uri) As List(Of KeyValuePair(Of String, String))
        Return (From pair In url.Query.TrimStart("?"c).Split("&"c) Where pair <> ""
                Let nameValue = pair.Split(New Char() {"="c}, 2)
                Select New KeyValuePair(Of String, String)(WebUtility.UrlDecode(nameValue(0)), WebUtility.UrlDecode(nameValue.ElementAtOrDefault(1) & ""))).ToList()
    End Function

    ''' <summary>
    ''' The account or alert of that id; an unknown one is answered 404.
    ''' </summary>
    Function Find(ByVal kind As String, ByVal id As String) As XElement
        Dim found = data.Elements(kind).FirstOrDefault(Function(e) e.@id = id)
        If found Is Nothing Then
            Throw New BrokerError(404, "unknown " & kind & " " & id)
        End If
        Return found
    End Function

    Function Amount(ByVal text As String) As Decimal
        Return Decimal.Parse(text, Globalization.CultureInfo.InvariantCulture)
    End Function

    Function LastPrice(ByVal symbol As String) As Decimal
        Dim quote = data.<quote>.FirstOrDefault(Function(q) q.@symbol = symbol)
        If quote Is Nothing Then
            Throw New BrokerError(404, "unknown symbol " & symbol)
        End If
        Return Amount(quote.@last)
    End Function

    Function Quote(ByVal symbol As String, ByVal detailFlag As String) As XElement
        Dim last As Decimal = LastPrice(symbol)
        Dim found = data.<quote>.First(Function(q) q.@symbol = symbol)
        If detailFlag = "ALL" Then
            Return <quote symbol=<%= symbol %> last=<%= last %> bid=<%= found.@bid %> ask=<%= found.@ask %>/>
        End If
        Return <quote symbol=<%= symbol %> last=<%= last %>/>
    End Function

    Function Position(ByVal p As XElement) As XElement
        Return <position symbol=<%= p.@symbol %> quantity=<%= p.@quantity %> price=<%= LastPrice(p.@symbol) %> marketvalue=<%= Amount(p.@quantity) * LastPrice(p.@symbol) %>/>
    End Function

    ''' <summary>
    ''' Cash, the positions at their last prices, and the two added up.
    ''' </summary>
    Function Balances(ByVal account As XElement) As XElement
        Dim securities As Decimal = account.<position>.Sum(Function(p) Amount(p.@quantity) * LastPrice(p.@symbol))
        Return <response><accountbalance><account><%= account.@id %></account><cash><%= account.@cash %></cash>
                   <securities><%= securities %></securities><accountvalue><%= Amount(account.@cash) + securities %></accountvalue></accountbalance></response>
    End Function

    ''' <summary>
    ''' Adds an open order to the account and returns it; an unknown account or symbol, or a quantity
    ''' not above 0, is refused.
    ''' </summary>
    Function Record(ByVal accountId As String, ByVal symbol As String, ByVal side As String, ByVal quantity As String) As XElement
        Dim account = Find("account", accountId)
        Dim price As Decimal = LastPrice(symbol)
        If Val(quantity) <= 0 Then
            Throw New BrokerError(400, "quantity must be above 0")
        End If
        Dim order = <order id=<%= data.Descendants("order").Select(Function(o) CInt(o.@id)).DefaultIfEmpty(0).Max() + 1 %>
                        symbol=<%= symbol %> side=<%= side %> quantity=<%= quantity %> status="OPEN"
                        estimatedcost=<%= Amount(quantity) * price %>/>
        account.Add(order)
        Return order
    End Function

    ''' <summary>
    ''' The four order calls of the order module: a preview checks the order and estimates it, a
    ''' place also records it. An option's estimate is 100 shares a contract at its limit price.
    ''' </summary>
    Function EquityOrOptionOrder(ByVal requestType As String, ByVal body As XElement) As XElement
        Dim field = Function(name As String) body.Descendants().First(Function(x) x.Name.LocalName = name).Value
        If body.Name.LocalName.ToLower() <> requestType OrElse Val(field("quantity")) <= 0 Then
            Throw New BrokerError(400, "bad order")
        End If
        Find("account", field("accountId"))
        Dim unitPrice As Decimal = LastPrice(field("symbol"))
        If requestType.EndsWith("optionorder") Then
            unitPrice = 100 * Amount(field("limitPrice"))
        End If
        Dim answer = <order accountId=<%= field("accountId") %> symbol=<%= field("symbol") %> orderAction=<%= field("orderAction") %>
                         quantity=<%= field("quantity") %> clientOrderId=<%= field("clientOrderId") %> estimatedTotalAmount=<%= Amount(field("quantity")) * unitPrice %>/>
        If requestType.StartsWith("place") Then
            answer.Add(New XAttribute("orderNum", Record(field("accountId"), field("symbol"), field("orderAction"), field("quantity")).@id))
        End If
        answer.Name = body.Name.LocalName & "Response"
        Return answer
    End Function

End Module
