Public Class MainForm

    ''' <summary>
    ''' The listing that the grid shows; every job works on this one table.
    ''' </summary>
    Private versionTable As New QDVersionTable

    ''' <summary>
    ''' Set once the window starts closing, so that a read in progress stops at its next DoEvents
    ''' step.
    ''' </summary>
    Private isClosing As Boolean = False

    Private Sub MainForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        dgvVersions.DataSource = versionTable
    End Sub

    Private Sub MainForm_FormClosing(ByVal sender As System.Object, ByVal e As FormClosingEventArgs) Handles MyBase.FormClosing
        isClosing = True
    End Sub

    ''' <summary>
    ''' Keeps the window alive during a long read; throws ApplicationExitException once the window
    ''' is closing, which ends the read.
    ''' </summary>
    Private Sub DoEventsOrExit()
        Application.DoEvents()
        If isClosing Then
            Throw New ApplicationExitException
        End If
    End Sub

    ''' <summary>
    ''' Lists each file directly in the SystemFolder setting with its MD5 hash and file version, then
    ''' each CAN node with its device name and software version.
    ''' </summary>
    Private Sub btnReadSystem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnReadSystem.Click

        Dim can As QdCan = QdCan.Instance()
        Dim folder As String = ConfigurationManager.AppSettings("SystemFolder")
        If String.IsNullOrEmpty(folder) Then
            folder = Application.StartupPath
        End If

        can.MyDoEventsMethod = AddressOf DoEventsOrExit
        Try
            versionTable.ClearSystemVersionItems()

            For Each f As String In Directory.GetFiles(folder)
                Dim hash As String
                Using md5 As MD5 = MD5.Create(), s As FileStream = File.OpenRead(f)
                    hash = BitConverter.ToString(md5.ComputeHash(s)).Replace("-", "")
                End Using
                ' Files without a version are listed by hash alone.
                Dim version As String = FileVersionInfo.GetVersionInfo(f).FileVersion
                If String.IsNullOrEmpty(version) Then
                    version = hash
                End If
                versionTable.AddOrUpdateItem(Path.GetFileName(f), version, hash, True)
                DoEventsOrExit()
            Next

            If can.IsSimulating Then
                lblStatus.Text = "System files read. The CAN interface was not found, so no nodes were read."
            Else
                For id As Integer = 1 To 32
                    Try
                        Dim name As String = can.ReadSDO(id, &H1008, 0, TCanType.STR)
                        Dim version As String = can.ReadSDO(id, &H100A, 0, TCanType.STR)
                        versionTable.AddOrUpdateItem("Node " & id & ": " & name, version, QDVersionTable.NO_HASH_STRING, True)
                    Catch ex As CANException
                        ' The node is not on the bus or lacks its name or version.
                    End Try
                Next
                lblStatus.Text = "System files and CAN nodes read."
            End If
        Catch ex As ApplicationExitException
        End Try

    End Sub

    ''' <summary>
    ''' Asks for a package listing and reads it as the system's or as the comparison's, by the
    ''' button.
    ''' </summary>
    Private Sub btnOpen_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOpenSystem.Click, btnOpenComparison.Click
        Using dlg As New OpenFileDialog
            dlg.InitialDirectory = QDVersionTable.PACKAGE_LISTINGS_DIRECTORY
            dlg.Filter = "Package listings (*" & QDVersionTable.PACKAGE_LISTINGS_EXTENSION & ")|*" & QDVersionTable.PACKAGE_LISTINGS_EXTENSION
            If dlg.ShowDialog(Me) = DialogResult.OK Then
                Dim read As Boolean
                If sender Is btnOpenSystem Then
                    read = versionTable.ReadSystemVersionsFromFile(dlg.FileName)
                Else
                    read = versionTable.ReadComparisonVersionsFromFile(dlg.FileName)
                End If
                lblStatus.Text = If(read, "Listing read from ", "Could not read ") & dlg.FileName
            End If
        End Using
    End Sub

    Private Sub btnSaveSystem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSaveSystem.Click
        lblStatus.Text = If(versionTable.SaveSystemVersionsToFile(), "System listing saved to ", "Could not save ") & versionTable.currentSystemPackageListingFile
    End Sub

    ''' <summary>
    ''' Compares the listings and colours each row as the comparison summary names it.
    ''' </summary>
    Private Sub btnCompare_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCompare.Click
        lblStatus.Text = versionTable.RunComparison()
        For Each row As DataGridViewRow In dgvVersions.Rows
            Dim result As Object = CType(row.DataBoundItem, DataRowView)(QDVersionTable.COMPARISON_RESULT_COLUMN)
            Select Case result
                Case QDVersionTable.QDVersionComparisonResult.HashNotMatched
                    row.DefaultCellStyle.BackColor = Color.Violet
                Case QDVersionTable.QDVersionComparisonResult.RevNotMatched
                    row.DefaultCellStyle.BackColor = Color.Red
                Case QDVersionTable.QDVersionComparisonResult.PresentInSystemOnly
                    row.DefaultCellStyle.BackColor = Color.Orange
                Case QDVersionTable.QDVersionComparisonResult.PresentInComparisonOnly
                    row.DefaultCellStyle.BackColor = Color.Yellow
                Case Else
                    row.DefaultCellStyle.BackColor = Color.Empty
            End Select
        Next
    End Sub

    Private Sub btnAttachToTrac_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAttachToTrac.Click
        TracAttachFrm.ShowDialog(Me)
    End Sub

    ''' <summary>
    ''' Saves the system listing and attaches that file to a Trac ticket with the XML-RPC call
    ''' ticket.putAttachment.
    ''' </summary>
    ''' <returns>The text that TracAttachFrm shows: the result, Trac's fault or the error.</returns>
    Public Function AttachVersionsToTicket(ByVal ticketNum As UInt16, ByVal description As String) As String

        Dim saved As Boolean = versionTable.SaveSystemVersionsToFile()
        Dim listing As String = versionTable.currentSystemPackageListingFile
        If Not saved Then
            Return "Could not save " & listing
        End If
        ' The listing path is a Windows path: its file name follows the last backslash.
        Dim attachmentName As String = Mid(listing, InStrRev(listing, "\") + 1)

        Try
            Dim request As XDocument = <?xml version="1.0"?>
                                       <methodCall>
                                           <methodName>ticket.putAttachment</methodName>
                                           <params>
                                               <param><value><int><%= ticketNum %></int></value></param>
                                               <param><value><string><%= attachmentName %></string></value></param>
                                               <param><value><string><%= description %></string></value></param>
                                               <param><value><base64><%= Convert.ToBase64String(File.ReadAllBytes(listing)) %></base64></value></param>
                                               <param><value><boolean>1</boolean></value></param>
                                           </params>
                                       </methodCall>
            Using client As New WebClient
                client.Encoding = Encoding.UTF8
                client.Headers(HttpRequestHeader.ContentType) = "text/xml"
                Dim reply As XDocument = XDocument.Parse(client.UploadString(ConfigurationManager.AppSettings("TracUrl"), request.ToString()))
                If reply...<fault>.Any() Then
                    Return (From m In reply...<member> Where m.<name>.Value = "faultString" Select m.<value>.Value).First()
                End If
                Return "Package listing attached to ticket #" & ticketNum & " as " & reply...<param>.<value>.Value
            End Using
        Catch ex As Exception
            Return ex.Message
        End Try

    End Function

End Class
