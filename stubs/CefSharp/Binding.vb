' Stand-in for CefSharp's JavaScript binding (JavascriptObjectRepository, the page's CefSharp.BindObjectAsync)
' over a DevTools binding (Runtime.addBinding): bound methods run one at a time on a method-runner
' thread, and their results (a Task's when it ends) resolve the page's promises.
Imports System.Collections.Concurrent
Imports System.Reflection
Imports System.Threading

Namespace CefSharp

    Friend Module Binding

        Friend Const Name = "cefBinding"

        ''' <summary>Put into every document before its own scripts.</summary>
        Friend Const PageScript = "window.CefSharp={_n:0,_p:{}," &
            "BindObjectAsync:function(){return CefSharp._c({t:'bind',names:[].slice.call(arguments)}).then(function(r){" &
            "r.forEach(function(o){var x=window[o.name]={};o.methods.forEach(function(m){x[m]=function(){" &
            "return CefSharp._c({t:'call',obj:o.name,method:m,args:[].slice.call(arguments)})}})});return {Count:r.length}})}," &
            "_c:function(m){return new Promise(function(ok,no){m.id=++CefSharp._n;CefSharp._p[m.id]=[ok,no];" & Name & "(JSON.stringify(m))})}," &
            "_r:function(id,ok,v){var p=CefSharp._p[id];delete CefSharp._p[id];p[ok?0:1](v)}};" &
            "new MutationObserver(function(){if(document.title!=CefSharp._t)" & Name & "(JSON.stringify({t:'title',title:CefSharp._t=document.title}))})" &
            ".observe(document,{subtree:true,childList:true,characterData:true});" &
            "addEventListener('contextmenu',function(e){setTimeout(function(){e.defaultPrevented||" & Name & "(JSON.stringify({t:'menu'}))})});"

        Private ReadOnly Calls As New BlockingCollection(Of Action)

        Sub New()
            Dim Runner As New Thread(Sub()
                                         For Each a In Calls.GetConsumingEnumerable()
                                             a()
                                         Next
                                     End Sub) With {.IsBackground = True, .Name = "CEF method runner"}
            Runner.Start()
        End Sub

        Private Function JsName(m As MethodInfo) As String
            Return Char.ToLowerInvariant(m.Name(0)) & m.Name.Substring(1)
        End Function

        Private Function Methods(o As Object) As IEnumerable(Of MethodInfo)
            Return o.GetType.GetMethods(BindingFlags.Public Or BindingFlags.Instance).Where(Function(m) m.DeclaringType IsNot GetType(Object) And Not m.IsSpecialName)
        End Function

        ''' <summary>Answers a page's call: binds the named objects or runs a method of one.</summary>
        Friend Sub OnCalled(Browser As WinForms.ChromiumWebBrowser, P As Dictionary(Of String, Object))
            Dim m As Dictionary(Of String, Object) = Cdp.Json.DeserializeObject(P("payload"))
            Dim Context As Integer = P("executionContextId"), Repo = Browser.JavascriptObjectRepository.Objects
            If m("t") = "title" Then Browser.SetTitle(m("title")) : Return
            If m("t") = "menu" Then Browser.MenuHandler?.OnBeforeContextMenu(Browser, Browser, Browser.GetMainFrame, Nothing, Nothing) : Return
            Calls.Add(Async Sub()
                          Dim Ok = True, Result As Object
                          Try
                              If m("t") = "bind" Then
                                  Result = CType(m("names"), Object()).Where(Function(n) Repo.ContainsKey(n)).Select(
                                      Function(n) New With {.name = n, .methods = Methods(Repo(n)).Select(AddressOf JsName).Distinct.ToArray}).ToArray
                              Else
                                  Dim o = Repo(m("obj")), Args As Object() = m("args")
                                  Dim Method = Methods(o).First(Function(x) JsName(x) = m("method") AndAlso x.GetParameters.Length = Args.Length)
                                  Dim Ps = Method.GetParameters
                                  For i = 0 To Args.Length - 1
                                      If Args(i) IsNot Nothing AndAlso Ps(i).ParameterType IsNot GetType(Object) AndAlso TypeOf Args(i) Is IConvertible Then Args(i) = Convert.ChangeType(Args(i), Ps(i).ParameterType)
                                  Next
                                  Result = Method.Invoke(o, Args)
                                  ' A Task(Of T)'s value is dropped here, so the page's promise
                                  ' resolves with null, while CefSharp resolves it with the task's
                                  ' result.
                                  If TypeOf Result Is Task Then Await CType(Result, Task) : Result = Nothing
                              End If
                          Catch ex As Exception
                              Ok = False : Result = If(ex.InnerException, ex).Message
                          End Try
                          Browser.Send("Runtime.evaluate", New With {.expression = $"CefSharp._r({m("id")},{Ok.ToString.ToLower},{Cdp.Json.Serialize(Result)})", .contextId = Context})
                      End Sub)
        End Sub

    End Module

End Namespace
