Imports System.IO
Imports Xunit

''' <summary>
''' Settings in cttk.ini and the cache files beside it, through Module1's own procedures, on
''' the kernel32 and Scripting.FileSystemObject stand-ins.
''' </summary>
<Collection("Back end")>
Public Class SettingsTests

    ''' <summary>
    ''' xUnit builds a new instance per test, so the shared BackEnd is reset first, restoring
    ''' baseline values such as tki_userkey and the token pair read below.
    ''' </summary>
    Public Sub New(ByVal backEnd As BackEnd)
        backEnd.ResetSettings()
    End Sub

    <Fact>
    Public Sub AValueWrittenIsReadBack()
        WriteTradeKingVariable("TKACCOUNTDEFAULT", "12345678")
        WriteTradeKingVariable("TKNEWKEY", "new")
        Assert.Equal("12345678", GetTradeKingVariable("TKACCOUNTDEFAULT"))
        Assert.Equal("new", GetTradeKingVariable("TKNEWKEY"))
        Assert.Equal("sample_user_key", GetTradeKingVariable("tki_userkey"))
    End Sub

    <Fact>
    Public Sub OnlySectionCttkIsReadInAnyCaseAndCutToTheBuffer()
        ' The upper-case header, mixed line endings and padded key and value show that matching
        ' ignores case and whitespace; the earlier section's key1 is skipped.
        File.WriteAllText(BackEnd.TKFile("cttk.ini"), "[other]" & vbLf & "key1=wrong" & vbLf & "[CTTK]" & vbCrLf & " Key1 = right " & vbCrLf & "long=" & New String("x"c, 6000) & vbLf)
        Assert.Equal("right", GetTradeKingVariable("KEY1"))
        ' The 6000-character value is cut to 4999 characters by the fixed read buffer.
        Assert.Equal(4999, GetTradeKingVariable("long").Length)
        Assert.Equal("", GetTradeKingVariable("missing"))
    End Sub

    <Fact>
    Public Sub ANewKeyGoesIntoSectionCttk()
        File.WriteAllText(BackEnd.TKFile("cttk.ini"), "[cttk]" & vbLf & "a=1" & vbLf & vbLf & "[other]" & vbLf & "b=2" & vbLf)
        WriteTradeKingVariable("c", "3")
        ' The new entry lands after the last cttk entry, ahead of the blank separator line,
        ' leaving the other section untouched.
        Assert.Equal("[cttk]" & vbLf & "a=1" & vbLf & "c=3" & vbLf & vbLf & "[other]" & vbLf & "b=2" & vbLf, File.ReadAllText(BackEnd.TKFile("cttk.ini")))
    End Sub

    <Fact>
    Public Sub CacheKeysGoToTheirOwnFilesAndTheRestToCttkIni()
        WriteTradeKingVariable("TKQUOTES2", "q2")
        ' A negative suffix does not count as a cache key, so this one stays in cttk.ini.
        WriteTradeKingVariable("TKQUOTES-1", "q-1")
        WriteTradeKingVariable("TKPLACEORDERSTATUS4", "s4")
        Assert.Equal("[cttk]" & vbLf & "TKQUOTES2=q2" & vbLf, File.ReadAllText(BackEnd.TKFile("TKQUOTES2.txt")))
        Assert.Equal("[cttk]" & vbLf & "TKPLACEORDERSTATUS4=s4" & vbLf, File.ReadAllText(BackEnd.TKFile("TKPLACEORDERSTATUS4.txt")))
        ' Reading TKQUOTES2 does not reach its cache file and gives an empty string.
        Assert.Equal("", GetTradeKingVariable("TKQUOTES2"))
        Assert.Equal("q-1", GetTradeKingVariable("TKQUOTES-1"))
    End Sub

    <Fact>
    Public Sub ARewrittenCacheFileHoldsOnlyTheLatestValue()
        File.WriteAllText(BackEnd.TKFile("TKBalances.txt"), "[cttk]" & vbLf & "OLD=stale" & vbLf)
        ' The file is replaced, not merged, so the stale OLD entry is gone.
        WriteTradeKingVariable("TKBALANCES", "latest")
        Assert.Equal("[cttk]" & vbLf & "TKBALANCES=latest" & vbLf, File.ReadAllText(BackEnd.TKFile("TKBalances.txt")))
    End Sub

    <Fact>
    Public Sub ClearingOneKeyKeepsTheOthersAndAllDeletesCttkIni()
        ClearTradeKingVariables("oauth_token")
        Assert.Equal("", GetTradeKingVariable("oauth_token"))
        Assert.Equal("sample_token_secret", GetTradeKingVariable("oauth_token_secret"))
        ClearTradeKingVariables("ALL")
        ' ALL removes the whole file instead of blanking its keys.
        Assert.False(File.Exists(BackEnd.TKFile("cttk.ini")))
    End Sub
End Class
