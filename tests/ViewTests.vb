Imports System.Reflection

''' <summary>The view's own UI.</summary>
Public Class ViewTests

    ''' <summary>A hidden method (called with a) or property.</summary>
    Private Function Hidden(o As Object, Name As String, ParamArray a() As Object) As Object
        ' A method is looked up on Control, so protected On* methods run the browser's overrides.
        ' A property is looked up on the object's own type. Any non-zero argument count counts as
        ' true.
        Dim f = BindingFlags.NonPublic Or BindingFlags.Instance
        Return If(a.Length, GetType(Control).GetMethod(Name, f).Invoke(o, a), o.GetType.GetProperty(Name, f).GetValue(o))
    End Function

    ''' <summary>A key as WinForms hands it to the view's control.</summary>
    Private Sub Key(V As DOMView, k As Keys, Optional c As String = "")
        Dim b = V.Controls.OfType(Of CefSharp.WinForms.ChromiumWebBrowser).First
        Hidden(b, "OnKeyDown", New KeyEventArgs(k))
        ' Only a non-empty character sends KeyPress, so shortcuts like Ctrl+F send only KeyDown
        ' and KeyUp.
        If c > "" Then Hidden(b, "OnKeyPress", New KeyPressEventArgs(c))
        Hidden(b, "OnKeyUp", New KeyEventArgs(k))
    End Sub

    Private Function Count(V As DOMView) As String
        ' The label reads as 'current\total', for example '1\3'.
        Return V.SearchBar.Items("LblCount").Text
    End Function

    <Fact> Sub KeysPassHandlersAndShortcuts()
        Run(Sub()
                Dim V = NewView(), Log = ""
                Load(V, Serve("/keys", "<input id=i autofocus onkeydown='k+=event.key+event.code'>x x x<script>k=''</script>"))
                AddHandler V.DOMKeyPreview, Sub(s, ByRef e) Log &= $"{e.Keycode}{e.Shift}{e.Ctrl} "
                ' Cancels the B key (66) and its 'b' character (98), so b reaches neither the
                ' input nor the page.
                AddHandler V.DOMKeyEvent, Sub(s, ByRef e) e.Cancel = e.Keycode = 66 Or e.Keycode = 98
                Key(V, Keys.A Or Keys.Shift, "A") : Key(V, Keys.B, "b") : Key(V, Keys.C, "c") : Key(V, Keys.F Or Keys.Control)
                Assert.True(WaitFor(Function() V.SearchBar.Visible))
                ' The input and the page's log both lack b. The log also has no entry for Ctrl+F,
                ' which the view takes as its search shortcut.
                Assert.Equal("Ac", V.Evaluate("i.value"))
                Assert.Equal("AKeyAcKeyC", V.Evaluate("k"))
                ' Shift+A is previewed as code 65 with Shift True and Ctrl False.
                Assert.Contains("65TrueFalse", Log)
                ' From the first of the three x matches, Shift+F3 wraps back to the third, and F3
                ' then wraps forward to the first.
                V.Find("x", False) : Key(V, Keys.F3 Or Keys.Shift)
                Assert.True(WaitFor(Function() Count(V) = "3\3"))
                Key(V, Keys.F3)
                Assert.True(WaitFor(Function() Count(V) = "1\3"))
                V.Parent.Dispose() ' a shown bar left to Mono's finalizers can crash the exit
            End Sub)
    End Sub

    <Fact> Sub FindSelectsAndCounts()
        Run(Sub()
                ' A state matches only when both the bar's count and the page's selected text
                ' agree.
                Dim V = NewView(), Upd = "", Sel = Function(c) Count(V) = c(0) And V.Evaluate("getSelection()+''") = c(1)
                AddHandler V.FindUpdated, Sub(c, i) Upd = $"{i}\{c}"
                Load(V, Serve("/find", "Cat cat CAT dog"))
                V.ShowSearch()
                V.SearchBar.Items("TxtFind").Text = "cat"
                ' Setting the box text starts a search without pressing Enter. Three matches
                ' across cases means the search ignores case here.
                Assert.True(WaitFor(Function() Sel({"1\3", "Cat"})))
                V.FindPrevious()
                Assert.True(WaitFor(Function() Sel({"3\3", "CAT"})))
                V.SearchBar.Items("TxtFind").Text = ""
                ' Clearing the box resets the count synchronously, so no wait is needed.
                Assert.Equal("0\0", Count(V))
                V.HideSearch() : V.Find("CAT", True)
                ' With True, only the upper-case word matches, so FindUpdated reports index 1 of
                ' 1.
                Assert.True(WaitFor(Function() Upd = "1\1"))
                V.Parent.Dispose()
            End Sub)
    End Sub

    <Fact> Sub DialogsGetTheHandlersOrTheViewsAnswer()
        Run(Sub()
                ' The timer clicks OK on any prompt the view opens itself, so the default case
                ' can't block.
                Dim V = NewView(), Title = "", Answer = 0, Tm As New Timer With {.Enabled = True}
                AddHandler V.TitleChanged, Sub(s, t) Title = t
                ' The handler replaces the arguments, answering with the current status and the
                ' message followed by '!'.
                AddHandler V.DialogOpening, Sub(s, ByRef e) e = New CSDialogOpeningArgs With {.Status = Answer, .Response = e.Message & "!"}
                AddHandler Tm.Tick, Sub() Application.OpenForms.OfType(Of PromptDlg).ToList.ForEach(Sub(f) f.AcceptButton.PerformClick())
                Load(V, Serve("/dialogs", "<p>x"))
                For Each a In {ReturnStatus.True, ReturnStatus.False, ReturnStatus.UseDefault}
                    Answer = a : V.ExecuteAsync($"document.title=prompt('{a}','{a}?')")
                    ' The expected title is picked by the enum's value, which needs UseDefault,
                    ' True and False to be 0, 1 and 2. True returns the handler's text, False
                    ' cancels (null), and UseDefault accepts the view's own prompt with its
                    ' default text.
                    Assert.True(WaitFor(Function() Title = {"UseDefault?", "True!", "null"}(a)))
                Next
                Tm.Dispose()
            End Sub)
    End Sub

    <Fact> Sub DownloadsAreSavedOrCancelled()
        Run(Sub()
                ' Appending 'd' to a fresh temp file name gives a folder path that doesn't exist
                ' yet.
                Dim V = NewView(), Bar As New DownloadBar With {.DownloadFolder = IO.Path.GetTempFileName & "d"}, L As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0), S
                Dim Label = Function() Bar.Items("LblFile").Text
                V.Parent.Controls.Add(Bar) : V.DownloadBar = Bar
                ' The link downloads the page itself, so the saved file must equal the served
                ' HTML.
                Load(V, Serve("/dl", "<a href=/dl download=data.txt>"))
                V.ExecuteAsync("document.querySelector('a').click()")
                Assert.True(WaitFor(Function() Label() = "data.txt saved"))
                Assert.Equal(Pages("/dl"), IO.File.ReadAllText(Bar.DownloadFolder & "/data.txt"))
                Assert.False(Bar.InvokeRequired)
                L.Start() : S = L.AcceptSocketAsync
                ' Sends headers and padding with no length and never closes the socket, so the
                ' download stays in progress until it is cancelled.
                Task.Run(Sub() S.Result.Send(Text.Encoding.ASCII.GetBytes($"HTTP/1.1 200 OK{vbLf}Content-Type: a/b{vbLf}Content-Disposition: attachment; filename=slow{vbLf}{vbLf}".PadRight(999))))
                V.Navigate($"http://{L.LocalEndpoint}/")
                Assert.True(WaitFor(Function() Label() Like "slow *%"))
                Bar.Items("BtnCancel").PerformClick()
                Assert.True(WaitFor(Function() Label() = "slow cancelled"))
                ' Cancelling must leave no partial file behind.
                Assert.False(IO.File.Exists(Bar.DownloadFolder & "/slow"))
                L.Stop() : V.Parent.Dispose()
            End Sub)
    End Sub

    <Fact> Sub SecurityStatusFollowsThePage()
        Run(Sub()
                Dim V = NewView(), Changed As New List(Of PageContentStatus), Menu = Function() Hidden(V, "MenStatus").Text
                AddHandler V.ContentStatusChanged, Sub(s, p) Changed.Add(p)
                Load(V, Serve("/plain", ""))
                Assert.True(WaitFor(Function() Changed.Contains(PageContentStatus.Insecure)))
                V.ShowStatusMenu()
                Assert.Equal("This page content is not secure", Menu())
                ' The certificate item stays disabled for a plain-HTTP page.
                Assert.False(Hidden(V, "MenCertificate").Enabled)
                ' An https base address is enough for the empty page to be reported as secure.
                V.LoadHTML("", "https://secure.test/")
                Assert.True(WaitFor(Function() Changed.Contains(PageContentStatus.Secure)))
                V.ShowStatusMenu()
                Assert.Equal("This page content is secure", Menu())
                ' An HTTP frame inside the https page turns the status to Mixed.
                V.ExecuteAsync($"document.body.innerHTML='<iframe src={Root}>'")
                Assert.True(WaitFor(Function() V.ContentStatus = PageContentStatus.Mixed))
                ' Nothing listens on port 1, so the https load fails and the status is expected to
                ' fall back to Insecure.
                Changed.Clear() : V.Navigate("https://127.0.0.1:1/")
                Assert.True(WaitFor(Function() Changed.Contains(PageContentStatus.Insecure)))
            End Sub)
    End Sub

    <Fact> Sub FaviconIsShownAndCached()
        Run(Sub()
                Dim V = NewView(), Url = Serve("/icon", "<link rel='shortcut icon' href=data:,iVBORw0KGgoAAAANSUhEUgAAAAEAAAABCAIAAACQd1PeAAAADElEQVR4nGP4z8AAAAMBAQDJ/pLvAAAAAElFTkSuQmCC>")
                Dim Red = Function(i As Bitmap) i.GetPixel(9, 9).R > 200 And i.GetPixel(9, 9).G = 0
                ' A blank bitmap is cached first, so the later red check shows that the page's
                ' icon replaced the cached entry.
                SaveCache(New Bitmap(1, 1), Url)
                Load(V, Url)
                Assert.True(WaitFor(Function() Red(V.FavImage)))
                ' Red is checked at pixel (9,9), so the shown icon is scaled to 24 pixels wide.
                Assert.Equal(24, V.FavIcon.Width)
                Assert.True(Red(GetCachedFavicon(Url)))
            End Sub)
    End Sub

    <Fact> Sub AddressListKeepsTitledPagesButNotSearches()
        Run(Sub()
                Dim V = NewView(), A = Serve("/alpha", "<title>Alpha</title>"), B = Serve("/beta", "<title>Beta</title>")
                V.SearchUrl = Serve("/search", "<title>Results</title>") & "?q={0}"
                ' The last load is free text, which goes to SearchUrl with the words filling {0}.
                Load(V, B) : Load(V, A) : Load(V, B) : Load(V, "two words")
                Dim Mine = AutoUrlList.Where(Function(i) i.Url = A Or i.Url = B).ToList
                ' B was loaded twice but appears once, and the entries come in URL order.
                Assert.Equal({"Alpha", "Beta"}, Mine.Select(Function(i) i.Title))
                ' The search key joins the address with the lower-cased title after a '~'.
                Assert.Equal($"{A}~alpha", Mine(0).Search)
                Assert.DoesNotContain(AutoUrlList, Function(i) i.Url.Contains("search"))
                ' The whole list is kept sorted by ordinal URL order.
                Assert.Equal(AutoUrlList.OrderBy(Function(i) i.Url, StringComparer.Ordinal), AutoUrlList)
            End Sub)
    End Sub

End Class
