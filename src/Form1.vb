' Automates signing in to the ib.mbrace.or.jp site through Internet Explorer. On load the form
' hides itself, makes sure IE's new-window allow list has an entry for the site, and kills running
' iexplore processes. It then calls a bank-specific handler for each marker file (THFile.txt,
' THFile3.txt, THFile5.txt, THFile6.txt) found beside the executable, or exits after ten seconds
' if none is there. For THFile6.txt, Button1_Click reads the bank and settings name from the file,
' loads the stored login values with GetSetting, drives a new IE instance over COM to fill and
' submit the login form, deletes the file and ends the application. The fields myLa and SKB and
' the TimeCount label carry state between the load step, the DocumentComplete handler and the wait
' loops.
Imports System.Runtime.InteropServices
Imports System.Threading
Imports System.Text
Imports System.IO
Imports Microsoft.Win32

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Login page address, set in Form1_Load and navigated to by Button1_Click, so the load step
    ''' must run before the button handler.
    ''' </summary>
    Private myUrl As String
    ''' <summary>
    ''' Set to 10 by IE_DocumentComplete; Button1_Click resets it to 0 and polls for 10 to learn
    ''' that a page finished loading.
    ''' </summary>
    Private myLa As Integer

    Private TabControl1 As System.Windows.Forms.TabControl
    Private WebBrowser1 As ExWebBrowser
    Private TabPage1 As System.Windows.Forms.TabPage

    ''' <summary>
    ''' Value from the fourth column of THFile6.txt; the test at the start of Button1_Click runs
    ''' before the file is read, so it sees the value left by an earlier run (0 on the first).
    ''' </summary>
    Private Fm As Integer
    Private ApName As String
    ''' <summary>
    ''' IE process started by Form1_Load only when THFile6.txt is absent; it is closed there when no
    ''' marker file is found.
    ''' </summary>
    Private Mypro As System.Diagnostics.Process
    ''' <summary>
    ''' 0 when the site's allow entry could be read at load, so the login button is clicked through
    ''' the DOM; 10 when it could not, so the login is sent with SendKeyInput instead.
    ''' </summary>
    Private SKB As Integer

    ''' <summary>
    ''' Declared WithEvents so that DocumentComplete reaches IE_DocumentComplete.
    ''' </summary>
    Private WithEvents IE As SHDocVw.InternetExplorer

    Friend WithEvents CheckBox1 As System.Windows.Forms.CheckBox
    Friend WithEvents TimeCount As System.Windows.Forms.Label
    Friend WithEvents ComboBox1 As System.Windows.Forms.ComboBox
    Friend WithEvents THsistem4 As System.Windows.Forms.Label
    Friend WithEvents THsistem1 As System.Windows.Forms.Label
    Friend WithEvents THsistem2 As System.Windows.Forms.Label
    Friend WithEvents THsistem3 As System.Windows.Forms.Label
    Friend WithEvents Timer2 As System.Windows.Forms.Timer
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents Label15 As System.Windows.Forms.Label
    Friend WithEvents Label17 As System.Windows.Forms.Label

    Private Sub Button1_Click(sender As System.Object, e As System.EventArgs) Handles Button1.Click
        On Error Resume Next
        Dim sj As Integer
        Dim KEY() As keyEvents
        ApName = ""
        If Fm = 1 Then Me.Visible = False
        GroupBox1.Visible = False
        ' Each CSV row overwrites the combo text, the checkbox, ApName and Fm, so with several
        ' rows only the last one counts, and an empty file leaves ApName empty; a short row raises
        ' an error that Resume Next skips, keeping the assignments made before it.
        Dim parser As New Microsoft.VisualBasic.FileIO.TextFieldParser(
              Application.StartupPath & "\THFile6.txt", System.Text.Encoding.GetEncoding("shift_jis"))

        parser.TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited
        parser.SetDelimiters(",")
        Dim row As String()
        Do Until parser Is Nothing OrElse parser.EndOfData
            row = parser.ReadFields()
            ComboBox1.Text = Trim(row(0))
            CheckBox1.Checked = Trim(row(1))
            ApName = Trim(row(2))
            Fm = Val(row(3))
            Console.WriteLine("行の終わり")
        Loop
        parser.Close()

        ' An ApName containing KyoteiBank uses the single IPATBK section. One containing VB6.0 has
        ' that marker removed and uses the Settings section, with key suffix none, 2 or 3 by bank;
        ' for example FooVB6.0 with 楽天銀行 reads Kanyu2 and the others from Foo. Any other ApName
        ' uses IPAT1 to IPAT6 by bank. An unmatched bank name leaves the four labels unchanged.
        If InStr(ApName, "KyoteiBank") > 0 Then
            THsistem1.Text = GetSetting(ApName, "IPATBK", "KANYUSYA_NO", "")
            THsistem2.Text = GetSetting(ApName, "IPATBK", "ANSYOU_NO", "")
            THsistem3.Text = GetSetting(ApName, "IPATBK", "PASS_WORD", "")
            THsistem4.Text = GetSetting(ApName, "IPATBK", "PARS_NO", "")
        ElseIf InStr(ApName, "VB6.0") > 0 Then
            ApName = Replace(ApName, "VB6.0", "")
            If Trim(ComboBox1.Text) = "ジャパンネット銀行" Then
                THsistem1.Text = GetSetting(ApName, "Settings", "Kanyu", "")
                THsistem2.Text = GetSetting(ApName, "Settings", "Ansyou", "")
                THsistem3.Text = GetSetting(ApName, "Settings", "Npass", "")
                THsistem4.Text = GetSetting(ApName, "Settings", "Tpass", "")
            ElseIf Trim(ComboBox1.Text) = "楽天銀行" Then
                THsistem1.Text = GetSetting(ApName, "Settings", "Kanyu2", "")
                THsistem2.Text = GetSetting(ApName, "Settings", "Ansyou2", "")
                THsistem3.Text = GetSetting(ApName, "Settings", "Npass2", "")
                THsistem4.Text = GetSetting(ApName, "Settings", "Tpass2", "")
            ElseIf Trim(ComboBox1.Text) = "その他" Then
                THsistem1.Text = GetSetting(ApName, "Settings", "Kanyu3", "")
                THsistem2.Text = GetSetting(ApName, "Settings", "Ansyou3", "")
                THsistem3.Text = GetSetting(ApName, "Settings", "Npass3", "")
                THsistem4.Text = GetSetting(ApName, "Settings", "Tpass3", "")
            End If
        Else
            If Trim(ComboBox1.Text) = "ジャパンネット銀行" Then
                THsistem1.Text = GetSetting(ApName, "IPAT1", "KANYUSYA_NO", "")
                THsistem2.Text = GetSetting(ApName, "IPAT1", "ANSYOU_NO", "")
                THsistem3.Text = GetSetting(ApName, "IPAT1", "PASS_WORD", "")
                THsistem4.Text = GetSetting(ApName, "IPAT1", "PARS_NO", "")
            ElseIf Trim(ComboBox1.Text) = "楽天銀行" Then
                THsistem1.Text = GetSetting(ApName, "IPAT2", "KANYUSYA_NO", "")
                THsistem2.Text = GetSetting(ApName, "IPAT2", "ANSYOU_NO", "")
                THsistem3.Text = GetSetting(ApName, "IPAT2", "PASS_WORD", "")
                THsistem4.Text = GetSetting(ApName, "IPAT2", "PARS_NO", "")
            ElseIf Trim(ComboBox1.Text) = "その他" Then
                THsistem1.Text = GetSetting(ApName, "IPAT3", "KANYUSYA_NO", "")
                THsistem2.Text = GetSetting(ApName, "IPAT3", "ANSYOU_NO", "")
                THsistem3.Text = GetSetting(ApName, "IPAT3", "PASS_WORD", "")
                THsistem4.Text = GetSetting(ApName, "IPAT3", "PARS_NO", "")
            ElseIf Trim(ComboBox1.Text) = "三井住友銀行" Then
                THsistem1.Text = GetSetting(ApName, "IPAT4", "KANYUSYA_NO", "")
                THsistem2.Text = GetSetting(ApName, "IPAT4", "ANSYOU_NO", "")
                THsistem3.Text = GetSetting(ApName, "IPAT4", "PASS_WORD", "")
                THsistem4.Text = GetSetting(ApName, "IPAT4", "PARS_NO", "")
            ElseIf Trim(ComboBox1.Text) = "住信SBIネット銀行" Then
                THsistem1.Text = GetSetting(ApName, "IPAT5", "KANYUSYA_NO", "")
                THsistem2.Text = GetSetting(ApName, "IPAT5", "ANSYOU_NO", "")
                THsistem3.Text = GetSetting(ApName, "IPAT5", "PASS_WORD", "")
                THsistem4.Text = GetSetting(ApName, "IPAT5", "PARS_NO", "")
            ElseIf Trim(ComboBox1.Text) = "三菱東京UFJ銀行" Then
                THsistem1.Text = GetSetting(ApName, "IPAT6", "KANYUSYA_NO", "")
                THsistem2.Text = GetSetting(ApName, "IPAT6", "ANSYOU_NO", "")
                THsistem3.Text = GetSetting(ApName, "IPAT6", "PASS_WORD", "")
                THsistem4.Text = GetSetting(ApName, "IPAT6", "PARS_NO", "")
            End If
        End If

        ' Reset before the new IE navigates, so the first wait below only ends on a
        ' DocumentComplete from this instance.
        myLa = 0
        IE = New SHDocVw.InternetExplorer
        IE.Navigate2(myUrl)
        ' A Label17 value of 10 selects one ShowWindow command; any other value selects the other.
        If Val(Label17.Text) = 10 Then
            ShowWindow(IE.HWND, 3)
        Else
            ShowWindow(IE.HWND, 5)
        End If
        IE.Visible = True
        ' ieCheck blocks with no time limit until this instance is idle and complete.
        ieCheck(IE)
        SetForegroundWindow(IE.HWND)

        TimeCount.Text = 0
        Timer2.Enabled = True

        ' This wait and the next both end when TimeCount.Text reaches 5. TimeCount is zeroed and
        ' Timer2 enabled before each, so each has its own budget: the first waits for
        ' DocumentComplete, the second for Busy false and ReadyState complete.
        Do Until myLa = 10
            System.Windows.Forms.Application.DoEvents()
            SleepDoEvents(2000)
            If Val(TimeCount.Text) >= 5 Then Exit Do
        Loop
        Timer2.Enabled = False
        myLa = 0

        TimeCount.Text = 0
        Timer2.Enabled = True
        Do Until IE.Busy = False AndAlso IE.ReadyState = SHDocVw.tagREADYSTATE.READYSTATE_COMPLETE
            System.Windows.Forms.Application.DoEvents()
            SleepDoEvents(2000)
            If Val(TimeCount.Text) >= 5 Then Exit Do
        Loop
        Timer2.Enabled = False
        ' sj is a local that starts at 0, so this block runs once per call.
        If sj = 0 Then
            sj = 10
            With IE
                ' Fills memberNo, pin and authPassword in the page's first form from the first
                ' three labels; THsistem4 is loaded but not entered. Target _self keeps the
                ' submission in this window.
                .Document.Forms(0).Elements("memberNo").Value = Trim(THsistem1.Text)
                .Document.Forms(0).Elements("pin").Value = Trim(THsistem2.Text)
                .Document.Forms(0).Elements("authPassword").Value = Trim(THsistem3.Text)
                .Document.Forms(0).target = "_self"
                .Document.Forms(0).Elements("loginButton").focus()
                ' Clicked through the DOM only when SKB is 0; otherwise the focused login button
                ' is left for the key events built below.
                If SKB = 0 Then .Document.GetElementById("loginButton").Click()
            End With
        End If

        ' Two entries with the same key code, kFrg 0 then 1, sent only in the SKB 10 case.
        ReDim Preserve KEY(1)
        KEY(0).kCode = 13
        KEY(0).kFrg = 0
        KEY(1).kCode = 13
        KEY(1).kFrg = 1
        If SKB = 10 Then
            SendKeyInput(KEY)
        End If

        ' After a short pause sbURLcheck runs while the IE reference is still held; it is released
        ' afterwards.
        SleepDoEvents(500)
        sbURLcheck()

        IE = Nothing

        ' Deleting the marker file means the next start does not take the THFile6.txt path again.
        If File.Exists(Application.StartupPath & "\THFile6.txt") = True Then
            File.Delete(Application.StartupPath & "\THFile6.txt")
        End If
        System.Windows.Forms.Application.Exit()
    End Sub

    Private Sub Form1_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load
        On Error Resume Next
        Dim Ky, Kstr As String
        ' When the value is missing, GetValue returns the default 読込失敗, and a binary value is
        ' written to add the site to the allow list.
        Ky = Registry.GetValue("HKEY_CURRENT_USER\Software\Microsoft\Internet Explorer\New Windows\Allow", "ib.mbrace.or.jp", "読込失敗")
        If Trim(Ky) = "読込失敗" Then
            Dim bin() As Byte = {0, 0}
            Registry.SetValue("HKEY_CURRENT_USER\Software\Microsoft\Internet Explorer\New Windows\Allow", "ib.mbrace.or.jp", bin)
        End If

        Dim iCount As Integer
        Dim p() As System.Diagnostics.Process
        Dim proc As System.Diagnostics.Process
        Dim psi As ProcessStartInfo

        Me.Visible = False
        GroupBox1.Visible = False

        iCount = 0
        TimeCount.Text = 0
        Timer2.Enabled = True
        ' Kills iexplore processes one by one, stopping early once TimeCount.Text reaches 3 after
        ' Timer2 starts.
        p = System.Diagnostics.Process.GetProcessesByName("iexplore")
        For Each proc In p
            proc.Kill()
            If Val(TimeCount.Text) >= 3 Then Exit For
        Next
        Timer2.Enabled = False

        myUrl = "https://ib.mbrace.or.jp/"

        ' IE is launched minimized on the login page only without THFile6.txt; with it,
        ' Button1_Click opens its own instance over COM.
        If File.Exists(Application.StartupPath & "\THFile6.txt") = True Then

        Else
            psi = New ProcessStartInfo("IExplore.exe")

            psi.WindowStyle = ProcessWindowStyle.Minimized
            psi.CreateNoWindow = False

            psi.Arguments = myUrl
            Mypro = System.Diagnostics.Process.Start(psi)

        End If

        SKB = 0
        ' Reads the value again after the write attempt; if it still can't be read, SKB becomes 10
        ' and Button1_Click uses key input.
        Kstr = Registry.GetValue("HKEY_CURRENT_USER\Software\Microsoft\Internet Explorer\New Windows\Allow", "ib.mbrace.or.jp", "読込失敗")
        If Trim(Kstr) = "読込失敗" Then
            SKB = 10
        End If

        ' Each marker file present calls its handler in this order and sets iCount to 10, so
        ' several files mean several handlers run.
        If System.IO.File.Exists(Application.StartupPath & "\THFile.txt") = True Then
            iCount = 10
            Call Button11_Click(Me, System.EventArgs.Empty) '三井住友銀行呼出し
        End If
        If System.IO.File.Exists(Application.StartupPath & "\THFile3.txt") = True Then
            iCount = 10
            Call Button12_Click(Me, System.EventArgs.Empty) '住信SBIネット銀行呼出し
        End If
        If System.IO.File.Exists(Application.StartupPath & "\THFile5.txt") = True Then
            iCount = 10
            Call Button9_Click(Me, System.EventArgs.Empty) '楽天銀行 呼出し
        End If
        If System.IO.File.Exists(Application.StartupPath & "\THFile6.txt") = True Then
            iCount = 10
            Label15.Text = 10
            Call Button1_Click(Me, System.EventArgs.Empty) '競艇 呼出し 自動更新回数 更新毎
        End If

        ' With no marker file, waits ten seconds on the UI thread, asks the launched IE to close
        ' its main window, kills it if that fails, and exits. Reaching this point requires
        ' THFile6.txt to be absent, which is also the case in which Mypro was started.
        If iCount = 0 Then
            Threading.Thread.Sleep(10000)
            If Not Mypro.CloseMainWindow() Then
                Mypro.Kill()        '閉じられなければ
            End If
            Mypro.Close()
            Mypro.Dispose()

            System.Windows.Forms.Application.Exit()
        End If

    End Sub

    ''' <summary>
    ''' Opens each new window a page asks for in a new tab. A fresh ExWebBrowser is docked into a
    ''' new, selected TabPage and given this same handler, so its own pop-ups also become tabs. Its
    ''' Application object is returned through e.ppDisp, so the requested window uses this control.
    ''' </summary>
    Private Sub WebBrowser_NewWindow2(ByVal sender As Object, ByVal e As WebBrowserNewWindow2EventArgs)
        On Error Resume Next
        WebBrowser1 = New ExWebBrowser
        WebBrowser1.Dock = DockStyle.Fill
        AddHandler WebBrowser1.NewWindow2, AddressOf Me.WebBrowser_NewWindow2
        TabPage1 = New TabPage
        TabPage1.Controls.Add(WebBrowser1)
        TabControl1.Controls.Add(TabPage1)
        TabControl1.SelectedTab = TabPage1
        WebBrowserCtrl2 = New WebBrowserController(WebBrowser1)
        e.ppDisp = WebBrowser1.Application
        WebBrowser1.RegisterAsBrowser = True

    End Sub

    ''' <summary>
    ''' Any DocumentComplete from IE sets myLa to 10, which ends the first wait loop in
    ''' Button1_Click.
    ''' </summary>
    Private Sub IE_DocumentComplete(ByVal pDisp As Object, ByRef URL As Object) Handles IE.DocumentComplete
        myLa = 10
    End Sub

    ''' <summary>
    ''' The parameter hides the IE field, so the wait is on the instance that is passed in.
    ''' </summary>
    Public Sub ieCheck(ByVal IE As SHDocVw.InternetExplorer)
        On Error Resume Next
        ' This has no time limit and returns when IE reports that it is idle and complete, or when
        ' IE can no longer be asked (an error in the test resumes into the loop).
        Do Until IE.Busy = False And IE.ReadyState = SHDocVw.tagREADYSTATE.READYSTATE_COMPLETE
            If Err.Number <> 0 Then Exit Do
            System.Windows.Forms.Application.DoEvents()
            SleepDoEvents(1000)
        Loop
    End Sub

    ''' <summary>
    ''' Waits on the IE field like ieCheck, but after an initial pause and with the same TimeCount
    ''' limit of 5 used by the waits in Button1_Click.
    ''' </summary>
    Public Sub ieCheck2()
        On Error Resume Next
        SleepDoEvents(1000)
        TimeCount.Text = 0
        Timer2.Enabled = True
        Do Until IE.Busy = False AndAlso IE.ReadyState = SHDocVw.tagREADYSTATE.READYSTATE_COMPLETE
            System.Windows.Forms.Application.DoEvents()
            SleepDoEvents(500)
            If Val(TimeCount.Text) >= 5 Then Exit Do
        Loop
        Timer2.Enabled = False
    End Sub

End Class
