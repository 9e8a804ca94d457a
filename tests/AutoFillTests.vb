''' <summary>Job 25: logins saved on leaving a page and offered on return.</summary>
Public Class AutoFillTests

    <Fact> Sub LoginIsSavedAndOffered()
        Run(Sub()
                Dim View = NewView(), Changes As New List(Of String), Log As New List(Of String)
                View.AutoFillEnabled = True
                AddHandler View.AutoListChanged, Sub(i, t) Changes.Add($"{t} {i.UserValue}")
                AddHandler View.DOMActivated, Sub(s) Log.Add("activated")
                Dim Login = Serve("/login", "<form action=/welcome><input name=user id=user><input type=password name=pass id=pass><button>Go</button></form>")
                Serve("/welcome", "<p>welcome</p>")
                Load(View, Login)
                View.Controls.OfType(Of CefSharp.WinForms.ChromiumWebBrowser).Single.Focus()
                Assert.True(WaitFor(Function() Log.Contains("activated")))
                For Each Script In {"user.focus()", "user.value='bob';pass.focus()", "pass.value='pw1';user.focus()"}
                    View.ExecuteAsync(Script)
                    WaitFor(Function() False, 400)
                Next
                View.Navigate(Root & "welcome")
                Dim Dlg As AutoFillSaveDlg = Nothing
                Assert.True(WaitFor(Function()
                                        Dlg = Application.OpenForms.OfType(Of AutoFillSaveDlg).FirstOrDefault(Function(f) f.Visible)
                                        Return Dlg IsNot Nothing
                                    End Function))
                Assert.Equal("Save login for 127.0.0.1", Dlg.LblTitle.Text)
                Dlg.OKBtn.PerformClick()
                Assert.Equal({"Added bob"}, Changes)
                Load(View, Login)
                View.ExecuteAsync("user.focus()")
                Assert.True(WaitFor(Function() InstanceAuto.AutoMenu.Visible))
                Dim Menu = InstanceAuto.AutoMenu
                Menu.GetType.GetMethod("OnItemClicked", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(Menu, {New ToolStripItemClickedEventArgs(Menu.Items(0))})
                Assert.True(WaitFor(Function() View.Evaluate("user.value+'/'+pass.value") = "bob/pw1"))
            End Sub)
    End Sub

End Class
