Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports Xunit

''' <summary>
''' Each test does what the calling program does: the site stand-in started, the login stored with
''' SaveSetting, the handoff file written beside AutoVote2.exe, the program run under mono to its
''' end, and the settings it saved read back.
''' </summary>
Public Class JobTests
    Implements IDisposable

    ''' <summary>
    ''' AutoVote2.exe runs from this folder, and it holds the handoff files and the dated log files.
    ''' </summary>
    Private Shared ReadOnly Folder As String = AppDomain.CurrentDomain.BaseDirectory
    ''' <summary>
    ''' A fresh name for each test keeps the settings saved under it apart from other tests. Every
    ''' handoff row carries it, and AutoVote2 saves its results under that name.
    ''' </summary>
    Private ReadOnly App As String = "AV2Test" & Guid.NewGuid().ToString("N").Substring(0, 8)
    ''' <summary>
    ''' The four strings match the login that StoreLogin saves. Site.Limit reads 12300 in the tests
    ''' that buy nothing.
    ''' </summary>
    Private ReadOnly Site As New BetSite.Site(FreePort(), "12345678", "1234", "pass", "9999", 12300)

    ''' <summary>
    ''' xUnit builds a new instance for each test, so this setup runs before every test.
    ''' </summary>
    Public Sub New()
        ' Clears handoff files that earlier runs kept and the dated logs, so LogFile reads only
        ' what this test wrote.
        For Each leftOver In Directory.GetFiles(Folder, "*.txt")
            File.Delete(leftOver)
        Next
        Site.Start()
        StoreLogin("pass")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Site.Stop()
        ' A run may leave its browser open (a login for manual use), or the IE program running (a
        ' closed race), or end a browser that is still loading (the watchdog's exit).
        Process.Start("pkill", "-f IExplore.exe").WaitForExit()
        ' Chromium started by the SHDocVw stub has its shdocvw- profile folder on its command
        ' line, so this ends those browsers.
        Process.Start("pkill", "-f shdocvw-").WaitForExit()
        Process.Start("pkill", "chromedriver").WaitForExit()
    End Sub

    ''' <summary>
    ''' Port 0 lets the system pick a free port. Once the probe stops, nothing listens there, which
    ''' the unreachable-site test relies on.
    ''' </summary>
    Private Shared Function FreePort() As Integer
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        FreePort = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
    End Function

    Private Sub StoreLogin(password As String)
        SaveSetting(App, "IPAT2", "KANYUSYA_NO", "12345678")
        SaveSetting(App, "IPAT2", "ANSYOU_NO", "1234")
        SaveSetting(App, "IPAT2", "PASS_WORD", password)
        SaveSetting(App, "IPAT2", "PARS_NO", "9999")
    End Sub

    ''' <summary>THFile.txt rows for bank 楽天銀行 (IPAT2) at venue 05, race 12: "type,combination,units" each.</summary>
    Private Function Order(testFlag As String, ParamArray bets() As String) As String
        ' Order("False", "単勝,3,4") gives "楽天銀行,False,05,12,単勝,3,4," plus the app name, ",1" and
        ' CRLF, one such row per bet.
        Return String.Concat(bets.Select(Function(bet) "楽天銀行," & testFlag & ",05,12," & bet & "," & App & ",1" & vbCrLf))
    End Function

    ''' <summary>Writes the handoff file, runs AutoVote2.exe until it exits and returns how long it ran.</summary>
    Private Function Run(handoff As String, rows As String, Optional site As String = Nothing) As TimeSpan
        ' With no handoff name, nothing is written, and AutoVote2 takes its no-handoff path.
        If handoff IsNot Nothing Then File.WriteAllText(Path.Combine(Folder, handoff), rows, Encoding.GetEncoding("shift_jis"))
        Dim start As New ProcessStartInfo("mono", "AutoVote2.exe") With {.WorkingDirectory = Folder, .UseShellExecute = False}
        ' Tells mono to match file paths without regard to case and to accept backslashes.
        start.EnvironmentVariables("MONO_IOMAP") = "all"
        start.EnvironmentVariables("SHDOCVW_URL_MAP") = "https://ib.mbrace.or.jp/=" & If(site, "http://127.0.0.1:" & Me.Site.Port & "/")
        Dim watch = Stopwatch.StartNew()
        Using program = Process.Start(start)
            ' 200000 ms is 200 seconds, the same upper bound that the watchdog test allows.
            Assert.True(program.WaitForExit(200000), "AutoVote2.exe did not exit")
        End Using
        Return watch.Elapsed
    End Function

    Private Function Saved(section As String, key As String) As String
        ' "(none)" tells a key that was never saved apart from one that was saved empty.
        Return GetSetting(App, section, key, "(none)")
    End Function

    Private Function Logged(line As String) As Boolean
        SyncLock Site.Log
            Return Site.Log.Contains(line)
        End SyncLock
    End Function

    Private Function HandoffLeft(name As String) As Boolean
        Return File.Exists(Path.Combine(Folder, name))
    End Function

    Private Function LogFile(suffix As String) As String
        ' Log names start with the run's date in yyyyMMdd form, followed by the given suffix.
        Return File.ReadAllText(Path.Combine(Folder, Date.Now.ToString("yyyyMMdd") & suffix))
    End Function

    <Fact>
    Public Sub BetOrderBuysTheListAndSavesTheResult()
        ' The bets are 2 and 8 units, 10 in all, which is 1000 yen, so each unit is 100 yen. Bet
        ' "2" is the count of rows, and the limit drops from 12300 to 11300.
        Run("THFile.txt", Order("False", "3連単,1-2-3,2", "２連複,1-4,8"))
        Assert.Equal({"0001", "1000", "成功", "最終", "2", "12300", ""},
                     {Saved("Votestatus", "NO"), Saved("Votestatus", "money"), Saved("Votestatus", "Situation"), Saved("Votestatus", "Pege"),
                      Saved("Votestatus", "Bet"), Saved("Votestatus", "balance"), Saved("Votestatus", "StuasSS")})
        Assert.Equal(11300, Site.Limit)
        Assert.True(Logged("ADD 3連単 1-2-3 2") AndAlso Logged("ADD 2連複 1-4 8"))
        ' The row's full-width ２連複 is expected here in half-width form.
        Assert.Contains("2連複" & vbTab & "1-4", LogFile("RogFile2.txt"))
        Assert.Contains("購入成立金額 1,000円", LogFile("RogFile.txt"))
        Assert.Equal("0", GetSetting("AotoVote2", "Road5", "No"))
        Assert.False(HandoffLeft("THFile.txt"))
    End Sub

    <Fact>
    Public Sub BetOrderWithTheTestFlagConfirmsTheListAndLogsOutWithoutBuying()
        ' With the test flag, the list is confirmed but never voted. The saved money is then the
        ' row's 4 units, not an amount in yen.
        Run("THFile.txt", Order("True", "単勝,3,4"))
        Assert.Equal({"成功テスト", "最終", "4"}, {Saved("Votestatus", "Situation"), Saved("Votestatus", "Pege"), Saved("Votestatus", "money")})
        Assert.True(Logged("GET /confirm") AndAlso Logged("LOGOUT 12345678"))
        Assert.DoesNotContain(Site.Log, Function(line) line.StartsWith("VOTE"))
        Assert.Equal(12300, Site.Limit)
        Assert.False(HandoffLeft("THFile.txt"))
    End Sub

    <Fact>
    Public Sub BetOrderBeyondThePurchaseLimitIsRefusedAsShortOfBalance()
        ' 5 units at 100 yen each is 500, more than the 300 allowed, so the vote is refused and
        ' the limit stays at 300.
        Site.Limit = 300
        Run("THFile.txt", Order("False", "3連複,1-2-3,5"))
        Assert.Equal({"残高不足", "残高不足"}, {Saved("Votestatus", "Situation"), Saved("Votestatus", "Pege")})
        Assert.True(Logged("VOTE REFUSED 500"))
        Assert.Equal(300, Site.Limit)
    End Sub

    <Fact>
    Public Sub BetOrderForAClosedRaceLogsOutAsClosed()
        ' Matches race 12 in every Order row. The handoff file is kept after the run.
        Site.ClosedRaces = 12
        Run("THFile.txt", Order("False", "2連単,1-2,1"))
        Assert.Equal("締切", Saved("Votestatus", "Pege"))
        Assert.True(Logged("LOGOUT 12345678"))
        Assert.True(HandoffLeft("THFile.txt"))
    End Sub

    <Fact>
    Public Sub BetOrderWhoseRacePageLacksTheVenueStopsWithFailureB()
        ' The race page then lists only venue 1, not venue 05 from the row.
        Site.Venues = New List(Of Integer) From {1}
        Run("THFile.txt", Order("False", "拡連複,2-5,1"))
        Assert.Equal("失敗B", Saved("Votestatus", "StuasSS"))
        Assert.DoesNotContain(Site.Log, Function(line) line.StartsWith("ADD"))
    End Sub

    <Fact>
    Public Sub BetOrderWithAWrongLoginStopsAtTheLogin()
        StoreLogin("wrong")
        Run("THFile.txt", Order("False", "複勝,2,1"))
        Assert.Equal({"ログイン", "失敗S"}, {Saved("Votestatus", "Pege"), Saved("Votestatus", "StuasSS")})
        Assert.True(Logged("LOGIN REFUSED 12345678"))
        Assert.True(HandoffLeft("THFile.txt"))
    End Sub

    <Fact>
    Public Sub BetOrderWithoutABankStopsBeforeTheLogin()
        ' Leaves the bank field empty while the rest of the row stays the same.
        Run("THFile.txt", Order("False", "複勝,2,1").Replace("楽天銀行", ""))
        Assert.Equal({"ログイン", "失敗S"}, {Saved("Votestatus", "Pege"), Saved("Votestatus", "StuasSS")})
        Assert.DoesNotContain(Site.Log, Function(line) line.StartsWith("LOGIN"))
    End Sub

    <Fact>
    Public Sub BetOrderWithTheSiteUnreachableStopsAtTheLogin()
        ' A fresh FreePort has nothing listening on it, so the connection is refused.
        Run("THFile.txt", Order("False", "複勝,2,1"), "http://127.0.0.1:" & FreePort() & "/")
        Assert.Equal({"ログイン", "失敗S"}, {Saved("Votestatus", "Pege"), Saved("Votestatus", "StuasSS")})
    End Sub

    <Fact>
    Public Sub BetOrderWhoseLoginPageLacksTheButtonStopsAtTheLogin()
        ' The mapped login address lands on the icon, a page with no login button.
        Run("THFile.txt", Order("False", "複勝,2,1"), "http://127.0.0.1:" & Site.Port & "/favicon.ico")
        Assert.Equal({"ログイン", "失敗S"}, {Saved("Votestatus", "Pege"), Saved("Votestatus", "StuasSS")})
    End Sub

    <Fact>
    Public Sub BetOrderWithABoatThatHasNoButtonStopsBeforeBuying()
        ' The second row names a boat that has no button on the page, so no VOTE is sent even for
        ' the valid first row.
        Run("THFile.txt", Order("False", "3連単,1-2-3,2", "3連単,1-2-7,1"))
        Assert.Equal({"舟券", "失敗S"}, {Saved("Votestatus", "Pege"), Saved("Votestatus", "StuasSS")})
        Assert.DoesNotContain(Site.Log, Function(line) line.StartsWith("VOTE"))
    End Sub

    <Fact>
    Public Sub DepositInstructionRaisesTheLimitAndSavesTheResult()
        ' A deposit row holds the bank, the test flag, the amount, the app name and 1. 12300 +
        ' 3000 gives the expected 15300.
        Run("THFile3.txt", "楽天銀行,False,3000," & App & ",1")
        Assert.Equal({"0001", "3,000", "成功"}, {Saved("Payment", "NO"), Saved("Payment", "money"), Saved("Payment", "Situation")})
        Assert.Equal(15300, Site.Limit)
        Assert.True(Logged("LOGOUT 12345678"))
        Assert.False(HandoffLeft("THFile3.txt"))
    End Sub

    <Fact>
    Public Sub DepositInstructionWithTheTestFlagIsCancelled()
        Run("THFile3.txt", "楽天銀行,True,3000," & App & ",1")
        ' With the test flag, NO stays empty and money keeps the row's unformatted 3000.
        Assert.Equal({"", "3000", "成功"}, {Saved("Payment", "NO"), Saved("Payment", "money"), Saved("Payment", "Situation")})
        Assert.DoesNotContain(Site.Log, Function(line) line.StartsWith("CHARGE"))
        Assert.Equal(12300, Site.Limit)
    End Sub

    <Fact>
    Public Sub DepositInstructionRefusedBySiteIsNotSavedAsSuccess()
        ' Differs from the 9999 that the site was built with, so the site refuses the charge.
        SaveSetting(App, "IPAT2", "PARS_NO", "0000")
        Run("THFile3.txt", "楽天銀行,False,3000," & App & ",1")
        Assert.True(Logged("CHARGE REFUSED"))
        Assert.Equal({"", ""}, {Saved("Payment", "NO"), Saved("Payment", "Situation")})
        Assert.Equal(12300, Site.Limit)
    End Sub

    <Fact>
    Public Sub BalanceSavesThePurchaseLimit()
        Site.Limit = 45600
        Run("THFile5.txt", "楽天銀行,False," & App & ",1")
        Assert.Equal({"45600", "10"}, {Saved("balance", "money"), Saved("balance", "stets")})
        Assert.True(Logged("LOGOUT 12345678"))
        Assert.False(HandoffLeft("THFile5.txt"))
    End Sub

    <Fact>
    Public Sub LoginForManualUseLogsInAndLeavesTheBrowserOpen()
        Run("THFile6.txt", "楽天銀行,False," & App & ",1")
        Assert.True(Logged("LOGIN 12345678"))
        Assert.False(Logged("LOGOUT 12345678"))
        Assert.False(HandoffLeft("THFile6.txt"))
    End Sub

    <Fact>
    Public Sub HandoffRowsWithoutTheAppNameStopBeforeTheLogin()
        ' Each row stops after its own fields, with no app name and no trailing 1.
        Run("THFile.txt", "楽天銀行,False,05,12,3連単,1-2-3,2" & vbCrLf)
        Run("THFile3.txt", "楽天銀行,False,3000" & vbCrLf)
        Run("THFile5.txt", "楽天銀行,False" & vbCrLf)
        Assert.DoesNotContain(Site.Log, Function(line) line.StartsWith("LOGIN"))
    End Sub

    <Fact>
    Public Sub WithoutAHandoffFileTheBrowserProgramOpensTheSiteForTenSeconds()
        Dim ran = Run(Nothing, Nothing)
        Assert.True(Logged("GET /"))
        Assert.InRange(ran.TotalSeconds, 10, 60)
        ' The IE program ends once it has quit its browser.
        Dim search As Process
        ' pgrep exits with 1 when nothing matches. It is polled up to ten times, one second apart,
        ' and search keeps the last result.
        For tries = 1 To 10
            search = Process.Start(New ProcessStartInfo("pgrep", "-f IExplore.exe") With {.UseShellExecute = False, .RedirectStandardOutput = True})
            search.WaitForExit()
            If search.ExitCode = 1 Then Exit For
            Threading.Thread.Sleep(1000)
        Next
        Assert.Equal(1, search.ExitCode)
    End Sub

    <Fact>
    Public Sub WatchdogEndsARunWhosePageNeverLoads()
        ' The listener accepts connections but never answers, so the page load hangs; the stub's
        ' 30-minute page timeout leaves ending the run to the watchdog, which the time range
        ' checks.
        Dim silent As New TcpListener(IPAddress.Loopback, 0)
        silent.Start()
        Dim ran = Run("THFile.txt", Order("False", "3連単,1-2-3,1"), "http://127.0.0.1:" & CType(silent.LocalEndpoint, IPEndPoint).Port & "/")
        silent.Stop()
        Assert.Equal("失敗", Saved("Votestatus", "Situation"))
        Assert.InRange(ran.TotalSeconds, 118, 200)
    End Sub

End Class
