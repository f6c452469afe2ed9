''' <summary>
''' Drives MainForm through its buttons and checks the QDVersionTable bound to its grid.
''' MakeSystemFolder rebuilds SystemUnderTest before each read, so the read sees exactly two files:
''' one with a file version and one without. The read test expects only nodes 3 and 5 to answer on
''' the CAN bus of the test run. The close test queues a Close before the click, so the DoEvents
''' step inside the read throws and ends it. The compare test writes both listings by hand and
''' checks each row's colour against the result the table gives it.
''' </summary>
Public Class MainFormTests

    ''' <summary>
    ''' MD5 of the text "hello" and a line feed.
    ''' </summary>
    Private Const HELLO_HASH As String = "B1946AC92492D2347C6235B4D2611184"

    ''' <summary>
    ''' Fills the SystemFolder of the tests' App.config with an assembly and a plain file.
    ''' </summary>
    Private Shared Sub MakeSystemFolder()
        If Directory.Exists("SystemUnderTest") Then
            ' Files left by an earlier test would show up as extra rows and break the exact key
            ' list checked below.
            Directory.Delete("SystemUnderTest", True)
        End If
        Directory.CreateDirectory("SystemUnderTest")
        File.Copy(GetType(QDVersionTable).Assembly.Location, "SystemUnderTest/Versions.exe")
        ' A plain text file has no file version, so the read uses its hash as the version too.
        File.WriteAllText("SystemUnderTest/plain.txt", "hello" & vbLf)
    End Sub

    <Fact>
    Public Sub ReadSystemListsFilesAndNodes()
        MakeSystemFolder()
        Using form As New MainForm
            form.Show()
            form.btnReadSystem.PerformClick()

            ' ToDictionary throws on a repeated name, so a file or node listed twice fails the
            ' test here.
            Dim rows As Dictionary(Of String, DataRow) = CType(form.dgvVersions.DataSource, QDVersionTable).Rows.Cast(Of DataRow)().ToDictionary(Function(r) CStr(r(QDVersionTable.FILE_COLUMN)))
            ' Ordinal order puts capitals before lower case: "Node 3", "Node 5", "Versions.exe",
            ' then "plain.txt".
            Assert.Equal({"Node 3: Motor", "Node 5: Pump", "Versions.exe", "plain.txt"}, rows.Keys.OrderBy(Function(k) k, StringComparer.Ordinal))
            Assert.Equal(HELLO_HASH, rows("plain.txt")(QDVersionTable.SYSTEM_HASH_COLUMN))
            Assert.Equal(HELLO_HASH, rows("plain.txt")(QDVersionTable.SYSTEM_REV_COLUMN))
            Assert.Equal("1.0.0.0", rows("Versions.exe")(QDVersionTable.SYSTEM_REV_COLUMN))
            Assert.Matches("^[0-9A-F]{32}$", CStr(rows("Versions.exe")(QDVersionTable.SYSTEM_HASH_COLUMN)))
            Assert.Equal("2.1.0", rows("Node 3: Motor")(QDVersionTable.SYSTEM_REV_COLUMN))
            Assert.Equal(QDVersionTable.NO_HASH_STRING, rows("Node 5: Pump")(QDVersionTable.SYSTEM_HASH_COLUMN))
        End Using
    End Sub

    <Fact>
    Public Sub ClosingTheWindowStopsReadSystem()
        MakeSystemFolder()
        Dim form As New MainForm
        form.Show()
        Dim table As QDVersionTable = form.dgvVersions.DataSource

        ' The close waits in the queue until the DoEvents step after the first file.
        form.BeginInvoke(New MethodInvoker(AddressOf form.Close))
        ' The read runs synchronously. The first file is added, the following DoEvents step runs
        ' the queued Close, FormClosing sets the flag, and the thrown exception ends the read.
        form.btnReadSystem.PerformClick()

        ' Only the row added before that first DoEvents step remains, and no nodes are read.
        Assert.Equal(1, table.Rows.Count)
    End Sub

    <Fact>
    Public Sub CompareGivesEachResultItsColour()
        Dim h1 As String = New String("A"c, 32)
        Dim h2 As String = New String("B"c, 32)
        File.WriteAllLines("system.pkglist", {"same.dll: " & h1 & " 1.0", "hash.dll: " & h1 & " 2.0", "rev.dll: 1.0", "sysonly.dll: 1.0"})
        ' The comparison listing adds a line starting with "*" and a "[App Software]" header line.
        ' The check below expects the header to become the category of the rows that follow it.
        File.WriteAllLines("comparison.pkglist", {"* written by hand", "[App Software]", "same.dll: " & h1 & " 1.0", "hash.dll: " & h2 & " 2.0", "rev.dll: 1.1", "componly.dll: 1.0"})
        Dim expected As New Dictionary(Of String, Color) From {
            {"same.dll", Color.Empty}, {"hash.dll", Color.Violet}, {"rev.dll", Color.Red}, {"sysonly.dll", Color.Orange}, {"componly.dll", Color.Yellow}}

        Using form As New MainForm
            form.Show()
            Dim table As QDVersionTable = form.dgvVersions.DataSource
            Assert.True(table.ReadSystemVersionsFromFile("system.pkglist"))
            Assert.True(table.ReadComparisonVersionsFromFile("comparison.pkglist"))
            form.btnCompare.PerformClick()

            ' There are five rows, one for each name found in either listing.
            Assert.Equal(5, form.dgvVersions.Rows.Count)
            For Each row As DataGridViewRow In form.dgvVersions.Rows
                Dim item As DataRowView = row.DataBoundItem
                Assert.Equal(expected(item(QDVersionTable.FILE_COLUMN)), row.DefaultCellStyle.BackColor)
            Next
            Assert.Equal("App Software", table.Select("[File or Module] = 'componly.dll'")(0)(QDVersionTable.COMPARISON_CATEGORY_COLUMN))
            Assert.StartsWith("Comparison result: not a match.", form.lblStatus.Text)
        End Using
    End Sub

End Class
