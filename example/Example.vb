''' <summary>The library's one example: an address box over a DOMView. Enter navigates; the first command-line
''' argument is loaded at start.</summary>
Public Class Example : Inherits Form

    ''' <summary>
    ''' Added to Controls after View, which puts it lowest in z-order, where WinForms docking lays
    ''' it out first and gives it the top strip.
    ''' </summary>
    Private WithEvents AddressBox As New TextBox With {.Dock = DockStyle.Top}
    Private WithEvents View As New DOMView

    Sub New()
        Text = "CSBrowser"
        Size = New Size(1000, 700)
        Controls.Add(View)
        Controls.Add(AddressBox)
    End Sub

    Private Sub AddressBox_KeyDown(Sender As Object, e As KeyEventArgs) Handles AddressBox.KeyDown
        ' Enter sends the typed text to the view, and SuppressKeyPress keeps the key from reaching
        ' the box, so no character is added and no beep sounds.
        If e.KeyCode = Keys.Enter Then View.Navigate(AddressBox.Text) : e.SuppressKeyPress = True
    End Sub

    Private Sub View_AddressChanged(Sender As DOMView, Address As String) Handles View.AddressChanged
        ' The view's own address replaces what was typed.
        AddressBox.Text = Address
    End Sub

    Private Sub View_TitleChanged(Sender As DOMView, Title As String) Handles View.TitleChanged
        Text = $"{Title} - CSBrowser"
    End Sub

    Shared Sub Main(Args As String())
        Application.EnableVisualStyles()
        Dim Frm As New Example
        ' Navigation starts before Application.Run, so the first argument is loading as the form
        ' first shows.
        If Args.Length > 0 Then Frm.View.Navigate(Args(0))
        Application.Run(Frm)
    End Sub

End Class
