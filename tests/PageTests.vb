''' <summary>Loading, HTML text, script, the licence notice, settings.</summary>
Public Class PageTests

    <Fact> Sub LoadPageRaisesEventsAndEndsLoading()
        Run(Sub()
                Dim View = NewView(), Log As New List(Of String), Window As CSWindow = Nothing, Progress As Double
                AddHandler View.DocumentLoading, Sub(s, e) Log.Add("loading")
                AddHandler View.AddressChanged, Sub(s, a) Log.Add("address " & a)
                AddHandler View.TitleChanged, Sub(s, t) Log.Add("title " & t)
                ' Only the highest progress is kept, so the assert checks that 1.0 was reached at
                ' some point, whatever comes later.
                AddHandler View.ProgressChanged, Sub(p) Progress = Math.Max(p, Progress)
                AddHandler View.DocumentComplete, Sub(s, e) Window = e.Window
                Dim Url = Serve("/one", "<title>One</title><p>first page</p>")
                View.ShowProgressBar = True
                Load(View, Url)
                ' The title is awaited last. Loading and address events are only checked for
                ' having been logged by then.
                Assert.True(WaitFor(Function() Log.Contains("title One")))
                Assert.Contains("loading", Log)
                Assert.Contains("address " & Url, Log)
                Assert.NotNull(Window)
                Assert.Equal(1.0, Progress)
                Assert.False(View.IsLoading)
                Assert.Equal(Url, View.Address)
                ' Url is the same address as Address, given as a Uri.
                Assert.Equal(New Uri(Url), View.Url)
            End Sub)
    End Sub

    <Fact> Sub NavigateRoutesSearchTextNewTabAndFiles()
        Run(Sub()
                Dim View = NewView()
                View.SearchUrl = Serve("/search", "<title>Search</title>") & "?q={0}"
                View.NewTabUrl = Serve("/tab", "<title>Tab</title>")
                Load(View, "hello world")
                ' Text that is not an address goes to SearchUrl with {0} replaced by the escaped
                ' text: "hello world" becomes "hello%20world".
                Assert.Equal(View.SearchUrl.Replace("{0}", "hello%20world"), View.Address)
                Load(View, "about:tab")
                ' about:tab is routed to NewTabUrl.
                Assert.Equal(View.NewTabUrl, View.Address)
                ' GetTempFileName creates an empty file. Appending ".html" gives a fresh path
                ' whose extension marks the content as HTML.
                Dim File = IO.Path.GetTempFileName() & ".html"
                IO.File.WriteAllText(File, "<p>from a file</p>")
                Load(View, File)
                Assert.Equal("from a file", View.TextContent)
            End Sub)
    End Sub

    <Fact> Sub LoadHtmlShowsTextAtTheGivenUrl()
        Run(Sub()
                Dim View = NewView(), Done As Boolean
                AddHandler View.DocumentComplete, Sub(s, e) Done = True
                View.LoadHTML("<p>plain text</p>")
                Assert.True(WaitFor(Function() Done))
                Assert.Equal("plain text", View.TextContent)
                Done = False
                ' Although nothing is served at that host, the page shows the given HTML and
                ' Address reports the given URL.
                View.LoadHTML("<p>served text</p>", "http://example.test/page")
                Assert.True(WaitFor(Function() Done))
                Assert.Equal("served text", View.TextContent)
                Assert.Equal("http://example.test/page", View.Address)
            End Sub)
    End Sub

    <Fact> Sub ScriptRunsAndReturnsValues()
        Run(Sub()
                Dim View = NewView(), Console As New List(Of String)
                AddHandler View.ConsoleMessage, Sub(s, m) Console.Add(m)
                Load(View, Serve("/script", "<head><script>function add(a,b){return a+b}</script></head><body><p id=p>text</p></body>"))
                Assert.Equal(42, View.Evaluate("6*7"))
                ' A script error in the view's Evaluate gives Nothing instead of throwing.
                Assert.Null(View.Evaluate("no_such_function()"))
                Assert.Equal(5, View.Evaluate("add", 2, 3))
                ' Evaluate with a function name and arguments calls that function, and the
                ' arguments keep their types: add(2,3) gives 5, while add("a","b") gives "ab".
                Assert.Equal("ab", View.Evaluate("add", "a", "b"))
                ' The task's Result is an object whose own Result holds the value.
                Assert.Equal("text", View.EvaluateAsync("p.textContent").Result.Result)
                View.ExecuteAsync("document.getElementById('p').textContent='changed'")
                Assert.True(WaitFor(Function() View.TextContent = "changed"))
                View.ExecuteAsync("console.log", "hello", 1)
                ' console.log called with "hello" and 1 reaches ConsoleMessage as the single text
                ' "hello 1".
                Assert.True(WaitFor(Function() Console.Contains("hello 1")))
                View.ExecuteOnLoad("document.title='loaded'")
                ' The page is already loaded here, yet the script is still expected to run.
                Assert.True(WaitFor(Function() View.Evaluate("document.title") = "loaded"))
                ' DocumentHTML reflects the live document after the script's change, with
                ' attributes quoted. SourceHTML is expected to match it.
                Assert.Contains("<p id=""p"">changed</p>", View.DocumentHTML)
                Assert.Equal(View.DocumentHTML, View.SourceHTML)
            End Sub)
    End Sub

    <Fact> Sub UnlicencedViewShowsTheNotice()
        Run(Sub()
                ' This view is made directly with New instead of through NewView, and it is
                ' expected to carry the notice label.
                Dim View As New DOMView
                Dim Label = View.Controls.OfType(Of Label).Single(Function(l) l.Text.StartsWith("Unlicenced"))
                ' The notice text ends with the file version of the assembly that holds DOMView.
                Assert.Equal($"Unlicenced DOMView Version: {Diagnostics.FileVersionInfo.GetVersionInfo(GetType(DOMView).Assembly.Location).FileVersion}", Label.Text)
                Assert.Equal(DockStyle.Bottom, Label.Dock)
            End Sub)
    End Sub

    <Fact> Sub DisabledScriptAndImagesStayOff()
        Run(Sub()
                Dim View = NewView(), Title = ""
                AddHandler View.TitleChanged, Sub(s, t) Title = t
                View.ScriptEnabled = False
                View.ImagesEnabled = False
                ' The picture is registered in Pages without Serve. With images off, no request
                ' for it should reach the server log.
                Pages("/pic.png") = "not really a picture"
                Load(View, Serve("/settings", "<title>Off</title><img src='/pic.png'><script>document.title='On'</script>"))
                ' The title stays "Off" because the script that would set "On" does not run.
                Assert.True(WaitFor(Function() Title = "Off"))
                Assert.DoesNotContain("GET /pic.png", Requests)
                Assert.Equal("", View.TextContent)
            End Sub)
    End Sub

End Class
