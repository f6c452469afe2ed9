''' <summary>
''' Through TracAttachFrm as the user drives it, against the Trac stand-in that tests/run starts with
''' the tickets folder TRAC_TICKETS, which holds ticket 5.
''' </summary>
Public Class TracAttachTests

    Private ReadOnly ticketFolder As String = Path.Combine(Environment.GetEnvironmentVariable("TRAC_TICKETS"), "5")

    Private Shared Function Attach(ByVal ticket As String) As String
        Using frm As New TracAttachFrm
            frm.Show()
            frm.tbTicketNum.Text = ticket
            frm.tbDescription.Text = "Listing from the tests"
            frm.btnAttach.PerformClick()
            Return frm.lblStatus.Text
        End Using
    End Function

    <Fact>
    Public Sub AttachPutsTheSavedListingIntoTheTicket()
        ' TracAttachFrm sends the listing of the main window, the default instance.
        Dim main As MainForm = Global.Versions.My.MyProject.Forms.MainForm
        main.Show()
        CType(main.dgvVersions.DataSource, QDVersionTable).AddOrUpdateItem("app.exe", "1.0", QDVersionTable.NO_HASH_STRING, True)

        Dim status As String = Attach("5")
        main.Close()

        Assert.StartsWith("Package listing attached to ticket #5 as ", status)
        Dim name As String = status.Substring(status.LastIndexOf(" ") + 1)
        Dim sent As String = File.ReadAllText(Path.Combine(ticketFolder, name))
        Assert.Equal("app.exe: 1.0" & Environment.NewLine, sent)
        Assert.Equal(File.ReadAllText(QDVersionTable.PACKAGE_LISTINGS_DIRECTORY & name), sent)
    End Sub

    <Fact>
    Public Sub BadTicketsShowWhyInTheStatus()
        Dim attached As Integer = Directory.GetFiles(ticketFolder).Length
        Assert.Equal("Enter a valid number for the ticket.", Attach(""))
        Assert.Equal(attached, Directory.GetFiles(ticketFolder).Length)
        Assert.Equal("Ticket 99 does not exist.", Attach("99"))
    End Sub

End Class
