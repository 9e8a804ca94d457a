' Offers saved logins as a drop-down menu for login fields, either on a browser page or in the
' authentication dialog's user and password boxes, and records what the user types so it can offer
' to save or update it. When a browser is attached, each attached document gets focusin/focusout
' handlers. A focused text, email or password input then gets input, mousedown and keydown
' handlers. Typing filters the AutoList entries that match the domain and field name into
' AutoMenu. Hovering or the arrow keys preview an entry in the field, Escape or leaving the menu
' restores the Revert snapshot, and a click fills both fields and may submit the form. Current
' collects the user name and password seen on a page and is checked against AutoList when a
' document completes at a new address; AuthMode switches all of this from the page element Elm to
' the dialog box Box.
Imports CefSharp

Friend Class AutoFill
    ''' <summary>
    ''' All stored entries; a match needs the same domain and, on pages, the same field name, and
    ''' Save/Update report each change through the browser's RaiseAutoListChange.
    ''' </summary>
    Public AutoList As New List(Of AutoFillItem)
    Public WithEvents AutoMenu As New ContextMenuStrip
    ''' <summary>
    ''' The subset of AutoList for the focused field, rebuilt by GetMatchingItems and then filtered
    ''' by text into the menu.
    ''' </summary>
    Private Matching As New List(Of AutoFillItem)
    ''' <summary>
    ''' Current accumulates what the user entered on the current page, and Revert holds the form
    ''' values captured before a preview so they can be restored.
    ''' </summary>
    Private Current, Revert As AutoFillItem
    Private IgnoreInput As Boolean ' Prevents input reversion after updating element value
    ''' <summary>
    ''' Address of the last attached document, compared in Web_DocumentComplete to tell a new page
    ''' from a reload of the same one.
    ''' </summary>
    Private LastAddress As String
    Private WithEvents Web As DOMView
    Private WithEvents Doc As CSDocument
    Private WithEvents Elm As CSInput
    ''' <summary>
    ''' Set by AttachAuthDlg; in auth mode entries are matched against this host instead of the page
    ''' domain.
    ''' </summary>
    Private Host As String
    Private AuthMode As Boolean
    ''' <summary>
    ''' True between KeyDown and KeyUp on Box, so AutoMenu_MouseMove does not undo a preview chosen
    ''' with the arrow keys.
    ''' </summary>
    Private KeyDown As Boolean
    Private WithEvents Box As TextBox

    ' This returns the shared Save Dialog
    Private ReadOnly Property AutoDlg As AutoFillSaveDlg
        Get
            ' A Static local in an instance member is kept per instance, so each AutoFill creates
            ' its dialog once on first access and reuses it.
            Static Dlg As New AutoFillSaveDlg
            Return Dlg
        End Get
    End Property

    ' This initializes the menu
    Sub New()
        AutoMenu.Font = New Font("Segoe UI", 9)
        AutoMenu.RenderMode = ToolStripRenderMode.ManagerRenderMode
        AutoMenu.Renderer = AutoRenderer.AutoRender
        AutoMenu.ShowImageMargin = False
        AutoMenu.ShowCheckMargin = False
    End Sub

    ' This adds the element EventHandlers
    Private Sub AddElementHandler(Target As CSHTMLElement)
        If Target IsNot Nothing Then
            Elm = Target
            ' Cleared and refilled so no values from a previous element remain; ElemName,
            ' GetMatchingItems and the filters read type, name and id from this cache.
            Elm.Cache.Clear()
            Elm.Cache.Add("type", Elm.type)
            Elm.Cache.Add("name", Elm.name)
            Elm.Cache.Add("id", Elm.id)
            Elm.AddEventHandler("input")
            Elm.AddEventHandler("mousedown")
            Elm.AddEventHandler("keydown")
        End If
    End Sub

    ' This adds a Menu with additional Text
    Private Sub AddMenu(Item As AutoFillItem)
        With AutoMenu.Items.Add(ToMenu(Item))
            .Tag = Item
            AddHandler .MouseHover, AddressOf MouseHover
        End With
    End Sub

    ' This adds a Menu
    Private Sub AddMenu(Text As String)
        AddHandler AutoMenu.Items.Add(Text).MouseHover, AddressOf MouseHover
    End Sub
    ' This resets the current document properties and attaches the document
    Friend Sub AttachActiveDocument()
        If Web.document IsNot Nothing Then
            ' Current is reset for every attached document and gets the new address's domain, so
            ' credentials captured here are compared under that domain.
            Current = Nothing
            Current.Domain = Domain(Web.Address)
            LastAddress = Web.Address
            Doc = Web.document
            Doc.AddEventHandler("focusin")
            Doc.AddEventHandler("focusout")
            ' A field that already had focus raises no focusin, so the active element is attached
            ' directly.
            AttachElement(Doc.activeElement)
        End If
    End Sub

    ' This attaches the Authentication form
    Friend Sub AttachAuthDlg(Dlg As AuthDlg)
        AuthMode = True
        Host = Dlg.Host
        AddHandler Dlg.TxtUser.GotFocus, AddressOf Box_GotFocus
        AddHandler Dlg.TxtPass.GotFocus, AddressOf Box_GotFocus
    End Sub

    ' This attaches the browser and its active document
    Public Sub AttachBrowser(Browser As DOMBase)
        Web = Browser
        AttachActiveDocument()
    End Sub

    ' This checks the element before attaching an EventHandler
    Friend Sub AttachElement(Elem As CSHTMLElement)
        If GetValidElement(Elem) Then
            ' Order matters: GetMatchingItems reads the cache filled by GetValidElement, and the
            ' revert snapshot must be taken before any preview changes the field.
            GetCurrentInput()
            GetMatchingItems()
            GetRevertInput()
            ' An empty field shows every matching entry, because Contains("") is true for any
            ' string.
            If Elm.value = "" Then
                FilterAutoList("")
            End If
        End If
    End Sub

    ' This handles MenuItem clicks
    Private Sub AutoMenu_ItemClicked(sender As Object, e As ToolStripItemClickedEventArgs) Handles AutoMenu.ItemClicked
        ' Only entries added through AddMenu(Item) carry a Tag, so clicking a text-only item does
        ' nothing.
        If e.ClickedItem.Tag IsNot Nothing Then SetInputValues(e.ClickedItem.Tag, True)
    End Sub

    ' This restores input when the mouse leaves the menu
    Private Sub AutoMenu_MouseLeave(sender As Object, e As EventArgs) Handles AutoMenu.MouseLeave
        If AuthMode = False And AutoMenu.Visible Then RevertInputValue()
    End Sub
    Private Sub AutoMenu_MouseMove(sender As Object, e As MouseEventArgs) Handles AutoMenu.MouseMove
        ' Box_MouseUp gives the menu mouse capture, so it still gets moves outside itself; leaving
        ' its client area undoes the preview.
        If AuthMode = True And KeyDown = False Then
            If Not AutoMenu.ClientRectangle.Contains(e.Location) Then RevertInputValue()
        End If
    End Sub

    ' This fetches the matching entries for the focused box
    Private Sub Box_GotFocus(sender As Object, e As EventArgs)
        Box = sender
        GetMatchingItems()
    End Sub

    ' This handles navigation and program key presses on the input box
    Private Sub Box_KeyDown(sender As Object, e As KeyEventArgs) Handles Box.KeyDown
        Select Case e.KeyCode
            Case Keys.Enter
                GetCurrentInput()
            Case Keys.Tab
                AutoMenu.Hide()
            Case Keys.Escape
                RevertInputValue()
                AutoMenu.Hide()
            Case Keys.Up, Keys.Down
                SelectAutoMenu(e.KeyCode)
                e.Handled = True
        End Select

        KeyDown = True
    End Sub

    ' This resets the key state
    Private Sub Box_KeyUp(sender As Object, e As KeyEventArgs) Handles Box.KeyUp
        KeyDown = False
    End Sub

    ' This allows filtering by mouse
    Private Sub Box_MouseDown(sender As Object, e As MouseEventArgs) Handles Box.MouseDown
        ' Clicking a focused box lists all matching entries, since an empty filter matches
        ' everything.
        If Box.Focused Then FilterAuthList("")
    End Sub

    ' This allows for mouse control
    Private Sub Box_MouseUp(sender As Object, e As MouseEventArgs) Handles Box.MouseUp
        If AutoMenu.Visible Then AutoMenu.Capture = True
    End Sub

    ' This filters the menu as the text changes
    Private Sub Box_TextChanged(sender As Object, e As EventArgs) Handles Box.TextChanged
        ' Box_TextChanged fires during SetInputValues' Box.Text assignment, so the flag set there
        ' is consumed here instead of refiltering on filled text.
        If IgnoreInput Then
            IgnoreInput = False
        Else
            FilterAuthList(Box.Text)
            Box.Tag = Box.Text
        End If
    End Sub

    ' This checks if there is stored login data for the current domain and user
    Private Sub CheckPreviousDocument()
        ' Only a page where both a user name and a password were captured is considered.
        If Current.UserValue > "" And Current.PassValue > "" Then
            Dim Index As Integer = ListIndex(Current)
            ' ListIndex returns AutoList.Count when nothing matches, meaning the login is new.
            If Index = AutoList.Count Then
                QueryCreateAuto()
            ElseIf GetPassword(AutoList(Index)) <> GetPassword(Current) Then
                QueryUpdateAuto()
            End If
        End If
    End Sub

    ' This prevents the handlers from accessing them after they have disposed
    Private Sub ClearDocumentHandler()
        ' Errors from a document that is already gone are ignored so detaching always finishes.
        On Error Resume Next
        If Doc IsNot Nothing Then
            Doc.RemoveEventHandler("focusin")
            Doc.RemoveEventHandler("focusout")
            Doc = Nothing
        End If
    End Sub
    Private Sub ClearElementHandler()
        On Error Resume Next
        If Elm IsNot Nothing Then
            Elm.RemoveEventHandler("input")
            Elm.RemoveEventHandler("mousedown")
            Elm.RemoveEventHandler("keydown")
            Elm = Nothing
        End If
    End Sub

    ' This closes the Save Dialog
    Friend Sub CloseAutoDlg()
        AutoDlg.Hide()
    End Sub

    ' This closes the menu and detaches the current document
    Private Sub DetachActiveDocument()
        AutoMenu.Close()
        ClearElementHandler()
        ClearDocumentHandler()
    End Sub

    ' This detaches the Authentication form
    Friend Sub DetachAuthDlg(Dlg As AuthDlg)
        AutoMenu.Hide()
        AuthMode = False
        Box = Nothing
        RemoveHandler Dlg.TxtUser.GotFocus, AddressOf Box_GotFocus
        RemoveHandler Dlg.TxtPass.GotFocus, AddressOf Box_GotFocus
    End Sub

    ' This checks and detaches the element handler
    Private Sub DetachElement()
        If Elm IsNot Nothing Then
            ' Capturing on focusout keeps what was typed in Current before the handlers are
            ' dropped.
            GetCurrentInput()
            ClearElementHandler()
        End If
        AutoMenu.Hide()
    End Sub

    ' This handles document events
    Private Sub Doc_DOMEventAsync(Type As String, e As CSEvent) Handles Doc.DOMEventAsync
        Select Case Type
            Case "focusin" : AttachElement(e.target)
            Case "focusout" : DetachElement()
        End Select
    End Sub
    Private ReadOnly Property ElemName As String
        Get
            ' The first non-empty of name, then id, then type is used; an input with empty name
            ' and id "login" gives "login", and one with neither gives its type, such as
            ' "password".
            If Elm.Cache("name") > "" Then
                Return Elm.Cache("name")
            ElseIf Elm.Cache("id") > "" Then
                Return Elm.Cache("id")
            Else
                Return Elm.Cache("type")
            End If
        End Get
    End Property

    ' This handles element events
    Private Sub Elm_DOMEventAsync(Type As String, e As CSEvent) Handles Elm.DOMEventAsync
        Select Case Type
            Case "input"
                ' An input event caused by our own value change only clears the flag; real typing
                ' refreshes the revert snapshot and filters the menu.
                If IgnoreInput Then
                    IgnoreInput = False
                Else
                    GetRevertInput()
                    FilterAutoList(Elm.value)
                End If
            Case "mousedown"
                ' Clicking the field toggles the menu: it hides a visible menu, otherwise shows
                ' all matches.
                If AutoMenu.Visible Then
                    AutoMenu.Hide()
                Else
                    FilterAutoList("")
                End If
            Case "keydown"
                Select Case e.keyCode
                    Case Keys.Enter : GetCurrentInput()
                    Case Keys.Tab : AutoMenu.Hide()
                    Case Keys.Escape : RevertInputValue() : AutoMenu.Hide()
                    Case Keys.Up, Keys.Down : SelectAutoMenu(e.keyCode)
                End Select
        End Select
    End Sub

    ' This filters Password Entries
    Private Sub FilterAuthList(Text As String)
        AutoMenu.SuspendLayout()
        AutoMenu.Items.Clear()
        For Each Auto As AutoFillItem In Matching
            ' The password box filters on stored passwords, every other box on user names.
            If Box.Name = "TxtPass" And GetPassword(Auto).Contains(Text) Then
                AddMenu(Auto)
            ElseIf Box.Name <> "TxtPass" And Auto.UserValue.Contains(Text) Then
                AddMenu(Auto)
            End If
        Next
        AutoMenu.ResumeLayout()

        If AutoMenu.Items.Count Then
            SizeAutoMenu(Box.Width)
            Dim Point As Point = Box.PointToScreen(New Point(0, Box.Height + 2))
            ' The menu is shown without activation and placed topmost (-1 is HWND_TOPMOST, &H10 is
            ' SWP_NOACTIVATE) just below the box, so keyboard focus stays in the box.
            ShowWindow(AutoMenu.Handle, ShowWindowCommands.ShowNoActivate)
            SetWindowPos(AutoMenu.Handle, New IntPtr(-1), Point.X, Point.Y, -1, -1, &H10)
        Else
            AutoMenu.Hide()
        End If
    End Sub

    ' This filters User Name entries
    Private Sub FilterAutoList(Text As String)
        AutoMenu.SuspendLayout()
        AutoMenu.Items.Clear()
        For Each Auto As AutoFillItem In Matching
            ' A password field filters on stored passwords, any other field on user names.
            If Elm.Cache("type") = "password" Then
                If GetPassword(Auto).Contains(Text) Then AddMenu(Auto)
            ElseIf Auto.UserValue.Contains(Text) Then
                AddMenu(Auto)
            End If
        Next
        AutoMenu.ResumeLayout()

        If AutoMenu.Items.Count Then
            ' The element's bounding rectangle places the menu 2 pixels below it, relative to the
            ' browser control.
            Dim Rect As Rectangle = Elm.getBoundingClientRect
            SizeAutoMenu(Rect.Width)
            AutoMenu.Show(Web, Rect.Left, Rect.Bottom + 2)
        Else
            AutoMenu.Hide()
        End If
    End Sub

    ' This fetches the current element values
    Private Sub GetCurrentInput()
        On Error Resume Next
        ' The focused field fills only its own half of Current; errors such as a missing form are
        ' skipped.
        If Elm.Cache("type") = "password" Then
            With Current
                .PassName = ElemName
                SetPassword(Current, Elm.value)
            End With
        Else
            With Current
                .UserName = ElemName
                .UserValue = Elm.value
            End With
        End If

        Dim Data As Object
        ' When only one half is known, the form's other field is read through script; "login" +
        ' Tab + "bob" splits into two parts and sets UserName "login" and UserValue "bob", while
        ' any other count of parts changes nothing.
        If Current.PassValue > "" And Current.UserValue = "" Then
            Data = Elm.Evaluate("e=$0.form.querySelector('input[type=text],input[type=email]');e.name+'\t'+e.value").Split(vbTab)
            If Data.Length = 2 Then
                Current.UserName = Data(0)
                Current.UserValue = Data(1)
            End If
        ElseIf Current.UserValue > "" And Current.PassValue = "" Then
            Data = Elm.Evaluate("e=$0.form.querySelector('input[type=password]');e.name+'\t'+e.value").Split(vbTab)
            If Data.Length = 2 Then
                Current.PassName = Data(0)
                SetPassword(Current, Data(1))
            End If
        End If
    End Sub

    ' This fetches all matching entry sets
    Private Sub GetMatchingItems()
        Matching.Clear()

        ' In auth mode every entry for the dialog's host is offered, without checking field names.
        If AuthMode Then
            For Each Auto As AutoFillItem In AutoList
                If Host = Auto.Domain Then Matching.Add(Auto)
            Next
        Else
            For Each Auto As AutoFillItem In AutoList
                If Domain(Web.Address) = Auto.Domain Then
                    ' On pages only complete entries count, and the field's name must match the
                    ' stored password or user field name.
                    If Auto.UserValue > "" And Auto.PassValue > "" Then
                        If Elm.Cache("type") = "password" And Auto.PassName = ElemName Then
                            Matching.Add(Auto)
                        ElseIf Auto.UserName = ElemName Then
                            Matching.Add(Auto)
                        End If
                    End If
                End If
            Next
        End If
    End Sub

    ' This fetches fallback revert values
    Private Sub GetRevertInput()
        On Error Resume Next
        Dim Data As Object
        ' The snapshot takes the form's field whose name contains user or email
        ' (case-insensitive), and its password field, so previews can be undone.
        Data = Elm.Evaluate("e=$0.form.querySelector('input[name*=user i],input[name*=email i]');e.name+'\t'+e.value").Split(vbTab)
        If Data.Length = 2 Then
            Revert.UserName = Data(0)
            Revert.UserValue = Data(1)
        End If

        Data = Elm.Evaluate("e=$0.form.querySelector('input[type=password]');e.name+'\t'+e.value").Split(vbTab)
        If Data.Length = 2 Then
            Revert.PassName = Data(0)
            Revert.PassValue = Data(1)
        End If
    End Sub

    ' This function validates input elements
    Private Function GetValidElement(Elem As CSHTMLElement) As Boolean
        If Elem IsNot Nothing Then
            ' The already attached element is accepted again without adding handlers twice.
            If Elem.Equals(Elm) Then
                Return True
            ElseIf Elem.Evaluate("$0.tagName=='INPUT'&&$0.autocomplete!='new-password'&&'textemailpassword'.includes($0.type)") = "True" Then
                AddElementHandler(Elem)
                Return True
            End If
        End If
        ClearElementHandler()
        Return False
    End Function

    ' This matches the related properties to each other
    Private Function ItemMatches(First As AutoFillItem, Second As AutoFillItem) As Boolean
        ' The password is left out on purpose of matching, so an entry is the same login whatever
        ' its stored password.
        If First.Domain = Second.Domain AndAlso First.UserName = Second.UserName AndAlso First.UserValue = Second.UserValue AndAlso First.PassName = Second.PassName Then
            Return True
        Else
            Return False
        End If
    End Function

    ' This gets the index of a matching entry set
    Private Function ListIndex(Auto As AutoFillItem) As Integer
        ' The implicit return variable counts positions; with three entries and a match at the
        ' second it returns 1, with no match it falls through returning 3.
        For Each Item As AutoFillItem In AutoList
            If ItemMatches(Item, Auto) Then Return ListIndex
            ListIndex += 1
        Next
    End Function

    ' This previews the selected AutoItem as the mouse moves over the menu
    Private Sub MouseHover(Sender As Object, e As EventArgs)
        ' Hovering only previews; Enter is False, so nothing is typed into the other field or
        ' submitted.
        If AutoMenu.Visible Then SetInputValues(Sender.Tag, False)
    End Sub

    Private Sub QueryCreateAuto()
        With AutoDlg
            .AutoItem = Current
            .Callback = AddressOf SaveAutoItem
            .LblTitle.Text = $"Save login for {Current.Domain}"
            ' The password is shown as dots, the user name in plain text.
            .LblInfo.Text = $"{Current.UserValue}{vbLf}{ToDots(GetPassword(Current))}"
            .OKBtn.Text = "Save"
        End With
        ShowAutoDlg()
    End Sub

    Private Sub QueryUpdateAuto()
        With AutoDlg
            .AutoItem = Current
            .Callback = AddressOf UpdateAutoItem
            .LblTitle.Text = $"Update login for {Current.Domain}"
            .LblInfo.Text = $"{Current.UserValue}{vbLf}{ToDots(GetPassword(Current))}"
            .OKBtn.Text = "Update"
        End With
        ShowAutoDlg()
    End Sub

    ' This reverts to the original element value after some changes
    Private Sub RevertInputValue()
        On Error Resume Next
        ' The flag suppresses filtering from this reset; auth mode clears the box, pages restore
        ' the snapshot for the field's kind.
        IgnoreInput = True
        If AuthMode Then
            Box.Text = ""
        ElseIf Elm.Cache("type") = "password" Then
            Elm.value = Revert.PassValue
        Else
            Elm.value = Revert.UserValue
        End If
        IgnoreInput = False
    End Sub
    ' This saves a new AutoItem
    Friend Sub SaveAutoItem(Auto As AutoFillItem, e As EventArgs)
        ' The dialog receives this method as its callback in QueryCreateAuto.
        AutoList.Add(Auto)
        Web.RaiseAutoListChange(Auto, Enums.AutoListChangedType.Added)
    End Sub

    ' This allows for keyboard control
    Private Sub SelectAutoMenu(key As Keys)
        If AutoMenu.Visible Then
            Dim ItemMax As Integer = AutoMenu.Items.Count - 1
            Dim ItemNum As Integer = 0

            ' If no item is selected the loop ends one past ItemMax; with three items it ends at
            ' 3, so Down gives 0 and Up gives 2.
            For ItemNum = 0 To ItemMax
                If AutoMenu.Items.Item(ItemNum).Selected Then Exit For
            Next

            If key = Keys.Down Then
                ' The selection wraps: Down from the last item goes to the first, Up from the
                ' first goes to the last.
                If ItemNum >= ItemMax Then
                    ItemNum = 0
                Else
                    ItemNum += 1
                End If
                AutoMenu.Items.Item(ItemNum).Select()
                SetInputValues(AutoMenu.Items.Item(ItemNum).Tag, False)
            ElseIf key = Keys.Up Then
                If ItemNum > 0 Then
                    ItemNum -= 1
                Else
                    ItemNum = ItemMax
                End If
                AutoMenu.Items.Item(ItemNum).Select()
                SetInputValues(AutoMenu.Items.Item(ItemNum).Tag, False)
            End If
        End If
    End Sub

    ' This sets the input element values and performs the clicks or submits
    Private Sub SetInputValue(Form As CSForm, Enter As Boolean, Value As String, OtherName As String, OtherValue As String)
        Try
            If Enter Then
                ' On a click the value is typed with InsertText and the other field, found by
                ' stored name, id or type, is filled too; setting value afterwards covers the
                ' preview-only case.
                Elm.InsertText(Value, False)
                Dim Other As CSInput = Utilities.CSInput(Form.querySelector($"input[name='{OtherName}'],input[id='{OtherName}'],input[type='{OtherName}']"))
                If Other IsNot Nothing Then Other.InsertText(OtherValue, False)
            End If
            Elm.value = Value
        Catch
        End Try
    End Sub
    Private Sub SetInputValues(Auto As AutoFillItem, Enter As Boolean)
        IgnoreInput = True
        If AuthMode Then
            ' The dialog's password box gets the stored password, the user box the user name.
            If Box.Name = "TxtPass" Then
                Box.Text = GetPassword(Auto)
            Else
                Box.Text = Auto.UserValue
            End If
        Else
            Dim Form As CSForm = Elm.form
            If Elm.Cache("type") = "password" Then
                ' For a password field the other field is the user field, and the reverse for a
                ' user field.
                SetInputValue(Form, Enter, GetPassword(Auto), Auto.UserName, Auto.UserValue)
            Else
                SetInputValue(Form, Enter, Auto.UserValue, Auto.PassName, GetPassword(Auto))
            End If
            Try
                ' Auto-login clicks the form's submit control if one exists, otherwise submits the
                ' form directly; errors are ignored.
                If Enter And Web.AutoLoginEnabled Then
                    Dim Submit As CSHTMLElement = Form.querySelector("[type='submit']")
                    If Submit Is Nothing Then
                        Form.submit()
                    Else
                        Submit.click()
                    End If
                End If
            Catch
            End Try
        End If
    End Sub

    ' This attaches the AutoDlg to the active DOMView
    Private Sub ShowAutoDlg()
        ' The dialog is centered horizontally 2 pixels below the browser's top; for an 800-pixel
        ' view and a 300-pixel dialog x is 250.
        AutoDlg.Location = Web.PointToScreen(New Point((Web.Width - AutoDlg.Width) / 2, 2))
        AutoDlg.Show(Web)
    End Sub

    ' This sets the width of the Auto menu
    Private Sub SizeAutoMenu(Width As Integer)
        AutoMenu.MinimumSize = New Size(Width, 0)
        For Each Item As ToolStripItem In AutoMenu.Items
            ' AutoSize is turned off so every item spans the field's width instead of its text's
            ' width.
            Item.AutoSize = False
            Item.Width = Width - 1
        Next
    End Sub

    ' This performs the update for the AutoItem
    Friend Sub UpdateAutoItem(Auto As AutoFillItem, e As EventArgs)
        ' ItemMatches ignores passwords, so this finds the stored login whose password changed.
        Dim Index As Integer = ListIndex(Auto)
        AutoList.Item(Index) = Auto
        Web.RaiseAutoListChange(Auto, Enums.AutoListChangedType.Updated)
    End Sub

    ' This attaches a document every time it is updated by the browser engine
    Private Sub Web_DocumentComplete(sender As DOMBase, e As WindowLoadingArgs) Handles Web.DocumentComplete
        ' Must run before AttachActiveDocument, which resets Current and LastAddress for the new
        ' page.
        If LastAddress <> Web.Address Then CheckPreviousDocument()
        AttachActiveDocument()
    End Sub
    Private Sub Web_DocumentLoading(sender As DOMBase, e As WindowLoadingArgs) Handles Web.DocumentLoading
        ' Handlers are dropped as soon as a new document starts loading, as they are when the view
        ' deactivates or its handle is destroyed.
        DetachActiveDocument()
    End Sub
    Private Sub Web_DOMDeactivated(sender As DOMBase) Handles Web.DOMDeactivated
        DetachActiveDocument()
    End Sub
    Private Sub Web_HandleDestroyed(sender As DOMBase, e As EventArgs) Handles Web.HandleDestroyed
        DetachActiveDocument()
    End Sub
End Class
