' Stand-in for the boat race betting site, which can't be reached from here. An HttpListener on
' 127.0.0.1 serves the screens that AutoVote2 walks through, with the elements it looks for, for one
' account given at the start (member number, PIN, password, bet password, purchase limit). What it
' shows is computed from what the browser sends: the login check, a purchase limit that deposit
' instructions raise and bets lower, contract numbers, bet totals and counts, and refusals. Every
' step that moves to another screen loads a new page. Each event is logged to Log and the console.
Imports System.Net
Imports System.Text
Imports System.Threading

Public Class Site

    Public Shared ReadOnly VenueNames() As String = {"桐生", "戸田", "江戸川", "平和島", "多摩川", "浜名湖", "蒲郡", "常滑", "津", "三国", "びわこ", "住之江",
                                                     "尼崎", "鳴門", "丸亀", "児島", "宮島", "徳山", "下関", "若松", "芦屋", "福岡", "唐津", "大村"}
    ' Bet type, the class of its tab and how many boats it takes.
    Private Shared ReadOnly BetTypes(,) As String = {{"3連単", "bet3t first", "3"}, {"3連複", "bet3f", "3"}, {"2連単", "bet2t", "2"}, {"2連複", "bet2f", "2"},
                                                    {"拡連複", "betwide", "2"}, {"単勝", "bett", "1"}, {"複勝", "betf last", "1"}}

    Private Class Bet
        Public Venue As Integer, Race As Integer, Kind As String, Boats As String, Units As Long
    End Class

    Private Class Session
        Public LoggedIn As Boolean
        Public Bets As New List(Of Bet)
        Public LastDeposit As String
    End Class

    Public ReadOnly Port As Integer
    Public ReadOnly MemberNo, Pin, Password, BetPassword As String
    ''' <summary>The purchase limit in yen.</summary>
    Public Property Limit As Long
    ''' <summary>Races 1 to ClosedRaces of every venue have closed; a closed race shows the next open one.</summary>
    Public Property ClosedRaces As Integer
    ''' <summary>Venues held today (1 to 24); another venue's link opens the first of them.</summary>
    Public Property Venues As New List(Of Integer)(Enumerable.Range(1, 24))
    Public ReadOnly Log As New List(Of String)

    Private ReadOnly Listener As New HttpListener
    Private ReadOnly Sessions As New Dictionary(Of String, Session)
    Private NextContract As Integer = 1

    Public Sub New(port As Integer, memberNo As String, pin As String, password As String, betPassword As String, limit As Long)
        Me.Port = port
        Me.MemberNo = memberNo
        Me.Pin = pin
        Me.Password = password
        Me.BetPassword = betPassword
        Me.Limit = limit
        Listener.Prefixes.Add("http://127.0.0.1:" & port & "/")
    End Sub

    Public Sub Start()
        Listener.Start()
        Dim loop_ As New Thread(AddressOf Serve) With {.IsBackground = True}
        loop_.Start()
    End Sub

    Public Sub [Stop]()
        Listener.Close()
    End Sub

    Private Sub Record(line As String)
        SyncLock Log
            Log.Add(line)
        End SyncLock
        Console.WriteLine(line)
    End Sub

    Private Sub Serve()
        Do
            Dim context As HttpListenerContext
            Try
                context = Listener.GetContext()
            Catch ex As Exception
                Return
            End Try
            Try
                Dim html As String
                SyncLock Sessions
                    html = Answer(context)
                End SyncLock
                If html IsNot Nothing Then
                    Dim body = Encoding.UTF8.GetBytes(html)
                    context.Response.ContentType = "text/html; charset=utf-8"
                    context.Response.OutputStream.Write(body, 0, body.Length)
                End If
                context.Response.Close()
            Catch ex As Exception
                Record("ERROR " & ex.Message)
            End Try
        Loop
    End Sub

    Private Function Answer(context As HttpListenerContext) As String
        Dim request = context.Request
        Dim form = ReadForm(request)
        Dim path As String = request.Url.AbsolutePath
        Record(request.HttpMethod & " " & request.Url.PathAndQuery)
        If path = "/favicon.ico" Then
            context.Response.StatusCode = 404
            Return Nothing
        End If
        Dim id As String = If(request.Cookies("sid")?.Value, "")
        If Not Sessions.ContainsKey(id) Then
            id = Guid.NewGuid().ToString("N")
            Sessions(id) = New Session
            context.Response.AppendCookie(New Cookie("sid", id, "/"))
        End If
        Dim session = Sessions(id)

        If path = "/login" AndAlso request.HttpMethod = "POST" Then
            session.LoggedIn = form("memberNo") = MemberNo AndAlso form("pin") = Pin AndAlso form("authPassword") = Password
            Record(If(session.LoggedIn, "LOGIN ", "LOGIN REFUSED ") & form("memberNo"))
            If Not session.LoggedIn Then
                Return Page("ログインエラー", "<p>加入者番号、暗証番号または認証用パスワードが正しくありません。</p>" &
                            "<a href=""javascript:void(0);"" onclick=""location.href='/'"">戻る</a>", False)
            End If
            Return MenuPage(session)
        End If
        If Not session.LoggedIn Then Return LoginPage()

        Select Case path
            Case "/venue"
                Return VenuePage(Val(request.QueryString("jyo")))
            Case "/race"
                Return RacePage(session, Val(request.QueryString("jyo")), Val(request.QueryString("rno")))
            Case "/race/add"
                AddBet(session, form)
                Return RacePage(session, Val(form("jyo")), Val(form("rno")))
            Case "/confirm"
                Return ConfirmPage(session)
            Case "/vote"
                Return Vote(session, form)
            Case "/votes"
                Return Page("投票内容照会", "<p>本日の投票はベットリストと投票結果でご確認ください。</p>")
            Case "/charge"
                If request.HttpMethod = "POST" Then Return ChargeConfirmPage(form)
                Return ChargePage()
            Case "/charge/ok"
                Return Charge(session, form)
            Case "/logout"
                Return Page("ログアウト確認", "<p>ログアウトしますか？</p>" &
                            "<a id=""ok"" href=""javascript:void(0);"" onclick=""location.href='/logout/ok'"">OK</a>", False)
            Case "/logout/ok"
                session.LoggedIn = False
                session.Bets.Clear()
                Record("LOGOUT " & MemberNo)
                Return LoginPage()
        End Select
        Return MenuPage(session)
    End Function

    Private Shared Function ReadForm(request As HttpListenerRequest) As Dictionary(Of String, String)
        Dim form As New Dictionary(Of String, String)
        If Not request.HasEntityBody Then Return form
        Dim body As String
        Using reader As New IO.StreamReader(request.InputStream, Encoding.UTF8)
            body = reader.ReadToEnd()
        End Using
        For Each pair In body.Split("&"c)
            Dim parts = pair.Split("="c)
            If parts.Length = 2 Then form(WebUtility.UrlDecode(parts(0))) = WebUtility.UrlDecode(parts(1))
        Next
        Return form
    End Function

    Private Shared Function Yen(amount As Long) As String
        Return amount.ToString("#,0") & "円"
    End Function

    Private Function NewContract() As String
        NextContract += 1
        Return (NextContract - 1).ToString("0000")
    End Function

    Private Shared Function Page(title As String, body As String, Optional withLogout As Boolean = True) As String
        Return "<!DOCTYPE html><html><head><meta charset=""utf-8""><title>" & title & "</title></head><body>" & body &
               If(withLogout, "<p><a id=""logout"" href=""javascript:void(0)"" onclick=""location.href='/logout'"">ログアウト</a></p>", "") &
               "</body></html>"
    End Function

    Private Shared Function LoginPage() As String
        Return Page("ログイン", "<form method=""post"" action=""/login"">" &
                    "<p>加入者番号 <input name=""memberNo""></p><p>暗証番号 <input name=""pin""></p>" &
                    "<p>認証用パスワード <input type=""password"" name=""authPassword""></p>" &
                    "<p><button type=""submit"" id=""loginButton"" name=""loginButton"">ログイン</button></p></form>", False)
    End Function

    Private Function MenuPage(session As Session) As String
        Dim body As New StringBuilder("<p><a href=""/menu"">トップ</a> <a href=""/menu"">投票</a> <a href=""/charge"">入金指示</a></p>")
        body.Append("<p>購入限度額<span>" & Yen(Limit) & "</span></p>")
        If session.LastDeposit IsNot Nothing Then body.Append("<p>" & session.LastDeposit & "</p>")
        body.Append("<p>")
        For venue = 1 To 24
            body.AppendFormat("<a id=""jyo{0:00}"" href=""/venue?jyo={0:00}"">{1}</a> ", venue, VenueNames(venue - 1))
        Next
        Return Page("メニュー", body.Append("</p>").ToString())
    End Function

    Private Function HeldVenue(venue As Integer) As Integer
        Return If(Venues.Contains(venue), venue, Venues(0))
    End Function

    Private Function VenuePage(venue As Integer) As String
        venue = HeldVenue(venue)
        Dim body As New StringBuilder("<h1>" & VenueNames(venue - 1) & "</h1><script>function race(n) { location.href = '/race?jyo=" & venue & "&rno=' + n; }</script><p>")
        For race = 1 To 12
            body.AppendFormat("<a href=""javascript:void(0);"" onclick=""race({0})"">{0}R</a> ", race)
        Next
        Return Page(VenueNames(venue - 1), body.Append("</p>").ToString())
    End Function

    Private Function RacePage(session As Session, venue As Integer, race As Integer) As String
        venue = HeldVenue(venue)
        race = Math.Max(race, ClosedRaces + 1)
        Dim name As String = VenueNames(venue - 1)
        If race > 12 Then Return Page(name, "<h1>" & name & "</h1><p>本日の発売は終了しました。</p>")
        Dim body As New StringBuilder("<h1>" & name & "</h1><p class=""raceRegulation"">" & race & "R 発売中</p>")
        body.Append("<script>function tab(a, kind) { var tabs = document.querySelectorAll('li.betkati');" &
                    " for (var i = 0; i < tabs.length; i++) tabs[i].className = tabs[i].className.replace(' current', '');" &
                    " a.parentNode.className += ' current'; document.getElementById('kind').value = kind; }" &
                    " function pick(boat, place) { document.getElementById('b' + place).value = boat; }</script><ul>")
        For i = 0 To BetTypes.GetUpperBound(0)
            body.AppendFormat("<li class=""betkati {1}""><a href=""javascript:void(0);"" onclick=""tab(this, '{0}')"">{0}</a></li>", BetTypes(i, 0), BetTypes(i, 1))
        Next
        body.AppendFormat("</ul><form method=""post"" action=""/race/add""><input type=""hidden"" name=""jyo"" value=""{0}""><input type=""hidden"" name=""rno"" value=""{1}"">", venue, race)
        body.Append("<input type=""hidden"" id=""kind"" name=""kind""><input type=""hidden"" id=""b1"" name=""b1""><input type=""hidden"" id=""b2"" name=""b2""><input type=""hidden"" id=""b3"" name=""b3"">")
        For place = 1 To 3
            body.Append("<p>" & place & "着 ")
            For boat = 1 To 6
                body.AppendFormat("<button type=""button"" id=""regbtn_{0}_{1}"" onclick=""pick({0}, {1})"">{0}</button>", boat, place)
            Next
            body.Append("</p>")
        Next
        body.Append("<p>金額 <input id=""amount"" name=""amount"">00円 <button type=""submit"" id=""regAmountBtn"">ベットリストに追加</button></p></form>")
        body.Append("<h2>ベットリスト</h2>" & BetList(session) & "<p><a class=""btnSubmit"" href=""/confirm"">投票内容確認へ</a></p>")
        Return Page(name & " " & race & "R", body.ToString())
    End Function

    Private Shared Function BetList(session As Session) As String
        Dim list As New StringBuilder("<table>")
        For Each bet In session.Bets
            list.AppendFormat("<tr><td>{0} {1}R</td><td>{2}</td><td>{3}</td><td>{4}</td></tr>", VenueNames(bet.Venue - 1), bet.Race, bet.Kind, bet.Boats, Yen(bet.Units * 100))
        Next
        Return list.Append("</table><p>合計 " & session.Bets.Count & "件 " & Yen(Total(session)) & "</p>").ToString()
    End Function

    Private Shared Function Total(session As Session) As Long
        Return session.Bets.Sum(Function(bet) bet.Units * 100)
    End Function

    ''' <summary>Adds the chosen bet to the list; one with a boat missing, or no amount, is not added.</summary>
    Private Sub AddBet(session As Session, form As Dictionary(Of String, String))
        Dim units As Long = Val(form("amount"))
        For i = 0 To BetTypes.GetUpperBound(0)
            If BetTypes(i, 0) <> form("kind") Then Continue For
            Dim boats As New List(Of String)
            For place = 1 To CInt(BetTypes(i, 2))
                If form("b" & place) = "" Then Return
                boats.Add(form("b" & place))
            Next
            If units <= 0 OrElse boats.Distinct().Count() < boats.Count Then Return
            session.Bets.Add(New Bet With {.Venue = Val(form("jyo")), .Race = Val(form("rno")), .Kind = form("kind"), .Boats = String.Join("-", boats), .Units = units})
            Record("ADD " & form("kind") & " " & String.Join("-", boats) & " " & units)
        Next
    End Sub

    Private Function ConfirmPage(session As Session) As String
        Return Page("投票内容確認", "<h2>投票内容</h2>" & BetList(session) &
                    "<form id=""voteForm"" method=""post"" action=""/vote""><p>合計金額 <input id=""betAmount"" name=""betAmount"">円</p>" &
                    "<p>投票用パスワード <input type=""password"" id=""betPassword"" name=""betPassword""></p>" &
                    "<p><button type=""button"" id=""submitBet"" onclick=""document.getElementById('dialog').style.display = 'block'"">投票する</button></p>" &
                    "<div id=""dialog"" style=""display: none"">投票しますか？ <a id=""ok"" href=""javascript:void(0);"" onclick=""document.getElementById('voteForm').submit()"">OK</a></div></form>")
    End Function

    ''' <summary>Buys the bet list when the password, the total and the purchase limit allow it.</summary>
    Private Function Vote(session As Session, form As Dictionary(Of String, String)) As String
        Dim sum As Long = Total(session)
        Dim refusal As String = Nothing
        If session.Bets.Count = 0 OrElse Val(form("betAmount")) <> sum Then
            refusal = "投票できませんでした。合計金額が一致しません。"
        ElseIf form("betPassword") <> BetPassword Then
            refusal = "投票できませんでした。投票用パスワードが正しくありません。"
        ElseIf sum > Limit Then
            refusal = "お客様の受付はできません。購入限度額が不足しています。"
        End If
        Dim links As String = "<p><a href=""javascript:void(0);"" onclick=""location.href='/votes'"">投票確認へ</a></p>"
        If refusal IsNot Nothing Then
            Record("VOTE REFUSED " & sum)
            Return Page("投票結果", "<p>" & refusal & "</p>" & links)
        End If
        Dim contract As String = NewContract()
        Limit -= sum
        Dim body As New StringBuilder("<h1>投票結果</h1><p>契約番号 " & contract & "</p><p>購入成立金額 " & Yen(sum) & "</p><p>購入成立ベット数：" & session.Bets.Count & "件</p><table>")
        For Each bet In session.Bets
            body.AppendFormat("<tr><td>{0} {1}R</td><td>{2}</td><td>{3}</td><td>{4}</td><td>○ 成立</td></tr>", VenueNames(bet.Venue - 1), bet.Race, bet.Kind, bet.Boats, Yen(bet.Units * 100))
        Next
        Record("VOTE " & contract & " " & sum & " " & session.Bets.Count)
        session.Bets.Clear()
        Return Page("投票結果", body.Append("</table>").Append(links).ToString())
    End Function

    Private Shared Function ChargePage() As String
        Return Page("入金指示", "<form method=""post"" action=""/charge"">" &
                    "<p>入金指示金額 <input id=""chargeInstructAmt"" name=""chargeInstructAmt"">円</p>" &
                    "<p>投票用パスワード <input type=""password"" id=""chargeBetPassword"" name=""chargeBetPassword""></p>" &
                    "<p><button type=""submit"" id=""executeCharge"">入金する</button> " &
                    "<button type=""button"" id=""closeCharge"" onclick=""location.href='/menu'"">キャンセル</button></p></form>")
    End Function

    Private Shared Function ChargeConfirmPage(form As Dictionary(Of String, String)) As String
        Dim amount As Long = Val(form("chargeInstructAmt"))
        If amount <= 0 Then Return Page("入金指示", "<p>入金指示できませんでした。入金指示金額が正しくありません。</p>")
        Return Page("入金指示確認", "<p>入金指示金額 " & Yen(amount) & " を入金しますか？</p>" &
                    "<form id=""chargeForm"" method=""post"" action=""/charge/ok"">" &
                    "<input type=""hidden"" name=""amount"" value=""" & amount & """>" &
                    "<input type=""hidden"" name=""password"" value=""" & WebUtility.HtmlEncode(form("chargeBetPassword")) & """></form>" &
                    "<a id=""ok"" href=""javascript:void(0);"" onclick=""document.getElementById('chargeForm').submit()"">OK</a>")
    End Function

    ''' <summary>Records the deposit instruction and raises the purchase limit by its amount.</summary>
    Private Function Charge(session As Session, form As Dictionary(Of String, String)) As String
        If form("password") <> BetPassword Then
            Record("CHARGE REFUSED")
            Return Page("入金指示", "<p>入金指示できませんでした。投票用パスワードが正しくありません。</p>")
        End If
        Dim amount As Long = Val(form("amount"))
        Dim contract As String = NewContract()
        Limit += amount
        session.LastDeposit = "入金指示結果 契約番号 " & contract & " 入金指示金額 " & Yen(amount)
        Record("CHARGE " & contract & " " & amount)
        Return Page("入金指示結果", "<p>" & session.LastDeposit & "</p>" &
                    "<p><button type=""button"" name=""btn paymentClose"" onclick=""location.href='/menu'"">閉じる</button></p>")
    End Function

End Class
