' Stand-in for the printer behind CEF's Print(): there is none here, so a print job is the page as
' a PDF file in the folder Printer.Spool.
Namespace CefSharp

    Public NotInheritable Class Printer
        Public Shared ReadOnly Property Spool As String = IO.Path.Combine(IO.Path.GetTempPath(), "cefstub-spool")

        Friend Shared Function NextJob() As String
            Return IO.Path.Combine(IO.Directory.CreateDirectory(Spool).FullName, Guid.NewGuid.ToString("N") & ".pdf")
        End Function
    End Class

End Namespace
