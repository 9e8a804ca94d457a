''' <summary>Logins saved on leaving a page and offered on return; what is not saved or offered.</summary>
Public Class AutoFillTests

    ''' <summary>
    ''' Each AutoListChanged is recorded as "&lt;change&gt; &lt;user&gt;", for example "Added bob".
    ''' xUnit makes a new instance for each test, so the list starts empty in every test, and the
    ''' asserts compare it whole.
    ''' </summary>
    Private ReadOnly Changes As New List(Of String)

    Private Function Page() As DOMView
        ' The saved-login list is shared, so it is cleared first. Otherwise a login left by
        ' another test would turn a save into an update or bring up the menu.
        InstanceAuto.AutoList.Clear()
        Dim View = NewView(), Active As Boolean
        View.AutoFillEnabled = True
        AddHandler View.AutoListChanged, Sub(i, t) Changes.Add($"{t} {i.UserValue}")
        AddHandler View.DOMActivated, Sub(s) Active = True
        ' The form posts to /welcome, so that page is served before the form is loaded.
        Serve("/welcome", "<p>welcome</p>")
        Load(View, Serve("/login", "<form action=/welcome><input name=user id=user><input type=password name=pass id=pass><button>Go</button></form>"))
        View.Controls.OfType(Of CefSharp.WinForms.ChromiumWebBrowser).Single.Focus()
        ' Focus is given to the browser, and the test waits for the page to report activation
        ' before any script types into it.
        Assert.True(WaitFor(Function() Active))
        Return View
    End Function

    ''' <summary>Types a login, leaves the page, and gives the save dialog that shows, or Nothing.</summary>
    Private Function LogIn(View As DOMView, User As String, Pass As String, Leave As Action) As AutoFillSaveDlg
        View.Controls.OfType(Of CefSharp.WinForms.ChromiumWebBrowser).Single.Focus()
        ' There are three steps: focus the user field, fill it and move to the password, then fill
        ' the password and blur. A never-true WaitFor after each step gives a 400 ms pause, so
        ' each field change is handled on its own.
        For Each Script In {"user.focus()", $"user.value='{User}';pass.focus()", $"pass.value='{Pass}';pass.blur()"}
            View.ExecuteAsync(Script)
            WaitFor(Function() False, 400)
        Next
        Leave()
        Dim Dlg As AutoFillSaveDlg = Nothing
        ' The check polls for up to 3 s for a visible save dialog. If none appears, Dlg stays
        ' Nothing and that is returned.
        WaitFor(Function()
                    Dlg = Application.OpenForms.OfType(Of AutoFillSaveDlg).FirstOrDefault(Function(f) f.Visible)
                    Return Dlg IsNot Nothing
                End Function, 3000)
        Return Dlg
    End Function

    <Fact> Sub LoginIsSavedAndOffered()
        Run(Sub()
                ' A changed password sent with Enter: the page's form waits while the host reads it.
                Dim View = Page(), Dlg = LogIn(View, "bob", "pw0", Sub() View.ExecuteAsync("pass.focus();setTimeout(function(){pass.value='pw1';pass.dispatchEvent(new KeyboardEvent('keydown',{keyCode:13}));pass.form.requestSubmit()},400)"))
                ' The dialog title names the host of the served page.
                Assert.Equal("Save login for 127.0.0.1", Dlg.LblTitle.Text)
                Dlg.OKBtn.PerformClick()
                Assert.Equal({"Added bob"}, Changes)
                Load(View, Root & "login")
                View.ExecuteAsync("user.focus()")
                Assert.True(WaitFor(Function() InstanceAuto.AutoMenu.Visible))
                Dim Menu = InstanceAuto.AutoMenu
                ' The non-public OnItemClicked is invoked by reflection with the first menu item,
                ' as a click on that item would.
                Menu.GetType.GetMethod("OnItemClicked", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(Menu, {New ToolStripItemClickedEventArgs(Menu.Items(0))})
                ' The filled password is expected to be pw1, the one changed just before Enter,
                ' not pw0, which was typed first.
                Assert.True(WaitFor(Function() View.Evaluate("user.value+'/'+pass.value") = "bob/pw1"))
                View.ExecuteAsync("user.blur();user.value='x';user.focus();setTimeout(""user.dispatchEvent(new KeyboardEvent('keydown',{keyCode:27}))"",400)")
                ' After the field is refocused and Escape is pressed, the typed "x" is expected to
                ' stay unchanged for 1.5 s.
                Assert.False(WaitFor(Function() View.Evaluate("user.value") <> "x", 1500))
            End Sub)
    End Sub

    <Fact> Sub ChangedPasswordAsksToUpdate()
        Run(Sub()
                Dim View = Page()
                ' The first login is saved with OK. It is needed so the second one counts as a
                ' change.
                LogIn(View, "bob", "pw1", Sub() View.Navigate(Root & "welcome")).OKBtn.PerformClick()
                Load(View, Root & "login")
                Dim Dlg = LogIn(View, "bob", "pw2", Sub() View.Navigate(Root & "welcome"))
                ' The same user with a new password gives an Update title instead of Save.
                Assert.Equal("Update login for 127.0.0.1", Dlg.LblTitle.Text)
                Dlg.OKBtn.PerformClick()
                Assert.Equal({"Added bob", "Updated bob"}, Changes)
                ' An update replaces the stored item instead of adding one: there is still one
                ' item, and it holds pw2.
                Assert.Equal("pw2", GetPassword(InstanceAuto.AutoList.Single))
            End Sub)
    End Sub

    <Fact> Sub ReloadDoesNotAskAndNoPasswordIsNotOffered()
        Run(Sub()
                Dim View = Page()
                ' A reload does not count as leaving the page, so no dialog is expected and LogIn
                ' gives Nothing.
                Assert.Null(LogIn(View, "ann", "pw", Sub() View.Reload()))
                ' This item has a user but no password value set.
                InstanceAuto.AutoList.Add(New AutoFillItem With {.Domain = "127.0.0.1", .UserName = "user", .UserValue = "ann", .PassName = "pass"})
                View.ExecuteAsync("user.value='';pass.focus();user.focus()")
                ' With the user field empty and focused, the menu is expected to stay hidden for
                ' 1.5 s because the only saved login has no password.
                Assert.False(WaitFor(Function() InstanceAuto.AutoMenu.Visible, 1500))
            End Sub)
    End Sub

End Class
