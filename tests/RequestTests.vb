Imports System.Reflection

''' <summary>Jobs 3, 4, 15, 19, 20 and 30: requests, error pages, schemes, sign-in, popups, the context menu.</summary>
Public Class RequestTests

    <Fact> Sub NavigateCarriesHeadersAndBody()
        Run(Sub()
                Dim View = NewView()
                View.Navigate(Root & "echo", {"X-Test: yes"}, "a=1")
                Assert.True(WaitFor(Function() View.TextContent = "POST yes a=1"), View.TextContent)
                View.Navigate(Root & "echo", {"X-Test: get"})
                Assert.True(WaitFor(Function() View.TextContent.StartsWith("GET get")), View.TextContent)
                View.NavigateWait(Serve("/wait", "<p>waited</p>"))
                Assert.Equal("waited", View.TextContent)
            End Sub)
    End Sub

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

    <Fact> Sub RequestsAreBlockedAndSchemesServeFolders()
        Run(Sub()
                Dim View = NewView(), Dir = IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath(), "scheme" & Now.Ticks)).FullName, Seen As Boolean
                IO.File.WriteAllText(IO.Path.Combine(Dir, "a.html"), "<script src='js/b.js'></script>")
                IO.Directory.CreateDirectory(IO.Path.Combine(Dir, "js"))
                IO.File.WriteAllText(IO.Path.Combine(Dir, "js", "b.js"), "document.write(location.protocol)")
                AddHandler View.ResourceRequested, Sub(r As RequestArgs, ByRef c As Boolean) c = r.Url.EndsWith("pic.png")
                AddHandler View.BeforeNavigate, Sub(s As DOMBase, e As RequestArgs, ByRef c As Boolean)
                                                    c = e.Url.EndsWith("blocked") : Seen = Seen Or c
                                                End Sub
                Load(View, Serve("/req", "<img src='pic.png'>"))
                View.Navigate(Serve("/blocked", "x"))
                Assert.True(WaitFor(Function() Seen))
                WaitFor(Function() False, 500)
                Assert.DoesNotContain("GET /pic.png", Requests)
                Assert.DoesNotContain("GET /blocked", Requests)
                Assert.EndsWith("/req", View.Address)
                View.RegisterScheme("test", "local", Dir)
                Load(View, "test://local/a.html")
                Assert.Equal("test://local/a.html", View.Address)
                Assert.Equal("http:", View.TextContent)
            End Sub)
    End Sub

    <Fact> Sub SignInSendsOrCancels()
        Run(Sub()
                Dim View = NewView(), Titles As New List(Of String), Answers As New Queue(Of String)({"user:wrong", "", "user:pass"})
                Dim T As New Timer With {.Interval = 100, .Enabled = True}
                AddHandler T.Tick, Sub()
                                       For Each d In Application.OpenForms.OfType(Of AuthDlg).Where(Function(f) f.Visible And f.DialogResult = DialogResult.None).ToList
                                           Titles.Add(d.Controls("LblTitle").Text)
                                           Dim a = Answers.Dequeue.Split(":"c)
                                           If a.Length = 2 Then d.Controls("TxtUser").Text = a(0) : d.Controls("TxtPass").Text = a(1)
                                           d.DialogResult = If(a.Length = 2, DialogResult.OK, DialogResult.Cancel)
                                       Next
                                   End Sub
                Serve("/auth", "signed in")
                View.Navigate(Root & "auth")
                Assert.True(WaitFor(Function() View.TextContent.Contains("401")), View.TextContent)
                Assert.Equal({"Sign in to: 127.0.0.1", "Sign in to: 127.0.0.1"}, Titles)
                View.Navigate(Root & "auth")
                Assert.True(WaitFor(Function() View.TextContent = "signed in"), View.TextContent)
                T.Dispose()
            End Sub)
    End Sub

    <Fact> Sub PopupsOpenInTheHandlersViewOrAPopupFrm()
        Run(Sub()
                Dim View = NewView(), Other = NewView(), Closed As Boolean, Kinds As New List(Of PopupType)
                AddHandler View.NewWindowRequested, Sub(s As DOMView, ByRef e As NewWindowRequestedArgs)
                                                        Kinds.Add(e.Type)
                                                        If e.Type = PopupType.NewTab Then e.Browser = Other
                                                    End Sub
                AddHandler Other.BrowserClosing, Sub(r) Closed = True
                Dim Url = Serve("/pop", "<title>Pop</title>popup")
                Load(View, Serve("/opener", "opener"))
                View.ExecuteAsync("window.open('/pop')")
                Assert.True(WaitFor(Function() Other.TextContent = "popup"), Other.Address)
                Assert.Equal(Url, Other.Address)
                Other.ExecuteAsync("window.close()")
                Assert.True(WaitFor(Function() Closed))
                View.ExecuteAsync("window.open('/pop','','left=10,top=20,width=300,height=200')")
                Assert.True(WaitFor(Function() Application.OpenForms.OfType(Of PopupFrm).Any(Function(f) f.Text = "Pop")))
                Dim Frm = Application.OpenForms.OfType(Of PopupFrm).First
                Assert.Equal(New Rectangle(10, 20, 300, 200), Frm.Bounds)
                Assert.Equal("NewTab NewPopup", String.Join(" ", Kinds))
                Frm.DomView.ExecuteAsync("window.close()")
                Assert.True(WaitFor(Function() Frm.IsDisposed))
            End Sub)
    End Sub

    <Fact> Sub RightClickRaisesDOMContextMenu()
        Run(Sub()
                Dim View = NewView(), Target As String = "", Shown As Integer, Cancel As Boolean
                Load(View, Serve("/menu", "<div id=box style='height:500px'>box</div>"))
                View.ContextMenuStrip = New ContextMenuStrip
                View.ContextMenuStrip.Items.Add("Item")
                AddHandler View.ContextMenuStrip.Opened, Sub() Shown += 1
                AddHandler View.DOMContextMenu, Sub(s As DOMView, ByRef e As CSContextMenuArgs)
                                                    Target = e.MouseEvent.target.Evaluate("$0.id") : e.Cancel = Cancel
                                                End Sub
                Dim b = View.Controls.OfType(Of CefSharp.WinForms.ChromiumWebBrowser).First
                Dim Click = Sub() GetType(Control).GetMethod("OnMouseUp", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(b, {New MouseEventArgs(MouseButtons.Right, 1, 50, 50, 0)})
                Click()
                Assert.True(WaitFor(Function() Shown = 1), Target)
                Assert.Equal("box", Target)
                View.ContextMenuStrip.Hide() : Cancel = True : Target = ""
                Click()
                Assert.True(WaitFor(Function() Target = "box"))
                WaitFor(Function() False, 300)
                Assert.Equal(1, Shown)
            End Sub)
    End Sub

End Class
