Imports System.IO
Imports System.Text


Public Enum TCanType
    unknown = 0
    S8
    U8
    S16
    U16
    S32
    U32
    S64
    U64
    F32
    F64
    STR
    Bin
End Enum

Public Structure SDO_Object
    Public nodeID As Long
    Public sdIndex As Long
    Public sdSubIndex As Long
    Public valType As TCanType
End Structure

''' <summary>
''' One row per file, module or node, holding the system and comparison values side by side so both
''' listings are compared row by row.
''' </summary>
Public Class QDVersionTable
    Inherits DataTable

    ''' <summary>
    ''' The column with the file name.
    ''' </summary>
    ''' <remarks></remarks>
    Public Const FILE_COLUMN As String = "File or Module"

    ''' <summary>
    ''' The column with the revision for the system.
    ''' </summary>
    ''' <remarks></remarks>
    Public Const SYSTEM_REV_COLUMN As String = "System Version"

    ''' <summary>
    ''' The column with the hash for the BRIRIREX system.
    ''' </summary>
    ''' <remarks></remarks>
    Public Const SYSTEM_HASH_COLUMN As String = "System Hash"

    ''' <summary>
    ''' The column with the revision for the thing being compared to the system.
    ''' </summary>
    ''' <remarks></remarks>
    Public Const COMPARISON_REV_COLUMN As String = "Comparison Version"

    ''' <summary>
    ''' The column with the hash for the thing being compared.
    ''' </summary>
    ''' <remarks></remarks>
    Public Const COMPARISON_HASH_COLUMN As String = "Comparison Hash"

    ''' <summary>
    ''' The column holding the result of the comparison at the end of "runComparison" (see below).
    ''' </summary>
    ''' <remarks></remarks>
    Public Const COMPARISON_RESULT_COLUMN As String = "Comparison Result"

    ''' <summary>
    ''' The column holding the category to which this file or module belongs to (app software, etc.)
    ''' </summary>
    ''' <remarks></remarks>
    Public Const COMPARISON_CATEGORY_COLUMN As String = "Comparison Category"

    ''' <summary>
    ''' The directory where package listings are stored, unless otherwise specified.
    ''' </summary>
    ''' <remarks></remarks>
    Public Const PACKAGE_LISTINGS_DIRECTORY As String = "C:\QDLogs\PackageListings\"

    ''' <summary>
    ''' The extension of the package listing files.
    ''' </summary>
    ''' <remarks></remarks>
    Public Const PACKAGE_LISTINGS_EXTENSION As String = ".pkglist"

    'Comparison Result constants

    Public Const NOT_PRESENT_STRING As String = "Item not found"
    Public Const NO_HASH_STRING As String = "No hash"

    ''' <summary>
    ''' A simple enumeration of the results of a comparison between the table and the system.
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum QDVersionComparisonResult
        Matched
        RevNotMatched
        HashNotMatched
        PresentInSystemOnly
        PresentInComparisonOnly
    End Enum

    ''' <summary>
    ''' Nothing for a DateTime is DateTime.MinValue, which stays until the first save.
    ''' </summary>
    Private _saveTime As DateTime = Nothing
    Public ReadOnly Property saveTime() As DateTime
        Get
            Return _saveTime
        End Get
    End Property

    Private _currentSystemPackageListingFile As String = ""
    Public ReadOnly Property currentSystemPackageListingFile() As String
        Get
            Return _currentSystemPackageListingFile
        End Get
    End Property

    Private Const UNKNOWN_CATEGORY As String = "Unknown"

    ''' <summary>
    ''' All columns hold strings except the result column, which holds the enum and stays DBNull
    ''' until RunComparison sets it.
    ''' </summary>
    Sub New()
        ' Define the columns each row will have.  All column names and types MUST be defined here.
        Dim c As New DataColumn
        c.DataType = System.Type.GetType("System.String")
        c.ColumnName = FILE_COLUMN
        Columns.Add(c)

        c = New DataColumn
        c.DataType = System.Type.GetType("System.String")
        c.ColumnName = SYSTEM_REV_COLUMN
        Columns.Add(c)

        c = New DataColumn
        c.DataType = System.Type.GetType("System.String")
        c.ColumnName = SYSTEM_HASH_COLUMN
        Columns.Add(c)

        c = New DataColumn
        c.DataType = System.Type.GetType("System.String")
        c.ColumnName = COMPARISON_REV_COLUMN
        Columns.Add(c)

        c = New DataColumn
        c.DataType = System.Type.GetType("System.String")
        c.ColumnName = COMPARISON_HASH_COLUMN
        Columns.Add(c)

        c = New DataColumn
        c.DataType = System.Type.GetType("System.String")
        c.ColumnName = COMPARISON_CATEGORY_COLUMN
        Columns.Add(c)

        c = New DataColumn
        c.DataType = GetType(QDVersionComparisonResult)
        c.ColumnName = COMPARISON_RESULT_COLUMN
        Columns.Add(c)

    End Sub

    ''' <summary>
    ''' Saves the system package listings to a file.  Writes errors to the console rather than passing an exception up, so the only indication of failure is in the return value.
    ''' </summary>
    ''' <returns>Whether the file write was successful.</returns>
    ''' <remarks></remarks>
    Public Function SaveSystemVersionsToFile() As Boolean

        Dim sw As StreamWriter = Nothing
        Dim JobFinished As Boolean = False

        Try

            If Not Directory.Exists(PACKAGE_LISTINGS_DIRECTORY) Then
                Directory.CreateDirectory(PACKAGE_LISTINGS_DIRECTORY)
            End If

            _saveTime = Now()
            ' The name is stamped to the second, so two saves within one second share a path and
            ' File.CreateText overwrites the first. The path is stored before the file is created,
            ' so it names the new file even when writing then fails.
            _currentSystemPackageListingFile = PACKAGE_LISTINGS_DIRECTORY & "VersionListing_" & _saveTime.ToString("yyyyMMdd-HHmmss") & PACKAGE_LISTINGS_EXTENSION

            sw = File.CreateText(_currentSystemPackageListingFile)

            For Each r As DataRow In Rows
                ' Rows present only in the comparison carry NOT_PRESENT_STRING as system version
                ' and are left out, so the file holds the system listing alone.
                If r(SYSTEM_REV_COLUMN) <> NOT_PRESENT_STRING Then
                    sw.WriteLine(FileLine(r))
                End If
            Next
            sw.Close()
            JobFinished = True

        Catch ex As ApplicationExitException
            ' A new ApplicationExitException is thrown so the general handler below does not
            ' swallow it; any other error reaches the console and makes the result False.
            Throw New ApplicationExitException
        Catch ex As Exception
            Console.WriteLine("Error writing package listing to file: " & ex.Message)
        Finally
            If sw IsNot Nothing Then
                sw.Close()
            End If
        End Try

        Return JobFinished

    End Function

    ' Helper function: given a row, returns the row data as a line of text
    Public Shared Function FileLine(ByRef r As DataRow) As String
        ' These are the three forms AddLineFromFile parses back. When the hash doubles as the
        ' version (hash-only input), only the hash is written. With a real hash the line is "name:
        ' HASH version". With NO_HASH_STRING, as for Node rows, it is "name: version".
        If r(SYSTEM_HASH_COLUMN) = r(SYSTEM_REV_COLUMN) Then
            Return r(FILE_COLUMN) & ": " & r(SYSTEM_HASH_COLUMN)
        ElseIf r(SYSTEM_HASH_COLUMN) <> NO_HASH_STRING Then
            Return r(FILE_COLUMN) & ": " & r(SYSTEM_HASH_COLUMN) & " " & r(SYSTEM_REV_COLUMN)
        Else
            Return r(FILE_COLUMN) & ": " & r(SYSTEM_REV_COLUMN)
        End If
    End Function

    ''' <summary>
    ''' Reads the system package listing from a file.  Writes errors to the console rather than passing an exception up, so the only indication of failure is in the return value.
    ''' </summary>
    ''' <param name="fileName">The file name to read from</param>
    ''' <returns>Whether the file read was successful.</returns>
    ''' <remarks></remarks>
    Public Function ReadSystemVersionsFromFile(ByVal fileName As String) As Boolean

        ' Clearing comes first and is not undone, so a failed read leaves the system columns reset
        ' and rows that were only in the old system listing gone.
        ClearSystemVersionItems()

        Return ReadVersionsFromFile(fileName, True)

    End Function

    ''' <summary>
    ''' Reads the package listing to compare to the system from a file.  Writes errors to the console rather than passing an exception up, so the only indication of failure is in the return value.
    ''' </summary>
    ''' <param name="fileName">The file name to read from</param>
    ''' <returns>Whether the file read was successful.</returns>
    ''' <remarks></remarks>
    Public Function ReadComparisonVersionsFromFile(ByVal fileName As String) As Boolean

        ' As with the system read, a failed read leaves the comparison columns already cleared.
        ClearComparisonVersionItems()

        Return ReadVersionsFromFile(fileName, False)

    End Function

    ''' <summary>
    ''' Common private function that actually does the reading.
    ''' </summary>
    ''' <param name="fileName">The file name to read from.</param>
    ''' <param name="AddToSystem">Whether to add the items to the system or the comparison file.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function ReadVersionsFromFile(ByVal fileName As String, ByVal AddToSystem As Boolean) As Boolean

        Dim IsNode As Boolean
        Dim sr As StreamReader = Nothing
        Dim JobFinished As Boolean = False
        Dim s As String
        Dim PlaceOfColon As Integer
        ' Items before any "[...]" line fall under "Base".
        Dim currentCategory As String = "Base"

        Try


            'Open the file for reading
            sr = File.OpenText(fileName)
            'Loop until there is nothing left to read
            Do While sr.Peek >= 0
                ' Each line has its own Try, so a line that throws is skipped and reading goes on.
                ' An empty line throws at s.First and is dropped this way.
                Try
                    'Read the current line from the file
                    s = sr.ReadLine()
                    'Check for the category designator
                    If s.First = "["c And s.Last = "]"c Then
                        ' All brackets are removed, so "[App Software]" becomes "App Software";
                        ' header lines add no item.
                        currentCategory = Replace(Replace(s, "[", ""), "]", "")
                        PlaceOfColon = 0
                    ElseIf Left(s, 5) = "Node " Then 'lines with "Node X" are "nodes"
                        ' The name "Node X: device" holds a colon itself, so the last colon
                        ' splits a "Node" line. A line with none adds no item.
                        PlaceOfColon = InStrRev(s, ":")
                        IsNode = True
                    ElseIf s.First = "*"c Then  'comments
                        PlaceOfColon = 0
                    Else  'all other lines
                        ' The first colon from the third character on splits name and value; a
                        ' colon in the first two characters is not taken as the separator.
                        PlaceOfColon = InStr(3, s, ":")
                        IsNode = False
                    End If

                    If (PlaceOfColon <> 0) Then
                        ' For "app.exe: 1.2" the colon is at 8 and the length is 12, so the name
                        ' is "app.exe" and the value is the last 4 characters, " 1.2", cleaned
                        ' later. The name is passed untrimmed.
                        AddLineFromFile(Left(s, PlaceOfColon - 1), Right(s, Len(s) - PlaceOfColon), AddToSystem, IsNode, currentCategory)
                    End If
                Catch ex As ApplicationExitException
                    Throw New ApplicationExitException
                Catch ex As Exception
                End Try
            Loop

            ' Only a system read records the file name, and only after the whole file was read.
            If AddToSystem Then
                _currentSystemPackageListingFile = fileName
            End If

            ' True even when single lines were skipped; False only when the file cannot be opened
            ' or read.
            JobFinished = True

        Catch ex As ApplicationExitException
            Throw New ApplicationExitException
        Catch ex As Exception
            Console.WriteLine("Error reading package listing from file: " & ex.Message)
        Finally
            If (sr IsNot Nothing) Then
                sr.Close()
            End If
        End Try

        Return JobFinished

    End Function

    ''' <summary>
    ''' Adds (or updates) an item from the table.
    ''' </summary>
    ''' <param name="sFileOrNode">The file, module or node name.</param>
    ''' <param name="sHashAndVersion">The hash and version of the file or module.</param>
    ''' <param name="AddToSystem">Whether to add the version to the System version or the Comparison version.</param>
    ''' <param name="AddAsNode">Whether this is a "Node #" line, in which case the hash will be assumed to not be present.</param>
    ''' <param name="category">The category to which this item belongs</param>
    ''' <remarks>
    ''' Nodes have no hash, so their hash is set to NO_HASH.
    ''' </remarks>
    Private Sub AddLineFromFile(ByVal sFileOrNode As String, ByVal sHashAndVersion As String, ByVal AddToSystem As Boolean, ByVal AddAsNode As Boolean, ByVal category As String)
        Dim versionNumber As String
        Dim hash As String


        'If this is a "Node #" line, the hash will be assumed to not be present.  Set the version to the version and the hash item to NO_HASH
        If AddAsNode Then

            ' Node values carry no hash; the whole value is the version.
            versionNumber = Me.CleanString(sHashAndVersion)
            hash = NO_HASH_STRING

        Else

            ' extract the hash and version

            sHashAndVersion = Me.CleanString(sHashAndVersion)

            ' The hash is the first 32 hex digits of the cleaned value, with no separator required
            ' after them. For "<32 hex digits> 1.2" the hash is those digits and the version is
            ' "1.2".
            Dim hashCheck As System.Text.RegularExpressions.Match = System.Text.RegularExpressions.Regex.Match(sHashAndVersion, "^[A-Fa-f0-9]{32}")

            If hashCheck.Success Then

                hash = hashCheck.Value
                ' Replace runs before upper-casing so it matches the hash as written in the file;
                ' it removes every occurrence of that text.
                versionNumber = Me.CleanString(Replace(sHashAndVersion, hash, ""))

                ' Hashes read in either case are stored in one case, so the same hash from both
                ' listings compares equal.
                hash = hash.ToUpper()

                ' A line holding only a hash gets the hash as its version too, so such items
                ' compare by hash. FileLine relies on hash = version to write the hash alone.
                If versionNumber = "" Then
                    versionNumber = hash
                End If

            Else

                ' Without a leading hash the whole cleaned value is the version.
                hash = NO_HASH_STRING
                versionNumber = sHashAndVersion
            End If

        End If

        Me.AddOrUpdateItem(sFileOrNode, versionNumber, hash, AddToSystem, category)

    End Sub

    ''' <summary>
    ''' Adds or updates an item (version/file name/hash) in the version table.
    ''' </summary>
    ''' <param name="sFileOrNode">The file, module or node name.</param>
    ''' <param name="Version">The version of the item.</param>
    ''' <param name="Hash">The hash of the item.</param>
    ''' <param name="AddToSystem">Whether to add it to the system or the comparison.</param>
    ''' <remarks></remarks>
    Public Sub AddOrUpdateItem(ByVal sFileOrNode As String, ByVal Version As String, ByVal Hash As String, ByVal AddToSystem As Boolean, Optional ByVal category As String = UNKNOWN_CATEGORY)

        Dim vStringToUpdate, hStringToUpdate, vStringToSkip, hStringToSkip As String
        Dim rv, rCatching As DataRow

        If (AddToSystem) Then
            vStringToUpdate = SYSTEM_REV_COLUMN
            hStringToUpdate = SYSTEM_HASH_COLUMN
            vStringToSkip = COMPARISON_REV_COLUMN
            hStringToSkip = COMPARISON_HASH_COLUMN
        Else
            vStringToUpdate = COMPARISON_REV_COLUMN
            hStringToUpdate = COMPARISON_HASH_COLUMN
            vStringToSkip = SYSTEM_REV_COLUMN
            hStringToSkip = SYSTEM_HASH_COLUMN
        End If

        'See if the item is in this datatable
        rCatching = Nothing
        sFileOrNode = CleanString(sFileOrNode)
        For Each rv In Rows
            ' Names match ignoring case, and the first matching row wins. The name is compared
            ' trimmed, as a new row stores it.
            If String.Compare(rv(FILE_COLUMN), sFileOrNode, True) = 0 Then
                rCatching = rv
                Exit For
            End If
        Next

        If rCatching IsNot Nothing Then
            'Update items: version, hash, category (only if it's a comparison item)
            rCatching(vStringToUpdate) = Version
            rCatching(hStringToUpdate) = Hash
            ' Only comparison reads set the category; a system read keeps an existing row's
            ' category.
            If Not AddToSystem Then
                rCatching(COMPARISON_CATEGORY_COLUMN) = category
            End If
            ' And if it's new make a new row with the correct items
        Else

            Dim r As DataRow

            'Create the new row
            r = NewRow()

            'Fill the row
            r(FILE_COLUMN) = sFileOrNode
            r(vStringToUpdate) = Version
            r(hStringToUpdate) = Hash
            ' The other listing's columns get NOT_PRESENT_STRING. Clearing and RunComparison rely
            ' on this marker to find one-sided rows.
            r(vStringToSkip) = NOT_PRESENT_STRING
            r(hStringToSkip) = NOT_PRESENT_STRING
            If AddToSystem Then
                ' Rows seen only in the system listing get the Unknown category until a comparison
                ' read sets one.
                r(COMPARISON_CATEGORY_COLUMN) = UNKNOWN_CATEGORY
            Else
                r(COMPARISON_CATEGORY_COLUMN) = category
            End If

            'Add this row to the table
            Rows.Add(r)
        End If

    End Sub

    ''' <summary>
    ''' Clears the system version listing.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub ClearSystemVersionItems()

        ClearItemsThatAreNotPresentInSystemOrComparison(True)

    End Sub

    ''' <summary>
    ''' Clears the comparison version listing.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub ClearComparisonVersionItems()

        ClearItemsThatAreNotPresentInSystemOrComparison(False)

    End Sub

    ''' <summary>
    ''' Removes items that are not present in the other listing and clears the version and hash of the listing being cleared.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub ClearItemsThatAreNotPresentInSystemOrComparison(ByVal ClearSystem As Boolean)

        ' vStringToCheck is the other listing's version column. A row that the other listing marks
        ' as not present would hold nothing after clearing, so it is deleted. Every other row keeps
        ' the other listing and has this listing's version and hash reset to NOT_PRESENT_STRING.
        Dim vStringToCheck As String
        Dim vStringToClear As String
        Dim hStringToClear As String

        If (ClearSystem) Then
            vStringToCheck = COMPARISON_REV_COLUMN
            vStringToClear = SYSTEM_REV_COLUMN
            hStringToClear = SYSTEM_HASH_COLUMN
        Else
            vStringToCheck = SYSTEM_REV_COLUMN
            vStringToClear = COMPARISON_REV_COLUMN
            hStringToClear = COMPARISON_HASH_COLUMN
        End If

        Dim rowIndex As Integer = 0
        ' Rows stay in the Added state unless AcceptChanges has run, so Delete removes the row at
        ' once and the next row slides into index rowIndex. That is why rowIndex only advances when a
        ' row is kept.
        While rowIndex < Rows.Count
            Try
                If Rows.Item(rowIndex).Item(vStringToCheck) = NOT_PRESENT_STRING Then
                    Rows.Item(rowIndex).Delete()
                Else
                    Rows.Item(rowIndex).Item(vStringToClear) = NOT_PRESENT_STRING
                    Rows.Item(rowIndex).Item(hStringToClear) = NOT_PRESENT_STRING
                    rowIndex += 1
                End If
            Catch ex As InvalidCastException
                rowIndex += 1
            End Try
        End While

    End Sub

    ''' <summary>
    ''' Run after all of the files and/or modules have been read from the system and package listing file.  Compares the hashes and versions of the files.
    ''' </summary>
    ''' <returns>A comparison summary for the user</returns>
    ''' <remarks>
    ''' Hashes are only compared when the versions match and both hashes are present.
    ''' </remarks>
    Public Function RunComparison() As String

        Dim stringToReturn As String
        Dim NoProblems As Boolean = True
        Dim HashNotMatched As Boolean = False
        Dim RevNotMatched As Boolean = False
        Dim NotInComparison As Boolean = False
        Dim NotInSystem As Boolean = False

        'Go through the rows and perform needed checks
        Dim r As DataRow
        ' Versions are checked first. An item whose versions match only fails when both sides have
        ' a real hash and the hashes differ, so a Node or unhashed item matches on version alone.
        For Each r In Rows
            ' Perform version check: does the item have the same version in v1 and v2?
            ' if so, check the hash (if it's present in both v1 and v2)
            If r(SYSTEM_REV_COLUMN) = r(COMPARISON_REV_COLUMN) Then

                ' Perform hash check: do the hashes match?
                If r(SYSTEM_HASH_COLUMN) <> NO_HASH_STRING And r(COMPARISON_HASH_COLUMN) <> NO_HASH_STRING And r(SYSTEM_HASH_COLUMN) <> r(COMPARISON_HASH_COLUMN) Then
                    ' Hash is not matched
                    r(COMPARISON_RESULT_COLUMN) = QDVersionComparisonResult.HashNotMatched
                    NoProblems = False
                    HashNotMatched = True
                Else
                    ' Things are matched
                    r(COMPARISON_RESULT_COLUMN) = QDVersionComparisonResult.Matched
                End If

            ElseIf r(SYSTEM_REV_COLUMN) = NOT_PRESENT_STRING Then
                r(COMPARISON_RESULT_COLUMN) = QDVersionComparisonResult.PresentInComparisonOnly
                NoProblems = False
                NotInSystem = True
            ElseIf r(COMPARISON_REV_COLUMN) = NOT_PRESENT_STRING Then
                r(COMPARISON_RESULT_COLUMN) = QDVersionComparisonResult.PresentInSystemOnly
                NoProblems = False
                NotInComparison = True
            Else
                r(COMPARISON_RESULT_COLUMN) = QDVersionComparisonResult.RevNotMatched
                NoProblems = False
                RevNotMatched = True
            End If
        Next

        If (NoProblems) Then
            stringToReturn = "Comparison result: perfect match!"
        Else
            ' Only the kinds of mismatch that actually occurred are listed.
            stringToReturn = "Comparison result: not a match. Highlight colors:" & vbNewLine
            If HashNotMatched Then
                stringToReturn = stringToReturn & "Violet: hashes do not match but versions match." & vbNewLine
            End If
            If RevNotMatched Then
                stringToReturn = stringToReturn & "Red: versions do not match." & vbNewLine
            End If
            If NotInComparison Then
                stringToReturn = stringToReturn & "Orange: item in system but not comparison." & vbNewLine
            End If
            If NotInSystem Then
                stringToReturn = stringToReturn & "Yellow: in item comparison but not system."
            End If
        End If

        RunComparison = stringToReturn

    End Function

    ''' <summary>
    ''' Cleans a string.
    ''' </summary>
    ''' <param name="stringToFix">The string to "fix"</param>
    ''' <returns>The fixed string.</returns>
    ''' <remarks>
    ''' Changes NULL (ASCII 0) to SPACE (ASCII 32)
    ''' Trims whitespace from the beginning and end of the string (see: Trim())
    ''' </remarks>
    Private Function CleanString(ByVal stringToFix As String) As String
        ' NUL characters become spaces first so Trim also strips NUL padding: "1.2" & Chr(0) &
        ' Chr(0) becomes "1.2". The Mid statement changes only this local copy.
        For i = 1 To Len(stringToFix)
            If Asc(Mid(stringToFix, i, 1)) = 0 Then
                Mid(stringToFix, i, 1) = " "
            End If
        Next
        CleanString = Trim(stringToFix)
    End Function

End Class
