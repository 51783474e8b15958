' Drives an Internet Explorer window through a betting site's login, venue and race choice, bet
' entry and purchase, then reports the outcome as settings and ends the application. The single
' click handler runs as one straight sequence of stages. Each stage writes its name to the
' Votestatus "Pege" setting. A stage that fails quits the browser, closes the process held in
' Mypro, sets StuasSS to 失敗S or 失敗B and jumps to ExitRun. Pages are read by selecting all, copying
' and taking the clipboard text, and waits poll myLa and TimeCount while Timer2 is enabled. Bets
' come from the Tsiki, Kaim and Maisu arrays, indexed 1 to JHCot, and CheckBox1 selects a test run
' that never enters the bet password or clicks submitBet.
Imports System.IO

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Every early failure repeats the same teardown before GoTo ExitRun: quit and release IE, ask
    ''' Mypro to close its main window and kill it if that returns False, then Close and Dispose it.
    ''' A change to that teardown has to be made in each copy. Every path, successful or not, ends
    ''' at Application.Exit.
    ''' </summary>
    Private Sub Button2_Click(sender As System.Object, e As System.EventArgs) Handles Button2.Click
        On Error GoTo 0
        Dim iCount As Integer, totalUnits As Long
        Dim keyEventArray() As keyEvents

        Dim HH As String, SA As Integer
        Dim SA2 As Integer, hitFlag As Integer, xe As Integer
        Dim betbutton(2) As String, sbs As String
        Dim previousType As String
        Dim Angos1t As String
        Dim venueName As String
        Dim link As Object

        Dim sangos As Integer

        ' From here on every runtime error is skipped and the next statement runs. This covers
        ' missing DOM elements and failed COM calls. Failures are therefore seen only through the
        ' Is Nothing tests, the hitFlag and myLa flags and the Err.Number check after the bet
        ' buttons.
        On Error Resume Next
        ' balance is reset to 0 and BJ is set to the application version before anything else. A
        ' run that stops early therefore leaves balance at 0 rather than at an earlier run's
        ' value.
        SaveSetting(ApName, "Votestatus", "balance", 0)
        SaveSetting(ApName, "Votestatus", "BJ", My.Application.Info.Version.ToString)
        ' myLa is the shared ready flag. The wait loops end when it reaches 10. This method sets
        ' it to 10 itself only after it finds an expected element, and it sets it back to 0 after
        ' each wait.
        myLa = 0


        ' The 500 ms pause gives the new Internet Explorer instance time to start before Navigate2
        ' is called on it.
        IE = New SHDocVw.InternetExplorer
        SleepDoEvents(500)

        IE.Navigate2(myUrl)
        ' Fm selects a hidden browser (1) or a shown one (0). With any other value the window is
        ' neither shown nor passed to ieCheck before the first wait.
        If Fm = 1 Then
            IE.Visible = False
            Call ieCheck(IE)

        End If
        If Fm = 0 Then
            ' ShowWindow command 3 maximizes the window and 5 shows it at its current size, so a
            ' Label17 value of 10 selects a maximized browser.
            If Val(Label17.Text) = 10 Then
                ShowWindow(IE.HWND, 3)
            Else
                ShowWindow(IE.HWND, 5)
            End If

            IE.Visible = True
            Call ieCheck(IE)

            SetForegroundWindow(IE.HWND)
        End If
        ' With no bank or no app name read from the handoff file, the run stops before the login.
        If Trim(ComboBox1.Text) = "" Or Trim(ApName) = "" Then
            TextBox10.Text = "失敗"
            TextBox11.Text = "ログイン"
            SaveSetting(ApName, "Votestatus", "Pege", Trim(TextBox11.Text))

            If IE IsNot Nothing Then
                IE.Quit()
                IE = Nothing
            End If
            If Mypro.CloseMainWindow() = False Then
                Mypro.Kill()
            End If
            Mypro.Close()
            Mypro.Dispose()
            SaveSetting(ApName, "Votestatus", "StuasSS", "失敗S")
            GoTo ExitRun
        End If
        ' TextBox5, TextBox6 and TextBox8 are written to settings at the end, so they are cleared
        ' here first.
        TextBox4.Text = ""
        TextBox5.Text = ""
        TextBox6.Text = ""
        TextBox7.Text = ""
        TextBox8.Text = ""


        ' TextBox10 carries the result saved as Situation. It starts as 失敗 (failure) and becomes a
        ' success value only when a success text is found on the result page.
        TextBox10.Text = "失敗"
        TimeCount.Text = 0
        Timer2.Enabled = True
        ' The wait ends when myLa is 10 or TimeCount reaches 5. The loop body changes neither
        ' value and relies on DoEvents letting other code change them. TimeCount is set to 0 just
        ' before the loop, so each wait starts from zero.
        Do Until myLa = 10
            Application.DoEvents()
            SleepDoEvents(1000)

            If Val(TimeCount.Text) >= 5 Then
                Exit Do
            End If
        Loop
        Timer2.Enabled = False
        iCount = 0
        HH = IE.LocationName
        ' A window title containing ページは表示できません (page cannot be displayed) means the site did not
        ' load, and the run is treated as a failed login.
        If InStr(HH, "ページは表示できません") > 0 Then
            TextBox10.Text = "失敗"
            TextBox11.Text = "ログイン"
            SaveSetting(ApName, "Votestatus", "Pege", Trim(TextBox11.Text))
            If IE IsNot Nothing Then
                IE.Quit()
                IE = Nothing
            End If
            If Mypro.CloseMainWindow() = False Then
                Mypro.Kill()
            End If
            Mypro.Close()
            Mypro.Dispose()
            SaveSetting(ApName, "Votestatus", "StuasSS", "失敗S")
            GoTo ExitRun
        End If
        Do While True
            Call ieCheck2()
            myLa = 0
            ' If the element is absent, or the lookup fails and is skipped, the Else part does not
            ' run, so myLa stays 0 and the loop retries. That is at most 5 retries of 500 ms before
            ' the login is reported as failed.
            If IE.Document.GetElementById("loginButton") Is Nothing Then
            Else
                myLa = 10
            End If
            If myLa = 0 And iCount < 5 Then
                iCount = iCount + 1
                SleepDoEvents(500)
            Else
                Exit Do
            End If
        Loop
        If myLa = 0 Then
            TextBox10.Text = "失敗"
            TextBox11.Text = "ログイン"
            SaveSetting(ApName, "Votestatus", "Pege", Trim(TextBox11.Text))
            If IE IsNot Nothing Then
                IE.Quit()
                IE = Nothing
            End If

            If Mypro.CloseMainWindow() = False Then
                Mypro.Kill()
            End If
            Mypro.Close()
            Mypro.Dispose()
            SaveSetting(ApName, "Votestatus", "StuasSS", "失敗S")
            GoTo ExitRun
        End If

        SleepDoEvents(500)
        myLa = 0


        With IE
            ' The member number, PIN and password come from THsistem1 to THsistem3, are trimmed,
            ' and are written into the page's first form by field name.
            .Document.Forms(0).Elements("memberNo").Value = Trim(THsistem1.Text)
            .Document.Forms(0).Elements("pin").Value = Trim(THsistem2.Text)
            .Document.Forms(0).Elements("authPassword").Value = Trim(THsistem3.Text)

            SleepDoEvents(300)
            ' Setting the form target to _self keeps the login response in the same window, so IE
            ' still refers to the page that the later steps read.
            .Document.Forms(0).target = "_self"
            .Document.Forms(0).Elements("loginButton").focus()
            ' SKB selects how the login is sent. With 0 the button is clicked through the DOM, and
            ' with 10 an Enter key is sent through SendKeyInput to the button focused above. Any
            ' other value sends neither.
            If SKB = 0 Then
                .Document.GetElementById("loginButton").Click()
            End If

        End With

        ' Both entries carry key code 13, which is Enter, and differ only in kFrg (0 then 1).
        ReDim Preserve keyEventArray(1)
        keyEventArray(0).kCode = 13
        keyEventArray(0).kFrg = 0
        keyEventArray(1).kCode = 13
        keyEventArray(1).kFrg = 1
        If SKB = 10 Then
            Call SendKeyInput(keyEventArray)
        End If

        SleepDoEvents(500)
        Call sbURLcheck()
        Call ieCheck(IE)
        TimeCount.Text = 0
        Timer2.Enabled = True
        Do Until myLa = 10
            Application.DoEvents()
            SleepDoEvents(500)

            If Val(TimeCount.Text) >= 5 Then
                Exit Do
            End If
        Loop
        Timer2.Enabled = False
        iCount = 0

        TextBox11.Text = "ログイン"
        SaveSetting(ApName, "Votestatus", "Pege", Trim(TextBox11.Text))
        myLa = 0
        HH = IE.LocationName
        ' A title containing エラー (error) after login ends the run. First the javascript:void(0);
        ' link whose HTML contains RR's text is clicked. The href must match exactly, including
        ' the semicolon.
        If InStr(HH, "エラー") > 0 Then

            For Each link In IE.Document.getElementsByTagName("a")
                If InStr(link.outerHTML, Trim(RR.Text)) > 0 Then
                    If link.href = "javascript:void(0);" Then
                        link.Click()
                        Exit For
                    End If
                End If

            Next link

            If IE IsNot Nothing Then
                IE.Quit()
                IE = Nothing
            End If
            If Mypro.CloseMainWindow() = False Then
                Mypro.Kill()
            End If
            Mypro.Close()
            Mypro.Dispose()
            SaveSetting(ApName, "Votestatus", "StuasSS", "失敗S")
            GoTo ExitRun
        End If


        ' The page is taken as logged in once a third link (Links(2)) exists. The check runs at
        ' most 11 times, 500 ms apart, and failure is reported with the stage ログイン2.
        Do While True
            If IE.Document.Links(2) Is Nothing Then
            Else
                myLa = 10
            End If
            If myLa = 0 And iCount < 10 Then
                iCount = iCount + 1
                SleepDoEvents(500)
            Else
                Exit Do
            End If
        Loop
        If myLa = 0 Then
            TextBox10.Text = "失敗"
            TextBox11.Text = "ログイン2"
            SaveSetting(ApName, "Votestatus", "Pege", Trim(TextBox11.Text))
            If IE IsNot Nothing Then
                IE.Quit()
                IE = Nothing
            End If
            If Mypro.CloseMainWindow() = False Then
                Mypro.Kill()
            End If
            Mypro.Close()
            Mypro.Dispose()
            SaveSetting(ApName, "Votestatus", "StuasSS", "失敗S")
            GoTo ExitRun
        End If

        myLa = 0


        ' Select all, copy and clear selection put the page's visible text on the clipboard,
        ' replacing whatever was there. The 500 ms pause comes before the clipboard is read.
        IE.ExecWB(SHDocVw.OLECMDID.OLECMDID_SELECTALL, SHDocVw.OLECMDEXECOPT.OLECMDEXECOPT_DODEFAULT)
        IE.ExecWB(SHDocVw.OLECMDID.OLECMDID_COPY, SHDocVw.OLECMDEXECOPT.OLECMDEXECOPT_DODEFAULT)
        IE.ExecWB(SHDocVw.OLECMDID.OLECMDID_CLEARSELECTION, SHDocVw.OLECMDEXECOPT.OLECMDEXECOPT_DODEFAULT)
        SleepDoEvents(500)
        TextBox1.Text = Clipboard.GetText

        If InStr(TextBox1.Text, "購入限度額") > 0 Then

            ' iCount is reused here as a character position. For example, with "購入限度額 12,300円" the
            ' label is 5 characters, so Mid starts at " 12,300円". Cutting at 円 gives " 12,300",
            ' removing commas gives " 12300", and Trim saves "12300" as balance.
            iCount = InStr(TextBox1.Text, "購入限度額")
            If iCount > 0 Then
                TextBox6.Text = Mid(TextBox1.Text, iCount + 5, 15)
                iCount = InStr(TextBox6.Text, "円")
                If iCount > 0 Then
                    TextBox6.Text = Strings.Left(TextBox6.Text, iCount - 1)
                    TextBox6.Text = Replace(TextBox6.Text, ",", "")
                    SaveSetting(ApName, "Votestatus", "balance", Trim(TextBox6.Text))
                End If
            End If
        Else

            ' A page without 購入限度額 (purchase limit) is reported with the stage 購入限度. This holds
            ' even when the earlier login checks passed.
            TextBox10.Text = "失敗"
            TextBox11.Text = "購入限度"
            SaveSetting(ApName, "Votestatus", "Pege", Trim(TextBox11.Text))
            If IE IsNot Nothing Then
                IE.Quit()
                IE = Nothing
            End If
            If Mypro.CloseMainWindow() = False Then
                Mypro.Kill()
            End If
            Mypro.Close()
            Mypro.Dispose()
            SaveSetting(ApName, "Votestatus", "StuasSS", "失敗S")
            GoTo ExitRun
        End If

        ' If 一定時間 (a certain time) appears in the page text, the run clicks the same RR link as on
        ' the error page and then tears down.
        If InStr(TextBox1.Text, "一定時間") > 0 Then

            For Each link In IE.Document.getElementsByTagName("a")
                If InStr(link.outerHTML, Trim(RR.Text)) > 0 Then
                    If link.href = "javascript:void(0);" Then
                        link.Click()
                        Exit For
                    End If
                End If

            Next link

            If IE IsNot Nothing Then
                IE.Quit()
                IE = Nothing
            End If
            If Mypro.CloseMainWindow() = False Then
                Mypro.Kill()
            End If
            Mypro.Close()
            Mypro.Dispose()
            SaveSetting(ApName, "Votestatus", "StuasSS", "失敗S")
            GoTo ExitRun
        End If
        iCount = 0


        Do While True
            venueName = ""
            ' The first two characters of BB, read as a number from 1 to 24, select venueName. The
            ' race page text is checked against that name later. Any other value leaves venueName
            ' empty.
            If Val(Strings.Left(Trim(BB.Text), 2)) = 1 Then venueName = "桐生"
            If Val(Strings.Left(Trim(BB.Text), 2)) = 2 Then venueName = "戸田"
            If Val(Strings.Left(Trim(BB.Text), 2)) = 3 Then venueName = "江戸川"
            If Val(Strings.Left(Trim(BB.Text), 2)) = 4 Then venueName = "平和島"
            If Val(Strings.Left(Trim(BB.Text), 2)) = 5 Then venueName = "多摩川"
            If Val(Strings.Left(Trim(BB.Text), 2)) = 6 Then venueName = "浜名湖"
            If Val(Strings.Left(Trim(BB.Text), 2)) = 7 Then venueName = "蒲郡"
            If Val(Strings.Left(Trim(BB.Text), 2)) = 8 Then venueName = "常滑"
            If Val(Strings.Left(Trim(BB.Text), 2)) = 9 Then venueName = "津"
            If Val(Strings.Left(Trim(BB.Text), 2)) = 10 Then venueName = "三国"
            If Val(Strings.Left(Trim(BB.Text), 2)) = 11 Then venueName = "びわこ"
            If Val(Strings.Left(Trim(BB.Text), 2)) = 12 Then venueName = "住之江"
            If Val(Strings.Left(Trim(BB.Text), 2)) = 13 Then venueName = "尼崎"
            If Val(Strings.Left(Trim(BB.Text), 2)) = 14 Then venueName = "鳴門"
            If Val(Strings.Left(Trim(BB.Text), 2)) = 15 Then venueName = "丸亀"
            If Val(Strings.Left(Trim(BB.Text), 2)) = 16 Then venueName = "児島"
            If Val(Strings.Left(Trim(BB.Text), 2)) = 17 Then venueName = "宮島"
            If Val(Strings.Left(Trim(BB.Text), 2)) = 18 Then venueName = "徳山"
            If Val(Strings.Left(Trim(BB.Text), 2)) = 19 Then venueName = "下関"
            If Val(Strings.Left(Trim(BB.Text), 2)) = 20 Then venueName = "若松"
            If Val(Strings.Left(Trim(BB.Text), 2)) = 21 Then venueName = "芦屋"
            If Val(Strings.Left(Trim(BB.Text), 2)) = 22 Then venueName = "福岡"
            If Val(Strings.Left(Trim(BB.Text), 2)) = 23 Then venueName = "唐津"
            If Val(Strings.Left(Trim(BB.Text), 2)) = 24 Then venueName = "大村"

            ' BB is rewritten to " jyo" plus its first two characters. For example, "05" becomes "
            ' jyo05", and after Trim the element looked up is "jyo05".
            BB.Text = " jyo" & Strings.Left(Trim(BB.Text), 2)

            ' HH keeps the race number for the check against raceRegulation. For example, "12R"
            ' gives "12" and "7R" gives "7R", and Val turns both into plain numbers (12 and 7).
            HH = Strings.Left(Trim(RR.Text), 2)

            hitFlag = 0
            If IE.Document.ALL.Item(Trim(BB.Text)) Is Nothing Then
            Else
                IE.Document.ALL.Item(Trim(BB.Text)).Click()
                hitFlag = 10
            End If

            ' The venue element is looked up at most 6 times, with ieCheck2 called between
            ' attempts. A miss after that is reported with the stage 場.
            If hitFlag = 0 And iCount < 5 Then
                iCount = iCount + 1
                Call ieCheck2()
            Else
                Exit Do
            End If
        Loop
        If hitFlag = 0 Then
            TextBox10.Text = "失敗"
            TextBox11.Text = "場"
            SaveSetting(ApName, "Votestatus", "Pege", Trim(TextBox11.Text))
            If IE IsNot Nothing Then
                IE.Quit()
                IE = Nothing
            End If
            If Mypro.CloseMainWindow() = False Then
                Mypro.Kill()
            End If
            Mypro.Close()
            Mypro.Dispose()
            SaveSetting(ApName, "Votestatus", "StuasSS", "失敗S")
            GoTo ExitRun
        End If
        Call ieCheck(IE)

        TimeCount.Text = 0
        Timer2.Enabled = True
        Do Until myLa = 10
            Application.DoEvents()
            SleepDoEvents(1000)

            If Val(TimeCount.Text) >= 5 Then
                Exit Do
            End If
        Loop
        Timer2.Enabled = False
        TextBox11.Text = "場"
        SaveSetting(ApName, "Votestatus", "Pege", Trim(TextBox11.Text))
        myLa = 0
        iCount = 0
        Do While True
            Call ieCheck2()
            ' Val drops everything after the leading number, so "7" and "7R" both become "7R".
            ' That text is the substring searched for in the race links.
            RR.Text = Val(RR.Text) & "R"
            hitFlag = 0
            For Each link In IE.Document.getElementsByTagName("a")
                If InStr(link.outerHTML, Trim(RR.Text)) > 0 Then
                    If link.href = "javascript:void(0);" Then
                        hitFlag = 10
                        link.Click()
                        Exit For
                    End If
                End If

            Next link

            If hitFlag = 0 And iCount < 3 Then
                iCount = iCount + 1
                Call ieCheck2()
            Else
                Exit Do
            End If
        Loop
        ' A race link that is not found sets no stage text, but StuasSS is still set to 失敗S.
        If hitFlag = 0 Then
            If IE IsNot Nothing Then
                IE.Quit()
                IE = Nothing
            End If
            If Mypro.CloseMainWindow() = False Then
                Mypro.Kill()
            End If
            Mypro.Close()
            Mypro.Dispose()
            SaveSetting(ApName, "Votestatus", "StuasSS", "失敗S")
            GoTo ExitRun
        End If

        IE.ExecWB(SHDocVw.OLECMDID.OLECMDID_SELECTALL, SHDocVw.OLECMDEXECOPT.OLECMDEXECOPT_DODEFAULT)
        IE.ExecWB(SHDocVw.OLECMDID.OLECMDID_COPY, SHDocVw.OLECMDEXECOPT.OLECMDEXECOPT_DODEFAULT)
        IE.ExecWB(SHDocVw.OLECMDID.OLECMDID_CLEARSELECTION, SHDocVw.OLECMDEXECOPT.OLECMDEXECOPT_DODEFAULT)
        SleepDoEvents(500)
        TextBox1.Text = Clipboard.GetText

        ' A page without the venue name sets StuasSS to 失敗B, the only place that value is used.
        ' When venueName is empty, InStr returns 1 for an empty search string, so this check
        ' passes.
        If InStr(TextBox1.Text, venueName) = 0 Then

            If IE IsNot Nothing Then
                IE.Quit()
                IE = Nothing
            End If
            If Mypro.CloseMainWindow() = False Then
                Mypro.Kill()
            End If
            Mypro.Close()
            Mypro.Dispose()
            SaveSetting(ApName, "Votestatus", "StuasSS", "失敗B")
            GoTo ExitRun
        End If

        TextBox11.Text = "レース"
        SaveSetting(ApName, "Votestatus", "Pege", Trim(TextBox11.Text))
        Call ieCheck(IE)
        SleepDoEvents(1000)
        Angos1t = ""
        ' Only the first raceRegulation element is read. Its text up to the first "R" is the race
        ' number, so "10R ..." gives "10", which is compared with HH. If no such element exists,
        ' Angos1t stays empty, its Val is 0, and the check below fails for any nonzero race.
        For Each hd As Object In IE.Document.getElementsByClassName("raceRegulation")
            Angos1t = hd.InnerTEXT
            SA = InStr(Angos1t, "R")
            If SA > 0 Then
                Angos1t = Strings.Left(Angos1t, SA - 1)
                If Val(Angos1t) <> Val(HH) Then
                    TextBox11.Text = "失敗TM"
                End If
                SaveSetting(ApName, "Votestatus", "Pege", Trim(TextBox11.Text))
            End If
            Exit For
        Next hd
        ' A race number that does not match is reported as 締切 (closed). The run logs out, clicks
        ' ok and exits without quitting IE, closing Mypro or setting StuasSS.
        If Val(Angos1t) <> Val(HH) Then
            TextBox10.Text = "失敗"

            TextBox11.Text = "締切"
            SaveSetting(ApName, "Votestatus", "Pege", Trim(TextBox11.Text))
            IE.Document.ALL.Item("logout").Click()


            TimeCount.Text = 0
            Timer2.Enabled = True
            ' This wait has no sleep inside it. It spins on DoEvents until myLa or TimeCount
            ' changes.
            Do Until myLa = 10
                Application.DoEvents()


                If Val(TimeCount.Text) >= 5 Then
                    Exit Do
                End If
            Loop
            Timer2.Enabled = False
            myLa = 0
            Call ieCheck2()
            '　メッセージ出たら　OK　を押す
            iCount = 0

            IE.Document.ALL.Item("ok").Click()

            GoTo ExitRun
        End If

        previousType = ""
        totalUnits = 0

        For xe = 1 To JHCot
            Application.DoEvents()
            ' Each check accepts half-width and full-width digits and rewrites Tsiki to one exact
            ' name. The button and type comparisons below rely on that exact name. FNaken becomes
            ' the text of the bet-type tab link, and Angos1t the class of that tab when it is
            ' current. A type that matches none of these checks keeps FNaken and Angos1t from the
            ' previous bet.
            If InStr(Tsiki(xe), "3連単") > 0 Or InStr(Tsiki(xe), "３連単") > 0 Then
                FNaken.Text = "3連単"
                Tsiki(xe) = "3連単"
                Angos1t = "betkati bet3t first current "

            End If

            If InStr(Tsiki(xe), "3連複") > 0 Or InStr(Tsiki(xe), "３連複") > 0 Then
                FNaken.Text = "3連複"
                Tsiki(xe) = "3連複"
                Angos1t = "betkati bet3f current "

            End If
            If InStr(Tsiki(xe), "2連単") > 0 Or InStr(Tsiki(xe), "２連単") > 0 Then
                FNaken.Text = "2連単"
                Tsiki(xe) = "2連単"
                Angos1t = "betkati bet2t current "

            End If
            If InStr(Tsiki(xe), "2連複") > 0 Or InStr(Tsiki(xe), "２連複") > 0 Then
                FNaken.Text = "2連複"
                Tsiki(xe) = "2連複"
                Angos1t = "betkati bet2f current "

            End If

            If InStr(Tsiki(xe), "拡連複") > 0 Then
                FNaken.Text = "拡連複"
                Tsiki(xe) = "拡連複"
                Angos1t = "betkati betwide current "

            End If
            If InStr(Tsiki(xe), "単勝") > 0 Then
                FNaken.Text = "単勝"
                Tsiki(xe) = "単勝"
                Angos1t = "betkati bett current "
            End If
            If InStr(Tsiki(xe), "複勝") > 0 Then
                FNaken.Text = "複勝"
                Tsiki(xe) = "複勝"
                Angos1t = "betkati betf last current "
            End If
            ' The 300 ms pause happens only when the bet type differs from the previous bet's
            ' type.
            If Trim(previousType) <> Trim(Tsiki(xe)) Then

                SleepDoEvents(300)
            End If

            previousType = Trim(Tsiki(xe))


            sangos = 0
            iCount = 0
            hitFlag = 0
' iCount and hitFlag are set before this label, so a GoTo RetryTicket keeps hitFlag at 10. The tab
' search then runs once more, and the failure test below it cannot fire again.
RetryTicket:
            Do While True
                For Each link In IE.Document.getElementsByTagName("a")
                    If InStr(link.outerHTML, Trim(FNaken.Text)) > 0 Then
                        If link.href = "javascript:void(0);" Then
                            hitFlag = 10
                            link.Click()
                            Exit For
                        End If
                    End If

                Next link


                ' The tab link is searched at most 4 times, with ieCheck2 between attempts, before
                ' the stage 舟券 is reported.
                If hitFlag = 0 And iCount < 3 Then
                    iCount = iCount + 1
                    Call ieCheck2()
                Else
                    Exit Do
                End If
            Loop

            If hitFlag = 0 Then
                TextBox10.Text = "失敗"
                TextBox11.Text = "舟券"
                SaveSetting(ApName, "Votestatus", "Pege", Trim(TextBox11.Text))
                If IE IsNot Nothing Then
                    IE.Quit()
                    IE = Nothing
                End If
                If Mypro.CloseMainWindow() = False Then
                    Mypro.Kill()
                End If
                Mypro.Close()
                Mypro.Dispose()
                SaveSetting(ApName, "Votestatus", "StuasSS", "失敗S")
                GoTo ExitRun
            End If

            ' Only the first element with the current-tab class is checked, and its text must
            ' contain the bet type. A mismatch retries up to 3 times, 1 s apart, through
            ' RetryTicket and then reports 失敗FK. With no element of that class the check is
            ' skipped.
            For Each MyAngos As Object In IE.Document.getElementsByClassName(Angos1t)
                HH = MyAngos.InnerTEXT
                SA = InStr(HH, Tsiki(xe))

                If SA = 0 Then
                    If sangos < 3 Then
                        sangos = sangos + 1
                        SleepDoEvents(1000)
                        GoTo RetryTicket
                    End If
                    TextBox11.Text = "失敗FK"
                    TextBox10.Text = "失敗"
                    SaveSetting(ApName, "Votestatus", "Pege", Trim(TextBox11.Text))
                    If IE IsNot Nothing Then
                        IE.Quit()
                        IE = Nothing
                    End If
                    If Mypro.CloseMainWindow() = False Then
                        Mypro.Kill()
                    End If
                    Mypro.Close()
                    Mypro.Dispose()
                    SaveSetting(ApName, "Votestatus", "StuasSS", "失敗S")

                    GoTo ExitRun
                End If
                Exit For
            Next MyAngos

            SleepDoEvents(100)
            If Trim(Tsiki(xe)) = "3連単" Or Trim(Tsiki(xe)) = "3連複" Then
                ' Button ids take the boat from Kaim and the place from a fixed suffix. For
                ' example, "1-2-3" gives regbtn_1_1, regbtn_2_2 (the character at position 3) and
                ' regbtn_3_3, so one separator character between boats is assumed.
                betbutton(0) = "regbtn_" & Strings.Left(Trim(Kaim(xe)), 1) & "_1"
                betbutton(1) = "regbtn_" & Mid(Trim(Kaim(xe)), 3, 1) & "_2"
                SleepDoEvents(20)
                betbutton(2) = "regbtn_" & Strings.Right(Trim(Kaim(xe)), 1) & "_3"
            Else
                If Trim(Tsiki(xe)) = "2連単" Or Trim(Tsiki(xe)) = "2連複" Or Trim(Tsiki(xe)) = "拡連複" Then


                    ' For a two-boat bet, "4-5" gives regbtn_4_1 and regbtn_5_2. The first and
                    ' last characters are used whatever separator lies between them.
                    betbutton(0) = "regbtn_" & Strings.Left(Trim(Kaim(xe)), 1) & "_1"
                    betbutton(1) = "regbtn_" & Strings.Right(Trim(Kaim(xe)), 1) & "_2"
                Else
                    If Trim(Tsiki(xe)) = "単勝" Or Trim(Tsiki(xe)) = "複勝" Then
                        betbutton(0) = "regbtn_" & Strings.Left(Trim(Kaim(xe)), 1) & "_1"
                    End If
                End If
            End If

            ' Err is cleared so that a boat button or the amount box that cannot be found is seen
            ' below.
            Err.Clear()
            ' The buttons are clicked in place order, first to third. Any failure here is only
            ' recorded in Err, which the check after the amount entry reads.
            If Trim(Tsiki(xe)) = "3連単" Or Trim(Tsiki(xe)) = "3連複" Then
                Call IE.Document.all.Item(Trim(betbutton(0))).Click()
                Call IE.Document.all.Item(Trim(betbutton(1))).Click()
                Call IE.Document.all.Item(Trim(betbutton(2))).Click()

            Else

                If Trim(Tsiki(xe)) = "2連単" Or Trim(Tsiki(xe)) = "2連複" Or Trim(Tsiki(xe)) = "拡連複" Then
                    Call IE.Document.all.Item(Trim(betbutton(0))).Click()
                    Call IE.Document.all.Item(Trim(betbutton(1))).Click()
                Else
                    If Trim(Tsiki(xe)) = "単勝" Or Trim(Tsiki(xe)) = "複勝" Then
                        Call IE.Document.all.Item(Trim(betbutton(0))).Click()
                    End If
                End If
            End If

            ' Maisu is counted into totalUnits only when both the combination and the type are filled
            ' in.
            IE.Document.all.Item("amount").Value = Maisu(xe)
            ' A failed click or amount entry ends the run before this bet is counted or added.
            If Err.Number <> 0 Then
                TextBox10.Text = "失敗"
                TextBox11.Text = "舟券"
                SaveSetting(ApName, "Votestatus", "Pege", Trim(TextBox11.Text))
                If IE IsNot Nothing Then
                    IE.Quit()
                    IE = Nothing
                End If
                If Mypro.CloseMainWindow() = False Then
                    Mypro.Kill()
                End If
                Mypro.Close()
                Mypro.Dispose()
                SaveSetting(ApName, "Votestatus", "StuasSS", "失敗S")
                GoTo ExitRun
            End If
            If Trim(Kaim(xe)) <> "" And Trim(Tsiki(xe)) <> "" Then
                totalUnits = totalUnits + Maisu(xe)
            End If

            SleepDoEvents(100)
            ' regAmountBtn adds the entered bet to the list before the loop moves on to the next
            ' xe.
            IE.Document.all("regAmountBtn").Click()
        Next xe

        ' TotalMais, when positive, overrides the counted units. For example, 5 counted with
        ' TotalMais 6 gives 6, while TotalMais 0 keeps 5.
        If TotalMais > 0 And totalUnits > 0 And totalUnits <> TotalMais Then
            totalUnits = TotalMais
        End If
        If CheckBox1.Checked = False Then

            ' This logs part of the bet list. The log takes 500 characters starting 20 past
            ' ベットリスト. If the label is missing, SA is 0 and the cut starts at character 20.
            IE.ExecWB(SHDocVw.OLECMDID.OLECMDID_SELECTALL, SHDocVw.OLECMDEXECOPT.OLECMDEXECOPT_DODEFAULT)
            IE.ExecWB(SHDocVw.OLECMDID.OLECMDID_COPY, SHDocVw.OLECMDEXECOPT.OLECMDEXECOPT_DODEFAULT)
            IE.ExecWB(SHDocVw.OLECMDID.OLECMDID_CLEARSELECTION, SHDocVw.OLECMDEXECOPT.OLECMDEXECOPT_DODEFAULT)
            SleepDoEvents(500)
            TextBox1.Text = Clipboard.GetText

            SA = InStr(TextBox1.Text, "ベットリスト")

            TextBox1.Text = Mid(TextBox1.Text, SA + 20, 500)


            ' sbs becomes the date as yyyyMMdd, and the Mid calls rebuild the same 8 characters.
            ' The log goes to that date plus RogFile2.txt in the startup folder. It is appended in
            ' the system default encoding.
            sbs = System.DateTime.Now.ToString("yyyy/MM/dd")
            sbs = Replace(sbs, "/", "")
            ' Runs of one or more CRLF are reduced to one, which removes blank lines before the
            ' text is logged.
            TextBox1.Text = System.Text.RegularExpressions.Regex.Replace(TextBox1.Text, "(" & vbCrLf & "){1,}", vbCrLf)
            Dim sw As New StreamWriter(Application.StartupPath & "\" & Mid(Trim(sbs), 1, 4) & Mid(Trim(sbs), 5, 2) & Mid(Trim(sbs), 7, 2) & "RogFile2.txt", True, System.Text.Encoding.Default)
            ' 文字列を書き込む
            sw.WriteLine(TextBox1.Text)
            ' ファイルを閉じる
            sw.Flush()
            sw.Close()
        End If
        If CheckBox1.Checked = True Then
            ' In test mode TextBox8 shows the unit count and the result is 成功テスト. The confirmation
            ' step is reached, but no amount or password is entered and submitBet is never
            ' clicked.
            TextBox11.Text = "入力完了"
            TextBox8.Text = totalUnits
            TextBox10.Text = "成功テスト"
            SaveSetting(ApName, "Votestatus", "Pege", Trim(TextBox11.Text))

            ' Every element with the btnSubmit class is clicked, not just the first.
            For Each da As Object In IE.Document.getElementsByClassName("btnSubmit")
                da.Click()
            Next da
            Call ieCheck(IE)
            TimeCount.Text = 0
            Timer2.Enabled = True
            Do Until myLa = 10
                Application.DoEvents()
                SleepDoEvents(1000)

                If Val(TimeCount.Text) >= 5 Then
                    Exit Do
                End If
            Loop
            Timer2.Enabled = False
            myLa = 0
            SleepDoEvents(500)
            ' The logout link is matched with href "javascript:void(0)" without the semicolon,
            ' unlike the other link searches in this method.
            For Each link In IE.Document.getElementsByTagName("a")
                If InStr(link.outerHTML, "ログアウト") > 0 Then
                    If link.href = "javascript:void(0)" Then
                        hitFlag = 10
                        link.Click()
                        Exit For
                    End If
                End If
            Next link


            TimeCount.Text = 0
            Timer2.Enabled = True
            Do Until myLa = 10
                Application.DoEvents()


                If Val(TimeCount.Text) >= 5 Then
                    Exit Do
                End If
            Loop
            Timer2.Enabled = False
            myLa = 0
            Call ieCheck2()

            iCount = 0

            IE.Document.All.Item("ok").Click()
            TextBox11.Text = "最終"
            SaveSetting(ApName, "Votestatus", "Pege", Trim(TextBox11.Text))
        Else

            TextBox11.Text = "入力完了"

            For Each da As Object In IE.Document.getElementsByClassName("btnSubmit")
                da.Click()
            Next da
            Call ieCheck(IE)
            TimeCount.Text = 0
            Timer2.Enabled = True
            Do Until myLa = 10
                Application.DoEvents()
                SleepDoEvents(1000)

                If Val(TimeCount.Text) >= 5 Then
                    Exit Do
                End If
            Loop
            Timer2.Enabled = False
            myLa = 0
            SleepDoEvents(1000)
            ' Maisu and totalUnits count units of 100 yen, and the site wants yen. For example, 3
            ' units plus 2 units gives totalUnits 5, which is sent as 500.
            IE.Document.All.Item("betAmount").value = totalUnits * 100
            ' The bet password comes from THsistem4. submitBet and ok are then clicked in that
            ' order, each after a 1 s pause.
            IE.Document.All.Item("betPassword").value = Trim(THsistem4.Text)
            SleepDoEvents(1000)
            IE.Document.All.Item("submitBet").Click()
            SleepDoEvents(1000)
            IE.Document.All.Item("ok").Click()
            TextBox11.Text = "最終"
            SaveSetting(ApName, "Votestatus", "Pege", Trim(TextBox11.Text))
            Call ieCheck(IE)
            TimeCount.Text = 0
            Timer2.Enabled = True
            Do Until myLa = 10
                Application.DoEvents()
                SleepDoEvents(1000)

                If Val(TimeCount.Text) >= 5 Then
                    Exit Do
                End If
            Loop
            Timer2.Enabled = False
            myLa = 0
            SleepDoEvents(1000)

            iCount = 0
            hitFlag = 0

            ' The result page is read at most 4 times, 3 s apart. It is reread only while hitFlag
            ' stays 0, which happens when no result text matches and none of the follow-up links
            ' is found.
            Do While True


                IE.ExecWB(SHDocVw.OLECMDID.OLECMDID_SELECTALL, SHDocVw.OLECMDEXECOPT.OLECMDEXECOPT_DODEFAULT)
                IE.ExecWB(SHDocVw.OLECMDID.OLECMDID_COPY, SHDocVw.OLECMDEXECOPT.OLECMDEXECOPT_DODEFAULT)
                IE.ExecWB(SHDocVw.OLECMDID.OLECMDID_CLEARSELECTION, SHDocVw.OLECMDEXECOPT.OLECMDEXECOPT_DODEFAULT)
                SleepDoEvents(1000)
                TextBox1.Text = Clipboard.GetText

                ' If either 契約番号 or 購入成立金額 is missing, the page is copied once more after 2 s,
                ' since the result may still be loading.
                If InStr(TextBox1.Text, "契約番号") = 0 Or InStr(TextBox1.Text, "購入成立金額") = 0 Then
                    SleepDoEvents(2000)

                    IE.ExecWB(SHDocVw.OLECMDID.OLECMDID_SELECTALL, SHDocVw.OLECMDEXECOPT.OLECMDEXECOPT_DODEFAULT)
                    IE.ExecWB(SHDocVw.OLECMDID.OLECMDID_COPY, SHDocVw.OLECMDEXECOPT.OLECMDEXECOPT_DODEFAULT)
                    IE.ExecWB(SHDocVw.OLECMDID.OLECMDID_CLEARSELECTION, SHDocVw.OLECMDEXECOPT.OLECMDEXECOPT_DODEFAULT)
                    SleepDoEvents(500)
                    TextBox1.Text = Clipboard.GetText
                End If

                ' Outside test mode the collapsed result text is appended to the date plus
                ' RogFile.txt, on every pass of this loop.
                If CheckBox1.Checked = False Then
                    sbs = System.DateTime.Now.ToString("yyyy/MM/dd")
                    sbs = Replace(sbs, "/", "")
                    TextBox15.Text = System.Text.RegularExpressions.Regex.Replace(TextBox1.Text, "(" & vbCrLf & "){1,}", vbCrLf)
                    Dim sw As New StreamWriter(Application.StartupPath & "\" & Mid(Trim(sbs), 1, 4) & Mid(Trim(sbs), 5, 2) & Mid(Trim(sbs), 7, 2) & "RogFile.txt", True, System.Text.Encoding.Default)
                    ' 文字列を書き込む
                    sw.WriteLine(TextBox15.Text)
                    ' ファイルを閉じる
                    sw.Flush()
                    sw.Close()
                End If
                ' A rejection message sets hitFlag, so the loop stops after this pass. 不足
                ' (shortage) is reported as 残高不足, and otherwise 投票できませんでした as 締切間合. With only
                ' 客様の受付はできません and no 不足, Situation is not written here.
                If InStr(TextBox1.Text, "客様の受付はできません") > 0 Or InStr(TextBox1.Text, "投票できませんでした") > 0 Then
                    hitFlag = 10

                    If InStr(TextBox1.Text, "不足") > 0 Then
                        TextBox11.Text = "残高不足"
                        TextBox10.Text = "残高不足"
                        SaveSetting(ApName, "Votestatus", "Situation", Trim(TextBox10.Text))
                        SaveSetting(ApName, "Votestatus", "Pege", Trim(TextBox11.Text))

                    Else

                        If InStr(TextBox1.Text, "投票できませんでした") > 0 Then
                            TextBox11.Text = "締切間合"
                            TextBox10.Text = "締切間合"
                            SaveSetting(ApName, "Votestatus", "Situation", Trim(TextBox10.Text))
                            SaveSetting(ApName, "Votestatus", "Pege", Trim(TextBox11.Text))
                        End If
                    End If

                    ' After a rejection the run follows 投票確認へ, then logout, a spin wait and the OK
                    ' link, matched by link text.
                    For Each link In IE.Document.getElementsByTagName("a")
                        If InStr(link.outerHTML, "投票確認へ") > 0 Then
                            If link.href = "javascript:void(0);" Then
                                hitFlag = 10
                                link.Click()
                                Exit For
                            End If
                        End If
                    Next link
                    SleepDoEvents(1000)



                    For Each link In IE.Document.getElementsByTagName("a")
                        If InStr(link.outerHTML, "ログアウト") > 0 Then
                            If link.href = "javascript:void(0)" Then
                                hitFlag = 10
                                link.Click()

                                Exit For
                            End If
                        End If
                    Next link


                    TimeCount.Text = 0
                    Timer2.Enabled = True
                    Do Until myLa = 10
                        Application.DoEvents()


                        If Val(TimeCount.Text) >= 5 Then
                            Exit Do
                        End If
                    Loop
                    Timer2.Enabled = False
                    myLa = 0

                    Call ieCheck2()
                    For Each link In IE.Document.getElementsByTagName("a")
                        If InStr(link.outerHTML, "OK") > 0 Then
                            If link.href = "javascript:void(0);" Then
                                hitFlag = 10
                                link.Click()
                                Exit For
                            End If
                        End If
                    Next link
                Else
                    ' The purchase counts as done only when both 契約番号 and 購入成立金額 appear. 成功 is set
                    ' by "○ 成立" or by a positive bet count.
                    If InStr(TextBox1.Text, "契約番号") > 0 And InStr(TextBox1.Text, "購入成立金額") > 0 Then
                        If InStr(TextBox1.Text, "○ 成立") > 0 Then
                            TextBox10.Text = "成功"
                        End If
                        hitFlag = 10

                        SA2 = InStr(TextBox1.Text, "契約番号")
                        ' The label 契約番号 is 4 characters long. The 20-character slice is then cut
                        ' to 4 characters starting at its first digit. For example, ": 0123 ..."
                        ' gives "0123" and ": 1234 ..." gives "1234".
                        TextBox5.Text = Mid(TextBox1.Text, SA2 + 4, 20)
                        ' Regex Index is zero-based, so 1 is added for Mid. For example, ": 0123
                        ' ..." has its first digit at index 2, which gives position 3 and "0123".
                        ' When there is no digit, the failed match has Index 0, so the first 4
                        ' characters are kept.
                        SA2 = System.Text.RegularExpressions.Regex.Match(TextBox5.Text, "[0-9]").Index + 1
                        TextBox5.Text = Mid(TextBox5.Text, SA2, 4)

                        SA2 = InStr(TextBox1.Text, "購入成立金額")
                        ' The label 購入成立金額 is 6 characters long. The amount is the text up to 円,
                        ' its commas removed.
                        TextBox8.Text = Mid(TextBox1.Text, SA2 + 6, 20)
                        SA2 = InStr(TextBox8.Text, "円")

                        If SA2 > 0 Then
                            TextBox8.Text = Strings.Left(TextBox8.Text, SA2 - 1)
                            TextBox8.Text = Replace(TextBox8.Text, ",", "")

                        End If

                        SA2 = InStr(TextBox1.Text, "購入成立ベット数")
                        ' 購入成立ベット数 is 8 characters, so +9 also skips the character after the
                        ' label. For example, "購入成立ベット数：3件" gives "3件...", which is cut to "3".
                        ' Without 件, Left(-1) raises an error that is skipped, and the
                        ' 20-character slice stays.
                        TextBox14.Text = Mid(TextBox1.Text, SA2 + 9, 20)
                        SA2 = InStr(TextBox14.Text, "件")
                        TextBox14.Text = Strings.Left(TextBox14.Text, SA2 - 1)
                        If Val(TextBox14.Text) > 0 Then
                            TextBox10.Text = "成功"
                        End If
                        ' The parsed results are saved here and again, unchanged, once the loop
                        ' ends.
                        SaveSetting(ApName, "Votestatus", "NO", Trim(TextBox5.Text))
                        SaveSetting(ApName, "Votestatus", "money", Val(TextBox8.Text))
                        SaveSetting(ApName, "Votestatus", "Situation", Trim(TextBox10.Text))
                        SaveSetting(ApName, "Votestatus", "Pege", Trim(TextBox11.Text))
                        SaveSetting(ApName, "Votestatus", "Bet", Val(TextBox14.Text))
                        SaveSetting(ApName, "Votestatus", "balance", Trim(TextBox6.Text))

                    Else
                        ' Neither a rejection nor the two result labels gives 失敗BB. hitFlag is set
                        ' only if one of the links below is found, so otherwise the page is read
                        ' again.
                        TextBox10.Text = "失敗BB"
                        SaveSetting(ApName, "Votestatus", "Situation", Trim(TextBox10.Text))

                        For Each link In IE.Document.getElementsByTagName("a")
                            If InStr(link.outerHTML, "投票確認へ") > 0 Then
                                If link.href = "javascript:void(0);" Then
                                    hitFlag = 10
                                    link.Click()
                                    Exit For
                                End If
                            End If
                        Next link
                        SleepDoEvents(1000)

                        For Each link In IE.Document.getElementsByTagName("a")
                            If InStr(link.outerHTML, "ログアウト") > 0 Then
                                If link.href = "javascript:void(0)" Then
                                    hitFlag = 10
                                    link.Click()
                                    Exit For
                                End If
                            End If
                        Next link


                        TimeCount.Text = 0
                        Timer2.Enabled = True
                        Do Until myLa = 10
                            Application.DoEvents()


                            If Val(TimeCount.Text) >= 5 Then
                                Exit Do
                            End If
                        Loop
                        Timer2.Enabled = False
                        myLa = 0

                        Call ieCheck2()


                        For Each link In IE.Document.getElementsByTagName("a")
                            If InStr(link.outerHTML, "OK") > 0 Then
                                If link.href = "javascript:void(0);" Then
                                    hitFlag = 10
                                    link.Click()
                                    Exit For
                                End If
                            End If
                        Next link
                    End If
                    ' After a success or a 失敗BB pass, logout and OK are clicked again. In the 失敗BB
                    ' case this is the second logout attempt.
                    For Each link In IE.Document.getElementsByTagName("a")
                        If InStr(link.outerHTML, "ログアウト") > 0 Then
                            If link.href = "javascript:void(0)" Then
                                hitFlag = 10
                                link.Click()
                                Exit For
                            End If
                        End If
                    Next link

                    TimeCount.Text = 0
                    Timer2.Enabled = True
                    Do Until myLa = 10
                        Application.DoEvents()


                        If Val(TimeCount.Text) >= 5 Then
                            Exit Do
                        End If
                    Loop
                    Timer2.Enabled = False
                    myLa = 0

                    Call ieCheck2()
                    For Each link In IE.Document.getElementsByTagName("a")
                        If InStr(link.outerHTML, "OK") > 0 Then
                            If link.href = "javascript:void(0);" Then
                                hitFlag = 10
                                link.Click()
                                Exit For
                            End If
                        End If
                    Next link
                End If

                If hitFlag = 0 And iCount < 3 Then
                    iCount = iCount + 1
                    SleepDoEvents(3000)
                Else
                    Exit Do
                End If
            Loop

        End If

        ' Early exits jump to ExitRun past this point. THFile.txt is kept and the final status
        ' block is not written. StuasSS is cleared only on a run that reaches here.
        If File.Exists(Application.StartupPath & "\" & "THFile.txt") = True Then
            File.Delete(Application.StartupPath & "\" & "THFile.txt")
        End If
        ' The final status block overwrites the earlier settings with the current text boxes. In
        ' test mode that makes Situation 成功テスト and money the unit count shown in TextBox8.
        SaveSetting(ApName, "Votestatus", "NO", Trim(TextBox5.Text))
        SaveSetting(ApName, "Votestatus", "money", Val(TextBox8.Text))
        SaveSetting(ApName, "Votestatus", "Situation", Trim(TextBox10.Text))
        SaveSetting(ApName, "Votestatus", "Pege", Trim(TextBox11.Text))
        SaveSetting(ApName, "Votestatus", "Bet", Val(TextBox14.Text))
        SaveSetting(ApName, "Votestatus", "balance", Trim(TextBox6.Text))
        SaveSetting(ApName, "Votestatus", "StuasSS", "")



        ' This setting is stored under the fixed name AotoVote2 rather than under ApName.
        SaveSetting("AotoVote2", "Road5", "No", 0)

        If IE IsNot Nothing Then
            IE.Quit()
            IE = Nothing
        End If
        SleepDoEvents(1000)
        ' CloseMainWindow returns False when no close message could be sent to a main window, and
        ' the process is then killed.
        If Mypro.CloseMainWindow() = False Then
            Mypro.Kill()
        End If
        Mypro.Close()
        Mypro.Dispose()
        SleepDoEvents(2000)
ExitRun:

        ' Every path, early failure or full run, ends the application here.
        Application.Exit()
    End Sub

End Class
