Imports ETradeAPI1.Account
Imports ETradeAPI1.OAuth
Imports ETradeAPI1.Order
Imports ETradeAPI1.Market

''' <summary>
''' Holds the shared session state and the helpers that keep settings in section [cttk] of cttk.ini
''' under gblTKDirectory. Each Get procedure reads the stored tokens from that file, calls the API,
''' shows the result on MainForm and caches it to a file.
''' </summary>
Module Module1

    '************************************************************************************************
    '* This module contains the TradeKing variable retrieval procedures and TradeKing API
    '* modules to perform the following processes:
    '* - Product Key Establishment
    '* - OAuth Authentication and Authorization
    '* - Accounts module; sltList
    '*       - calls the account list and balance procedures
    '* - Portfolios module; sltPortfolio
    '*       - calls the positions procedure
    '* - Order module; sltOrder
    '*       - calls the get order list and get place equity order procedures
    '* - Market module; sltMarket
    '*       - calls the quotes procedure
    '************************************************************************************************
    Declare Function ShellExecute Lib "shell32.dll" Alias "ShellExecuteA" (ByVal hWnd As Integer, ByVal lpOperation As String, ByVal lpFile As String, ByVal lpParameters As String, ByVal lpDirectory As String, ByVal nShowCmd As Integer) As Integer
    ''' <summary>
    ''' The ANSI aliases marshal strings as single-byte text. lpReturnedString must already be a
    ''' string of at least nSize characters, because the function writes into that buffer.
    ''' </summary>
    Declare Function GetPrivateProfileString Lib "kernel32.dll" Alias "GetPrivateProfileStringA" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As String, ByVal nSize As Integer, ByVal lpFileName As String) As Integer
    ''' <summary>
    ''' Passing "" as lpString stores the key with an empty value instead of removing it; reading it
    ''' back then gives "", the same as a missing key.
    ''' </summary>
    Declare Function WritePrivateProfileString Lib "kernel32.dll" Alias "WritePrivateProfileStringA" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpString As String, ByVal lpFileName As String) As Integer
    '* All files are written in the TradeKing directory (Logs\TK under the application directory)
    Public gblTKDirectory As String = My.Application.Info.DirectoryPath & "\Logs\TK"
    Public gblApplicationRoot As String = My.Application.Info.DirectoryPath
    '* The Developer supplies the password
    Public gblDevPassword As String = ""
    '* Constants assigning the TradeKing base URLs based on the computing environment - Production or Sandbox
    Public Const ETAccountsProductionUrl As String = "https://tkapi.tradeking.com/beta/user/profile/"
    Public Const ETMarketProductionUrl As String = "https://tkapi.tradeking.com/beta/user/profile/"
    Public Const ETOrderProductionUrl As String = "https://tkapi.tradeking.com/beta/user/profile/"
    Public Const ETAccountsSandboxUrl As String = "https://etwssandbox.etrade.com/accounts/sandbox/rest/"
    Public Const ETMarketSandboxUrl As String = "https://etwssandbox.etrade.com/market/sandbox/rest/"
    Public Const ETOrderSandboxUrl As String = "https://etwssandbox.etrade.com/order/sandbox/rest/"
    '* URLs for accessing the TradeKing API. Set environment variables as required.
    Public TKAccountsUrl As Object = ETAccountsProductionUrl
    ''' <summary>
    ''' These start on the production constants; pointing them at the sandbox constants changes the
    ''' base URL for every caller that reads them.
    ''' </summary>
    Public TKMarketUrl As Object = ETMarketProductionUrl
    Public TKOrderUrl As Object = ETOrderProductionUrl
    '* The base of every request's URL; the TKAPIURL setting in cttk.ini replaces it, and the three above with it.
    Public TKApiUrl As String = "https://tkapi.tradeking.com/beta/"
    Public TradeKingLoginPage As String = "http://www.tradeking.com"
    Public Const SW_SHOWNORMAL As Short = 1
    Public gblGotVerifier As Boolean
    Public gblAccountDefault As String
    Public gblTKUserKey As String
    Public gblTKUserSecret As String
    Public tki_appkey As String
    Public tki_userkey As String
    Public oauth_consumer_secret As String
    Public oauth_token As String
    Public oauth_token_secret As String

    '******************************************************************************************************************
    '*
    '* Name         :   Public Function RetrieveWebPage
    '* Description  :   Retrieves the web page at the URL defined in the inUrl parameter, sent by the calling procedure.
    '*                  - The page is converted to a string and returned to the calling procedure.
    '*                  - Returns empty if no page to convert or error in response from webserver
    '*
    '******************************************************************************************************************
    Public Function RetrieveWebPage(ByRef inUrl As String) As String

        '* Returns empty if no page to convert or error in response from webserver.
        On Error Resume Next

        '* Begin Local Variable Declarations ******************************************************************************
        Dim myResponseStream As IO.StreamReader
        Dim myhttpWebRequest As Net.HttpWebRequest
        Dim myhttpWebResponse As Net.HttpWebResponse
        Dim myWebPage As String

        Dim myUrl As String = inUrl
        '* End Local Variable Declarations**************************************************************************

        '* Define the Web request and response object methods
        myhttpWebRequest = Net.WebRequest.Create(myUrl)
        myhttpWebResponse = CType(myhttpWebRequest.GetResponse(), Net.HttpWebResponse)

        'Read the response stream from the webserver
        myResponseStream = New IO.StreamReader(myhttpWebResponse.GetResponseStream)
        ' Only the first line of the body is read, so a multi-line page is cut off at its first
        ' line break. Any failure, including a non-success status that makes GetResponse throw, is
        ' skipped by On Error Resume Next, and the function then returns Nothing.
        myWebPage = myResponseStream.ReadLine
        '* Release the response and its connection
        myResponseStream.Close()
        myhttpWebResponse.Close()

        '* Return the web page to the calling procedure
        RetrieveWebPage = myWebPage

    End Function 'RetrieveWebPage

    '******************************************************************************************************************
    '*
    '* Name         :   Public Function RetrieveHtmlValue (myString will contain the data to be extracted by the function).
    '* Description  :   Retrieves the html value that corresponds to the parameter, or variable, passed from the
    '*                  calling procedure.
    '*
    '******************************************************************************************************************
    Public Function RetrieveHtmlValue(ByRef inString As String, ByRef myString As String) As String

        '* Begin Local Variable Declarations*********************************************************************
        Dim iHtmlValStart As Short
        ' Positions are held in Short, so any position past 32,767 overflows, and this function
        ' has no error handler.
        Dim iHtmlValEnd As Short
        Dim myVal As String
        '* End Local Variable Declarations***********************************************************************

        RetrieveHtmlValue = ""
        ' Example: inString "oauth_token=abc&oauth_token_secret=xyz" with key "oauth_token" gives
        ' myVal "oauth_token=" (12 characters); InStr returns 1, so the value starts at 13, the
        ' next "&" is at 16, and Mid(..., 13, 3) returns "abc". This is a plain substring search
        ' and the first hit wins, so a key that is the tail of a longer name, such as "token",
        ' matches inside "oauth_token=". A missing key makes InStr return 0, leaving the start
        ' equal to Len(myVal), which the test below catches.
        myVal = myString & "="
        '* Get start of access_token value
        iHtmlValStart = InStr(inString, myVal) + Len(myVal)


        '* If we found the start of the access_token value...
        If iHtmlValStart <> Len(myVal) Then
            '* Find the end of the access_token value.  It is other key-value pairs. If you pass
            '   index=#, then the code will look for index=#, find the start of the value which follows
            '   it, and then seek for the end of the value, which is the & which preceeds the next key-
            '   value pair.  For the last key-value pair, which will be expires, the & will not be found.
            myVal = "&"
            iHtmlValEnd = InStr(iHtmlValStart, inString, myVal)

            ' if "&" is not found it is at the end so we set it to one more than the length of the string.
            If iHtmlValEnd = 0 Then
                ' Example: "a=1&b=22" with key "b" starts at 7 and finds no "&", so the end
                ' becomes 9 and Mid(..., 7, 2) returns "22".
                iHtmlValEnd = Len(inString) + 1
            End If

            '* So long as the index into our incoming string has been set we can read out the
            '   the valued to be returned
            If iHtmlValStart <> 0 And iHtmlValEnd <> 0 Then
                RetrieveHtmlValue = Mid(inString, iHtmlValStart, iHtmlValEnd - iHtmlValStart)
            End If
        End If
    End Function 'RetrieveHtmlValue

    '******************************************************************************************************************
    '*
    '* Name         :   LaunchWebPage  
    '* Description  :   Passes the page to ShellExecute with the default operation, which opens it in the default browser.
    '*
    '******************************************************************************************************************

    Private Sub LaunchWebPage(ByRef htmlPage As String)

        ' if there is a failure getting this started, well you have to click on the file to open it.
        'So let's not worry about it.
        On Error Resume Next

        Dim hwnd As Integer
        Dim intReturn As Integer

        hwnd = 0
        ' A Nothing operation uses the file's default verb, so a URL opens in the default browser,
        ' with C:\ as the working directory. The return value, which is greater than 32 on
        ' success, is not checked, and On Error Resume Next hides any exception.
        intReturn = ShellExecute(hwnd, Nothing, htmlPage, Nothing, "C:\", SW_SHOWNORMAL)

    End Sub

    '******************************************************************************************************************
    '*
    '* Name         :   LaunchApplication  
    '* Description  :   Passes the file to ShellExecute with the default operation, which launches the application.
    '*
    '******************************************************************************************************************
    Public Sub LaunchApplication(ByRef exename As String)

        ' if there is a failure getting this started, well you have to start the file manually
        '* Begin Local Variable Declarations
        Dim hwnd As Integer
        Dim intReturn As Integer
        '* End Local Variable Declarations

        hwnd = 0
        ' Unlike LaunchWebPage, this sub has no error handler, so an exception from the call
        ' reaches the caller; a failure reported only through the return value is ignored. The
        ' program starts with gblTKDirectory as its working directory.
        intReturn = ShellExecute(hwnd, Nothing, exename, Nothing, gblTKDirectory, SW_SHOWNORMAL)

    End Sub

    '*****************************************************************************************************************
    '*
    '*
    '* Name         :   Public Sub ClearTradeKingVariables
    '* Description  :   writes a blank string to the key passed to this sub. If you pass "ALL", then all the keys are
    '*                  cleared by deleting the ini file.
    '*****************************************************************************************************************
    Public Sub ClearTradeKingVariables(ByRef KeyToClear As String)

        'Do not display an error if the key or section is not found
        On Error Resume Next

        '* Begin Local Variable Declarations************************************************************************
        Dim rc As Integer
        Dim myv As Object
        Dim myfile As String = gblTKDirectory & "\cttk.ini"
        Dim fs As Object
        '* End Local Variable Declarations**************************************************************************

        If KeyToClear = "ALL" Then
            ' "ALL" deletes the whole of cttk.ini, including the stored oauth tokens. If the file
            ' is absent, getfile raises an error; On Error Resume Next moves on to Delete, which
            ' then also fails without notice.
            fs = CreateObject("Scripting.filesystemobject")
            myv = fs.getfile(myfile)
            myv.Delete(True)
        Else
            rc = WritePrivateProfileString("cttk", KeyToClear, "", myfile)
        End If

    End Sub

    '******************************************************************************************************************
    '*
    '*
    '* Name         :   Public Sub DeleteTradeKingFile
    '* Description  :   deletes a file in the TradeKing directory. 
    '*****************************************************************************************************************

    Public Sub DeleteTradeKingFile(ByRef FileName As String)

        '* Do not display an error if trying to delete files which are not there
        On Error Resume Next

        '* Begin Local Variable Declarations************************************************************************
        Dim myv As Object
        Dim fs As Object = CreateObject("Scripting.filesystemobject")
        '* End Local Variable Declarations*************************************************************************

        myv = fs.getfile(FileName)
        ' Delete(True) also removes read-only files. A missing file makes getfile fail, and the
        ' method then ends with no effect.
        myv.Delete(True)

    End Sub

    '******************************************************************************************************************
    '*
    '* Name             :     Public Sub WriteTradeKingVariable
    '* Description      :     Writes a TradeKing variable to an .ini file. This method stores the value in different
    '*                        ways, depending on the key that is being passed in.
    '*                        Key                         Location in .ini file
    '*                        TKACCOUNTLIST               ..\Logs\TK\TKAccounts.txt
    '*                        TKBALANCES                  ..\Logs\TK\TKBalances.txt
    '*                        TKORDERLIST                 ..\Logs\TK\TKOrderList.txt
    '*                        TKPOSITIONS                 ..\Logs\TK\TKPositions.txt
    '*                        TKQUOTES<n>                 ..\Logs\TK\TKQUOTES<n>.txt
    '*                        TKPLACEORDERSTATUS<n>       ..\Logs\TK\TKPLACEORDERSTATUS<n>.txt
    '*                        All other keys              In the initialization file
    '* Revision Group   :     06/18/2011 - Original
    '*****************************************************************************************************************
    Public Sub WriteTradeKingVariable(ByRef KeyToWrite As String, ByRef KeyValue As String)

        'Do not display an error if the key or section is not found
        On Error Resume Next

        '* Begin Local Variable Declarations************************************************************************
        Dim WriteFile As String
        Dim ReturnedValue As Integer
        '* End Local Variable Declarations*************************************************************************

        ' According to the key, write the key value to different files.
        Select Case KeyToWrite

            ' These values are written to a the ..Logs\TK directory
            Case "TKACCOUNTLIST" 'This value is also written to the web page's account number text box.
                WriteFile = gblTKDirectory & "\TKAccounts.txt"
                ' Each cache file is deleted before the write so that it holds only the latest
                ' value; otherwise WritePrivateProfileString would update the key in place and
                ' keep any other content in the file.
                DeleteTradeKingFile(WriteFile)

            Case "TKBALANCES"                                   ' write the file, to TKDirectory; also,
                WriteFile = gblTKDirectory & "\TKBalances.txt"  ' populate the balances text box on TradeKingMain
                DeleteTradeKingFile(WriteFile)

            Case "TKORDERLIST"                                  ' write the file, to TKDirectory; also,
                WriteFile = gblTKDirectory & "\TKOrderList.txt" ' populate the ordersList text box on TradeKingMain
                DeleteTradeKingFile(WriteFile)

            Case "TKPOSITIONS"                                  ' write the file, to TKDirectory; also,
                WriteFile = gblTKDirectory & "\TKPositions.txt" ' populate the web page's fixed length positions text box.
                DeleteTradeKingFile(WriteFile)

            Case Else
                ' Only the single character after the prefix is tested: TKQUOTES12 goes to
                ' TKQUOTES12.txt, while TKQUOTES alone (Mid returns "") or TKQUOTES-1 ("-" is not
                ' numeric) fall through to cttk.ini.
                If Left(KeyToWrite, Len("TKQUOTES")) = "TKQUOTES" And IsNumeric(Mid(KeyToWrite, Len("TKQUOTES") + 1, 1)) Then
                    WriteFile = gblTKDirectory & "\" & KeyToWrite & ".txt"
                    DeleteTradeKingFile(WriteFile)

                ElseIf (Left(KeyToWrite, Len("TKPLACEORDERSTATUS")) = "TKPLACEORDERSTATUS") And (IsNumeric(Mid(KeyToWrite, Len("TKPLACEORDERSTATUS") + 1, 1))) Then
                    WriteFile = gblTKDirectory & "\" & KeyToWrite & ".txt"
                    DeleteTradeKingFile(WriteFile)

                'These values are written to the  .ini file
                Else
                    ' Keys routed to .txt files are written with the same profile API, so each
                    ' cache file is itself INI text with a [cttk] section holding one key.
                    ' GetTradeKingVariable reads only cttk.ini and cannot read those files back.
                    WriteFile = gblTKDirectory & "\cttk.ini"
                End If

        End Select
        ReturnedValue = WritePrivateProfileString("cttk", KeyToWrite, KeyValue, WriteFile)

    End Sub

    '******************************************************************************************************************
    '*
    '* Name         :   Public Function GetTradeKingVariable   
    '* Description  :   retrieves a TradeKing variable from the .ini file. If the key is not found, an
    '*                  empty value is returned
    '*
    '* Revision Group   :   06/18/2011 - Original
    '*****************************************************************************************************************
    Public Function GetTradeKingVariable(ByRef KeyToRetrieve As String) As String

        ' Do not display an error if the key or section is not found
        On Error Resume Next

        '* Begin Local Variable Declarations************************************************************************
        Dim counter As Integer
        Dim ValueReturned As String = Space(5000)
        Dim WriteFile As String = gblTKDirectory & "\cttk.ini"
        '* End Local Variable Declarations*************************************************************************

        counter = GetPrivateProfileString("cttk", KeyToRetrieve, "", ValueReturned, 5000, WriteFile)
        ' Left keeps only the copied characters and drops the space padding; with a count of 0 the
        ' result is "".
        GetTradeKingVariable = Left(ValueReturned, counter)

    End Function

    '******************************************************************************************************************
    '*
    '* Name     :     Build5DigitTradeKingHtml
    '* Inputs   :     inline - the oauth_token is retrived out of the url. It's used as input on the connecttotradeking
    '*                html page constrcuted here.
    '* Outputs  :     inline - the updated string
    '*
    '* Description: Builds an html page that looks for the 5 digit number output by trade king.  The number is used
    '*              as a password, or verifier, in the processing of the exchange.
    '*
    '* Revision Group   :   06/18/2011 - Original
    '******************************************************************************************************************
    Public Function Build5DigitTradeKingHtml(ByRef inline As String, ByRef oauth_token As String, ByRef oauth_token_secret As String) As String

        '* Begin Local Variable Declarations******************************************************************************
        Dim myHtmlPage As String
        '* End Local Variable Declarations

        oauth_token = RetrieveHtmlValue(inline, "oauth_token")
        ' The ByRef parameters oauth_token and oauth_token_secret hide the module fields of the
        ' same names, so these results reach only the variables the caller passes in.
        oauth_token_secret = RetrieveHtmlValue(inline, "oauth_token_secret")
        myHtmlPage = "https://tkapi.tradeking.com/beta/user/profile?key=" & tki_userkey & "&token=" & oauth_token
        myHtmlPage = "12345"
        Return myHtmlPage

    End Function 'Build5DigitTradeKingHtml

    '******************************************************************************************************************
    '*
    '* Name     :     Public Sub Wait (PauseTime)
    '* Inputs   :     PauseTime - the number of hundredths of a second the process should wait
    '*
    '* Description: Pauses processing for the time passed in.
    '*
    '******************************************************************************************************************
    Public Sub Wait(ByRef PauseTime)

        ' Do not display an error
        On Error Resume Next

        '* Begin Local Variable Declarations******************************************************************************
        Dim Start
        '* End Local Variable Declarations

        Start = Timer                                   ' Set start time.

        ' PauseTime is in hundredths of a second: a value of 150 waits until Timer has advanced
        ' 1.5 seconds. Timer starts again at 0 at midnight, so the time passed is taken modulo a day.
        While (Timer - Start + 86400) Mod 86400 < PauseTime * 0.01
            ' DoEvents keeps the window responsive, which also lets other event handlers run
            ' before Wait returns.
            Application.DoEvents()   ' Yield to other processes.
        End While

    End Sub 'Wait

    '******************************************************************************************************************
    '*
    '* Name     :     Public Sub GetAccountList
    '* Outputs  :     Account list
    '*
    '* Description: Retrieves the account list.
    '*
    '******************************************************************************************************************
    Public Sub GetAccountList()
        '* Attempt to delete the accounts file.
        Try
            Dim strAccountsFile As String
            strAccountsFile = gblTKDirectory & "\etaccounts.txt"
            DeleteTradeKingFile(strAccountsFile)
        Finally
        End Try
        '* Begin Local Variable Declarations
        Dim AccountsOAuth As New OAuthBase
        Dim AccountsAPI As New Accounts
        Dim strAccessToken As String
        Dim strAccessTokenSecret As String
        Dim strContent As String = Nothing
        '* End Local Variable Declarations

        '* Get values from tradeking.ini that will allow for an account list
        '* Get the Access Token and Access Token Secret from the TradeKing cache file.
        strAccessToken = GetTradeKingVariable("oauth_token")
        strAccessTokenSecret = GetTradeKingVariable("oauth_token_secret")
        '* Try calling the API to get the account list.
        Try
            strContent = AccountsAPI.GetAccountList(strAccessToken, strAccessTokenSecret)
            MainForm.AccountsBox.Text = strContent
            WriteTradeKingVariable("TKACCOUNTLIST", strContent)
            '* Possible Access Token rejection.  If so, renew it.
        Catch Excep As Net.WebException
            '* Check whether the Access Token has expired.
            If Excep.Response IsNot Nothing Then
                Dim httpResponse As Net.HttpWebResponse = Nothing
                Try
                    httpResponse = DirectCast(Excep.Response, Net.HttpWebResponse)
                    '* First check the header for a token rejected response - a 401.
                    Dim authHeader As String = httpResponse.GetResponseHeader("WWW-Authenticate")
                    ' GetResponseHeader returns "" when the header is absent, so Contains never
                    ' sees Nothing. Only a token_rejected header triggers the single retry. Any
                    ' other WebException is swallowed and the box keeps its previous text, while a
                    ' failure in the retry propagates after Finally closes the error response.
                    If authHeader.Contains("token_rejected") Then
                        '* The Access Token has been rejected - renew it.
                        strContent = AccountsOAuth.RenewAccessToken(strAccessToken, strAccessTokenSecret)
                        '* Retry the original call to the API, with the new Access Tokens.
                        strContent = AccountsAPI.GetAccountList(strAccessToken, strAccessTokenSecret)
                        MainForm.AccountsBox.Text = strContent
                        WriteTradeKingVariable("TKACCOUNTLIST", strContent)
                    End If
                Finally
                    If httpResponse IsNot Nothing Then
                        ' Closing the error response releases its connection; if it stays open, it
                        ' counts against the per-host connection limit for later requests.
                        httpResponse.Close()
                    End If
                End Try
            End If
        End Try
    End Sub

    '******************************************************************************************************************
    '*
    '* Name     :     Public Sub GetBalances
    '* Outputs  :     The balances of the default account from the TradeKing production URL.
    '*
    '* Description: Retrieves the account balance(s).
    '*
    '******************************************************************************************************************
    Public Sub GetBalances()
        '* Attempt to delete the balances file.
        Try
            Dim strBalancesFile As String
            strBalancesFile = gblTKDirectory & "\etbalances.txt"
            DeleteTradeKingFile(strBalancesFile)
        Finally
        End Try
        '* Begin Local Variable Declarations
        Dim strAccessToken As String
        Dim strAccessTokenSecret As String
        Dim strBalances As String = Nothing
        Dim strDefaultAccount As String = Nothing
        Dim AccountsAPI As New Accounts
        Dim AccountsOAuth As New OAuthBase
        '* End Local Variable Declarations

        '* Get values from tradeking.ini that will allow for an account list
        '* Get the Access Token and Access Token Secret from the TradeKing cache file.
        strAccessToken = GetTradeKingVariable("oauth_token")
        strAccessTokenSecret = GetTradeKingVariable("oauth_token_secret")
        ' The balance and position calls read TKACCOUNTIDDEFAULT; PlaceEquityOrder reads a
        ' different key, TKACCOUNTDEFAULT.
        strDefaultAccount = GetTradeKingVariable("TKACCOUNTIDDEFAULT")
        '* Call the account balance API.
        Try
            strBalances = AccountsAPI.GetAccountBalance(strAccessToken, strAccessTokenSecret, strDefaultAccount)
            MainForm.BalancesBox.Text = strBalances
            WriteTradeKingVariable("TKBALANCES", strBalances)
            '* Possible Access Token rejection.  If so, renew it.
        Catch Excep As Net.WebException
            '* Check whether the Access Token has expired.
            If Excep.Response IsNot Nothing Then
                Dim httpResponse As Net.HttpWebResponse = Nothing
                Try
                    httpResponse = DirectCast(Excep.Response, Net.HttpWebResponse)
                    '* First check the header for a token rejected response - a 401.
                    Dim authHeader As String = httpResponse.GetResponseHeader("WWW-Authenticate")
                    If authHeader.Contains("token_rejected") Then
                        '* The Access Token has been rejected - renew it.
                        strBalances = AccountsOAuth.RenewAccessToken(strAccessToken, strAccessTokenSecret)
                        '* Retry the original call to the API, with the new Access Tokens.
                        strBalances = AccountsAPI.GetAccountBalance(strAccessToken, strAccessTokenSecret, strDefaultAccount)
                        MainForm.BalancesBox.Text = strBalances
                        WriteTradeKingVariable("TKBALANCES", strBalances)
                    End If
                Finally
                    If httpResponse IsNot Nothing Then
                        httpResponse.Close()
                    End If
                End Try
            End If
        End Try
    End Sub

    '******************************************************************************************************************
    '*
    '* Name     :     Public Sub GetPositions
    '* Outputs  :     A list of positions from the TradeKing production URL.
    '*
    '* Description: Retrieves the account positions.
    '*
    '******************************************************************************************************************
    Public Sub GetPositions()
        '* Attempt to delete the positions file.
        Try
            Dim strPositionsFile As String
            strPositionsFile = gblTKDirectory & "\etpositions.txt"
            DeleteTradeKingFile(strPositionsFile)
        Finally
        End Try
        '* Begin Local Variable Declarations
        Dim Accounts As New Accounts
        Dim AccountsOAuth As New OAuthBase
        Dim strPositions As String = Nothing
        Dim strDefaultAccount As String = Nothing
        Dim strAccessToken As String
        Dim strAccessTokenSecret As String
        Dim strCount As String = Nothing
        Dim strMarker As String = Nothing
        Dim strSymbol As String = Nothing
        Dim strTypeCode As String = Nothing
        Dim strCallOrPut As String = Nothing
        Dim strStrikePrice As String = Nothing
        Dim strExpirationYear As String = Nothing
        Dim strExpirationMonth As String = Nothing
        Dim strExpirationDay As String = Nothing
        '* End Local Variable Declarations
        '* Get values from tradeking.ini that will allow for an account list
        '* Get the Access Token and Access Token Secret from the TradeKing cache file.
        strAccessToken = GetTradeKingVariable("oauth_token")
        strAccessTokenSecret = GetTradeKingVariable("oauth_token_secret")
        strDefaultAccount = GetTradeKingVariable("TKACCOUNTIDDEFAULT")
        '* Try calling the API to retrieve positions.
        Try
            strPositions = Accounts.GetAccountPositions(strAccessToken, strAccessTokenSecret, strDefaultAccount, strCount, strMarker, strSymbol, strTypeCode, strCallOrPut, strStrikePrice, strExpirationYear, strExpirationMonth, strExpirationDay)
            MainForm.PositionsBox.Text = strPositions
            WriteTradeKingVariable("TKPOSITIONS", strPositions)
            '* Possible Access Token rejection.  If so, renew it.
        Catch Excep As Net.WebException
            '* Check whether the Access Token has expired.
            If Excep.Response IsNot Nothing Then
                Dim httpResponse As Net.HttpWebResponse = Nothing
                Try
                    httpResponse = DirectCast(Excep.Response, Net.HttpWebResponse)
                    '* First check the header for a token rejected response - a 401.
                    Dim authHeader As String = httpResponse.GetResponseHeader("WWW-Authenticate")
                    If authHeader.Contains("token_rejected") Then
                        '* The Access Token has been rejected - renew it.
                        strPositions = AccountsOAuth.RenewAccessToken(strAccessToken, strAccessTokenSecret)
                        '* Retry the original call to the API.
                        strPositions = Accounts.GetAccountPositions(strAccessToken, strAccessTokenSecret, strDefaultAccount, strCount, strMarker, strSymbol, strTypeCode, strCallOrPut, strStrikePrice, strExpirationYear, strExpirationMonth, strExpirationDay)
                        MainForm.PositionsBox.Text = strPositions
                        WriteTradeKingVariable("TKPOSITIONS", strPositions)
                    End If
                Finally
                    If httpResponse IsNot Nothing Then
                        httpResponse.Close()
                    End If
                End Try
            End If
        End Try
    End Sub

    '******************************************************************************************************************
    '*
    '* Name     :     Public Sub GetOrderList
    '* Inputs   :     view and count - optional values for the website to use in managing the call
    '* Outputs  :     A list of orders from the TradeKing production URL.
    '*
    '* Description: Retrieves a list of all the open orders on the default market account.
    '*
    '******************************************************************************************************************
    Public Sub GetOrderList()
        '* Begin Local Variable Declarations
        Dim ordersOAuth As New OAuthBase
        Dim strAccessToken As String
        Dim strAccessTokenSecret As String
        Dim Orders As Orders
        Dim strContent As String = Nothing
        Dim strDefaultAccount As String = Nothing
        Dim iCount As Integer
        Dim strWhichOrders As String
        '* End Local Variable Declarations

        '* Get the Access Token and Access Token Secret from the TradeKing cache file.
        strAccessToken = GetTradeKingVariable("oauth_token")
        strAccessTokenSecret = GetTradeKingVariable("oauth_token_secret")
        Orders = New Orders
        'Get the account info
        ' defualt account can be removed from the call if the string is empty
        strDefaultAccount = GetTradeKingVariable("TKACCOUNTIDDEFAULT")
        strWhichOrders = Nothing ' See OrdersDemo for examples of how to call this method with orderIds values to specify which orders to return.
        iCount = 0               '* zero causes the call to default to 10.
        '   Note that the website will like pass in 'all' for whichOrders and
        '   a value for the count such as or 0, 10, 25, 100
        MainForm.TextBox1.Text = ""
        '*Using a try catch in case I forget to delete the orders file each time as the file gets a diffeernt name
        ' each time.  May remove this and try catch for final version
        '* Try calling the API to retrieve the orderlist.
        Try
            ' An ArgumentException from this call is caught and ignored, leaving the box empty and
            ' the file unchanged.
            strContent = Orders.GetOrderList(strAccessToken, strAccessTokenSecret, strDefaultAccount, strWhichOrders, iCount)
            MainForm.TextBox1.Text = strContent
            ' WriteTradeKingVariable deletes and rewrites TKOrderList.txt itself, so this method
            ' needs no separate delete step.
            WriteTradeKingVariable("TKORDERLIST", strContent)
        Catch myex As ArgumentException
        Catch Excep As Net.WebException
            '* Possible Access Token rejection.  If so, renew it.
            If Excep.Response IsNot Nothing Then
                Dim httpResponse As Net.HttpWebResponse = Nothing
                Try
                    httpResponse = DirectCast(Excep.Response, Net.HttpWebResponse)
                    '* First check the header for a token rejected response - a 401.
                    Dim authHeader As String = httpResponse.GetResponseHeader("WWW-Authenticate")
                    If authHeader.Contains("token_rejected") Then
                        '* The Access Token has been rejected - renew it.
                        strContent = ordersOAuth.RenewAccessToken(strAccessToken, strAccessTokenSecret)
                        '* Retry the original call to the API.  Can use 'all' for the orders to be retrieved.
                        strContent = Orders.GetOrderList(strAccessToken, strAccessTokenSecret, strDefaultAccount, strWhichOrders, iCount)
                        MainForm.TextBox1.Text = strContent
                        WriteTradeKingVariable("TKORDERLIST", strContent)
                    End If
                Finally
                    If httpResponse IsNot Nothing Then
                        httpResponse.Close()
                    End If
                End Try
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Places one market order built from INI keys suffixed with i. For i = 3 it reads
    ''' TKPLACEORDER_ORDERACTION3, TKPLACEORDER_SYMBOL3 and TKPLACEORDER_QUANTITY3, and writes the
    ''' raw response to TKPLACEORDERSTATUS3.txt. The account comes from TKACCOUNTDEFAULT, not the
    ''' TKACCOUNTIDDEFAULT key the other calls read. In the FIXML, Typ 1 is a market order,
    ''' TmInForce 0 is a day order and SecTyp CS is common stock.
    ''' </summary>
    Public Sub PlaceEquityOrder(ByVal i As Integer)

        Dim app_key As String = "YOUR_APP_KEY"
        Dim key As String
        Dim rqbody As String
        Dim consumer_secret As String
        Dim postdata As String
        Dim postbytes As Byte()
        Dim responsestream As System.IO.Stream
        Dim hash As Byte()
        Dim hmac As System.Security.Cryptography.HMACMD5
        Dim bodybytes As Byte()
        Dim reqstream As System.IO.Stream
        Dim responsereader As System.IO.StreamReader
        Dim myreq As System.Net.WebRequest
        Dim responsedata As System.Net.WebResponse
        Dim content As String
        Dim buysell As String
        Dim ordside As Integer
        Dim curtimestamp As Double
        Dim signature As String

        '* "key" and "secret" comes from the OAuth call, to TradeKing, during the connect to TradeKing page load
        key = gblTKUserKey
        consumer_secret = gblTKUserSecret
        ordside = 0
        ' Get the default account
        gblAccountDefault = GetTradeKingVariable("TKACCOUNTDEFAULT")
        ' Get and handle the order action
        buysell = UCase(GetTradeKingVariable("TKPLACEORDER_ORDERACTION" & Trim(i.ToString)))
        ' Action strings are compared after UCase, so "buy" and "Buy" both match. Any other value,
        ' including the empty string from a missing key, leaves ordside at 0 and sends Side="0".
        ' The values are FIX Side codes: 1 buy, 2 sell, 5 sell short; buy-to-cover is sent as a
        ' plain buy.
        Select Case buysell
            Case "BUY"
                ordside = 1
            Case "BUY_TO_COVER"
                ordside = 1
            Case "SELL"
                ordside = 2
            Case "SELL_SHORT"
                ordside = 5
        End Select
        '* Place the Request in the Body
        rqbody = "<request><account>" & gblAccountDefault & "</account><trade><override>true</override><fixml><![CDATA[<FIXML xmlns=" & Chr(34) & "http://www.fixprotocol.org/FIXML-5-0-SP2" & Chr(34) & "><Order TmInForce=" & Chr(34) & "0" & Chr(34) & " Typ=" & Chr(34) & "1" & Chr(34) & " Side=" & Chr(34) & ordside & Chr(34) & " Acct=" & Chr(34) & gblAccountDefault & Chr(34) & "><Instrmt SecTyp=" & Chr(34) & "CS" & Chr(34) & " Sym=" & Chr(34) & GetTradeKingVariable("TKPLACEORDER_SYMBOL" & Trim(i.ToString)) & Chr(34) & "/><OrdQty Qty=" & Chr(34) & GetTradeKingVariable("TKPLACEORDER_QUANTITY" & Trim(i.ToString)) & Chr(34) & "/></Order></FIXML>]]></fixml></trade></request>"
        '* Update the timestamp on each request
        curtimestamp = CInt((Date.UtcNow - New Date(1970, 1, 1, 0, 0, 0, 0)).TotalSeconds)
        '* Create the postdata from the body and curtimestamp
        postdata = Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(rqbody & curtimestamp))
        '* Sign the postdata with the consumer secret
        hmac = New System.Security.Cryptography.HMACMD5(System.Text.Encoding.ASCII.GetBytes(consumer_secret))
        ' The signature is HMAC-MD5 keyed with the ASCII bytes of the consumer secret, taken over
        ' the ASCII bytes of the Base64 text of the body followed by the timestamp digits. Base64
        ' output is plain ASCII, so that step loses nothing, but any non-ASCII character in the
        ' secret becomes "?" before keying.
        postbytes = System.Text.Encoding.ASCII.GetBytes(postdata)
        hash = hmac.ComputeHash(postbytes)
        ' BitConverter renders the 16 hash bytes as text such as "9E-10-..."; removing the dashes
        ' and lowercasing gives a 32-character hex string such as "9e10...".
        signature = BitConverter.ToString(hash).Replace("-", "").ToLower()
        '* Create the web request
        myreq = Net.HttpWebRequest.Create(TKApiUrl & "trade/submit")
        '* Create a new HTTP request
        bodybytes = System.Text.Encoding.UTF8.GetBytes(rqbody)
        myreq.Method = "POST"
        myreq.Headers.Add("TKI_USERKEY", key)
        myreq.Headers.Add("TKI_APPKEY", app_key)
        ' The same curtimestamp value is part of the signed data and is sent in this header, so
        ' both must come from the one value computed above. It holds whole seconds since the Unix
        ' epoch, taken from UTC now, and CInt rounds away the fraction.
        myreq.Headers.Add("TKI_TIMESTAMP", curtimestamp.ToString)
        myreq.Headers.Add("TKI_SIGNATURE", signature)
        myreq.ContentType = "application/xml"
        ' ContentLength must be the UTF-8 byte count of rqbody, not its character count; a symbol
        ' or account with a non-ASCII character makes the two differ.
        myreq.ContentLength = bodybytes.Length
        '* Execute the HTTP request
        reqstream = myreq.GetRequestStream()
        reqstream.Write(bodybytes, 0, bodybytes.Length)
        reqstream.Close()
        ' This method has no error handler: a rejected order reaches the caller as a WebException,
        ' and TKPLACEORDERSTATUS<i> is then not rewritten, so any earlier status file for this
        ' index remains.
        responsedata = myreq.GetResponse()
        responsestream = responsedata.GetResponseStream()
        responsereader = New System.IO.StreamReader(responsestream)
        content = responsereader.ReadToEnd()
        System.Console.WriteLine(content)
        '* Write the returned string to the response stream object
        WriteTradeKingVariable("TKPLACEORDERSTATUS" & Trim(i.ToString), content)
        '* Close the stream object
        responsereader.Close()
        '* Release the HTTP response
        responsestream.Close()
        responsedata.Close()

    End Sub

    '******************************************************************************************************************
    '*
    '* Name     :     Public Sub GetQuotes to get a quote (any number of securities)
    '* Inputs   :     Symbollist - string of symbols - commas delimited and no spaces
    '* Outputs  :     catch block for no data error
    '*        
    '* Description: Retrieves the stock quotes.
    '*
    '******************************************************************************************************************
    Public Sub GetQuotes(ByVal QuoteFileNumber As Integer, ByVal SymbolList As String)
        '*Attempt to delete the quote file called etquotes1.txt in the Logs/TK directory
        Try
            Dim strQuotesFile As String
            strQuotesFile = gblTKDirectory & "\etquotes" & Trim(QuoteFileNumber.ToString) & ".txt"
            DeleteTradeKingFile(strQuotesFile)
        Finally
        End Try
        '* Begin Local Variable Declarations
        Dim QuotesAPI As New MarketData
        Dim quotesOAuth As New OAuthBase
        Dim strAccessToken As String
        Dim strAccessTokenSecret As String
        Dim strContent As String = Nothing
        Dim defaultSymbols() As String = {"GOOG", "AAPL", "CSCO", "BIDU", "MON"}
        Dim detailFlag As String = "ALL"
        '* End Local Variable Declarations

        '* Get the Access Token and Access Token Secret from the TradeKing cache file.
        strAccessToken = GetTradeKingVariable("oauth_token")
        strAccessTokenSecret = GetTradeKingVariable("oauth_token_secret")
        Try
            strContent = QuotesAPI.GetQuotes(strAccessToken, strAccessTokenSecret, detailFlag, defaultSymbols, SymbolList)
            MainForm.QuotesBox.Text = strContent
            ' QuoteFileNumber should be zero or more: 2 writes TKQUOTES2.txt, while -1 gives the
            ' key TKQUOTES-1, which WriteTradeKingVariable stores in cttk.ini instead.
            WriteTradeKingVariable("TKQUOTES" & Trim(QuoteFileNumber.ToString), strContent)
        Catch myex As ArgumentException
            ' Recording "No Data" in both the box and the file means readers of the file see that
            ' text rather than an older quote list.
            WriteTradeKingVariable("TKQUOTES" & Trim(QuoteFileNumber.ToString), "No Data")
            MainForm.QuotesBox.Text = "No Data"
        Catch Excep As Net.WebException
            ' A WebException without a response, such as a failed name lookup, writes nothing and
            ' leaves the box and the TKQUOTES file as they were. An error response without
            ' token_rejected records "No Data" instead.
            If Excep.Response IsNot Nothing Then
                Dim httpResponse As Net.HttpWebResponse = Nothing
                Try
                    httpResponse = DirectCast(Excep.Response, Net.HttpWebResponse)
                    Dim authHeader As String = httpResponse.GetResponseHeader("WWW-Authenticate")
                    If authHeader.Contains("token_rejected") Then
                        '* The Access Token has been rejected - renew it.
                        strContent = quotesOAuth.RenewAccessToken(strAccessToken, strAccessTokenSecret)
                        '* Retry the original call to the API, with the new Access Tokens.
                        strContent = QuotesAPI.GetQuotes(strAccessToken, strAccessTokenSecret, detailFlag, defaultSymbols, SymbolList)
                        MainForm.QuotesBox.Text = strContent
                        WriteTradeKingVariable("TKQUOTES" & Trim(QuoteFileNumber.ToString), strContent)
                    Else
                        WriteTradeKingVariable("TKQUOTES" & Trim(QuoteFileNumber.ToString), "No Data")
                        MainForm.QuotesBox.Text = "No Data"
                    End If
                Finally
                    If httpResponse IsNot Nothing Then
                        httpResponse.Close()
                    End If
                End Try
            End If
        End Try
    End Sub
End Module
