''' <summary>
''' The main window: each button runs the Module1 procedures of its module, which show the answers
''' in the boxes here and cache them under gblTKDirectory.
''' </summary>
Public Class MainForm

    '* Creates the TradeKing directory and reads the keys from cttk.ini
    Private Sub MainForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        IO.Directory.CreateDirectory(gblTKDirectory)
        tki_userkey = GetTradeKingVariable("tki_userkey")
        oauth_consumer_secret = GetTradeKingVariable("oauth_consumer_secret")
        gblTKUserKey = tki_userkey
        gblTKUserSecret = oauth_consumer_secret
        '* TKAPIURL, when set, replaces the production base URL of every request
        Dim apiUrl As String = GetTradeKingVariable("TKAPIURL")
        If apiUrl <> "" Then
            TKApiUrl = apiUrl
            TKAccountsUrl = TKApiUrl & "user/profile/"
            TKMarketUrl = TKAccountsUrl
            TKOrderUrl = TKAccountsUrl
        End If
    End Sub

    '* Accounts module: the account list and the balances
    Private Sub sltList_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles sltList.Click
        GetAccountList()
        GetBalances()
    End Sub

    '* Portfolios module: the positions
    Private Sub sltPortfolio_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles sltPortfolio.Click
        GetPositions()
    End Sub

    '* Order module: places the orders the front end wrote (TKPLACEORDER_SYMBOL1, 2, ...), clearing
    '* each symbol once placed so that it is placed once, then gets the order list
    Private Sub sltOrder_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles sltOrder.Click
        Dim i As Integer = 1
        Do While GetTradeKingVariable("TKPLACEORDER_SYMBOL" & i) <> ""
            Try
                PlaceEquityOrder(i)
                ClearTradeKingVariables("TKPLACEORDER_SYMBOL" & i)
            Catch Excep As Net.WebException
            End Try
            i += 1
        Loop
        GetOrderList()
    End Sub

    '* Market module: quotes for the symbols in SymbolsBox
    Private Sub sltMarket_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles sltMarket.Click
        GetQuotes(1, SymbolsBox.Text)
    End Sub

End Class
