''' <summary>Requests, error pages, schemes, sign-in, popups, context menu.</summary>
Public Class RequestTests

    Private Shared Function Has(V As DOMView, Text As String) As Boolean
        ' WaitFor gives False once its wait ends, so a missing text fails the assert instead of
        ' hanging.
        Return WaitFor(Function() V.TextContent.Contains(Text))
    End Function

    <Fact> Sub NavigateSendsHeadersAndBody()
        Run(Sub()
                Dim V = NewView()
                ' Headers and a body make this a POST, and the echo page answers "POST yes a=1".
                V.Navigate(Root & "echo", {"X-Test: yes"}, "a=1")
                Assert.True(Has(V, "POST yes a=1"))
                ' NavigateWait returns after the load, so TextContent can be read without polling.
                V.NavigateWait(Serve("/wait", "waited"))
                Assert.Equal("waited", V.TextContent)
            End Sub)
    End Sub

    <Fact> Sub ErrorPagesShowTheStatus()
        Run(Sub()
                Dim V = NewView(), L As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
                V.Navigate(Root & "none")
                ' On the error page, the status text and the RELOAD button text run together in
                ' TextContent.
                Assert.True(Has(V, "This page has a problem") And Has(V, "404 - NotFoundRELOAD"))
                ' Starting and stopping the listener leaves a port that was free but is now
                ' closed, so the connection is refused.
                L.Start() : L.Stop()
                V.Navigate($"http://127.0.0.1:{CType(L.LocalEndpoint, Net.IPEndPoint).Port}/")
                Assert.True(Has(V, "Cannot contact this site"))
            End Sub)
    End Sub

    <Fact> Sub RequestsAreBlockedAndSchemesServeFolders()
        Run(Sub()
                ' GetTempFileName creates a file, and appending "d" names a new folder beside it.
                Dim V = NewView(), Dir = IO.Directory.CreateDirectory(IO.Path.GetTempFileName & "d").FullName
                IO.File.WriteAllText(Dir & "/a.html", "<script src='b.js'></script>")
                IO.File.WriteAllText(Dir & "/b.js", "document.write(location.protocol)")
                ' Setting c to True blocks the request: here that is any resource ending ".png",
                ' and below it is any navigation whose URL ends "blocked".
                AddHandler V.ResourceRequested, Sub(r As RequestArgs, ByRef c As Boolean) c = r.Url.EndsWith(".png")
                AddHandler V.BeforeNavigate, Sub(s As DOMBase, e As RequestArgs, ByRef c As Boolean) c = e.Url.EndsWith("blocked")
                Load(V, Serve("/req", "<img src='pic.png'>"))
                V.Navigate(Serve("/blocked", "x"))
                ' There is nothing to wait for, so this only pauses for 1 s before checking that
                ' neither request reached the server.
                WaitFor(Function() False, 1000)
                Assert.Empty(Requests.Where(Function(r) r.EndsWith("pic.png") Or r.EndsWith("blocked")))
                Assert.EndsWith("/req", V.Address)
                V.RegisterScheme("test", "local", Dir)
                Load(V, "test://local/a.html")
                ' b.js is loaded from the registered folder and writes location.protocol, which
                ' the assert expects to read "http:".
                Assert.Equal("test://local/a.html http:", V.Address & " " & V.TextContent)
                Load(V, "test://local/none.html")
                ' A missing file under the scheme gives the same 404 error page, headed by the
                ' requested URL.
                Assert.EndsWith("test://local/none.htmlHTTP Status: 404 - NotFoundRELOAD", V.TextContent)
            End Sub)
    End Sub

    <Fact> Sub SignInSendsOrCancels()
        Run(Sub()
                Dim V = NewView(), Title = "", n = 0, T As New Timer With {.Enabled = True}
                AddHandler T.Tick, Sub()
                                       ' Only visible dialogs whose DialogResult is still None are
                                       ' handled, so a dialog that is already closing is not
                                       ' filled twice.
                                       For Each d In Application.OpenForms.OfType(Of AuthDlg).Where(Function(f) f.Visible And f.DialogResult = 0).ToList
                                           ' The passwords depend on n. The first try is "wrong"
                                           ' with OK, so sign-in is asked again. The second is
                                           ' cancelled, so the page shows 401 with n at 2. The
                                           ' next navigation sends "pass" and signs in.
                                           Title = d.Controls("LblTitle").Text : d.Controls("TxtUser").Text = "user" : d.Controls("TxtPass").Text = {"wrong", "", "pass"}(n)
                                           ' Setting DialogResult on the shown dialog closes it.
                                           d.DialogResult = If(n = 1, DialogResult.Cancel, DialogResult.OK) : n += 1
                                       Next
                                   End Sub
                Serve("/auth", "signed in")
                V.Navigate(Root & "auth")
                Assert.True(Has(V, "401"))
                Assert.Equal("2 Sign in to: 127.0.0.1", $"{n} {Title}")
                V.Navigate(Root & "auth")
                Assert.True(Has(V, "signed in"))
                T.Dispose()
            End Sub)
    End Sub

    <Fact> Sub PopupsOpenInTheHandlersViewOrAPopupFrm()
        Run(Sub()
                Dim V = NewView(), Other = NewView(), Closed As Boolean
                ' Only NewTab popups are sent to Other. Any other popup falls back to a PopupFrm.
                AddHandler V.NewWindowRequested, Sub(s As DOMView, ByRef e As NewWindowRequestedArgs) If e.Type = PopupType.NewTab Then e.Browser = Other
                AddHandler Other.BrowserClosing, Sub(r) Closed = True
                Serve("/pop", "<title>Pop</title>popup")
                Load(V, Serve("/opener", "opener"))
                V.ExecuteAsync("window.open('/pop')")
                Assert.True(Has(Other, "popup"))
                ' Exactly one request is expected, so the popup is loaded only in Other and not
                ' also by the opener.
                Assert.Single(Requests, "GET /pop")
                Other.ExecuteAsync("window.close()")
                ' window.close in the popup raises BrowserClosing on the view that holds it.
                Assert.True(WaitFor(Function() Closed))
                V.ExecuteAsync("window.open('/pop','','left=10,top=20,width=300,height=200')")
                Assert.True(WaitFor(Function() Application.OpenForms.OfType(Of PopupFrm).Any(Function(f) f.Text = "Pop")))
                ' The PopupFrm's bounds follow the left, top, width and height features:
                ' (10,20,300,200).
                Assert.Equal(New Rectangle(10, 20, 300, 200), Application.OpenForms.OfType(Of PopupFrm).First.Bounds)
            End Sub)
    End Sub

    <Fact> Sub RightClickRaisesDOMContextMenu()
        Run(Sub()
                Dim V = NewView(), Target = "", Shown As Boolean
                Load(V, Serve("/menu", "<div id=box style='height:500px'>box</div>"))
                V.ContextMenuStrip = New ContextMenuStrip
                V.ContextMenuStrip.Items.Add("Item")
                AddHandler V.ContextMenuStrip.Opened, Sub() Shown = True
                AddHandler V.DOMContextMenu, Sub(s As DOMView, ByRef e As CSContextMenuArgs) Target = e.MouseEvent.target.Evaluate("$0.id")
                ' The MethodInfo comes from Control, yet invoking a virtual method through
                ' reflection runs the browser's override. The right-click at (50,50) lands inside
                ' the 500 px box.
                Dim b = V.Controls.OfType(Of CefSharp.WinForms.ChromiumWebBrowser).First, Click = Sub() GetType(Control).GetMethod("OnMouseUp", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(b, {New MouseEventArgs(MouseButtons.Right, 1, 50, 50, 0)})
                Click()
                Assert.True(WaitFor(Function() Shown And Target = "box"))
                ' With oncontextmenu returning false, the page cancels its menu, so DOMContextMenu
                ' is expected not to fire within 1.5 s.
                V.Evaluate("box.oncontextmenu=function(){return false}") : Target = ""
                Click()
                Assert.False(WaitFor(Function() Target > "", 1500))
            End Sub)
    End Sub

End Class
