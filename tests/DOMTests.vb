''' <summary>Fetch, the page object model, page events, objects and messages.</summary>
Public Class DOMTests

    ''' <summary>
    ''' A plain .NET object handed to the page. The page calls its Add as calc.add(2,3) and gets a
    ''' promise for 5.
    ''' </summary>
    Public Class Calculator
        Public Function Add(A As Integer, B As Integer) As Integer
            Return A + B
        End Function
    End Class

    <Fact> Sub FetchGivesTextDataAndBytes()
        Run(Sub()
                Dim View = NewView()
                Load(View, Serve("/fetch", "<p>fetch</p>"))
                ' The echo page is expected to answer with the method, the X-Test header value and
                ' the body: "POST yes body".
                Assert.Equal("POST yes body", View.FetchText(Root & "echo", "POST", {"X-Test: yes"}, "body"))
                Dim Data = View.FetchDataUrl(Root & "echo", "PUT", Nothing, "x")
                Assert.StartsWith("data:text/html", Data)
                ' With no headers, the header value is empty, so PUT with body "x" reads "PUT",
                ' then two spaces, then "x".
                Assert.Equal("PUT  x", Text.Encoding.UTF8.GetString(View.FetchBytes(Root & "echo", "PUT", Nothing, "x")))
                ' A missing page gives an empty string, not an error page's text.
                Assert.Equal("", View.FetchText(Root & "missing"))
                ' Port 0 lets the system pick a free port. The listener accepts connections but
                ' never answers, so only the 500 ms TimeOut can end the fetch.
                Dim Silent As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0), Started = Now
                Silent.Start()
                Assert.Equal("", View.FetchText($"http://127.0.0.1:{CType(Silent.LocalEndpoint, Net.IPEndPoint).Port}/", TimeOut:=500))
                ' The fetch must give up well within 3 s, so a stalled server cannot hang the
                ' caller.
                Assert.True((Now - Started).TotalMilliseconds < 3000)
                Dim Off = NewView()
                Off.ScriptEnabled = False
                Load(Off, Serve("/off", "<p>off</p>"))
                ' A view with script disabled gives an empty string from FetchText.
                Assert.Equal("", Off.FetchText(Root & "echo"))
                Silent.Stop()
            End Sub)
    End Sub

    <Fact> Sub FramesAndElementProxies()
        Run(Sub()
                Dim View = NewView(), Loading As CSWindow = Nothing, Complete As CSWindow = Nothing
                AddHandler View.FrameLoading, Sub(s, e) Loading = e.Window
                AddHandler View.FrameComplete, Sub(s, e) Complete = e.Window
                Serve("/child", "<form><input name=user value=old></form>")
                Load(View, Serve("/parent", "<p id=top>top</p><iframe src='/child'></iframe>"))
                Assert.True(WaitFor(Function() Complete IsNot Nothing))
                ' Loading and complete events for the iframe hand over the very same CSWindow
                ' object, and it is also the one entry in frames.
                Assert.Same(Loading, Complete)
                Assert.Same(Complete, View.window.frames.Single)
                Dim p = View.document.querySelector("#top")
                ' In an element's Evaluate, the script refers to that element as $0.
                Assert.Equal("top", p.Evaluate("$0.textContent"))
                ' Proxies from different selectors compare equal when they point at the same page
                ' element.
                Assert.True(p.Equals(View.document.querySelector("p")))
                ' A script error inside an element's Evaluate throws InvalidOperationException,
                ' unlike the view's Evaluate, which gives Nothing.
                Assert.Throws(Of InvalidOperationException)(Function() p.Evaluate("$0.no.such"))
                Dim Input = Utilities.CSInput(Complete.document.querySelector("input"))
                Assert.Equal({"old", "user", "text"}, {Input.value, Input.name, Input.type})
                Input.value = "new"
                ' Setting the proxy's value writes through to the live input in the child frame.
                Assert.Equal("new", Complete.document.querySelector("[name=user]").Evaluate("$0.value"))
                Assert.IsType(Of CSForm)(Input.form)
            End Sub)
    End Sub

    <Fact> Sub PageEventsReachTheHost()
        Run(Sub()
                Dim View = NewView(), Log As New List(Of String)
                ' AddInputListener is set before loading, so input events reach DOMChangeEvent as
                ' "input box".
                View.AddInputListener = True
                AddHandler View.DOMContentLoaded, Sub(s) Log.Add("content")
                AddHandler View.DocumentUpdated, Sub(s) Log.Add("updated")
                AddHandler View.DOMChangeEvent, Sub(s, ByRef e) Log.Add(e.Type & " " & e.ChangeEvent.target.Evaluate("$0.id"))
                AddHandler View.DOMActivated, Sub(s) Log.Add("activated")
                Load(View, Serve("/events", "<input id=box><div id=list></div><iframe src=/none></iframe>"))
                Assert.True(WaitFor(Function() Log.Contains("content")))
                View.StartMonitor("#list", 100)
                ' Both appends run in one script. The count below expects them to give a single
                ' "updated".
                View.ExecuteAsync("list.append('a');list.append('b')")
                Assert.True(WaitFor(Function() Log.Contains("updated")))
                View.ExecuteAsync("box.dispatchEvent(new Event('input',{bubbles:true}));window.dispatchEvent(new Event('focus'))")
                Assert.True(WaitFor(Function() Log.Contains("activated") And Log.Contains("input box")))
                View.StopMonitor()
                View.ExecuteAsync("list.append('c')")
                ' The sleep and DoEvents let any late event arrive before counting.
                Threading.Thread.Sleep(300) : Application.DoEvents()
                ' Each name is expected once: after StopMonitor the third append gives no
                ' "updated", and the iframe's load adds no second "content".
                Assert.Equal({1, 1}, {"updated", "content"}.Select(Function(n) Log.Where(Function(l) l = n).Count))
            End Sub)
    End Sub

    <Fact> Sub CancelledClickDoesNotReachThePage()
        Run(Sub()
                Dim View = NewView(), Log As New List(Of String), Cancel As Boolean
                AddHandler View.DOMMouseEvent, Sub(s, ByRef e)
                                                   ' Each event is logged as type, After flag and
                                                   ' target id. Cancel comes from the flag the test
                                                   ' sets.
                                                   Log.Add($"{e.Type} {e.After} {e.MouseEvent.target.Evaluate("$0.id")}")
                                                   e.Cancel = Cancel
                                               End Sub
                ' The button is fixed at the top-left and is 90 by 40, so the point (20,20) lands
                ' on it. Each click that reaches the page raises the title by one.
                Load(View, Serve("/click", "<button id=b style='position:fixed;left:0;top:0;width:90px;height:40px' onclick='document.title=++n'>b</button><script>n=0</script>"))
                Dim Browser = View.Controls.OfType(Of CefSharp.WinForms.ChromiumWebBrowser).Single
                Dim Click = Sub()
                                For Each m In {"OnMouseDown", "OnMouseUp"}
                                    ' The browser's non-public OnMouseDown and OnMouseUp are
                                    ' invoked by reflection at (20,20) to stand in for a real
                                    ' click.
                                    Browser.GetType.GetMethod(m, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(Browser, {New MouseEventArgs(MouseButtons.Left, 1, 20, 20, 0)})
                                Next
                            End Sub
                Click()
                Assert.True(WaitFor(Function() Log.Contains("click True b")))
                Assert.Equal("1", View.Evaluate("document.title"))
                Cancel = True
                Click()
                Assert.True(WaitFor(Function() Log.Count = 3))
                Threading.Thread.Sleep(300) : Application.DoEvents()
                Assert.Equal("1", View.Evaluate("document.title"))
                ' An uncancelled click gives a before event (After False) and an after event
                ' (After True). A cancelled one stops after the before event, so the title stays
                ' "1".
                Assert.Equal({"click False b", "click True b", "click False b"}, Log)
            End Sub)
    End Sub

    <Fact> Sub ObjectsAndMessagesReachThePage()
        Run(Sub()
                Dim View = NewView(), Changes As New List(Of String)
                ' The handler gets a flag and a name: "True calc" when the object is added and
                ' "False calc" when it is removed.
                AddHandler View.JavascriptObjectChange, Sub(s, b, n) Changes.Add($"{b} {n}")
                ' The host's Response becomes the value that DOM.Message resolves with in the
                ' page.
                AddHandler View.JavascriptMessage, Sub(s, ByRef e) e.Response = "pong:" & e.Message
                Load(View, Serve("/objects", "<p>objects</p>"))
                View("calc") = New Calculator
                Assert.True(WaitFor(Function() Changes.Contains("True calc")))
                View.ExecuteAsync("calc.add(2,3).then(function(v){document.title=v})")
                Assert.True(WaitFor(Function() View.Evaluate("document.title") = "5"))
                View.ExecuteAsync("DOM.Message('ping').then(function(r){document.title=r})")
                Assert.True(WaitFor(Function() View.Evaluate("document.title") = "pong:ping"))
                ' Assigning Nothing through the indexer removes the object, so the page no longer
                ' sees calc.
                View("calc") = Nothing
                Assert.True(WaitFor(Function() Changes.Contains("False calc")))
                Assert.Equal("undefined", View.Evaluate("typeof calc"))
            End Sub)
    End Sub

End Class
