Imports System.IO
Imports System.Text

Imports System.Runtime.InteropServices
Imports SHDocVw
Partial Public Class Form1
    Inherits System.Windows.Forms.Form
    ''' <summary>
    ''' Kaim, Tsiki and Maisu are parallel arrays with indexes 0 to 100. Button11_Click puts the Nth
    ''' row of THFile.txt in slot N, starting at 1, so slot 0 is not written by the shown code.
    ''' </summary>
    Dim Kaim(100) As String
    Dim Tsiki(100) As String
    ''' <summary>
    ''' Maisu(N) is Val of column 6 of row N, and TotalMais adds up that same column. For example,
    ''' rows with 2 and 3 give Maisu(1)=2, Maisu(2)=3 and TotalMais=5.
    ''' </summary>
    Dim Maisu(100) As Long
    Dim TotalMais As Long
    ''' <summary>
    ''' JHCot is set to I1 once the file is read, which is one more than the number of rows. Three
    ''' rows leave JHCot at 4.
    ''' </summary>
    Dim JHCot As Integer
    ''' <summary>
    ''' TextBox6, TextBox8, TextBox11 and TextBox14 supply the values Timer1_Tick saves on timeout.
    ''' Label14 counts timer ticks, and a change to Label16's text starts the logout in
    ''' Label16_TextChanged.
    ''' </summary>
    Friend WithEvents BB As System.Windows.Forms.Label
    Friend WithEvents TextBox6 As System.Windows.Forms.TextBox
    Friend WithEvents TextBox8 As System.Windows.Forms.TextBox
    Friend WithEvents TextBox11 As System.Windows.Forms.TextBox
    Friend WithEvents TextBox14 As System.Windows.Forms.TextBox
    Friend WithEvents Label14 As System.Windows.Forms.Label
    Friend WithEvents Label16 As System.Windows.Forms.Label

    ''' <summary>
    ''' Loads THFile.txt as Shift_JIS comma-separated rows and fills the form and the three arrays
    ''' from them. It then picks a registry section for the four THsistem boxes from ApName and the
    ''' bank name in ComboBox1, blanks the Votestatus values, and passes control to Button2_Click.
    ''' Under On Error Resume Next, a row with too few columns throws on the missing index, and that
    ''' one statement is skipped. The control it would have set keeps its earlier value.
    ''' </summary>
    Private Sub Button11_Click(sender As Object, e As EventArgs) Handles Button11.Click
        On Error Resume Next
        GroupBox1.Visible = False
        ' Slots 1 to 100 are cleared so that a shorter file does not leave entries from an earlier
        ' load behind.
        For I As Integer = 1 To 100
            Tsiki(I) = ""
            Kaim(I) = ""
            Maisu(I) = 0
        Next
        ApName = ""
        Dim I1 As Integer = 1
        JHCot = 0
        TotalMais = 0
        Dim parser As New FileIO.TextFieldParser(Application.StartupPath & "\THFile.txt", System.Text.Encoding.GetEncoding("shift_jis"))
        parser.TextFieldType = FileIO.FieldType.Delimited
        parser.SetDelimiters(",")
        While parser IsNot Nothing AndAlso parser.EndOfData = False
            Dim row As String() = parser.ReadFields()
            ' Every row overwrites ComboBox1, CheckBox1, BB, RR, ApName and Fm, so these keep only
            ' the last row's values. Only Tsiki, Kaim and Maisu keep one entry per row.
            ComboBox1.Text = Trim(row(0))
            ' The string is converted to Boolean, so "True" or "False" parse, and numeric text
            ' such as "1" or "0" converts to True or False. Other text throws, the statement is
            ' skipped, and the checkbox keeps its state.
            CheckBox1.Checked = Trim(row(1))
            BB.Text = Trim(row(2))
            RR.Text = Trim(row(3))
            Tsiki(I1) = Trim(row(4))
            Kaim(I1) = Trim(row(5))
            ' Val reads the leading number, so "3枚" gives 3 and an empty field gives 0.
            Maisu(I1) = Val(row(6))
            TotalMais += Val(row(6))
            ApName = Trim(row(7))

            ' Fm is read by Button4_Click, where 1 runs the browser hidden and 0 shows it.
            Fm = Val(row(8))
            I1 += 1
            Console.WriteLine("行の終わり")
        End While
        parser.Close()
        JHCot = I1
        ' A name containing KyoteiBank always uses section IPATBK, whatever the bank. A name
        ' containing VB6.0 uses Settings, with a key suffix chosen by bank. Any other name uses
        ' IPAT1 to IPAT6 by bank. If no bank name matches, THsistem1 to THsistem4 keep their
        ' earlier text, and a key that is not in the registry reads as "".
        If InStr(ApName, "KyoteiBank") > 0 Then
            THsistem1.Text = GetSetting(ApName, "IPATBK", "KANYUSYA_NO", "")
            THsistem2.Text = GetSetting(ApName, "IPATBK", "ANSYOU_NO", "")
            THsistem3.Text = GetSetting(ApName, "IPATBK", "PASS_WORD", "")
            THsistem4.Text = GetSetting(ApName, "IPATBK", "PARS_NO", "")
        Else
            If InStr(ApName, "VB6.0") > 0 Then
                ' The marker is removed from ApName itself, so the lookups below and every later
                ' SaveSetting use the shortened name. For example, "AppVB6.0" becomes "App".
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
        ' Blanking these six keys before the run means results from an earlier run do not remain
        ' under Votestatus. The balance key that Timer1_Tick writes is not among them.
        SaveSetting(ApName, "Votestatus", "NO", "")
        SaveSetting(ApName, "Votestatus", "money", "")
        SaveSetting(ApName, "Votestatus", "Situation", "")
        SaveSetting(ApName, "Votestatus", "Pege", "")
        SaveSetting(ApName, "Votestatus", "Bet", "")
        SaveSetting(ApName, "Votestatus", "StuasSS", "")

        ' This is a direct call on the same thread, so this handler does not return until
        ' Button2_Click does.
        Button2_Click(Me, System.EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Loads one deposit request from THFile3.txt with the columns bank, test flag, amount, app
    ''' name and Fm. It reads credentials the same way as Button11_Click, deletes the file, then
    ''' runs Button4_Click. It clears only slots 1 to 50 of the arrays and leaves JHCot and
    ''' TotalMais untouched.
    ''' </summary>
    Private Sub Button12_Click(sender As Object, e As EventArgs) Handles Button12.Click
        On Error Resume Next
        GroupBox1.Visible = False

        For I As Integer = 1 To 50
            Tsiki(I) = ""
            Kaim(I) = ""
            Maisu(I) = 0
        Next
        ApName = ""
        Dim I1 As Integer = 1

        Dim parser As New FileIO.TextFieldParser(Application.StartupPath & "\THFile3.txt", System.Text.Encoding.GetEncoding("shift_jis"))
        parser.TextFieldType = FileIO.FieldType.Delimited
        parser.SetDelimiters(",")
        While parser IsNot Nothing AndAlso parser.EndOfData = False
            Dim row As String() = parser.ReadFields()

            ' As in Button11_Click, only the last row's values remain after the loop.
            ComboBox1.Text = Trim(row(0))
            CheckBox1.Checked = Trim(row(1))
            ' TextBox3 holds the amount. Button4_Click passes it through Val into
            ' chargeInstructAmt and later saves it as money.
            TextBox3.Text = Trim(row(2))

            ApName = Trim(row(3))
            Fm = Val(row(4))
            Console.WriteLine("行の終わり")
        End While
        parser.Close()

        If InStr(ApName, "KyoteiBank") > 0 Then
            THsistem1.Text = GetSetting(ApName, "IPATBK", "KANYUSYA_NO", "")
            THsistem2.Text = GetSetting(ApName, "IPATBK", "ANSYOU_NO", "")
            THsistem3.Text = GetSetting(ApName, "IPATBK", "PASS_WORD", "")
            THsistem4.Text = GetSetting(ApName, "IPATBK", "PARS_NO", "")
        Else
            If InStr(ApName, "VB6.0") > 0 Then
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

        ' The file is deleted once its values are loaded, so a later launch will not find the same
        ' request.
        If File.Exists(Application.StartupPath & "\THFile3.txt") Then
            File.Delete(Application.StartupPath & "\THFile3.txt")
        End If
        ' The deposit routine runs to its end inside this handler before control returns here.
        Button4_Click(Me, System.EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Acts as a watchdog, with Label14 counting ticks; the elapsed time per tick depends on
    ''' Timer1's interval. When Label15 reads 0, tick 120 saves a failed status and shuts everything
    ''' down. When Label15 is above 0, tick 210 shows Form2, and tick 220 closes it, logs out
    ''' through WebBrowser1 and shuts down.
    ''' </summary>
    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick
        On Error Resume Next
        Label14.Text = Val(Label14.Text) + 1
        If Val(Label15.Text) = 0 Then
            ' The test is for equality, so the shutdown runs only on that one tick.
            If Val(Label14.Text) = 120 Then
                If Trim(ApName) <> "" Then
                    ' Money, Bet and balance are saved through Val, so text that is not numeric is
                    ' stored as 0. Situation is always saved as 失敗 on this path.
                    SaveSetting(ApName, "Votestatus", "NO", Trim(TextBox5.Text))
                    SaveSetting(ApName, "Votestatus", "money", Val(TextBox8.Text))
                    SaveSetting(ApName, "Votestatus", "Situation", "失敗")
                    SaveSetting(ApName, "Votestatus", "Pege", Trim(TextBox11.Text))
                    SaveSetting(ApName, "Votestatus", "Bet", Val(TextBox14.Text))
                    SaveSetting(ApName, "Votestatus", "balance", Val(TextBox6.Text))
                    SaveSetting(ApName, "Road5", "No", 0)
                End If


                ' The shutdown order is: quit the automated browser, close or kill Mypro, then
                ' kill iexplore processes.
                If Not (IE Is Nothing) Then
                    '閉じる
                    IE.Quit()
                    IE = Nothing
                End If
                If Not Mypro.CloseMainWindow() Then
                    Mypro.Kill()
                End If
                Mypro.Close()
                Mypro.Dispose()

                ' GetProcessesByName returns every process on the machine with that name, so
                ' browser windows this program did not start are killed too. A Kill that throws is
                ' skipped.
                Dim processArray As Process() =
                Process.GetProcessesByName("iexplore")
                For Each p As Process In processArray
                    p.Kill()
                Next
                Application.Exit()
            End If
        Else
            If Val(Label15.Text) > 0 Then
                If Val(Label14.Text) = 210 Then
                    ' Form2 is shown here and closed ten ticks later, at 220.
                    Form2.Show()

                End If
                If Val(Label14.Text) = 220 Then
                    Form2.Close()

                    ' The first element whose id is logout is clicked, and Exit For stops the
                    ' search there. The one-second pause after it gives the confirmation time to
                    ' appear before the search for ok.
                    For Each tag1 As Object In WebBrowser1.Document.All
                        If tag1.GetAttribute("id") = "logout" Then
                            'ホームページが表示されていないと押せないらしいですよ
                            WebBrowser1.Focus()
                            tag1.InvokeMember("Click")
                            Exit For
                        End If
                    Next
                    SleepDoEvents(1000)

                    ' This search runs over a fresh Document.All, so it can find the ok button
                    ' that the logout click brought up.
                    For Each tag1 As Object In WebBrowser1.Document.All
                        If tag1.GetAttribute("id") = "ok" Then
                            'ホームページが表示されていないと押せないらしいですよ
                            WebBrowser1.Focus()
                            tag1.InvokeMember("Click")
                            Exit For
                        End If
                    Next

                    ' The same teardown as the timeout branch, except that the status is not saved
                    ' to the registry first.
                    If Not (IE Is Nothing) Then
                        '閉じる
                        IE.Quit()
                        IE = Nothing
                    End If
                    If Not Mypro.CloseMainWindow() Then
                        Mypro.Kill()
                    End If
                    Mypro.Close()
                    Mypro.Dispose()

                    SleepDoEvents(1000)
                    Dim processArray As Process() =
                    Process.GetProcessesByName("iexplore")
                    For Each p As Process In processArray
                        p.Kill()
                    Next
                    Application.Exit()
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Runs on every change to Label16. Only text that Val reads above zero starts the logout: 0,
    ''' empty or non-numeric text does nothing. The logout clicks logout and then ok in WebBrowser1,
    ''' two seconds apart, and exits. Unlike Timer1_Tick, it does not quit IE, close Mypro or save
    ''' any status.
    ''' </summary>
    Private Sub Label16_TextChanged(sender As Object, e As EventArgs) Handles Label16.TextChanged
        On Error Resume Next

        If Val(Label16.Text) > 0 Then

            For Each tag1 As Object In WebBrowser1.Document.All
                If tag1.GetAttribute("id") = "logout" Then
                    'ホームページが表示されていないと押せないらしいですよ
                    WebBrowser1.Focus()
                    tag1.InvokeMember("Click")
                    Exit For
                End If
            Next
            ' The two-second pause gives the page time to show the ok button before the second
            ' search.
            SleepDoEvents(2000)

            For Each tag1 As Object In WebBrowser1.Document.All
                If tag1.GetAttribute("id") = "ok" Then
                    'ホームページが表示されていないと押せないらしいですよ
                    WebBrowser1.Focus()
                    tag1.InvokeMember("Click")
                    Exit For
                End If
            Next
            ' Application.Exit is reached even when neither element was found, since a missing
            ' match just ends its loop.
            Application.Exit()
        End If
    End Sub

End Class
