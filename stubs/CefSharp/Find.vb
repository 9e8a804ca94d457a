' Stand-in for CEF's find in page: the page's window.find selects a match, a count of its text gives
' the number; the FindHandler gets the result on the CEF thread.
Namespace CefSharp.WinForms

    Partial Public Class ChromiumWebBrowser

        Private FindKey As String = "", FindIndex As Integer

        Public Sub Find(searchText As String, forward As Boolean, matchCase As Boolean, findNext As Boolean)
            Cdp.Instance.Post(
                Sub()
                    Dim First = FindKey <> matchCase & searchText, j = Cdp.Json
                    FindKey = matchCase & searchText
                    Dim r = Call_("Runtime.evaluate", New With {.returnByValue = True, .expression = $"(function(t,c,x,n,i){{if({j.Serialize(First)})getSelection().removeAllRanges();" &
                        $"if(!c){{x=x.toLowerCase();t=t.toLowerCase()}}while(t&&(i=x.indexOf(t,i+1))>=0)n++;if(n)find(t,c,{j.Serialize(Not forward)},true);return n}})" &
                        $"({j.Serialize(searchText)},{j.Serialize(matchCase)},document.body.innerText,0,-1)"})
                    Dim n = If(r?("result")("value"), 0)
                    FindIndex = If(n = 0, 0, If(First, 1, (FindIndex + If(forward, 0, n - 2)) Mod n + 1))
                    FindHandler?.OnFindResult(Me, Me, 1, n, Nothing, FindIndex, True)
                    RequestPaint()
                End Sub)
        End Sub

        Public Sub StopFinding(clearSelection As Boolean)
            FindKey = ""
            If clearSelection Then Send("Runtime.evaluate", New With {.expression = "getSelection().removeAllRanges()"}) : RequestPaint()
        End Sub

    End Class

End Namespace
