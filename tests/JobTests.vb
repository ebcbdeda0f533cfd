Imports System.Net
Imports ETradeAPI1.Account
Imports ETradeAPI1.Order
Imports Xunit

''' <summary>
''' The jobs, each through the program's own code against the broker API stand-in: a button of
''' MainForm for those a user starts there, the public Orders and Accounts calls for the others.
''' </summary>
<Collection("Back end")>
Public Class JobTests

    ''' <summary>
    ''' The one BackEnd of the "Back end" collection, shared by every test. The broker process and
    ''' MainForm live for the whole run, so what a test changes in the broker's memory (placed
    ''' orders, a deleted alert, a renewed token) stays for the tests after it.
    ''' </summary>
    ReadOnly backEnd As BackEnd

    Public Sub New(ByVal backEnd As BackEnd)
        Me.backEnd = backEnd
        ' xUnit makes a new JobTests for each test, so gblTKDirectory is rebuilt with only the
        ' sample cttk.ini before every test. This leaves the broker's data and Module1's globals
        ' as they are, which is why tests that change globals restore them in a Finally.
        backEnd.ResetSettings()
    End Sub

    <Fact>
    Public Sub AccountListButtonShowsAndCachesTheAccounts()
        backEnd.Form.sltList.PerformClick()
        Assert.Contains("<account>38580002</account>", backEnd.Form.AccountsBox.Text)
        Assert.Contains("<account>38580002</account>", IO.File.ReadAllText(BackEnd.TKFile("TKAccounts.txt")))
    End Sub

    <Fact>
    Public Sub AccountListButtonShowsTheBalancesOfTheDefaultAccount()
        ' The broker's Balances adds cash to quantity times last price for each position: 100 ×
        ' 190.25 = 19025.00 and 250 × 50.40 = 12600.00, plus 25000.00, gives 56625.00. The two
        ' places are kept because Decimal keeps the scale of its operands.
        backEnd.Form.sltList.PerformClick()
        ' 25000.00 cash + 100 AAPL at 190.25 + 250 CSCO at 50.40
        Assert.Contains("<accountvalue>56625.00</accountvalue>", backEnd.Form.BalancesBox.Text)
        Assert.Contains("<accountvalue>56625.00</accountvalue>", IO.File.ReadAllText(BackEnd.TKFile("TKBalances.txt")))
    End Sub

    <Fact>
    Public Sub TheRetiredBalanceCallSendsTheBodyItSignsAndRaisesAFailedConnection()
        ' The account the echoed body must name.
        gblAccountDefault = "38580001"
        Dim apiUrl As String = TKApiUrl
        Try
            Using echo As New HttpListener
                ' "&" binds looser than "+", so the port is Port + 1 = 18081, where only this
                ' listener answers.
                echo.Prefixes.Add("http://127.0.0.1:" & BackEnd.Port + 1 & "/")
                echo.Start()
                TKApiUrl = "http://127.0.0.1:" & BackEnd.Port + 1 & "/beta/"
                ' Serves one request only, writing its body back as the answer, so the call
                ' returns exactly the body it sent.
                Threading.Tasks.Task.Run(Sub()
                                             Dim context As HttpListenerContext = echo.GetContext()
                                             Using body As New IO.StreamReader(context.Request.InputStream), answer As New IO.StreamWriter(context.Response.OutputStream)
                                                 answer.Write(body.ReadToEnd())
                                             End Using
                                         End Sub)
                Assert.Equal("<request><account>38580001</account></request>", New Accounts().xxGetAccountBalance("", "", ""))
            End Using
            ' The listener is gone here but TKApiUrl still points at 18081, so the connection
            ' fails and the call must raise WebException.
            Assert.Throws(Of WebException)(Function() New Accounts().xxGetAccountBalance("", "", ""))
        Finally
            ' TKApiUrl is a shared global; left at 18081, every later call built on it would fail.
            TKApiUrl = apiUrl
        End Try
    End Sub

    <Fact>
    Public Sub TKITimestampsAreUnixSecondsWhileSummerTimeIsInEffect()
        ' One of the two zones keeps summer time on any day; neither did on 1970-01-01
        Dim zone As String = If(TimeZoneInfo.FindSystemTimeZoneById("Europe/Berlin").IsDaylightSavingTime(Date.UtcNow), "Europe/Berlin", "Australia/Sydney")
        ' Nothing when TZ was unset; SetEnvironmentVariable with Nothing removes it again.
        Dim localZone As String = Environment.GetEnvironmentVariable("TZ")
        WriteTradeKingVariable("TKPLACEORDER_ORDERACTION1", "BUY")
        WriteTradeKingVariable("TKPLACEORDER_SYMBOL1", "AAPL")
        WriteTradeKingVariable("TKPLACEORDER_QUANTITY1", "5")
        ' Emptied so the asserts can only pass on what these clicks write.
        backEnd.Form.AccountsBox.Text = ""
        backEnd.Form.BalancesBox.Text = ""
        ' With TZ changed and TimeZoneInfo's cache cleared, local time runs at the zone's summer
        ' offset. Unix seconds worked out through the wrong offset come out 3600 seconds off,
        ' beyond the 300 either way the broker's TKI check allows, so the call would get 401.
        Environment.SetEnvironmentVariable("TZ", zone)
        TimeZoneInfo.ClearCachedData()
        Try
            ' The list button's answers come from the broker's TKI-signed POSTs, user/profile and
            ' account/balances, both checked against its clock.
            backEnd.Form.sltList.PerformClick()
            backEnd.Form.sltOrder.PerformClick()
        Finally
            ' Restoring in Finally keeps a failed click from leaving the zone changed for later
            ' tests.
            Environment.SetEnvironmentVariable("TZ", localZone)
            TimeZoneInfo.ClearCachedData()
        End Try
        Assert.Contains("<account>38580002</account>", backEnd.Form.AccountsBox.Text)
        Assert.Contains("<accountvalue>56625.00</accountvalue>", backEnd.Form.BalancesBox.Text)
        Assert.Contains("symbol=""AAPL"" side=""BUY"" quantity=""5""", IO.File.ReadAllText(BackEnd.TKFile("TKPLACEORDERSTATUS1.txt")))
    End Sub

    <Fact>
    Public Sub PortfolioButtonShowsThePositions()
        backEnd.Form.sltPortfolio.PerformClick()
        ' The price is the quote's last price and marketvalue is quantity times it: 250 × 50.40 =
        ' 12600.00.
        Assert.Contains("<position symbol=""CSCO"" quantity=""250"" price=""50.40"" marketvalue=""12600.00""", backEnd.Form.PositionsBox.Text)
        Assert.Contains("CSCO", IO.File.ReadAllText(BackEnd.TKFile("TKPositions.txt")))
    End Sub

    <Fact>
    Public Sub OrderButtonShowsTheOrderList()
        backEnd.Form.sltOrder.PerformClick()
        ' The broker lists the account's orders with an id above the marker (0 when none is sent),
        ' ten at a time unless a count is sent.
        Assert.Contains("<order id=""1"" symbol=""GOOG""", backEnd.Form.TextBox1.Text)
        Assert.Contains("<order id=""1"" symbol=""GOOG""", IO.File.ReadAllText(BackEnd.TKFile("TKOrderList.txt")))
        ' A token with "+", "/" and "=" reaches the broker as it is
        WriteTradeKingVariable("oauth_token", "sample+plus/slash=")
        ' The broker reads the query as a form, where a bare "+" becomes a space and no token
        ' would match. The list shows only if the token goes out percent-encoded (%2B, %2F, %3D)
        ' and is signed that way. This secret must equal the one the broker holds for the token,
        ' since it is half the HMAC key.
        WriteTradeKingVariable("oauth_token_secret", "sample_plus_secret")
        backEnd.Form.sltOrder.PerformClick()
        Assert.Contains("<order id=""1"" symbol=""GOOG""", backEnd.Form.TextBox1.Text)
    End Sub

    <Fact>
    Public Sub QuotesButtonShowsTheQuotesOfTheSymbolsBox()
        backEnd.Form.SymbolsBox.Text = "AAPL,BIDU"
        backEnd.Form.sltMarket.PerformClick()
        ' The broker adds bid and ask only when detailFlag is ALL, so this also checks the flag
        ' the button sends.
        Assert.Contains("<quote symbol=""BIDU"" last=""95.80"" bid=""95.75"" ask=""95.85"" />", backEnd.Form.QuotesBox.Text)
        ' The 1 in the file name is the index MainForm passes to GetQuotes.
        Assert.Contains("symbol=""AAPL""", IO.File.ReadAllText(BackEnd.TKFile("TKQUOTES1.txt")))
    End Sub

    <Fact>
    Public Sub OrderButtonPlacesEachOrderTheFrontEndWroteOnce()
        ' The first is refused (no quote for NOPE): it keeps its symbol and the others are placed.
        WriteTradeKingVariable("TKPLACEORDER_ORDERACTION1", "BUY")
        ' Traced over the two clicks. The first: 1 fails, since the broker answers 404 for a
        ' symbol without a quote and the loop swallows the WebException, so SYMBOL1 stays; 2 and 3
        ' are placed and their symbols cleared. The second: 1 fails again, then SYMBOL2 is empty
        ' and the loop stops, so neither 2 nor 3 is placed twice.
        WriteTradeKingVariable("TKPLACEORDER_SYMBOL1", "NOPE")
        WriteTradeKingVariable("TKPLACEORDER_QUANTITY1", "2")
        WriteTradeKingVariable("TKPLACEORDER_ORDERACTION2", "buy")
        WriteTradeKingVariable("TKPLACEORDER_SYMBOL2", "BIDU")
        WriteTradeKingVariable("TKPLACEORDER_QUANTITY2", "7")
        WriteTradeKingVariable("TKPLACEORDER_ORDERACTION3", "SELL_SHORT")
        WriteTradeKingVariable("TKPLACEORDER_SYMBOL3", "MON")
        WriteTradeKingVariable("TKPLACEORDER_QUANTITY3", "3")
        backEnd.Form.sltOrder.PerformClick()
        backEnd.Form.sltOrder.PerformClick()
        Assert.False(IO.File.Exists(BackEnd.TKFile("TKPLACEORDERSTATUS1.txt")))
        ' The symbol is kept, so any later click tries order 1 again.
        Assert.Equal("NOPE", GetTradeKingVariable("TKPLACEORDER_SYMBOL1"))
        Assert.Contains("symbol=""BIDU"" side=""BUY"" quantity=""7""", IO.File.ReadAllText(BackEnd.TKFile("TKPLACEORDERSTATUS2.txt")))
        Assert.Contains("symbol=""MON"" side=""SELL_SHORT"" quantity=""3""", IO.File.ReadAllText(BackEnd.TKFile("TKPLACEORDERSTATUS3.txt")))
        Assert.Equal("", GetTradeKingVariable("TKPLACEORDER_SYMBOL2"))
        ' A second placement of order 2 would have added another BIDU order of 7 under the next
        ' id.
        Assert.Single(Text.RegularExpressions.Regex.Matches(backEnd.Form.TextBox1.Text, "symbol=""BIDU"" side=""BUY"" quantity=""7"""))
    End Sub

    <Fact>
    Public Sub AnExpiredTokenIsRenewedAndTheCallRetried()
        ' The sample data marks this token expired. The broker checks its signature, then answers
        ' 401 with WWW-Authenticate oauth_problem=token_rejected, which the program is expected to
        ' meet by renewing and retrying.
        WriteTradeKingVariable("oauth_token", "sample_expired_token")
        WriteTradeKingVariable("oauth_token_secret", "sample_expired_secret")
        backEnd.Form.sltOrder.PerformClick()
        Assert.Contains("<order id=""1"" symbol=""GOOG""", backEnd.Form.TextBox1.Text)
        ' The broker's renewal replaced this token's element with a new random pair, so
        ' sample_expired_token is unknown to the broker for the rest of the run.
        Assert.NotEqual("sample_expired_token", GetTradeKingVariable("oauth_token"))
        Assert.NotEqual("", GetTradeKingVariable("oauth_token_secret"))
        ' Each renewal gives its connection back, so two more in a row are answered too
        Dim token As String = GetTradeKingVariable("oauth_token")
        Dim secret As String = GetTradeKingVariable("oauth_token_secret")
        Dim oauth As New OAuth.OAuthBase
        ' RenewAccessToken hands the new pair back through its ByRef arguments, so the second call
        ' signs with the pair the first one got. The old pair would be refused, as the broker
        ' replaced it.
        oauth.RenewAccessToken(token, secret)
        oauth.RenewAccessToken(token, secret)
        Assert.NotEqual("", token)
    End Sub

    <Fact>
    Public Sub OrdersArePreviewedAndPlaced()
        Dim orders As New Orders
        Dim equity As New Orders.EquityOrderRequest With {.accountId = "38580002", .symbol = "AAPL", .quantity = 4, .orderAction = Orders.EquityOrderAction.SELL}
        ' An equity estimate is quantity times last price: 4 × 190.25 = 761.00.
        Assert.Contains("estimatedTotalAmount=""761.00""", orders.PreviewEquityOrder("sample_access_token", "sample_token_secret", equity))
        Dim placed As String = orders.PlaceEquityOrder("sample_access_token", "sample_token_secret", equity)
        ' The broker gives a new order the highest id across all accounts plus one, which depends
        ' on what earlier tests placed, so the id is read from the answer.
        Dim orderNum As String = Text.RegularExpressions.Regex.Match(placed, "orderNum=""(\d+)""").Groups(1).Value
        Assert.Contains("<order id=""" & orderNum & """ symbol=""AAPL"" side=""SELL"" quantity=""4""", orders.GetOrderList("sample_access_token", "sample_token_secret", "38580002", Nothing, 0))
        Dim optionOrder As New Orders.OptionOrderRequest With {.accountId = "38580002", .clientOrderId = "c7", .symbol = "GOOG", .quantity = 2, .limitPrice = 3.5, .orderAction = Orders.OptionOrderAction.BUY_OPEN}
        ' Both are restored in the Finally, since everything after this test shares them.
        Dim culture As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        Dim orderUrl As String = TKOrderUrl
        ' Prices keep their decimal point where the culture writes a comma
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            ' An option is estimated at 100 shares a contract at its limit price: 2 × 100 × 3.5 =
            ' 700.0. The broker parses with the invariant culture, so a "3,5" written under de-DE
            ' would read as 35 and give 7000.
            Assert.Contains("clientOrderId=""c7"" estimatedTotalAmount=""700.0""", orders.PreviewOptionOrder("sample_access_token", "sample_token_secret", optionOrder))
            Assert.Contains("<PlaceOptionOrderResponse", orders.PlaceOptionOrder("sample_access_token", "sample_token_secret", optionOrder))
            ' A connection that fails raises its WebException
            TKOrderUrl = "http://127.0.0.1:1/"
            ' Nothing is expected to listen on port 1, so the connection is refused and the
            ' preview must raise WebException rather than return.
            Assert.Throws(Of WebException)(Function() orders.PreviewEquityOrder("sample_access_token", "sample_token_secret", equity))
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = culture
            TKOrderUrl = orderUrl
        End Try
    End Sub

    <Fact>
    Public Sub AlertsAreListedAndDeleted()
        Dim accounts As New Accounts
        Assert.Contains("<alert id=""1"" symbol=""AAPL""", accounts.GetAlerts("sample_access_token", "sample_token_secret", ""))
        ' The broker removes alert 2 from its memory, so it stays deleted for the rest of the run.
        Assert.Contains("<id>2</id>", accounts.DeleteAlert("sample_access_token", "sample_token_secret", "2"))
        ' The broker's lookup now finds no alert 2 and answers 404, which arrives as a
        ' WebException carrying that response.
        Dim gone = Assert.Throws(Of WebException)(Function() accounts.GetAlerts("sample_access_token", "sample_token_secret", "2"))
        Assert.Equal(HttpStatusCode.NotFound, DirectCast(gone.Response, HttpWebResponse).StatusCode)
        ' An empty id is expected to be refused by Accounts itself, before any request.
        Assert.Throws(Of ArgumentNullException)(Function() accounts.DeleteAlert("sample_access_token", "sample_token_secret", ""))
    End Sub

    <Fact>
    Public Sub TheProgramStartsAndItsLoadMakesTheTKDirectory()
        ' The directory under the output folder that Load makes when gblTKDirectory keeps the
        ' program's own value. It is deleted first so that its existence afterwards shows this
        ' start made it.
        Dim tkDirectory As String = IO.Path.Combine(BackEnd.OutputDirectory, "Logs", "TK")
        If IO.Directory.Exists(tkDirectory) Then
            IO.Directory.Delete(tkDirectory, True)
        End If
        ' A separate process, so the gblTKDirectory this test run set does not apply to it.
        Using program As Process = Process.Start("mono", """" & IO.Path.Combine(BackEnd.OutputDirectory, "ETradeAPI1.exe") & """")
            ' Waits up to 30000 ms for the directory, or for the program to end.
            Threading.SpinWait.SpinUntil(Function() IO.Directory.Exists(tkDirectory) OrElse program.HasExited, 30000)
            Assert.False(program.HasExited)
            ' The window would keep the program running, so it is ended here.
            program.Kill()
        End Using
        Assert.True(IO.Directory.Exists(tkDirectory))
    End Sub

    <Fact>
    Public Sub WithNoAccountTheOrderBoxIsLeftEmpty()
        WriteTradeKingVariable("TKACCOUNTIDDEFAULT", "")
        ' Filled first, so an empty box afterwards shows the button cleared it.
        backEnd.Form.TextBox1.Text = "an earlier list"
        backEnd.Form.sltOrder.PerformClick()
        Assert.Equal("", backEnd.Form.TextBox1.Text)
    End Sub

    <Fact>
    Public Sub AFailedQuoteShowsNoData()
        ' The broker has no quote for NOSUCH and answers 404.
        backEnd.Form.SymbolsBox.Text = "NOSUCH"
        backEnd.Form.sltMarket.PerformClick()
        Assert.Equal("No Data", backEnd.Form.QuotesBox.Text)
        Assert.Contains("TKQUOTES1=No Data", IO.File.ReadAllText(BackEnd.TKFile("TKQUOTES1.txt")))
    End Sub

    <Fact>
    Public Sub RequestsSignedWithAWrongSecretAreRefused()
        Dim secret As String = oauth_consumer_secret
        ' oauth_consumer_secret is the first half of the OAuth HMAC-SHA1 key, and gblTKUserSecret
        ' is expected to key the TKI HMAC-MD5. The broker recomputes both with its own secret and
        ' answers 401 on a mismatch.
        oauth_consumer_secret = "wrong"
        gblTKUserSecret = "wrong"
        Try
            Dim oauthCall = Assert.Throws(Of WebException)(Function() New Orders().GetOrderList("sample_access_token", "sample_token_secret", "38580001", Nothing, 0))
            Assert.Equal(HttpStatusCode.Unauthorized, DirectCast(oauthCall.Response, HttpWebResponse).StatusCode)
            Dim tkiCall = Assert.Throws(Of WebException)(Function() New Accounts().GetAccountList("", ""))
            Assert.Equal(HttpStatusCode.Unauthorized, DirectCast(tkiCall.Response, HttpWebResponse).StatusCode)
        Finally
            ' A wrong secret left in the globals would fail every later signed call.
            oauth_consumer_secret = secret
            gblTKUserSecret = secret
        End Try
    End Sub
End Class
