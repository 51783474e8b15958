Module Program

    ''' <summary>
    ''' BetSite --port 8123 --member 12345678 --pin 1234 --password pass --betpass 9999 --limit 12300
    ''' [--closed races] [--venues 01,05]: serves the site until it is stopped.
    ''' </summary>
    Sub Main(ByVal args() As String)
        Dim options As New Dictionary(Of String, String)
        For i = 0 To args.Length - 2 Step 2
            options(args(i).TrimStart("-"c)) = args(i + 1)
        Next
        Dim value = Function(name As String, fallback As String) If(options.ContainsKey(name), options(name), fallback)
        Dim site As New Site(CInt(value("port", "8123")), value("member", "12345678"), value("pin", "1234"),
                             value("password", "pass"), value("betpass", "9999"), CLng(value("limit", "10000")))
        site.ClosedRaces = CInt(value("closed", "0"))
        If options.ContainsKey("venues") Then
            site.Venues = options("venues").Split(","c).Select(Function(venue) CInt(venue)).ToList()
        End If
        site.Start()
        Console.WriteLine("BetSite on http://127.0.0.1:" & site.Port & "/")
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub

End Module
