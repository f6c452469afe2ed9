Public Class TracAttachFrm

    'New form to handle ticket attaches

    Private Sub TracAttachFrm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        tbTicketNum.Focus()
    End Sub

    Private Sub btnClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClose.Click
        Me.Close()
    End Sub

    Private Sub btnAttach_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAttach.Click

        Dim ticketNum As UInt16


        ' UInt16 limits ticket numbers to 0-65535; blank, negative, non-numeric or larger input is
        ' rejected without an upload attempt.
        If UInt16.TryParse(tbTicketNum.Text, ticketNum) Then
            'the ticket number has resolved to a number
            'disable our things and attempt the upload
            EnableGuiItems(False)

            lblStatus.Text = "Please wait while package listing is sent to Trac."
            ' Lets the status text repaint before the blocking call below.
            Application.DoEvents()

            'attempt the ticket upload
            lblStatus.Text = MainForm.AttachVersionsToTicket(ticketNum, tbDescription.Text)

            'reenable our things
            EnableGuiItems(True)
        Else
            'the ticket number did not resolve to a number
            lblStatus.Text = "Enter a valid number for the ticket."
            Exit Sub
        End If

    End Sub

    Private Sub EnableGuiItems(ByVal enabled As Boolean)
        Me.btnAttach.Enabled = enabled
        Me.btnClose.Enabled = enabled
        Me.tbTicketNum.Enabled = enabled
        Me.tbDescription.Enabled = enabled
    End Sub
End Class
