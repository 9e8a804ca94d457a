' Stand-in for System.Security's X509Certificate2UI (a Windows DLL's dialog): the certificate in a plain
' dialog owned by the window's form, which takes no input meanwhile. Its global namespace binds first.
Imports System.Security.Cryptography.X509Certificates

Namespace Security.Cryptography.X509Certificates

    Public Module X509Certificate2UI

        Public Sub DisplayCertificate(certificate As X509Certificate2, hwndParent As IntPtr)
            Dim Owner = Control.FromHandle(hwndParent).FindForm, Dlg As New Form With {.Text = "Certificate", .ClientSize = New Size(480, 120)}
            Dlg.Controls.Add(New TextBox With {.Dock = DockStyle.Fill, .Multiline = True, .ReadOnly = True, .Text = String.Join(vbCrLf, $"Issued to: {certificate.Subject}",
                $"Issued by: {certificate.Issuer}", $"Valid from {certificate.NotBefore} to {certificate.NotAfter}", $"Thumbprint: {certificate.Thumbprint}")})
            Owner.Enabled = False
            AddHandler Dlg.FormClosed, Sub() Owner.Enabled = True
            Dlg.Show(Owner)
        End Sub

    End Module

End Namespace
