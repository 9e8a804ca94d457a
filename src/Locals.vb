Public Module Locals

    Friend ReadOnly RequestHandler As New RequestHandler
    Friend ReadOnly LifeSpanHandler As New LifeSpanHandler
    Friend ReadOnly MenuHandler As New ContextMenuHandler

    ''' <summary>Visited pages for an address box: one item per url, sorted by url.</summary>
    Public ReadOnly AutoUrlList As New List(Of AutoUrlItem)

    Public Property PDFEnabled As Boolean = True

    Private _InstanceAuto As AutoFill
    ''' <summary>The one AutoFill, shared by every DOMView.</summary>
    Friend ReadOnly Property InstanceAuto As AutoFill
        Get
            If _InstanceAuto Is Nothing Then _InstanceAuto = New AutoFill
            Return _InstanceAuto
        End Get
    End Property

    Public Class AutoUrlItem : Implements IComparable
        Public Property Url As String
        Public Property Title As String
        Public Property Search As String
        Public Property Icon As Image

        Public Overrides Function Equals(obj As Object) As Boolean
            Return TypeOf obj Is AutoUrlItem AndAlso CType(obj, AutoUrlItem).Url = Url
        End Function

        Public Function CompareTo(obj As Object) As Integer Implements IComparable.CompareTo
            Return String.CompareOrdinal(Url, CType(obj, AutoUrlItem)?.Url)
        End Function
    End Class

    Public Function IsAvailable(o As Control) As Boolean
        Return o IsNot Nothing AndAlso Not o.IsDisposed
    End Function

    Public Function NeedsNew(Frm As Form) As Boolean
        Return Frm Is Nothing OrElse Frm.IsDisposed
    End Function

    ''' <summary>"" or text that is not Base64 gives an empty array.</summary>
    Public Function FromBase64(s As String) As Byte()
        Try
            Return Convert.FromBase64String(If(s, ""))
        Catch
            Return {}
        End Try
    End Function

    ''' <summary>Escapes text to sit inside a JavaScript template literal (`...`).</summary>
    Public Function EscapeB(s As String) As String
        Return If(s, "").Replace("\", "\\").Replace("`", "\`").Replace("${", "\${")
    End Function

    ''' <summary>Lower-case hex MD5 of the UTF-8 text.</summary>
    Public Function ToMD5(s As String) As String
        Using m = System.Security.Cryptography.MD5.Create
            Return String.Concat(m.ComputeHash(Text.Encoding.UTF8.GetBytes(If(s, ""))).Select(Function(b) b.ToString("x2")))
        End Using
    End Function

    ''' <summary>PDF downloads: the cache/ folder of the pdfjs scheme's root, beside the viewer's web/
    ''' that the build puts next to the library. Ends with a separator.</summary>
    Public ReadOnly Property PDFCachePath As String
        Get
            Return IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetDirectoryName(GetType(Locals).Assembly.Location), "pdfjs", "cache")).FullName & IO.Path.DirectorySeparatorChar
        End Get
    End Property

    Public Function IsPDFUrl(Url As String) As Boolean
        Return If(Url, "").StartsWith("pdfjs://viewer/web/viewer.html")
    End Function

    ''' <summary>The raw value of a query parameter, "" when absent. The "url" parameter comes last and
    ''' may hold its own ? and &amp;, so it takes the rest of the text.</summary>
    Public Function UrlValue(Url As String, Name As String) As String
        Dim q = If(Url, ""), i = q.IndexOf("?"c)
        If i < 0 Then Return ""
        q = "&" & q.Substring(i + 1)
        Dim u = q.IndexOf("&url=")
        If Name = "url" Then Return If(u < 0, "", q.Substring(u + 5))
        If u >= 0 Then q = q.Substring(0, u)
        For Each p In q.Split("&"c)
            If p.StartsWith(Name & "=") Then Return p.Substring(Name.Length + 1)
        Next
        Return ""
    End Function

    ''' <summary>The PDF's own url for a viewer address, any other address unchanged.</summary>
    Public Function PDFAmendedUrl(Url As String) As String
        Return If(IsPDFUrl(Url), UrlValue(Url, "url"), Url)
    End Function

    Public Sub SetSecurityProtocol()
        Net.ServicePointManager.SecurityProtocol = Net.ServicePointManager.SecurityProtocol Or Net.SecurityProtocolType.Tls12
    End Sub

    ''' <summary>The SSL status from a TLS handshake of its own; not https or no answer is insecure.</summary>
    Public Function GetSSLStatus(Address As String) As CefSharp.SslStatus
        Dim Cert As System.Security.Cryptography.X509Certificates.X509Certificate2 = Nothing
        Try
            Dim u As New Uri(Address)
            If u.Scheme = "https" Then
                SetSecurityProtocol()
                Using c As New Net.Sockets.TcpClient
                    If Not c.ConnectAsync(u.Host, u.Port).Wait(5000) Then Throw New TimeoutException
                    Using s As New Net.Security.SslStream(c.GetStream, False, Function(o, crt, ch, e) True)
                        s.ReadTimeout = 5000 : s.WriteTimeout = 5000
                        s.AuthenticateAsClient(u.Host)
                        Cert = New System.Security.Cryptography.X509Certificates.X509Certificate2(s.RemoteCertificate)
                    End Using
                End Using
            End If
        Catch
        End Try
        Return New CefSharp.SslStatus(Cert IsNot Nothing, CefSharp.CertStatus.None, CefSharp.SslContentStatus.NormalContent, Cert)
    End Function

    Public Function IsHttpFrame(Frame As CefSharp.IFrame) As Boolean
        Return If(Frame?.Url, "").StartsWith("http")
    End Function

    ''' <summary>The favicon cache, LocalApplicationData\CSBrowser\Cache.</summary>
    Public ReadOnly Property CacheFolder As String
        Get
            Try
                Return IO.Directory.CreateDirectory(IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "CSBrowser", "Cache")).FullName
            Catch
                Return ""
            End Try
        End Get
    End Property

    ''' <summary>The icon at Url (http, file or data URL) as 24x24, Internet_24 for "" or failure.</summary>
    Public Function FetchFavicon(Url As String) As Image
        Try
            Dim Data As Byte()
            If Url.StartsWith("data:") Then
                Data = FromBase64(Url.Split(","c).Last)
            Else
                Dim r = Net.WebRequest.Create(Url)
                r.Timeout = 5000
                Using Res = r.GetResponse, s = Res.GetResponseStream, m As New IO.MemoryStream
                    s.CopyTo(m) : Data = m.ToArray
                End Using
            End If
            Using m As New IO.MemoryStream(Data), i = Image.FromStream(m)
                Return New Bitmap(i, 24, 24)
            End Using
        Catch
            Return My.Resources.Internet_24
        End Try
    End Function

    Private Function CacheFile(Address As String) As String
        Return IO.Path.Combine(CacheFolder, ToMD5(Domain(Address)) & ".png")
    End Function

    ''' <summary>Keeps the icon as a PNG named by the MD5 of the address's host.</summary>
    Public Sub SaveCache(Icon As Image, Address As String)
        Try
            If Icon IsNot Nothing AndAlso Domain(Address) > "" Then Icon.Save(CacheFile(Address), Imaging.ImageFormat.Png)
        Catch
        End Try
    End Sub

    Public Function GetCachedFavicon(Address As String) As Image
        Try
            ' A copy, so the file is not kept locked.
            Using i = Image.FromFile(CacheFile(Address))
                Return New Bitmap(i)
            End Using
        Catch
            Return My.Resources.Internet_24
        End Try
    End Function

    ''' <summary>True when Address starts like SearchUrl does before its "{0}".</summary>
    Public Function IsSearch(Address As String, SearchUrl As String) As Boolean
        Dim i = If(SearchUrl, "").IndexOf("{0}")
        Dim p = If(i < 0, If(SearchUrl, ""), SearchUrl.Substring(0, i))
        Return p > "" AndAlso If(Address, "").StartsWith(p)
    End Function

    Public Function Domain(Url As String) As String
        Try
            Return New Uri(Url).Host
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>Stored passwords are Base64 of their UTF-8 bytes: not plain text, and portable.</summary>
    Public Function GetPassword(Item As AutoFillItem) As String
        Return Text.Encoding.UTF8.GetString(FromBase64(Item.PassValue))
    End Function

    Public Sub SetPassword(ByRef Item As AutoFillItem, Value As String)
        Item.PassValue = Convert.ToBase64String(Text.Encoding.UTF8.GetBytes(If(Value, "")))
    End Sub

    Public Function ToDots(s As String) As String
        Return New String("•"c, If(s, "").Length)
    End Function

    ''' <summary>A menu line: the user name and the password as dots.</summary>
    Public Function ToMenu(Item As AutoFillItem) As String
        Return $"{Item.UserValue}   {ToDots(GetPassword(Item))}"
    End Function

End Module
