' Drives an Internet Explorer instance through a member site's login, a deposit form and logout,
' then records the outcome and exits the whole application. Button4_Click runs everything as one
' linear script joined by GoTo labels: navigate to myUrl, fill three credential fields, open the
' page's third link, fill the amount and bet password, press the deposit button unless CheckBox1
' is checked, copy the page text into TextBox1 through the clipboard, then log out. Waiting is
' done by loops that pump DoEvents until the shared myLa field becomes 10 or TimeCount's text
' reaches 5, with Timer2 enabled only around each wait. The results are written with SaveSetting
' under ApName before Mypro is closed.
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    Private Sub Button4_Click(sender As Object, e As EventArgs) Handles Button4.Click

        ' Budget2 acts as a found flag for each element lookup: it is reset to 0, and set to 10
        ' only when the element was read.
        Dim k, Budget2 As Integer
        ' Holds the button captions read from the page; each later branch is chosen by searching
        ' these strings for a fixed word.
        Dim X1(2) As Object

        On Error GoTo 0
        ' From here on every runtime error is skipped and the next statement runs, so a missing
        ' element or document does not stop the run; a failed read simply leaves the previous X1
        ' value in place.
        On Error Resume Next
        myLa = 0
        ' All three slots start empty so a lookup that never succeeds matches none of the words
        ' checked later.
        X1(0) = ""
        X1(1) = ""
        X1(2) = ""

        IE = New SHDocVw.InternetExplorer
        IE.Navigate2(myUrl)

        ' ShowWindow 3 maximizes the window and 5 shows it at its current size; when Fm is neither
        ' 0 nor 1, neither branch runs.
        If Fm = 1 Then '非常駐
            IE.Visible = False
            ieCheck(IE)
        End If

        If Fm = 0 Then     '常駐
            If Val(Label17.Text) = 10 Then
                Call ShowWindow(IE.HWND, 3)
            Else
                Call ShowWindow(IE.HWND, 5) '普通
            End If
            IE.Visible = True
            ieCheck(IE)
            SetForegroundWindow(IE.HWND)
        End If

        TimeCount.Text = 0
        Timer2.Enabled = True '倍率6秒でメンテナンス

        ' Nothing in this loop changes myLa or TimeCount itself, so it ends only when events
        ' processed by DoEvents change one of them.
        While myLa <> 10
            Call Application.DoEvents()
            SleepDoEvents(1000) '1000=1秒
            If Val(TimeCount.Text) >= 5 Then
                Exit While
            End If
        End While

        Timer2.Enabled = False
        myLa = 0

        Dim IET As String
        IET = IE.Document.Title
        ' A page that cannot be displayed, or no app name read from the handoff file, stops the run
        ' before the login.
        If InStr(IET, "ページは表示できません") > 0 Or Trim(ApName) = "" Then
            TextBox10.Text = "失敗"
            TextBox11.Text = "ログイン"
            If Not (IE Is Nothing) Then
                Call IE.Quit()
                IE = Nothing
            End If
            ' This jumps past the deposit and the Situation update, so TextBox4's current text is
            ' what gets saved.
            GoTo NYU1
        End If


        k = 0
' Login retry: the page is waited on and loginButton looked up up to six times (k runs 0 to 5);
' after the last miss execution still falls through to HH and tries to fill the form.
AAA0:

        TimeCount.Text = 0
        Timer2.Enabled = True '倍率6秒でメンテナンス
        While IE.Busy = True OrElse IE.ReadyState <> SHDocVw.tagREADYSTATE.READYSTATE_COMPLETE

            Call Application.DoEvents()
            SleepDoEvents(1000) '1000=1秒
            If Val(TimeCount.Text) >= 5 Then
                Exit While
            End If
        End While
        Timer2.Enabled = False

        If IE.Document.GetElementById("loginButton") Is Nothing Then
        Else
            myLa = 10
            GoTo HH:
        End If

        If myLa = 0 And k < 5 Then
            k = k + 1
            GoTo AAA0
        End If

HH:
        ' The three fields are filled from the trimmed THsistem boxes; their order matches the
        ' names posted by the site's first form.
        IE.Document.Forms(0).Elements("memberNo").Value = Trim(THsistem1.Text)
        IE.Document.Forms(0).Elements("pin").Value = Trim(THsistem2.Text)
        IE.Document.Forms(0).Elements("authPassword").Value = Trim(THsistem3.Text)
        SleepDoEvents(300) '2014/07/22追記

        ' Forcing the form target to _self keeps the response in the same window, so IE still
        ' refers to the page that follows.
        IE.Document.Forms(0).target = "_self"
        IE.Document.Forms(0).Elements("loginButton").focus()
        ' SKB 0 clicks the button through the DOM, SKB 10 sends Enter keystrokes to the focused
        ' button instead, and any other value submits nothing.
        If SKB = 0 Then
            IE.Document.GetElementById("loginButton").Click()
        End If

        Dim Mykey() As keyEvents
        ReDim Preserve Mykey(1)
        ' The two entries carry the same key code and differ only in kFrg, and are sent together
        ' as one pair.
        Mykey(0).kCode = 13 '80 = “B” key  13=エンター
        Mykey(0).kFrg = 0 'キーイベント
        Mykey(1).kCode = 13
        Mykey(1).kFrg = 1

        If SKB = 10 Then
            SendKeyInput(Mykey)
        End If
        SleepDoEvents(500)

        Call sbURLcheck()

        TimeCount.Text = 0
        Timer2.Enabled = True '倍率6秒でメンテナンス
        While myLa <> 10
            Call Application.DoEvents()
            SleepDoEvents(1000) '1000=1秒
            If Val(TimeCount.Text) >= 5 Then
                Exit While
            End If
        End While
        Timer2.Enabled = False
        myLa = 0
        Dim k2 As Integer
        k2 = 0
AAA1:

        ' Each pass rechecks the browser and URL, then copies the whole page text to the clipboard
        ' so its wording can be searched.
        Call ieCheck2()
        Call sbURLcheck()

        Call IE.ExecWB(SHDocVw.OLECMDID.OLECMDID_SELECTALL, SHDocVw.OLECMDEXECOPT.OLECMDEXECOPT_DODEFAULT)
        Call IE.ExecWB(SHDocVw.OLECMDID.OLECMDID_COPY, SHDocVw.OLECMDEXECOPT.OLECMDEXECOPT_DODEFAULT)
        Call IE.ExecWB(SHDocVw.OLECMDID.OLECMDID_CLEARSELECTION, SHDocVw.OLECMDEXECOPT.OLECMDEXECOPT_DODEFAULT)
        SleepDoEvents(500)

        TextBox1.Text = Clipboard.GetText()

        ' The message text ends the run at once: Mypro is closed here and the jump to NYU2 skips
        ' the result saves at NYU1, so only Situation is written.
        If InStr(TextBox1.Text, "一定時間") > 0 Then
            If Not (IE Is Nothing) Then
                Call IE.Quit()
                IE = Nothing
            End If
            If Not Mypro.CloseMainWindow Then
                Mypro.Kill()
            End If
            Mypro.Close()
            Mypro.Dispose()
            SaveSetting(ApName, "Payment", "Situation", "失敗")
            GoTo NYU2
        End If

        ' The third link on the page marks the post-login page as loaded; up to five retries, one
        ' second apart, are made before continuing anyway.
        If IE.Document.Links(2) Is Nothing Then
        Else
            myLa = 10
            GoTo HH2:
        End If

        If myLa = 0 And k2 < 5 Then
            k2 = k2 + 1
            SleepDoEvents(1000) '1000=1秒
            GoTo AAA1
        End If

HH2:
        myLa = 0
        If IE.Document.Links(2).ToString <> Nothing Then
            Call IE.Document.Links(2).Click()
        End If

        TimeCount.Text = 0
        Timer2.Enabled = True '倍率6秒でメンテナンス
        While myLa <> 10
            Call Application.DoEvents()
            If Val(TimeCount.Text) >= 5 Then
                Exit While
            End If
        End While
        Timer2.Enabled = False
        myLa = 0
        Dim Ieco As Integer
        Ieco = 0
' Up to three extra lookups (Ieco 0 to 3, four in total) are made for executeCharge, with ieCheck2
' run between them.
AAA0_0:
        Budget2 = 0
        If IE.Document.all("executeCharge") Is Nothing Then
            GoTo AAA00_1:
        End If
        X1(0) = IE.Document.all("executeCharge").outerText
        Budget2 = 10
AAA00_1:

        If Budget2 = 0 And Ieco < 3 Then
            Ieco = Ieco + 1
            Call ieCheck2()
            GoTo AAA0_0:
        End If

        ' When the button text lacks the deposit word, the page is polled, the third link clicked
        ' again and polled once more before the form is filled.
        If InStr(X1(0), "入金する") = 0 Then
            TimeCount.Text = 0
            Timer2.Enabled = True '倍率6秒でメンテナンス
            While myLa <> 10
                Call Application.DoEvents()
                If Val(TimeCount.Text) >= 5 Then
                    Exit While
                End If
                If IE.Document.all("executeCharge") Is Nothing Then
                    GoTo AAA00_10:
                End If
                X1(0) = IE.Document.all("executeCharge").outerText
                Budget2 = 10
AAA00_10:
                If InStr(X1(0), "入金する") > 0 Then
                    Exit While
                End If
            End While

            Timer2.Enabled = False
            myLa = 0
            Call IE.Document.Links(2).Click()
            If IE.Document.all("executeCharge") Is Nothing Then
            Else
                X1(0) = IE.Document.all("executeCharge").outerText
            End If
            If InStr(X1(0), "入金する") = 0 Then
                TimeCount.Text = 0
                Timer2.Enabled = True '倍率6秒でメンテナンス
                While myLa <> 10
                    Call Application.DoEvents()
                    If Val(TimeCount.Text) >= 5 Then
                        Exit While
                    End If
                    If IE.Document.all("executeCharge") Is Nothing Then
                        GoTo AAA00_1A:
                    End If
                    X1(0) = IE.Document.all("executeCharge").outerText
AAA00_1A:
                    If InStr(X1(0), "入金する") > 0 Then
                        Exit While
                    End If
                End While
                Timer2.Enabled = False
                myLa = 0
            End If
        End If
        Ieco = 0
' The button is looked up again after the extra navigation, with its own three-retry budget.
CCC0:
        Budget2 = 0
        If IE.Document.all("executeCharge") Is Nothing Then
            GoTo AAA10:
        End If
        X1(0) = IE.Document.all("executeCharge").outerText
        Budget2 = 10
AAA10:

        If Budget2 = 0 And Ieco < 3 Then
            Ieco = Ieco + 1
            Call ieCheck2()
            GoTo CCC0:
        End If


        ' The amount and password are entered only when the button reads as a deposit button;
        ' otherwise both fields are skipped.
        If InStr(X1(0), "入金する") > 0 Then
        Else
            GoTo AAA99_5:
        End If

        ' Val reads only the leading number, so "3000円" gives 3000, while "1,000" gives 1 because
        ' Val stops at the comma.
        IE.Document.all("chargeInstructAmt").Value = Val(TextBox3.Text)

AAA99_5:
        If InStr(X1(0), "入金する") > 0 Then
        Else
            GoTo AAA99_6:
        End If

        IE.Document.all("chargeBetPassword").Value = Trim(THsistem4.Text)
AAA99_6:
        Call SleepDoEvents(1000)


        ' With CheckBox1 checked the form is filled but cancelled instead of submitted, and the
        ' flow goes straight to logout.
        If CheckBox1.Checked = False And InStr(X1(0), "入金する") > 0 Then
            Call IE.Document.all("executeCharge").Click() '最終的に入金する
        End If

        If CheckBox1.Checked = True And InStr(X1(0), "入金する") > 0 Then
            Call IE.Document.all("closeCharge").Click() '実行時間経過
            GoTo NXX0:
        End If

        TimeCount.Text = 0
        Timer2.Enabled = True '倍率6秒でメンテナンス
        While myLa <> 10
            Call Application.DoEvents()
            If Val(TimeCount.Text) >= 5 Then
                Exit While
            End If
        End While
        Timer2.Enabled = False
        myLa = 0

        If CheckBox1.Checked = False Then
            ' The confirmation dialog's OK button is clicked only if its caption contains OK.
            X1(0) = IE.Document.all("ok").outerText
            If InStr(X1(0), "OK") > 0 Then
                Call IE.Document.all("ok").Click() '確認ボタン
            End If
        End If

        Call ieCheck2()
        Ieco = 0
' Both close-button lookups share the Budget2 flag and Ieco counter: once btn paymentClose is
' found, Budget2 is already 10, so a missing close element is not retried.
CCC10:
        Budget2 = 0
        If CheckBox1.Checked = False Then

            If IE.Document.all("btn paymentClose") Is Nothing Then
                GoTo AAA11005:
            End If
            X1(0) = Trim(IE.Document.all("btn paymentClose").outerText)
            Budget2 = 10

AAA11005:

            If Budget2 = 0 And Ieco < 3 Then
                Ieco = Ieco + 1
                Call ieCheck2()
                GoTo CCC10:
            End If

            If IE.Document.all("close") Is Nothing Then
                GoTo AAA11006:
            End If
            X1(1) = Trim(IE.Document.all("close").outerText)
            Budget2 = 10

AAA11006:
            If Budget2 = 0 And Ieco < 3 Then
                Ieco = Ieco + 1
                Call ieCheck2()
                GoTo CCC10:
            End If

        Else
            GoTo ZZZ089:
        End If

        ' btn paymentClose is checked first; the close branch is used only when that button's
        ' caption lacks the close word.
        If InStr(X1(0), "閉じる") > 0 Then
            Call SleepDoEvents(3000) '入金ボタンを押して３秒間クリップボードを確認

            ' The page text is captured into TextBox1 before the dialog is closed.
            Call IE.ExecWB(SHDocVw.OLECMDID.OLECMDID_SELECTALL, SHDocVw.OLECMDEXECOPT.OLECMDEXECOPT_DODEFAULT)
            Call IE.ExecWB(SHDocVw.OLECMDID.OLECMDID_COPY, SHDocVw.OLECMDEXECOPT.OLECMDEXECOPT_DODEFAULT)
            Call IE.ExecWB(SHDocVw.OLECMDID.OLECMDID_CLEARSELECTION, SHDocVw.OLECMDEXECOPT.OLECMDEXECOPT_DODEFAULT)
            Call SleepDoEvents(500)
            TextBox1.Text = Clipboard.GetText()
            Call IE.Document.all("btn paymentClose").Click() '閉じる
            TimeCount.Text = 0
            Timer2.Enabled = True '倍率6秒でメンテナンス
            While myLa <> 10
                Call Application.DoEvents()
                If Val(TimeCount.Text) >= 5 Then
                    Exit While
                End If
            End While
            Timer2.Enabled = False
            myLa = 0

        ElseIf InStr(X1(1), "閉じる") > 0 Then
            Call SleepDoEvents(3000) '入金ボタンを押して３秒間クリップボードを確認

            Call IE.ExecWB(SHDocVw.OLECMDID.OLECMDID_SELECTALL, SHDocVw.OLECMDEXECOPT.OLECMDEXECOPT_DODEFAULT)
            Call IE.ExecWB(SHDocVw.OLECMDID.OLECMDID_COPY, SHDocVw.OLECMDEXECOPT.OLECMDEXECOPT_DODEFAULT)
            SleepDoEvents(500)
            TextBox1.Text = Clipboard.GetText()
            Call IE.Document.all("close").Click() '閉じる
            TimeCount.Text = 0
            Timer2.Enabled = True '倍率6秒でメンテナンス
            While myLa <> 10
                Call Application.DoEvents()
                If Val(TimeCount.Text) >= 5 Then
                    Exit While
                End If
            End While

            Timer2.Enabled = False
            myLa = 0
            Ieco = 0
            Budget2 = 0
CCC1:
            ' After closing, a cancel button on the charge form is looked up with three retries
            ' and clicked only if its caption says cancel.
            If IE.Document.all("closeCharge") Is Nothing Then
                GoTo CCC1_1:
            End If
            X1(1) = IE.Document.all("closeCharge").outerText
            Budget2 = 10
CCC1_1:

            If Budget2 = 0 And Ieco < 3 Then
                Ieco = Ieco + 1
                Call ieCheck2()
                GoTo CCC1:
            End If

            If InStr(X1(1), "キャンセル") > 0 Then
                Call IE.Document.all("closeCharge").Click() 'キャンセル
            End If

        End If

ZZZ089:
        ' Without the test flag the page text is copied again, replacing whatever TextBox1 held
        ' from the earlier copies.
        If CheckBox1.Checked = False Then
            Call SleepDoEvents(3000) '入金ボタンを押して３秒間クリップボードを確認

            Call IE.ExecWB(SHDocVw.OLECMDID.OLECMDID_SELECTALL, SHDocVw.OLECMDEXECOPT.OLECMDEXECOPT_DODEFAULT)
            Call IE.ExecWB(SHDocVw.OLECMDID.OLECMDID_COPY, SHDocVw.OLECMDEXECOPT.OLECMDEXECOPT_DODEFAULT)
            SleepDoEvents(500)
            TextBox1.Text = Clipboard.GetText()
        End If
        Ieco = 0
' The test-flag path joins here; logout is looked up with up to three retries and clicked only if
' its caption contains the logout word.
NXX0:
        Budget2 = 0
        If IE.Document.all("logout") Is Nothing Then
            GoTo NXX1:
        End If
        X1(1) = IE.Document.all("logout").outerText
        Budget2 = 10
NXX1:

        If Budget2 = 0 And Ieco < 3 Then
            Ieco = Ieco + 1
            Call ieCheck2()
            GoTo NXX0:
        End If

        If InStr(X1(1), "ログアウト") > 0 Then
            Call IE.Document.all("logout").Click() 'ログアウト
        End If

        TimeCount.Text = 0
        Timer2.Enabled = True '倍率6秒でメンテナンス
        ' Besides the usual exits, this wait ends as soon as the ok element's caption contains OK.
        While myLa <> 10
            Call Application.DoEvents()
            If Val(TimeCount.Text) >= 5 Then
                Exit While
            End If
            If IE.Document.all("ok") Is Nothing Then
                GoTo AAA9879879:
            End If
            X1(1) = IE.Document.all("ok").outerText
AAA9879879:
            If InStr(X1(1), "OK") > 0 Then
                Exit While
            End If
        End While
        Timer2.Enabled = False
        myLa = 0

        Ieco = 0
' The ok button is looked up again with three retries before being clicked to confirm the logout.
NXX2:
        Budget2 = 0
        If IE.Document.all("ok") Is Nothing Then
            GoTo NXX3:
        End If
        X1(1) = IE.Document.all("ok").outerText
        Budget2 = 10
NXX3:

        If Budget2 = 0 And Ieco < 3 Then
            Ieco = Ieco + 1
            Call ieCheck2()
            GoTo NXX2:
        End If

        If InStr(X1(1), "OK") > 0 Then
            Call IE.Document.all("ok").Click() '確認ボタン
        End If

        ' IE is closed before Nyukintext runs.
        If Not (IE Is Nothing) Then
            Call IE.Quit()
            IE = Nothing
        End If

        If CheckBox1.Checked = False Then
            Call Nyukintext() 'CSVファイル作成
        End If

        ' Situation becomes 成功 when the amount box parses above zero and Nyukintext read a contract
        ' number from the result page, or, with the test flag, the deposit screen was reached and
        ' cancelled. Otherwise TextBox4 keeps its earlier text, including on the login-failure path.
        If Val(TextBox3.Text) > 0 And (Trim(TextBox2.Text) <> "" Or (CheckBox1.Checked = True And InStr(X1(0), "入金する") > 0)) Then '文字列を数値に変換して返します。
            TextBox4.Text = "成功"
        End If

NYU1:
        ' The number, the amount and the Situation text are saved as text under ApName's Payment
        ' section for every path except the timeout path that jumps to NYU2.
        SaveSetting(ApName, "Payment", "NO", TextBox2.Text)
        SaveSetting(ApName, "Payment", "money", TextBox3.Text)
        SaveSetting(ApName, "Payment", "Situation", TextBox4.Text)

        Call SleepDoEvents(1000)
        ' If the main window cannot be asked to close, Mypro is killed; it is closed and disposed
        ' either way.
        If Not Mypro.CloseMainWindow Then
            Mypro.Kill()
        End If
        Mypro.Close()
        Mypro.Dispose()

NYU2:
        Application.Exit()
    End Sub

End Class
