''' <summary>
''' Shows the domain a licence is requested for and sends the request by e-mail.
''' </summary>
Public Class LicenseRequest
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Sends a licence request by opening the default mail handler with a mailto link built from
    ''' the licensing address and the domain shown in lblDomain. If no handler starts, it shows both
    ''' in a message for manual sending. Either way the form then closes.
    ''' </summary>
    Private Const LicenceRequestAddress As String = "licensing@vendor.example"
    Friend WithEvents lblDomain As New Label With {.Location = New Point(120, 20), .AutoSize = True}
    Friend WithEvents btnSend As New Button With {.Text = "Send request", .Location = New Point(20, 60), .Width = 120}
    Friend WithEvents btnClose As New Button With {.Text = "Close", .Location = New Point(160, 60), .DialogResult = DialogResult.Cancel}

    Public Sub New()
        Text = "Request a License"
        ClientSize = New Size(300, 100)
        Controls.AddRange({New Label With {.Text = "Domain:", .Location = New Point(20, 20), .AutoSize = True}, lblDomain, btnSend, btnClose})
        ' Escape triggers btnClose, whose Cancel DialogResult closes a modally shown form.
        CancelButton = btnClose
    End Sub

    Private Sub btnSend_Click(sender As Object, e As EventArgs) Handles btnSend.Click
        Try
            ' Escaping keeps spaces or ampersands in the domain from breaking the query; a space
            ' becomes %20.
            Process.Start("mailto:" & LicenceRequestAddress & "?subject=" & Uri.EscapeDataString("MisaTor licence request") &
                          "&body=" & Uri.EscapeDataString("Please send a licence for the domain " & lblDomain.Text))
        Catch ex As Exception
            MessageBox.Show("No e-mail program could be started. Please send the request for domain " & lblDomain.Text & " to " & LicenceRequestAddress)
        End Try
        Close()
    End Sub
End Class
