''' <summary>The request that Navigate(Url, Headers, ...) makes in place of a plain navigation. RequestHandler
''' applies it to the main frame's request.</summary>
Friend Class ResourceHandler
    Public Method As String
    Public Headers As String()
    Public Bytes As Byte()
    Public Creds As Boolean
End Class
