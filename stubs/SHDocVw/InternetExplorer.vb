' Stand-in for Internet Explorer's automation library (SHDocVw), which needs Windows and COM.
' InternetExplorer drives Debian's chromium through chromedriver and Selenium.WebDriver, with only
' the members that AutoVote2 and the IExplore.exe stand-in call. Navigate2 loads in the background
' as IE does: Busy and ReadyState follow the load, and DocumentComplete is raised once a page has
' loaded. A page that fails to load reads as IE's error page. The environment variable
' SHDOCVW_URL_MAP ("from=to") points an address that the code names at another one.
Imports System.IO
Imports System.Threading
Imports OpenQA.Selenium
Imports OpenQA.Selenium.Chrome

Namespace SHDocVw

    Public Enum tagREADYSTATE
        READYSTATE_LOADING = 1
        READYSTATE_COMPLETE = 4
    End Enum

    Public Enum OLECMDID
        OLECMDID_COPY = 12
        OLECMDID_SELECTALL = 17
        OLECMDID_CLEARSELECTION = 18
    End Enum

    Public Enum OLECMDEXECOPT
        OLECMDEXECOPT_DODEFAULT = 0
    End Enum

    ''' <summary>One open browser window, as ShellWindows lists it.</summary>
    Public Interface WebBrowser
        ReadOnly Property LocationURL As String
        Sub Quit()
    End Interface

    ''' <summary>The browser windows that this program has opened and not yet quit.</summary>
    Public Class ShellWindows
        Implements IEnumerable

        Public ReadOnly Property Count As Integer
            Get
                SyncLock InternetExplorer.OpenWindows
                    Return InternetExplorer.OpenWindows.Count
                End SyncLock
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            SyncLock InternetExplorer.OpenWindows
                Return InternetExplorer.OpenWindows.ToArray().GetEnumerator()
            End SyncLock
        End Function
    End Class

    Public Class InternetExplorer
        Implements WebBrowser

        Friend Shared ReadOnly OpenWindows As New List(Of WebBrowser)
        Public Const ErrorPageTitle As String = "ページは表示できません"

        Public Event DocumentComplete(pDisp As Object, ByRef URL As Object)

        Friend ReadOnly Driver As ChromeDriver
        Private ReadOnly Service As ChromeDriverService
        Private ReadOnly ProfileFolder As String
        Private ReadOnly Context As SynchronizationContext
        Private Loading As Boolean
        Private FailedUrl As String

        Public Property Visible As Boolean
        Public ReadOnly Property HWND As Integer = 0

        Public Sub New()
            Context = SynchronizationContext.Current
            ProfileFolder = Path.Combine(Path.GetTempPath(), "shdocvw-" & Guid.NewGuid().ToString("N"))
            Service = ChromeDriverService.CreateDefaultService("/usr/bin", "chromedriver")
            Service.HideCommandPromptWindow = True
            Service.SuppressInitialDiagnosticInformation = True
            Dim options As New ChromeOptions With {.BinaryLocation = "/usr/bin/chromium"}
            options.AddArguments("--headless", "--no-sandbox", "--disable-gpu", "--disable-quic", "--no-first-run",
                                 "--disable-background-networking", "--disable-component-update", "--disable-sync",
                                 "--user-data-dir=" & ProfileFolder)
            ' A load that never ends keeps the browser busy, as IE stays busy, instead of failing.
            Driver = New ChromeDriver(Service, options, TimeSpan.FromMinutes(30))
            Driver.Manage().Timeouts().PageLoad = TimeSpan.FromMinutes(30)
            SyncLock OpenWindows
                OpenWindows.Add(Me)
            End SyncLock
        End Sub

        ''' <summary>Starts loading the address and returns at once; DocumentComplete follows the load.</summary>
        Public Sub Navigate2(URL As Object)
            Dim address As String = MapAddress(CStr(URL))
            Loading = True
            Dim loader As New Thread(
                Sub()
                    Try
                        Driver.Navigate().GoToUrl(address)
                        FailedUrl = Nothing
                    Catch ex As Exception
                        FailedUrl = address
                    End Try
                    Loading = False
                    PageLoaded()
                End Sub)
            loader.IsBackground = True
            loader.Start()
        End Sub

        Private Shared Function MapAddress(address As String) As String
            Dim map As String = Environment.GetEnvironmentVariable("SHDOCVW_URL_MAP")
            If String.IsNullOrEmpty(map) OrElse Not map.Contains("=") Then Return address
            Dim from As String = map.Substring(0, map.IndexOf("="c))
            If address.StartsWith(from, StringComparison.OrdinalIgnoreCase) Then
                Return map.Substring(from.Length + 1) & address.Substring(from.Length)
            End If
            Return address
        End Function

        ''' <summary>Raises DocumentComplete when the window holds a page not seen before.</summary>
        Friend Sub PageLoaded()
            Dim fresh As Boolean = True
            If FailedUrl Is Nothing Then
                Try
                    fresh = CBool(Driver.ExecuteScript("if (window.__shdocvwSeen) return false; window.__shdocvwSeen = true; return true;"))
                Catch ex As Exception
                End Try
            End If
            If Not fresh Then Return
            Dim address As Object = LocationURL
            If Context Is Nothing Then
                RaiseEvent DocumentComplete(Me, address)
            Else
                Context.Post(Sub(state) RaiseEvent DocumentComplete(Me, address), Nothing)
            End If
        End Sub

        Public ReadOnly Property Busy As Boolean
            Get
                Return Loading
            End Get
        End Property

        Public ReadOnly Property ReadyState As tagREADYSTATE
            Get
                Return If(Loading, tagREADYSTATE.READYSTATE_LOADING, tagREADYSTATE.READYSTATE_COMPLETE)
            End Get
        End Property

        Public ReadOnly Property Document As Object
            Get
                Return New HTMLDocument(Me)
            End Get
        End Property

        Public ReadOnly Property LocationName As String
            Get
                If FailedUrl IsNot Nothing Then Return ErrorPageTitle
                Return Driver.Title
            End Get
        End Property

        Public ReadOnly Property LocationURL As String Implements WebBrowser.LocationURL
            Get
                If FailedUrl IsNot Nothing Then Return FailedUrl
                Return Driver.Url
            End Get
        End Property

        ''' <summary>Select-all, copy and clear-selection: copy puts the selected page text on the clipboard.</summary>
        Public Sub ExecWB(cmdID As OLECMDID, cmdexecopt As OLECMDEXECOPT)
            Select Case cmdID
                Case OLECMDID.OLECMDID_SELECTALL
                    Driver.ExecuteScript("document.execCommand('selectAll');")
                Case OLECMDID.OLECMDID_COPY
                    Dim text As String = CStr(Driver.ExecuteScript("return window.getSelection().toString();"))
                    If Not String.IsNullOrEmpty(text) Then
                        System.Windows.Forms.Clipboard.SetText(text.Replace(vbCrLf, vbLf).Replace(vbLf, vbCrLf))
                    End If
                Case OLECMDID.OLECMDID_CLEARSELECTION
                    Driver.ExecuteScript("window.getSelection().removeAllRanges();")
            End Select
        End Sub

        ''' <summary>Closes the browser; one still loading has its driver and chromium ended instead of waited for.</summary>
        Public Sub Quit() Implements WebBrowser.Quit
            SyncLock OpenWindows
                If Not OpenWindows.Remove(Me) Then Return
            End SyncLock
            Try
                If Loading Then
                    Process.GetProcessById(Service.ProcessId).Kill()
                    Process.Start("pkill", "-f " & ProfileFolder).WaitForExit()
                Else
                    Driver.Quit()
                End If
            Catch ex As Exception
            End Try
            Try
                Directory.Delete(ProfileFolder, True)
            Catch ex As Exception
            End Try
        End Sub
    End Class

End Namespace
