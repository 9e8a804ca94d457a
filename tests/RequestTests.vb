''' <summary>Jobs 3, 4, 15, 19, 20 and 30: requests, error pages, schemes, sign-in, popups, the context menu.</summary>
Public Class RequestTests

    <Fact> Sub ErrorPagesShowStatus()
        Run(Sub()
                Dim View = NewView()
                Load(View, Root & "nothing-here")
                Assert.True(WaitFor(Function() View.TextContent.Contains("This page has a problem")), View.TextContent)
                Assert.Contains("404 - NotFound", View.TextContent)
                Assert.Contains("RELOAD", View.TextContent)
                Dim l As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
                l.Start() : Dim Port = CType(l.LocalEndpoint, Net.IPEndPoint).Port : l.Stop()
                View.Navigate($"http://127.0.0.1:{Port}/")
                Assert.True(WaitFor(Function() View.TextContent.Contains("Cannot contact this site")), View.TextContent)
            End Sub)
    End Sub

End Class
