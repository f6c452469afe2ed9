''' <summary>
''' Through QdCan.Instance() on the bus of nodes.txt, which tests/run hands to the CAN driver
''' stand-in.
''' </summary>
Public Class QdCanTests

    ''' <summary>
    ''' Instance() hands out one shared object, so the settings made in the constructor carry into
    ''' every test. xUnit runs the constructor before each test.
    ''' </summary>
    Private ReadOnly can As QdCan = QdCan.Instance()

    Public Sub New()
        ' The DoEvents step of a main window that an earlier test closed would end every transfer.
        can.MyDoEventsMethod = Nothing
        ' A single attempt makes a failing read throw at once; the retry test raises it to 2.
        can.attempts = 1
    End Sub

    <Fact>
    Public Sub WrittenValuesReadBack()
        Assert.False(can.IsSimulating)
        Assert.Equal(0L, can.Version)
        can.WriteSDO(5, &H2000, 1, -123456, TCanType.S32)
        Assert.Equal(Of Object)(-123456, can.ReadSDO(5, &H2000, 1, TCanType.S32))
        can.WriteSDO(5, &H2000, 2, 1.5F, TCanType.F32)
        Assert.Equal(Of Object)(1.5F, can.ReadSDO(5, &H2000, 2, TCanType.F32))
        can.WriteSDO(5, &H2000, 3, "Hello", TCanType.STR)
        Assert.Equal(Of Object)("Hello", can.ReadSDO(5, &H2000, 3, TCanType.STR))
        can.WriteSDO(5, &H2000, 4, New Byte() {1, 2, 3}, TCanType.Bin)
        ' Only the first three bytes are compared, because the binary read may return more than
        ' was written.
        Assert.Equal(New Byte() {1, 2, 3}, CType(can.ReadSDO(5, &H2000, 4, TCanType.Bin), Byte()).Take(3))
    End Sub

    <Fact>
    Public Sub BusErrorsThrowCANException()
        Assert.Contains("object does not exist in object directory", Assert.Throws(Of CANException)(Function() can.ReadSDO(3, &H6000, 0, TCanType.U8)).Message)
        ' Node 20 is not on the bus.
        Assert.Contains("Could Not Add Node", Assert.Throws(Of CANException)(Function() can.ReadSDO(20, &H1008, 0, TCanType.STR)).Message)
        ' Reading node 3's string object as U16 fails with a length error.
        Assert.Contains("bad length", Assert.Throws(Of CANException)(Function() can.ReadSDO(3, &H1008, 0, TCanType.U16)).Message)
        can.SetOperational(3)
        can.SetPreOperational(3)
        Assert.Throws(Of CANException)(Sub() can.SetOperational(20))
        Assert.Throws(Of CANException)(Sub() can.SetPreOperational(20))
    End Sub

    <Fact>
    Public Sub FailingReadRetriesAfterAPause()
        can.attempts = 2
        Dim watch As Stopwatch = Stopwatch.StartNew()

        Dim ex As CANException = Assert.Throws(Of CANException)(Function() can.ReadSDO(3, &H6000, 0, TCanType.U8))

        Assert.EndsWith("giving up!", ex.Message)
        ' The lower bound shows a pause of nearly a second between the two attempts.
        Assert.InRange(watch.ElapsedMilliseconds, 900, 5000)
    End Sub

End Class
