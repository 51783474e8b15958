Imports System.IO
Imports System.Text
Imports System.Security
Imports System.Runtime.InteropServices
Imports System.Media
Imports System.Threading


Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    Private Declare Function SetForegroundWindow Lib "user32" (ByVal hWnd As IntPtr) As Boolean
    Private Declare Function ShowWindow Lib "user32" (ByVal hWnd As IntPtr, ByVal nCmdShow As Integer) As Boolean
    ''' <summary>
    ''' Reads the saved login from registry settings, signs in on a hidden browser, copies the
    ''' purchase limit into the settings under ApName and exits the application. Any failing step
    ''' continues because of On Error Resume Next.
    ''' </summary>
    Private Sub Button9_Click(sender As Object, e As EventArgs) Handles Button9.Click
        On Error Resume Next
        Dim keyEventArray As keyEvents()
        Dim Kyo As Integer
        Dim Num As Integer
        ApName = ""
        GroupBox1.Visible = False
        myLa = 0
        Me.Visible = False
        Dim MsgArray As String()
        ' Each row is bank name, checkbox flag, registry app name and a numeric value. Only the
        ' last row's values stay, because every row overwrites the previous ones.
        Dim Parser As New Microsoft.VisualBasic.FileIO.TextFieldParser(Application.StartupPath & "\THFile5.txt", System.Text.Encoding.GetEncoding("shift_jis"))
        Parser.TextFieldType = FileIO.FieldType.Delimited
        Parser.SetDelimiters(",")
        While Parser IsNot Nothing AndAlso Not Parser.EndOfData
            MsgArray = Parser.ReadFields()
            ComboBox1.Text = Trim(MsgArray(0))
            CheckBox1.Checked = Trim(MsgArray(1))
            ApName = Trim(MsgArray(2))
            ' Val returns 0 for a non-numeric field, so a bad fourth column gives Fm = 0 rather
            ' than an error.
            Fm = Val(MsgArray(3))
            Console.WriteLine("行の終わり")
        End While
        Parser.Close()
        ' With no bank name or no app name, the login is skipped and the method goes straight to
        ' closing Mypro and exiting.
        If Trim(ComboBox1.Text) = "" Or Trim(ApName) = "" Then
        Else
            ' Three key layouts: KyoteiBank uses section IPATBK, "VB6.0" names use Settings with a
            ' numeric suffix per bank, and all others use IPAT1 to IPAT6 by bank. A bank not
            ' listed leaves the four labels unchanged.
            If InStr(ApName, "KyoteiBank") > 0 Then
                THsistem1.Text = GetSetting(ApName, "IPATBK", "KANYUSYA_NO", "")
                THsistem2.Text = GetSetting(ApName, "IPATBK", "ANSYOU_NO", "")
                THsistem3.Text = GetSetting(ApName, "IPATBK", "PASS_WORD", "")
                THsistem4.Text = GetSetting(ApName, "IPATBK", "PARS_NO", "")
            Else
                If InStr(ApName, "VB6.0") > 0 Then
                    ' The "VB6.0" marker is removed so the remaining name is the registry app name
                    ' used below and in every later SaveSetting.
                    ApName = Replace(ApName, "VB6.0", "")
                    If Trim(ComboBox1.Text) = "ジャパンネット銀行" Then
                        THsistem1.Text = GetSetting(ApName, "Settings", "Kanyu", "")
                        THsistem2.Text = GetSetting(ApName, "Settings", "Ansyou", "")
                        THsistem3.Text = GetSetting(ApName, "Settings", "Npass", "")
                        THsistem4.Text = GetSetting(ApName, "Settings", "Tpass", "")
                    Else
                        If Trim(ComboBox1.Text) = "楽天銀行" Then
                            THsistem1.Text = GetSetting(ApName, "Settings", "Kanyu2", "")
                            THsistem2.Text = GetSetting(ApName, "Settings", "Ansyou2", "")
                            THsistem3.Text = GetSetting(ApName, "Settings", "Npass2", "")
                            THsistem4.Text = GetSetting(ApName, "Settings", "Tpass2", "")
                        Else
                            If Trim(ComboBox1.Text) = "その他" Then
                                THsistem1.Text = GetSetting(ApName, "Settings", "Kanyu3", "")
                                THsistem2.Text = GetSetting(ApName, "Settings", "Ansyou3", "")
                                THsistem3.Text = GetSetting(ApName, "Settings", "Npass3", "")
                                THsistem4.Text = GetSetting(ApName, "Settings", "Tpass3", "")
                            End If

                        End If
                    End If
                Else
                    If Trim(ComboBox1.Text) = "ジャパンネット銀行" Then
                        THsistem1.Text = GetSetting(ApName, "IPAT1", "KANYUSYA_NO", "")
                        THsistem2.Text = GetSetting(ApName, "IPAT1", "ANSYOU_NO", "")
                        THsistem3.Text = GetSetting(ApName, "IPAT1", "PASS_WORD", "")
                        THsistem4.Text = GetSetting(ApName, "IPAT1", "PARS_NO", "")
                    Else
                        If Trim(ComboBox1.Text) = "楽天銀行" Then
                            THsistem1.Text = GetSetting(ApName, "IPAT2", "KANYUSYA_NO", "")
                            THsistem2.Text = GetSetting(ApName, "IPAT2", "ANSYOU_NO", "")
                            THsistem3.Text = GetSetting(ApName, "IPAT2", "PASS_WORD", "")
                            THsistem4.Text = GetSetting(ApName, "IPAT2", "PARS_NO", "")
                        Else
                            If Trim(ComboBox1.Text) = "その他" Then
                                THsistem1.Text = GetSetting(ApName, "IPAT3", "KANYUSYA_NO", "")
                                THsistem2.Text = GetSetting(ApName, "IPAT3", "ANSYOU_NO", "")
                                THsistem3.Text = GetSetting(ApName, "IPAT3", "PASS_WORD", "")
                                THsistem4.Text = GetSetting(ApName, "IPAT3", "PARS_NO", "")
                            Else
                                If Trim(ComboBox1.Text) = "三井住友銀行" Then
                                    THsistem1.Text = GetSetting(ApName, "IPAT4", "KANYUSYA_NO", "")
                                    THsistem2.Text = GetSetting(ApName, "IPAT4", "ANSYOU_NO", "")
                                    THsistem3.Text = GetSetting(ApName, "IPAT4", "PASS_WORD", "")
                                    THsistem4.Text = GetSetting(ApName, "IPAT4", "PARS_NO", "")
                                Else
                                    If Trim(ComboBox1.Text) = "住信SBIネット銀行" Then
                                        THsistem1.Text = GetSetting(ApName, "IPAT5", "KANYUSYA_NO", "")
                                        THsistem2.Text = GetSetting(ApName, "IPAT5", "ANSYOU_NO", "")
                                        THsistem3.Text = GetSetting(ApName, "IPAT5", "PASS_WORD", "")
                                        THsistem4.Text = GetSetting(ApName, "IPAT5", "PARS_NO", "")
                                    Else
                                        If Trim(ComboBox1.Text) = "三菱東京UFJ銀行" Then
                                            THsistem1.Text = GetSetting(ApName, "IPAT6", "KANYUSYA_NO", "")
                                            THsistem2.Text = GetSetting(ApName, "IPAT6", "ANSYOU_NO", "")
                                            THsistem3.Text = GetSetting(ApName, "IPAT6", "PASS_WORD", "")
                                            THsistem4.Text = GetSetting(ApName, "IPAT6", "PARS_NO", "")
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If
            myLa = 0
            IE = New SHDocVw.InternetExplorer
            IE.Navigate2(myUrl)
            SetForegroundWindow(IE.HWND)
            IE.Visible = False
            TimeCount.Text = 0
            Timer2.Enabled = True
            ' Waits for myLa to reach 10 or TimeCount to reach 5, sleeping 2000 ms per pass.
            Do Until myLa = 10
                Application.DoEvents()
                SleepDoEvents(2000)
                If (Val(TimeCount.Text) >= 5) Then
                    Exit Do
                End If
            Loop
            Timer2.Enabled = False
            myLa = 0
            TimeCount.Text = 0
            Timer2.Enabled = True
            ' Second wait, until the page is no longer busy and fully loaded, with the same
            ' TimeCount limit. After a timeout the form is filled anyway.
            Do Until ((IE.Busy) = False) AndAlso IE.ReadyState = _
            SHDocVw.tagREADYSTATE.READYSTATE_COMPLETE
                Application.DoEvents()
                SleepDoEvents(2000)
                If (Val(TimeCount.Text) >= 5) Then
                    Exit Do
                End If
            Loop
            Timer2.Enabled = False
            With IE
                .Document.Forms(0).Elements("memberNo").Value = Trim(THsistem1.Text)
                .Document.Forms(0).Elements("pin").Value = Trim(THsistem2.Text)
                .Document.Forms(0).Elements("authPassword").Value = Trim(THsistem3.Text)
                .Document.Forms(0).target = "_self"
                .Document.Forms(0).Elements("loginButton").focus()
                ' SKB selects the submit method: 0 clicks loginButton, 10 sends Enter key events
                ' instead.
                If SKB = 0 Then
                    .Document.GetElementById("loginButton").Click()
                End If
            End With
            ' Two events with key code 13 (Enter), one with kFrg 0 and one with kFrg 1.
            ReDim Preserve keyEventArray(1)
            keyEventArray(0).kCode = 13
            keyEventArray(0).kFrg = 0
            keyEventArray(1).kCode = 13
            keyEventArray(1).kFrg = 1
            If SKB = 10 Then
                SendKeyInput(keyEventArray)
            End If
            SleepDoEvents(500)
            sbURLcheck()
            ieCheck(IE)
            TimeCount.Text = 0
            Timer2.Enabled = True
            Do Until myLa = 10
                Application.DoEvents()
                SleepDoEvents(500)
                If (Val(TimeCount.Text) >= 5) Then
                    Exit Do
                End If
            Loop
            Timer2.Enabled = False
            myLa = 0
            Dim vote As String = IE.LocationName
            ' A page title containing "エラー" counts as a failed login. The link matching RR.Text is
            ' clicked, the browser and Mypro are closed, and "失敗R" is stored under Votestatus.
            If InStr(vote, "エラー") > 0 Then
                For Each anchor As Object In IE.Document.getElementsByTagName("a")
                    If InStr(anchor.outerHTML, Trim(RR.Text)) > 0 Then
                        If anchor.href = "javascript:void(0);" Then
                            anchor.Click()
                            Exit For
                        End If
                    End If
                Next
                If Not IE Is Nothing Then
                    IE.Quit()
                    IE = Nothing
                End If
                If (Not Mypro.CloseMainWindow) Then
                    Mypro.Kill()
                End If
                Mypro.Close()
                Mypro.Dispose()
                SaveSetting(ApName, "Votestatus", "StuasSS", "失敗R")
                ' Jumps past the final Mypro cleanup because it already ran here. THFile5.txt is
                ' not deleted on this path.
                GoTo ExitRun
            Else
                If InStr(TextBox1.Text, "一定時間") > 0 Then
                    For Each anchor As Object In IE.Document.getElementsByTagName("a")
                        If InStr(anchor.outerHTML, Trim(RR.Text)) > 0 Then
                            If anchor.href = "javascript:void(0);" Then
                                anchor.Click()
                                Exit For
                            End If
                        End If
                    Next
                    If Not IE Is Nothing Then
                        IE.Quit()
                        IE = Nothing
                    End If
                    If (Not Mypro.CloseMainWindow) Then
                        Mypro.Kill()
                    End If
                    Mypro.Close()
                    Mypro.Dispose()
                    SaveSetting(ApName, "Votestatus", "StuasSS", "失敗R")
                    GoTo ExitRun
                End If
            End If
            ' The page text is read through the clipboard, so the user's clipboard contents are
            ' replaced.
            IE.ExecWB(SHDocVw.OLECMDID.OLECMDID_SELECTALL, SHDocVw.OLECMDEXECOPT.OLECMDEXECOPT_DODEFAULT)
            IE.ExecWB(SHDocVw.OLECMDID.OLECMDID_COPY, SHDocVw.OLECMDEXECOPT.OLECMDEXECOPT_DODEFAULT)
            IE.ExecWB(SHDocVw.OLECMDID.OLECMDID_CLEARSELECTION, SHDocVw.OLECMDEXECOPT.OLECMDEXECOPT_DODEFAULT)
            SleepDoEvents(500)
            TextBox1.Text = Clipboard.GetText
            If InStr(TextBox1.Text, "購入限度額") > 0 Then
                ' Num = 10 records that the limit was found. Otherwise Num stays 0 and that is
                ' stored as "stets".
                Num = 10
                Kyo = InStr(TextBox1.Text, "購入限度額")
                ' "購入限度額" is 5 characters, so Kyo + 5 is the first character after it. The next 15
                ' characters are cut at "円" and commas are removed, e.g. "購入限度額12,000円" gives
                ' "12000".
                TextBox7.Text = Mid(TextBox1.Text, Kyo + 5, 15)
                Kyo = InStr(TextBox7.Text, "円")
                TextBox7.Text = Strings.Left(TextBox7.Text, Kyo - 1)
                TextBox7.Text = Replace(TextBox7.Text, ",", "")
            End If
            ' Signs out and confirms with "ok" before quitting the browser.
            IE.Document.all("logout").Click()
            SleepDoEvents(1000)
            IE.Document.all("ok").Click()
            If Not IE Is Nothing Then
                IE.Quit()
                IE = Nothing
            End If
            ' The balance is saved only after the browser is closed.
            SaveSetting(ApName, "balance", "NO", TextBox5.Text)
            SaveSetting(ApName, "balance", "money", TextBox7.Text)
            SaveSetting(ApName, "balance", "stets", Num)
            ' The input file is deleted only after a completed run, so a failed login leaves it
            ' for the next start.
            If File.Exists(Application.StartupPath & "\THFile5.txt") Then
                File.Delete(Application.StartupPath & "\THFile5.txt")
            End If
        End If
        SleepDoEvents(1000)
        If (Not Mypro.CloseMainWindow) Then
            Mypro.Kill()
        End If
        Mypro.Close()
        Mypro.Dispose()
ExitRun:
        Application.Exit()
    End Sub
    ''' <summary>
    ''' Answers Yes to every page dialog so the automated sign-in is not stopped by a message box.
    ''' </summary>
    Private Sub WebBrowserCtrl_ShowMessage(sender As Object, e As WebBrowserController.ShowMessageEventArgs) Handles WebBrowserCtrl.ShowMessage
        'メッセージを表示しない
        e.Result = MessageBoxResult.Yes
        'デフォルトの処理をキャンセル
        e.Handled = True


    End Sub


    Private Sub WebBrowserCtrl2_ShowMessage(sender As Object, e As WebBrowserController.ShowMessageEventArgs) Handles WebBrowserCtrl2.ShowMessage
        'メッセージを表示しない
        e.Result = MessageBoxResult.Yes
        'デフォルトの処理をキャンセル
        e.Handled = True


    End Sub

    Private Sub Button5_Click(sender As Object, e As EventArgs) Handles Button5.Click
        ' The old tab is dropped and a new browser built, so only one site tab exists at a time.
        TabControl1.Controls.Remove(TabPage1)
        ' The removed page is disposed with the browser it holds.
        If TabPage1 IsNot Nothing Then TabPage1.Dispose()
        TabPage1 = Nothing
        WebBrowser1 = New ExWebBrowser()
        WebBrowser1.Dock = DockStyle.Fill
        WebBrowserCtrl = New WebBrowserController(WebBrowser1)
        ' New-window requests from the page go to WebBrowser_NewWindow2.
        AddHandler WebBrowser1.NewWindow2, New WebBrowserNewWindow2EventHandler(AddressOf WebBrowser_NewWindow2)
        TabPage1 = New TabPage
        TabPage1.Controls.Add(WebBrowser1)
        TabControl1.Controls.Add(TabPage1)
        TabControl1.SelectedTab = TabPage1
        WebBrowser1.Navigate(Me.myUrl)
    End Sub

    ''' <summary>
    ''' Loads only the IPAT2 login of KyoteiVote5 into the labels, without signing in.
    ''' </summary>
    Private Sub Button10_Click(sender As Object, e As EventArgs) Handles Button10.Click
        On Error Resume Next

        ApName = "KyoteiVote5"
        THsistem1.Text = GetSetting(ApName, "IPAT2", "KANYUSYA_NO", "")
        THsistem2.Text = GetSetting(ApName, "IPAT2", "ANSYOU_NO", "")
        THsistem3.Text = GetSetting(ApName, "IPAT2", "PASS_WORD", "")
        THsistem4.Text = GetSetting(ApName, "IPAT2", "PARS_NO", "")

    End Sub

    Friend WithEvents RR As System.Windows.Forms.Label

End Class
