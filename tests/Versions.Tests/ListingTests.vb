' The tests share the CAN bus, the Trac stand-in and the working folder, so they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Each test builds its own QDVersionTable; only SaveSystemVersionsToFile and the files it writes
''' touch shared state.
''' </summary>
Public Class ListingTests

    <Fact>
    Public Sub SaveThenOpenKeepsEachLineForm()
        Dim hash As String = New String("C"c, 32)
        Dim table As New QDVersionTable
        ' A version equal to its hash is saved as the hash alone, so this row becomes "data.bin: "
        ' and the hash.
        table.AddOrUpdateItem("data.bin", hash, hash, True)
        table.AddOrUpdateItem("app.exe", "1.2.3.4", hash, True)
        table.AddOrUpdateItem("NodeTool.exe", "1.0", hash, True)
        ' Rows with NO_HASH_STRING save as name and version only, e.g. "notes.txt: 7".
        table.AddOrUpdateItem("notes.txt", "7", QDVersionTable.NO_HASH_STRING, True)
        ' The name itself holds ": ", so reading back must keep "Node 12: Motor" whole and take
        ' only "2.1" as the version.
        table.AddOrUpdateItem("Node 12: Motor", "2.1", QDVersionTable.NO_HASH_STRING, True)
        table.AddOrUpdateItem("Node 4", "0.9", QDVersionTable.NO_HASH_STRING, True)

        table.SaveSystemVersionsToFile()

        Dim saved As String = table.currentSystemPackageListingFile
        Assert.Equal({"data.bin: " & hash, "app.exe: " & hash & " 1.2.3.4", "NodeTool.exe: " & hash & " 1.0", "notes.txt: 7", "Node 12: Motor: 2.1", "Node 4: 0.9"}, File.ReadAllLines(saved))
        Dim opened As New QDVersionTable
        Assert.True(opened.ReadSystemVersionsFromFile(saved))
        Assert.Equal(6, opened.Rows.Count)
        For i As Integer = 0 To 5
            ' Whole ItemArrays are compared, so the read must restore each column and keep the
            ' saved row order.
            Assert.Equal(table.Rows(i).ItemArray, opened.Rows(i).ItemArray)
        Next
    End Sub

    <Fact>
    Public Sub OpeningAMissingListingReturnsFalse()
        ' A missing file gives False rather than an exception.
        Assert.False(New QDVersionTable().ReadSystemVersionsFromFile("missing" & QDVersionTable.PACKAGE_LISTINGS_EXTENSION))
    End Sub

End Class
