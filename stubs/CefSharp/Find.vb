' Stand-in for CEF's find in page (Find, StopFinding, IFindHandler.OnFindResult): the page's
' window.find selects the match, a count of the page text gives the number of matches.
Namespace CefSharp.WinForms

    Partial Public Class ChromiumWebBrowser

        Private FindKey As String = "", FindOrdinal As Integer

        Public Sub Find(searchText As String, forward As Boolean, matchCase As Boolean, findNext As Boolean)
            Cdp.Instance.Post(
                Sub()
                    Dim First = FindKey <> matchCase & searchText, t = Cdp.Json.Serialize(searchText), c = matchCase.ToString.ToLower
                    FindKey = matchCase & searchText
                    Dim r = Call_("Runtime.evaluate", New With {.returnByValue = True, .expression = $"(function(t,c){{var s=getSelection(),x=document.body.innerText,n=0,i=-1;if({First.ToString.ToLower})s.removeAllRanges();" &
                        $"if(!c){{x=x.toLowerCase();t=t.toLowerCase()}}while(t&&(i=x.indexOf(t,i+1))>=0)n++;if(n)find({t},c,{(Not forward).ToString.ToLower},true);return n}})({t},{c})"})
                    Dim n = If(r?("result").ContainsKey("value"), CInt(r("result")("value")), 0)
                    FindOrdinal = If(n = 0, 0, If(First, 1, (FindOrdinal + If(forward, 0, n - 2)) Mod n + 1))
                    FindHandler?.OnFindResult(Me, Me, 1, n, Nothing, FindOrdinal, True)
                    RequestPaint()
                End Sub)
        End Sub

        Public Sub StopFinding(clearSelection As Boolean)
            FindKey = ""
            If clearSelection Then Send("Runtime.evaluate", New With {.expression = "getSelection().removeAllRanges()"}) : RequestPaint()
        End Sub

    End Class

End Namespace
