Imports System.Reflection

''' <summary>Jobs 16, 17, 18, 21, 23, 24 and 26: keys, find, page dialogs, downloads, security status, favicon, address list.</summary>
Public Class ViewTests

    ''' <summary>A key typed into the view's control, as WinForms hands it on: down, the character, up.</summary>
    Private Sub Key(View As DOMView, k As Keys, Optional c As String = "")
        Dim b = View.Controls.OfType(Of CefSharp.WinForms.ChromiumWebBrowser).First
        Dim m = Sub(n As String, a As EventArgs) GetType(Control).GetMethod(n, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(b, {a})
        m("OnKeyDown", New KeyEventArgs(k))
        If c > "" Then m("OnKeyPress", New KeyPressEventArgs(c))
        m("OnKeyUp", New KeyEventArgs(k))
    End Sub

    Private Function Item(o As Object, Name As String) As Object
        Return o.GetType.GetProperty(Name, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(o)
    End Function

    <Fact> Sub KeysPassHandlersShortcutsAndPage()
        Run(Sub()
                Dim View = NewView(), Log As New List(Of String), Bar = View.SearchBar
                Load(View, Serve("/keys", "<input id=i autofocus><p>x x x</p>"))
                AddHandler View.DOMKeyPreview, Sub(s, ByRef e) Log.Add($"{e.Keycode}{e.Shift}{e.Ctrl}")
                AddHandler View.DOMKeyEvent, Sub(s, ByRef e) e.Cancel = e.Keycode = Keys.B Or e.Keycode = AscW("b")
                Key(View, Keys.A Or Keys.Shift, "A") : Key(View, Keys.B, "b") : Key(View, Keys.C, "c")
                Assert.True(WaitFor(Function() View.Evaluate("i.value") = "Ac"))
                Assert.Contains("65TrueFalse", Log)
                Key(View, Keys.F Or Keys.Control)
                Assert.True(WaitFor(Function() Bar.Visible))
                Assert.Contains("70FalseTrue", Log)
                View.Find("x", False)
                Assert.True(WaitFor(Function() Bar.Items("LblCount").Text = "1\3"))
                Key(View, Keys.F3)
                Assert.True(WaitFor(Function() Bar.Items("LblCount").Text = "2\3"))
                Key(View, Keys.F3 Or Keys.Shift) : Key(View, Keys.F3 Or Keys.Shift)
                Assert.True(WaitFor(Function() Bar.Items("LblCount").Text = "3\3"))
            End Sub)
    End Sub

    <Fact> Sub FindCountsAndSelectsMatches()
        Run(Sub()
                Dim View = NewView(), Bar = View.SearchBar, Updated = ""
                AddHandler View.FindUpdated, Sub(c, i) Updated = $"{i}\{c}"
                Load(View, Serve("/find", "<p>Cat cat CAT dog</p>"))
                View.ShowSearch()
                Bar.Items("TxtFind").Text = "cat"
                Assert.True(WaitFor(Function() Bar.Items("LblCount").Text = "1\3"))
                Assert.Equal("Cat", View.Evaluate("getSelection().toString()"))
                View.FindPrevious()
                Assert.True(WaitFor(Function() Bar.Items("LblCount").Text = "3\3"))
                Assert.Equal("CAT", View.Evaluate("getSelection().toString()"))
                Bar.Items("TxtFind").Text = ""
                Assert.Equal("0\0", Bar.Items("LblCount").Text)
                Assert.True(WaitFor(Function() View.Evaluate("getSelection().toString()") = ""))
                View.HideSearch()
                View.Find("CAT", True)
                Assert.True(WaitFor(Function() Updated = "1\1"))
            End Sub)
    End Sub

    <Fact> Sub DialogsGetTheHandlersOrTheViewsAnswer()
        Run(Sub()
                Dim View = NewView(), Title = "", Answer = ReturnStatus.True
                AddHandler View.TitleChanged, Sub(s, t) Title = t
                AddHandler View.DialogOpening, Sub(s, ByRef e)
                                                   e.Status = Answer : e.Response = e.Message & " host"
                                               End Sub
                Load(View, Serve("/dialogs", "<p>dialogs</p>"))
                View.ExecuteAsync("document.title=prompt('from','d')")
                Assert.True(WaitFor(Function() Title = "from host"))
                Answer = ReturnStatus.False
                View.ExecuteAsync("document.title=confirm('sure')+'!'")
                Assert.True(WaitFor(Function() Title = "false!"))
                Answer = ReturnStatus.UseDefault
                Dim Tm As New Timer With {.Interval = 200, .Enabled = True}
                AddHandler Tm.Tick, Sub()
                                       For Each f In Application.OpenForms.OfType(Of PromptDlg).ToList
                                           f.Controls("TxtResult").Text = $"{Item(f, "LblMessage").Text} typed" : f.AcceptButton.PerformClick()
                                       Next
                                   End Sub
                View.ExecuteAsync("document.title=prompt('in dialog','')")
                Assert.True(WaitFor(Function() Title = "in dialog typed"))
                Tm.Dispose()
            End Sub)
    End Sub

    <Fact> Sub DownloadsAreSavedOrCancelled()
        Run(Sub()
                Dim View = NewView(), Bar As New DownloadBar With {.DownloadFolder = IO.Path.Combine(IO.Path.GetTempPath, IO.Path.GetRandomFileName)}
                View.Parent.Controls.Add(Bar) : View.DownloadBar = Bar
                Pages("/dl.txt") = "file body"
                Load(View, Serve("/dl", "<a href='/dl.txt' download='data.txt'>get</a>"))
                View.ExecuteAsync("document.querySelector('a').click()")
                Assert.True(WaitFor(Function() Bar.Items("LblFile").Text = "data.txt saved"))
                Assert.Equal("file body", IO.File.ReadAllText(IO.Path.Combine(Bar.DownloadFolder, "data.txt")))
                Assert.Equal(100, CType(Bar.Items("Progress"), ToolStripProgressBar).Value)
                Dim L As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0), c As Net.Sockets.TcpClient = Nothing
                L.Start()
                Task.Run(Sub()
                             c = L.AcceptTcpClient
                             Dim b = Text.Encoding.ASCII.GetBytes($"HTTP/1.1 200 OK{vbCrLf}Content-Type: application/zip{vbCrLf}Content-Length: 9999{vbCrLf}Content-Disposition: attachment; filename=slow.txt{vbCrLf}{vbCrLf}".PadRight(999))
                             c.GetStream.Write(b, 0, b.Length)
                         End Sub)
                View.Navigate($"http://127.0.0.1:{CType(L.LocalEndpoint, Net.IPEndPoint).Port}/slow")
                Assert.True(WaitFor(Function() Bar.Items("LblFile").Text Like "slow.txt *%"))
                Bar.Items("BtnCancel").PerformClick()
                Assert.True(WaitFor(Function() Bar.Items("LblFile").Text = "slow.txt cancelled"))
                Assert.False(IO.File.Exists(IO.Path.Combine(Bar.DownloadFolder, "slow.txt")))
                c.Close() : L.Stop()
            End Sub)
    End Sub

    <Fact> Sub SecurityStatusFollowsThePage()
        Run(Sub()
                Dim View = NewView(), Changed As New List(Of PageContentStatus)
                AddHandler View.ContentStatusChanged, Sub(s, p) Changed.Add(p)
                Load(View, Serve("/plain", "<p>plain</p>"))
                Assert.True(WaitFor(Function() Changed.Contains(PageContentStatus.Insecure)))
                View.ShowStatusMenu()
                Assert.Equal("This page content is not secure", Item(View, "MenStatus").Text)
                Assert.False(Item(View, "MenCertificate").Enabled)
                View.LoadHTML("<p>secure</p>", "https://secure.test/")
                Assert.True(WaitFor(Function() Changed.Contains(PageContentStatus.Secure)))
                View.ShowStatusMenu()
                Assert.Equal("This page content is secure", Item(View, "MenStatus").Text)
            End Sub)
    End Sub

    <Fact> Sub FaviconIsShownAndCached()
        Run(Sub()
                Dim View = NewView(), Changed As Boolean, Png As New IO.MemoryStream
                AddHandler View.FaviconChanged, Sub() Changed = True
                Using b As New Bitmap(16, 16), g = Graphics.FromImage(b)
                    g.Clear(Color.Red) : b.Save(Png, Imaging.ImageFormat.Png)
                End Using
                Dim Url = Serve("/icon", $"<title>Icon</title><link rel='shortcut icon' href='data:image/png;base64,{Convert.ToBase64String(Png.ToArray)}'>")
                Load(View, Url)
                Dim Red = Function(i As Image) CType(i, Bitmap).GetPixel(12, 12).ToArgb = Color.Red.ToArgb
                Assert.True(WaitFor(Function() Changed And Red(View.FavImage)))
                Assert.Equal(24, View.FavIcon.Width)
                Assert.True(Red(GetCachedFavicon(Url)))
            End Sub)
    End Sub

    <Fact> Sub AddressListKeepsTitledPagesButNotSearches()
        Run(Sub()
                Dim View = NewView(), A = Serve("/alpha", "<title>Alpha</title>"), B = Serve("/beta", "<title>Beta</title>")
                View.SearchUrl = Serve("/search", "<title>Results</title>") & "?q={0}"
                Load(View, B) : Load(View, A) : Load(View, B) : Load(View, "two words")
                Dim Mine = AutoUrlList.Where(Function(i) i.Url = A Or i.Url = B).ToList
                Assert.Equal({"Alpha", "Beta"}, Mine.Select(Function(i) i.Title))
                Assert.Equal($"{A}~alpha", Mine(0).Search)
                Assert.NotNull(Mine(0).Icon)
                Assert.DoesNotContain(AutoUrlList, Function(i) i.Url.Contains("search"))
                Assert.Equal(AutoUrlList.Select(Function(i) i.Url).OrderBy(Function(u) u, StringComparer.Ordinal), AutoUrlList.Select(Function(i) i.Url))
            End Sub)
    End Sub

End Class
