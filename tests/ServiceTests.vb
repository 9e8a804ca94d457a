''' <summary>The browser services.</summary>
Public Class ServiceTests

    ''' <summary>
    ''' After the two loads only back navigation is possible, so forward history stays empty until
    ''' GoBack runs.
    ''' </summary>
    <Fact> Sub History()
        Run(Sub()
                Dim V = NewView(), A = Serve("/h1", "one")
                Load(V, A) : Load(V, Serve("/h2", "two"))
                Assert.True(V.CanGoBack And Not V.CanGoForward)
                V.GoBack()
                ' Navigation finishes asynchronously, so each wait needs both the page text and
                ' the history flag to change.
                Assert.True(WaitFor(Function() V.TextContent = "one" And V.CanGoForward))
                V.GoForward()
                Assert.True(WaitFor(Function() V.TextContent = "two" And Not V.CanGoForward))
                ' Go(-1) from the second page steps back one entry, so the view lands on A again
                ' with no earlier entry left.
                V.Go(-1)
                Assert.True(WaitFor(Function() V.Address = A And Not V.CanGoBack))
                ' The script changes only the live page. The text returns to 'one' only if Reload
                ' fetches /h1 from the server again instead of keeping the altered page.
                V.ExecuteAsync("document.body.textContent='x'") : V.Reload()
                Assert.True(WaitFor(Function() V.TextContent = "one"))
            End Sub)
    End Sub

    <Fact> Sub Download()
        Run(Sub()
                Dim V = NewView(), Url = Serve("/f.txt", "file")
                Load(V, Serve("/d", ""))
                ' Both download calls return the body directly. 102, 105, 108, 101 are the UTF-8
                ' bytes of 'file', the encoding the host uses for every page.
                Assert.Equal("file", V.DownloadText(Url))
                Assert.Equal({102, 105, 108, 101}, V.DownloadBytes(Url))
                ' For an unserved path the host answers 404 with its fixed body, and DownloadText
                ' is expected to return that body rather than fail.
                Assert.Equal("<title>Missing</title>Not found", V.DownloadText(Root & "none"))
            End Sub)
    End Sub

    <Fact> Sub Cookies()
        Run(Sub()
                Dim V = NewView()
                Load(V, Serve("/c", "<script>document.cookie='a=1; path=/'</script>"))
                Dim c = V.GetCookies("a")
                Assert.Equal({"1", "/", "127.0.0.1"}, {c.Value, c.Path, c.Domain})
            End Sub)
    End Sub

    <Fact> Sub Screenshots()
        Run(Sub()
                Dim V = NewView(), f = IO.Path.GetTempFileName
                Load(V, Serve("/s", "<body style='background:red'>"))
                Dim i As Bitmap = V.GetScreenshot(10, 10, 40, 30)
                ' The region screenshot is 40 by 30. Pixel (5,5) lies on the red body, and a
                ' screenshot with no arguments spans the view's full width.
                Assert.Equal({40, 30, Color.Red.ToArgb, V.Width}, {i.Width, i.Height, i.GetPixel(5, 5).ToArgb, V.GetScreenshot().Width})
                ' The plain And evaluates all three checks, so the full save overwrites the
                ' 20-pixel file after its width has been read.
                Assert.True(V.SaveScreenshot(f, 0, 0, 20, 20) And Image.FromFile(f).Width = 20 And V.SaveScreenshot(f))
            End Sub)
    End Sub

    <Fact> Sub PdfAndPrint()
        Run(Sub()
                ' CreateDirectory returns the existing folder or makes it, so counting spooled
                ' files works before any job has run.
                Dim V = NewView(), f = IO.Path.GetTempFileName, Jobs = Function() IO.Directory.CreateDirectory(CefSharp.Printer.Spool).GetFiles.Length
                Load(V, Serve("/p", "paper"))
                V.PrintToPDF(f)
                Assert.StartsWith("%PDF", IO.File.ReadAllText(f))
                ' The count is taken before printing so that files spooled by earlier runs don't
                ' make the wait pass.
                Dim n = Jobs()
                V.Print()
                Assert.True(WaitFor(Function() Jobs() > n))
            End Sub)
    End Sub

    <Fact> Sub DevTools()
        Run(Sub()
                Dim V = NewView(), F = Function() Application.OpenForms.OfType(Of DevToolsFrm).FirstOrDefault
                V.ShowDevTools() : Load(V, Serve("/dt", ""))
                ' AndAlso stops evaluation when no DevTools form exists yet. The title pattern
                ' ties the DevTools window to the /dt page loaded after it opened, and DevTools
                ' gets a longer timeout.
                Assert.True(WaitFor(Function() F() IsNot Nothing AndAlso CObj(F().Controls(0)).GetMainFrame.EvaluateScriptAsync("document.title").Result.Result Like "DevTools*/dt", 30000))
                V.CloseDevTools()
                ' No wait is used here, so closing must remove the form synchronously.
                Assert.Null(F())
            End Sub)
    End Sub

    <Fact> Sub ZoomAndMute()
        Run(Sub()
                Dim V = NewView(), w As Double
                Load(V, Serve("/z", "<audio></audio>"))
                w = V.Evaluate("innerWidth")
                V.ZoomLevel = 125
                Assert.True(WaitFor(Function() V.ZoomLevel = 125))
                ' At ZoomLevel 125 the page's CSS width is expected to shrink by a factor of about
                ' 1.2.
                Assert.InRange(w / CDbl(V.Evaluate("innerWidth")), 1.19, 1.21)
                V.AudioMuted = True
                ' Muting must reach the page's audio element, not only the view's property.
                Assert.True(WaitFor(Function() V.AudioMuted AndAlso V.Evaluate("document.querySelector('audio').muted")))
                V.AudioMuted = False
                Assert.True(WaitFor(Function() Not V.AudioMuted))
            End Sub)
    End Sub

    <Fact> Sub Edit()
        Run(Sub()
                Dim V = NewView(), Text = Function() V.Evaluate("i.value")
                Load(V, Serve("/e", "<input id=i value='hi you'>"))
                ' The input needs focus for the edit commands to act on it.
                V.ExecuteAsync("i.focus()")
                V.EditSelectAll() : V.EditCut()
                Assert.True(WaitFor(Function() Text() = ""))
                Assert.Equal("hi you", Clipboard.GetText)
                V.EditPaste()
                Assert.True(WaitFor(Function() Text() = "hi you"))
                V.EditSelectAll() : V.EditReplaceWord("ok")
                ' Select all, copy and the first paste leave 'ok'; the second paste appends
                ' another 'ok', giving 'okok'.
                V.EditSelectAll() : V.EditCopy() : V.EditPaste() : V.EditPaste()
                Assert.True(WaitFor(Function() Text() = "okok"))
                ' Only checks that the call completes without throwing.
                V.AddWordToDictionary("ok")
            End Sub)
    End Sub

    <Fact> Sub StatusText()
        Run(Sub()
                ' s starts as '-' so the wait for an empty status can't pass before any event.
                ' Over relies on element ids being reachable as page globals.
                Dim V = NewView(), s = "-", Over = Sub(Id) V.ExecuteAsync(Id & ".dispatchEvent(new MouseEvent('mouseover',{bubbles:true}))")
                AddHandler V.StatusTextChanged, Sub(x, t) s = t
                Load(V, Serve("/st", "<a id=a href='/x'>link</a><p id=p>p"))
                Over("a")
                ' Hovering the link reports its absolute address, so '/x' becomes Root & "x".
                Assert.True(WaitFor(Function() s = Root & "x" And V.StatusText = s))
                Over("p")
                Assert.True(WaitFor(Function() s = ""))
            End Sub)
    End Sub

    <Fact> Sub Terminate()
        Run(Sub()
                Dim A = NewView(), B = NewView()
                ' B's page busies its thread for 90 ms every 100 ms, so B is kept working while
                ' A's renderer is killed.
                Load(A, Serve("/t", "alive")) : Load(B, Serve("/spin", "<script>setInterval('for(t=Date.now();Date.now()-t<90;);',100)</script>alive"))
                A.TerminateRenderProcess()
                Assert.True(WaitFor(Function() A.TextContent = ""))
                ' B's text is read without waiting, so B must be unaffected by A's render process
                ' ending.
                Assert.Equal("alive", B.TextContent)
                B.Parent.Dispose()
            End Sub)
    End Sub

End Class
