' Stand-in for the Internet Explorer program (IExplore.exe) that AutoVote2 starts with the site's
' address when no handoff file is present. It opens that address through the SHDocVw stand-in and
' stays until it is closed: a close request (SIGTERM, which Mono sends for CloseMainWindow) or an
' interrupt quits its browser before it ends.
Imports Mono.Unix
Imports Mono.Unix.Native

Module IExplore

    Sub Main(ByVal args() As String)
        Dim browser As New SHDocVw.InternetExplorer
        If args.Length > 0 Then browser.Navigate2(args(0))
        browser.Visible = True
        UnixSignal.WaitAny({New UnixSignal(Signum.SIGTERM), New UnixSignal(Signum.SIGINT)})
        browser.Quit()
    End Sub

End Module
