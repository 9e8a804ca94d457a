''' <summary>PDF viewing, and the download path when it is off.</summary>
Public Class PdfTests

    ''' <summary>
    ''' A minimal PDF with a catalog, a pages tree and one 200 by 100 page, so the viewer should
    ''' count one page.
    ''' </summary>
    Const Pdf = "%PDF-1.1" & vbLf & "1 0 obj<</Type/Catalog/Pages 2 0 R>>endobj 2 0 obj<</Type/Pages/Kids[3 0 R]/Count 1>>endobj " &
        "3 0 obj<</Type/Page/Parent 2 0 R/MediaBox[0 0 200 100]>>endobj trailer<</Root 1 0 R>>" & vbLf & "%%EOF"

    <Fact> Sub PdfShowsInTheViewer()
        Run(Sub()
                Dim View = NewView(), Title = "", Url = Serve("/doc.pdf", Pdf)
                AddHandler View.TitleChanged, Sub(s, t) Title = t
                View.Navigate(Url)
                ' The viewer's title is the file name taken from the URL.
                Assert.True(WaitFor(Function() Title = "doc.pdf"))
                Assert.Equal(Url, View.Address)
                Assert.True(WaitFor(Function() View.Evaluate("PDFViewerApplication.pagesCount") = 1))
                Dim Gets = Requests.Where(Function(r) r = "GET /doc.pdf").Count
                View.Reload()
                ' Reload must fetch the PDF again, so the count of GET requests has to rise.
                Assert.True(WaitFor(Function() Requests.Where(Function(r) r = "GET /doc.pdf").Count > Gets))
            End Sub)
    End Sub

    <Fact> Sub PdfGoesToTheDownloadBarWhenOff()
        Run(Sub()
                Dim View = NewView(), Folder = IO.Path.Combine(IO.Path.GetTempPath, IO.Path.GetRandomFileName)
                View.DownloadBar = New DownloadBar With {.DownloadFolder = Folder}
                ' PDFEnabled is shared by all views. The Finally block turns it back on even if
                ' the wait fails, so later tests get the viewer.
                PDFEnabled = False
                Try
                    View.Navigate(Serve("/off.pdf", Pdf))
                    ' With the viewer off, the PDF is saved into the download folder under its URL
                    ' name.
                    Assert.True(WaitFor(Function() IO.File.Exists(IO.Path.Combine(Folder, "off.pdf"))))
                Finally
                    PDFEnabled = True
                End Try
            End Sub)
    End Sub

End Class
