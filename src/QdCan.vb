' Wraps the cancomm.dll calls in a lazily created singleton that registers CANopen nodes on first
' use and reads and writes typed SDO values. Values are converted to and from raw byte buffers.
' Instance tries to open the board, and when the DLL cannot be found it substitutes a nested
' simulating subclass whose overrides return zeros or empty strings and ignore writes. ReadSDO and
' WriteSDO run the same loop: register the node through AddNode, call the native function up to
' numAttempts times, and use ErrorString's bRetry flag to choose between waiting, retrying or
' throwing CANException. An optional MyDoEventsMethod delegate runs immediately before and after
' every native SDO call.
#Region "Imports"
Imports System
Imports Versions.CANCOMM
Imports System.Runtime.InteropServices
Imports System.Runtime.CompilerServices
#End Region


''' <summary>
''' This class contains the basic functions for interacting with
''' the cancomm.dll wrapper for the CAN bus
''' </summary>
''' <remarks>This class is a singleton,
''' and once it is instantiated, it can never be destructed</remarks>
Public Class QdCan
    ''' <summary>
    ''' Written by ErrorString on every call, which first resets it to False, and read by the SDO
    ''' loops right after the first ErrorString call in each failed attempt.
    ''' </summary>
    Dim bRetry As Boolean
    ''' <summary>
    ''' Attempt count shared by numberOfAttempts and attempts; only the attempts setter enforces a
    ''' minimum of 1.
    ''' </summary>
    Dim numAttempts As Integer = 1
    ''' <summary>
    ''' Exposed as an Integer through printErrors; VB converts between Boolean and Integer on each
    ''' access.
    ''' </summary>
    Dim printErrorsVal As Boolean = True
    Delegate Sub MyDoEventsDelegate()
    ''' <summary>
    ''' Handle written by QD_InitBoard and passed as the board argument of every later native call.
    ''' </summary>
    Public BrdHandle As Int16
    ''' <summary>
    ''' SDO channel number passed as sdo_no on every read and write.
    ''' </summary>
    Const CC_SDO_Num As Byte = 1
    ''' <summary>
    ''' Holds the singleton; once set, Instance returns it unchanged for the rest of the process.
    ''' </summary>
    Private Shared ThisInstance As QdCan
    ''' <summary>
    ''' Indexed by node ID with bounds 0 to 32, so 33 entries; AddNode raises
    ''' IndexOutOfRangeException for any ID above 32.
    ''' </summary>
    Dim NodeAdded(32) As Boolean

    Public MyDoEventsMethod As MyDoEventsDelegate = Nothing
    ''' <summary>
    ''' Set True only by SimulatingQDCan's constructor, so IsSimulating tells whether Instance fell
    ''' back to the simulator.
    ''' </summary>
    Dim iIsSimulating As Boolean = False

    Public ReadOnly Property IsSimulating() As Boolean
        Get
            Return iIsSimulating
        End Get
    End Property

    ''' <summary>
    ''' Blocks the calling thread for the given number of milliseconds; Wait uses it between
    ''' retries.
    ''' </summary>
    Private Declare Sub Sleep Lib "kernel32" (ByVal dwMilliseconds As Integer)

    ''' <summary>
    ''' Stores the count with no lower bound. A value of 0 or less makes the SDO loops run zero
    ''' times, so ReadSDO returns Nothing without reading and WriteSDO sends nothing and raises no
    ''' error.
    ''' </summary>
    Public Property numberOfAttempts() As Integer
        Get
            Return numAttempts
        End Get
        Set(ByVal value As Integer)
            numAttempts = value
        End Set
    End Property


    ''' <summary>
    ''' Substituted by Instance when the native library cannot be loaded. It overrides TestNode,
    ''' ReadSDO, WriteSDO, SetPreOperational and SetOperational, so none of them reaches
    ''' cancomm.dll.
    ''' </summary>
    Private Class SimulatingQDCan
        Inherits QdCan
        Sub New()
            iIsSimulating = True
        End Sub
        ''' <summary>
        ''' Always reports success, so AddNode marks any node ID from 0 to 32 as added.
        ''' </summary>
        Public Overrides Function TestNode(ByVal NodeID As Integer) As Boolean
            Return True
        End Function
        ''' <summary>
        ''' Skips AddNode, so any node ID is accepted. Numeric, binary and unknown types give 0 and
        ''' STR gives an empty string, whatever the index or subindex; other enum values get a
        ''' message string instead of an exception.
        ''' </summary>
        Public Overrides Function ReadSDO(ByVal nodeID As Long, ByVal sdIndex As Long, ByVal sdSubIndex As Long, ByVal valType As TCanType) As Object

            Select Case valType
                Case TCanType.F32, TCanType.F64, TCanType.S16, TCanType.S32, TCanType.S64, _
                    TCanType.S8, TCanType.U16, TCanType.U32, TCanType.U64, TCanType.U8
                    Return 0
                Case TCanType.Bin
                    Return 0
                Case TCanType.unknown
                    Return 0
                Case TCanType.STR
                    Return ""
                Case Else
                    Return "Unexpected data type for SDORead"
            End Select
        End Function

        ''' <summary>
        ''' Discards the write without converting value and without calling AddNode, so inputs that
        ''' would make the base class throw pass silently here.
        ''' </summary>
        Public Overrides Sub WriteSDO(ByVal nodeID As Integer, ByVal sdIndex As Integer, ByVal sdSubIndex As Integer, ByVal value As Object, ByVal valType As Versions.TCanType)

        End Sub

        ''' <summary>
        ''' In simulation both state changes do nothing and never throw.
        ''' </summary>
        Public Overrides Sub SetPreOperational(ByVal nodeID As Long)

        End Sub

        Public Overrides Sub SetOperational(ByVal nodeID As Long)

        End Sub
    End Class
    ''' <summary>
    ''' Builds the instance on the first call only. Later calls return the stored object, real or
    ''' simulated, so a library that becomes available afterwards is not picked up.
    ''' </summary>
    Public Shared Function Instance() As QdCan
        If ThisInstance Is Nothing Then
            ThisInstance = New QdCan()
            ' Only a missing DLL makes InitializeCan fail. The native status codes are discarded,
            ' so a present DLL that reports an error still yields the real instance.
            If Not ThisInstance.InitializeCan() Then
                ThisInstance = New SimulatingQDCan()
            End If
        End If
        Return ThisInstance
    End Function
    ''' <summary>
    ''' QD_InitBoard must run first because it writes BrdHandle, which QD_InitInterface then uses to
    ''' select COP_k_1000_KB from the COP_k_BAUD_CIA table.
    ''' </summary>
    Protected Function InitializeCan() As Boolean
        Try
            CANCOMM.QD_InitBoard(BrdHandle, 0, 0, 0, 0)
            CANCOMM.QD_InitInterface(BrdHandle, COP_k_BAUD_CIA, COP_k_1000_KB)
            Return True
        Catch ex As DllNotFoundException
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Registers each ID at most once. The NodeAdded flag short-circuits later calls, so TestNode
    ''' runs until it first succeeds, and a failed node is tried again on the next call after
    ''' throwing CANException.
    ''' </summary>
    Public Sub AddNode(ByVal NodeID As Integer)
        If Not NodeAdded(NodeID) Then
            If TestNode(NodeID) Then
                NodeAdded(NodeID) = True
            Else
                Throw New CANException("Could Not Add Node " & NodeID & " in AddNode()")
            End If
        End If
    End Sub

    ''' <summary>
    ''' The node counts as present only if both QD_AddNode and QD_SearchNode return R_OK. It is
    ''' added with fixed arguments: profile 401, device type 0, guard time 500 and lifetime 3.
    ''' </summary>
    Public Overridable Function TestNode(ByVal NodeID As Integer) As Boolean
        If CANCOMM.QD_AddNode(BrdHandle, NodeID, 401, 0, 500, 3) = CANCOMMReturnCode.R_OK Then
            If CANCOMM.QD_SearchNode(BrdHandle, NodeID) = CANCOMMReturnCode.R_OK Then
                Return True
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Val skips leading spaces and stops at the first non-numeric character, so an expanded "$Rev:
    ''' 123 $" gives Mid text " 123 $" and a result of 123.
    ''' </summary>
    Public ReadOnly Property Version() As Long
        Get
            ' The number follows "$Rev:"; the unexpanded keyword gives 0.
            Return Val(Mid("$Rev$", 6))
        End Get
    End Property

    ''' <summary>
    ''' Uses the same backing field as numberOfAttempts but raises values below 1 to 1; setting 0
    ''' stores 1, so each SDO call still tries once.
    ''' </summary>
    Public Property attempts() As Integer
        Get
            Return numAttempts
        End Get
        Set(ByVal value As Integer)
            numAttempts = value
            If numAttempts < 1 Then
                numAttempts = 1
            End If
        End Set
    End Property

    ''' <summary>
    ''' Setting any nonzero Integer stores True. Reading returns -1 for True and 0 for False,
    ''' through VB's implicit Boolean–Integer conversion.
    ''' </summary>
    Public Property printErrors() As Integer
        Get
            Return printErrorsVal
        End Get
        Set(ByVal value As Integer)
            printErrorsVal = value
        End Set
    End Property

    ''' <summary>
    ''' Maps an error number to display text and, as a side effect, sets bRetry. bRead only changes
    ''' the wording for COP_k_LOAD_ERR.
    ''' </summary>
    Private Function ErrorString(ByVal errNum As Long, Optional ByVal bRead As Boolean = False) As String
        Dim sErrorString As String

        bRetry = False

        Select Case errNum
            Case &H5040000& 'unspecified error occurred
                sErrorString = "unspecified error occurred"
                bRetry = True
            Case CANOpenError.COP_k_UNKNOWN_DATATYPE
                sErrorString = "datatype does not match, length of service parameter does not match"
            Case CANOpenError.COP_k_DATATYPE_LENGTH_TO_HIGH
                sErrorString = "datatype does not match, length of service parameter too high"
            Case CANOpenError.COP_k_DATATYPE_LENGTH_TO_LOW
                sErrorString = "datatype does not match, length of service parameter too low"
            Case CANOpenError.COP_k_NO_SUBINDEX
                sErrorString = "subindex does not exist"
            Case CANOpenError.COP_k_READ_WRITE_ONLY
                sErrorString = "unsupported access to an object"
            Case CANOpenError.COP_k_READ_WRITE_ONLY_READ
                sErrorString = "attempt to read a write only object"
            Case CANOpenError.COP_k_READ_WRITE_ONLY_WRITE
                sErrorString = "attempt to write a read only object"
            Case CANOpenError.COP_k_RANGE_OVERFLOW
                sErrorString = "value of parameter too high"
            Case CANOpenError.COP_k_RANGE_UNDERFLOW
                sErrorString = "value of parameter too low"
            Case CANOpenError.COP_k_NO_MAPPING
                sErrorString = "object cannot be mapped to the appeal"
            Case CANOpenError.COP_k_PDO_TOO_LONG
                sErrorString = "the number and length of the ojects to be mapped would exceed PDO length"
            Case CANOpenError.COP_k_INVALID_VALUE
                sErrorString = "general parameter incompatibility error"
            ' Unlike the other object-dictionary and data-type errors above it, a missing object
            ' is marked retryable.
            Case CANOpenError.COP_k_NO_OBJECT
                sErrorString = "object does not exist in object directory"
                bRetry = True
            Case CANOpenError.COP_k_LOAD_ERR
                If bRead Then
                    sErrorString = "load failed due to hardware error"
                Else
                    sErrorString = "save failed due to hardware error"
                End If
                bRetry = True
            Case CANOpenError.COP_k_GEN_INT_ERR
                sErrorString = "general interrupt error"
                bRetry = True
            Case CANOpenError.COP_k_RES_NOT_AVAIL
                sErrorString = "resource not available"
                bRetry = True
            Case CANOpenError.COP_k_RANGE_EXCEEDED
                sErrorString = "value range of parameter exceeded"
                bRetry = True
            Case CANOpenError.COP_k_INVALID_SEQ_NUM
                sErrorString = "invalid sequence number"
                bRetry = True
            Case CANOpenError.COP_k_INVALID_BLK_SIZE
                sErrorString = "invalid block size"
                bRetry = True
            Case CANOpenError.COP_k_CRC_ERR
                sErrorString = "CRC checksum error"
                bRetry = True
            Case CANOpenError.COP_k_UNKNOWN_SPECIFIER
                sErrorString = "client/server command specifier not valid or unknown"
                bRetry = True
            Case CANOpenError.COP_k_OUT_OF_MEMORY
                sErrorString = "out of memory"
                bRetry = True
            Case CANOpenError.COP_k_SERVICE_NOT_EXECUTED
                sErrorString = "data cannot be transferred or stored to the application"
                bRetry = True
            Case CANOpenError.COP_k_LOCAL_CONTROL
                sErrorString = "data cannot be transferred of stored to the application because of local control"
                bRetry = True
            Case CANOpenError.COP_k_PRESENT_DEVICE_STATE
                sErrorString = "data cannot be transferred or stored to the application because of the present device state"
                bRetry = True
            ' The last listed code that is not retryable; every case after this one in the Select
            ' sets bRetry.
            Case CANOpenError.COP_k_NO
                sErrorString = "CAN Open internal error"
            ' Unlisted codes print in hex and are retryable; errNum 4660 gives "error 0x1234".
            Case Else
                sErrorString = "error 0x" & Hex(errNum)
                bRetry = True
        End Select

        Return sErrorString
    End Function

    ''' <summary>
    ''' Converts seconds to whole milliseconds by rounding: Wait(1.0) sleeps 1000 ms and
    ''' Wait(0.0004) sleeps 0.
    ''' </summary>
    Private Sub Wait(ByVal TimeSec As Double)
        Sleep(CType(TimeSec * 1000, Integer))
    End Sub

    ''' <summary>
    ''' Converts value to the native-order bytes of valType, then sends them through the retry loop.
    ''' Types without a case here, including S64, U64 and unknown, leave aTxLen at 0, so nothing is
    ''' sent and no error is raised.
    ''' </summary>
    Public Overridable Sub WriteSDO(ByVal nodeID As Integer, ByVal sdIndex As Integer, ByVal sdSubIndex As Integer, ByVal value As Object, ByVal valType As TCanType)
        Dim irc As Integer
        Dim aTxLen As Integer
        Dim [cType] As String
        Dim byteArray(0 To 255) As Byte
        Dim sError As String
        Dim i As Integer

        Dim aSdoConfirm(0 To 3) As Byte
        Dim aSdoErr(0 To 0) As UInteger

        ' The node is registered before any conversion, so an unreachable node throws before value
        ' is examined.
        AddNode(nodeID)

        'figure out data type and put into byteArray
        Select Case valType
            Case TCanType.S8
                Dim tarray(0 To 0) As SByte
                aTxLen = 1
                [cType] = "Byte"
                ' CType from Object checks the range, so 200 given as S8 throws OverflowException
                ' instead of wrapping; the other numeric cases behave the same.
                tarray(0) = CType(value, SByte)
                ' ReDim leaves one spare byte beyond the value (indices 0 to aTxLen); only aTxLen
                ' bytes are copied and reported to QD_WriteSDO.
                ReDim byteArray(0 To aTxLen)
                Buffer.BlockCopy(tarray, 0, byteArray, 0, aTxLen)
            Case TCanType.U8
                Dim tarray(0 To 0) As Byte
                aTxLen = 1
                [cType] = "Byte"
                tarray(0) = CType(value, Byte)
                ReDim byteArray(0 To aTxLen)
                Buffer.BlockCopy(tarray, 0, byteArray, 0, aTxLen)
            Case TCanType.S16
                Dim tarray(0 To 0) As Int16
                aTxLen = 2
                [cType] = "Integer"
                tarray(0) = CType(value, Int16)
                ReDim byteArray(0 To aTxLen)
                Buffer.BlockCopy(tarray, 0, byteArray, 0, aTxLen)
            Case TCanType.U16
                Dim tarray(0 To 0) As UInt16
                aTxLen = 2
                [cType] = "Integer"
                tarray(0) = CType(value, UInt16)
                ReDim byteArray(0 To aTxLen)
                Buffer.BlockCopy(tarray, 0, byteArray, 0, aTxLen)
            Case TCanType.S32
                Dim tarray(0 To 0) As Int32
                aTxLen = 4
                [cType] = "Long"
                tarray(0) = CType(value, Int32)
                ReDim byteArray(0 To aTxLen)
                Buffer.BlockCopy(tarray, 0, byteArray, 0, aTxLen)
            Case TCanType.U32
                Dim tarray(0 To 0) As UInt32
                aTxLen = 4
                [cType] = "Long"
                tarray(0) = CType(value, UInt32)
                ReDim byteArray(0 To aTxLen)
                Buffer.BlockCopy(tarray, 0, byteArray, 0, aTxLen)
            Case TCanType.F32
                Dim tarray(0 To 0) As Single
                aTxLen = 4
                [cType] = "Single"
                tarray(0) = CType(value, Single)
                ReDim byteArray(0 To aTxLen)
                Buffer.BlockCopy(tarray, 0, byteArray, 0, aTxLen)
            Case TCanType.F64
                Dim tarray(0 To 0) As Double
                aTxLen = 8
                [cType] = "Double"
                tarray(0) = CType(value, Double)
                ReDim byteArray(0 To aTxLen)
                Buffer.BlockCopy(tarray, 0, byteArray, 0, aTxLen)
            Case TCanType.Bin
                ' value has to be a Byte array here. Payloads are capped at 240 bytes, so a
                ' 300-byte array sends only its first 240.
                If SizeOfByteArray(value) > 240 Then
                    aTxLen = 240
                Else
                    aTxLen = SizeOfByteArray(value)
                End If
                ' Unlike the numeric cases, the buffer is exactly aTxLen bytes. An empty array
                ' gives aTxLen 0 and a zero-length buffer, so nothing is sent.
                ReDim byteArray(0 To aTxLen - 1)
                [cType] = "Domain"
                Buffer.BlockCopy(value, 0, byteArray, 0, aTxLen)

            Case TCanType.STR
                ' Strings are cut to 240 characters, and each character is stored as its Asc code.
                If Len(value) > 240 Then value = Left(value, 240)
                aTxLen = Len(value)
                ReDim byteArray(0 To aTxLen + 1)
                For i = 0 To (aTxLen - 1)
                    byteArray(i) = Asc(Mid(value, (i + 1), 1))
                Next i
                ' After the loop i equals aTxLen, so the 0 terminator lands just past the text but
                ' is not counted; "AB" sends 2 bytes, 65 and 66. An empty string gives aTxLen 0
                ' and is not sent.
                byteArray(i) = 0
                [cType] = "String"
            Case Else
                aTxLen = 0
                [cType] = "Unknown"
        End Select

        'send command
        If aTxLen > 0 Then
            ' Each pass makes one QD_WriteSDO call. Setting n to numAttempts ends the loop early,
            ' because Next then steps n past the bound.
            Dim n As Integer = 1
            For n = 1 To numAttempts
                If MyDoEventsMethod IsNot Nothing Then MyDoEventsMethod.Invoke()
                irc = CANCOMM.QD_WriteSDO(BrdHandle, nodeID, CC_SDO_Num, CType(sdIndex, UInt16), CType(sdSubIndex, UInt16), CType(aTxLen, UInt16), byteArray, aSdoConfirm)
                ' The first four confirmation bytes are reinterpreted as one UInteger, the code
                ' shown in the error message.
                Buffer.BlockCopy(aSdoConfirm, 0, aSdoErr, 0, Marshal.SizeOf(aSdoErr(0)))
                If MyDoEventsMethod IsNot Nothing Then MyDoEventsMethod.Invoke()
                ' The retry decision comes from the return code irc, while the message text
                ' describes the confirmation code aSdoErr(0); the two may differ.
                If irc <> CANCOMMReturnCode.R_OK Then
                    Dim retry As String = ""
                    ' Called only to set bRetry; the returned text is discarded.
                    ErrorString(irc)
                    If bRetry Then
                        If n < numAttempts Then
                            retry = " - retrying..."
                            ' Pauses one second before the next attempt; no pause follows the
                            ' final attempt.
                            Wait(1.0)
                        Else
                            retry = " - giving up!"
                        End If
                    Else
                        retry = ""
                        ' A non-retryable error jumps to the last attempt, so the throw below
                        ' fires on this pass.
                        n = numAttempts
                    End If

                    If valType = TCanType.Bin Then
                        sError = "WriteSDO returned error """ & ErrorString(aSdoErr(0)) & """ while writing binary data as " & [cType] & _
                        " to " & nodeID & ": 0x" & Hex(sdIndex) & ", 0x" & Hex(sdSubIndex) & retry

                    Else
                        sError = "WriteSDO returned error """ & ErrorString(aSdoErr(0)) & """ while writing """ & value & """ as " & [cType] & _
                        " to " & nodeID & ": 0x" & Hex(sdIndex) & ", 0x" & Hex(sdSubIndex) & retry

                    End If
                    ' Throws only on the last attempt, whether reached by using up retries or by
                    ' the jump above. With numAttempts 3 and a retryable error every time, two
                    ' one-second waits come before the throw.
                    If n = numAttempts Then
                        Throw New CANException(sError)
                    End If
                Else
                    ' Success ends the loop with no exception.
                    n = numAttempts
                End If
            Next

        End If

    End Sub

    ''' <summary>
    ''' Passes the four fields of an SDO_Object to ReadSDO, so overrides such as the simulator's
    ''' apply here too.
    ''' </summary>
    Public Function ReadSDO_Obj(ByVal sdoObj As SDO_Object) As Object
        Return ReadSDO(sdoObj.nodeID, sdoObj.sdIndex, sdoObj.sdSubIndex, sdoObj.valType)
    End Function

    ''' <summary>
    ''' The Int16 status is used as a Boolean, so any nonzero return throws. AddNode is not called,
    ''' and nodeID is narrowed from Long to the native Byte parameter.
    ''' </summary>
    Public Overridable Sub SetPreOperational(ByVal nodeID As Long)
        If CANCOMM.QD_SetPreOperational(BrdHandle, nodeID) Then
            Throw New CANException(String.Format("Error in SetPreOperational({0})", nodeID))
        End If
    End Sub
    Public Overridable Sub SetOperational(ByVal nodeID As Long)
        If CANCOMM.QD_SetOperational(BrdHandle, nodeID) Then
            Throw New CANException(String.Format("Error in SetOperational({0})", nodeID))
        End If
    End Sub
    ''' <summary>
    ''' Reads into a 256-byte buffer through the retry loop, then reinterprets the received bytes as
    ''' valType. When the reported length is 0 nothing is decoded and the result is Nothing.
    ''' </summary>
    Public Overridable Function ReadSDO(ByVal nodeID As Long, ByVal sdIndex As Long, ByVal sdSubIndex As Long, ByVal valType As TCanType) As Object
        Dim byteArray(0 To 255) As Byte
        Dim aDataLen As Integer
        Dim irc As Integer
        Dim returnVal As Object
        Dim sError As String
        Dim i As Integer

        Dim aSdoConfirm(0 To 3) As Byte
        Dim aSdoErr(0 To 0) As UInteger

        AddNode(nodeID)
        returnVal = Nothing

        ' Same retry scheme as WriteSDO: success or a non-retryable error sets i to numAttempts,
        ' and only the last pass throws.
        For i = 1 To numAttempts
            If MyDoEventsMethod IsNot Nothing Then MyDoEventsMethod.Invoke()
            ' The received byte count comes back through aDataLen.
            irc = CANCOMM.QD_ReadSDO(BrdHandle, nodeID, CC_SDO_Num, sdIndex, sdSubIndex, aDataLen, byteArray, aSdoConfirm)
            Buffer.BlockCopy(aSdoConfirm, 0, aSdoErr, 0, Marshal.SizeOf(aSdoErr(0)))
            If MyDoEventsMethod IsNot Nothing Then MyDoEventsMethod.Invoke()
            If irc <> CANCOMMReturnCode.R_OK Then
                Dim retry As String = ""
                ErrorString(irc)
                If bRetry Then
                    If i < numAttempts Then
                        retry = " - retrying..."
                        Wait(1.0)
                    Else
                        retry = " - giving up!"
                    End If
                Else
                    retry = ""
                    i = numAttempts
                End If
                ' Passing True selects the "load" wording for COP_k_LOAD_ERR.
                sError = "ReadSDO returned error """ & ErrorString(aSdoErr(0), True) & """ while reading " & nodeID & ": 0x" & Hex(sdIndex) & ", 0x" & Hex(sdSubIndex) & retry
                If i = numAttempts Then Throw New CANException(sError)
            Else
                i = numAttempts
            End If
        Next

        ' BlockCopy throws ArgumentException when aDataLen exceeds the target, such as 4 bytes
        ' received for U16, and this is reported as a length mismatch. Fewer bytes leave the high
        ' bytes zero: a single byte 5 read as U32 gives 5 on a little-endian machine.
        Try
            If aDataLen > 0 Then
                Select Case valType
                    Case TCanType.S8
                        Dim tarray(0 To 0) As SByte
                        Buffer.BlockCopy(byteArray, 0, tarray, 0, aDataLen)
                        returnVal = tarray(0)
                    Case TCanType.U8
                        Dim tarray(0 To 0) As Byte
                        Buffer.BlockCopy(byteArray, 0, tarray, 0, aDataLen)
                        returnVal = tarray(0)

                    Case TCanType.S16
                        Dim tarray(0 To 0) As Int16
                        Buffer.BlockCopy(byteArray, 0, tarray, 0, aDataLen)
                        returnVal = tarray(0)

                    Case TCanType.U16
                        Dim tarray(0 To 0) As UInt16
                        Buffer.BlockCopy(byteArray, 0, tarray, 0, aDataLen)
                        returnVal = tarray(0)
                    Case TCanType.S32

                        Dim tarray(0 To 0) As Int32
                        Buffer.BlockCopy(byteArray, 0, tarray, 0, aDataLen)
                        returnVal = tarray(0)
                    Case TCanType.U32
                        Dim tarray(0 To 0) As UInt32
                        Buffer.BlockCopy(byteArray, 0, tarray, 0, aDataLen)
                        returnVal = tarray(0)
                    Case TCanType.S64

                        Dim tarray(0 To 0) As Int64
                        Buffer.BlockCopy(byteArray, 0, tarray, 0, aDataLen)
                        returnVal = tarray(0)
                    Case TCanType.U64
                        Dim tarray(0 To 0) As UInt64
                        Buffer.BlockCopy(byteArray, 0, tarray, 0, aDataLen)
                        returnVal = tarray(0)
                    Case TCanType.F32
                        Dim tarray(0 To 0) As Single
                        Buffer.BlockCopy(byteArray, 0, tarray, 0, aDataLen)
                        returnVal = tarray(0)
                    Case TCanType.F64
                        Dim tarray(0 To 0) As Double
                        Buffer.BlockCopy(byteArray, 0, tarray, 0, aDataLen)
                        returnVal = tarray(0)
                    Case TCanType.Bin
                        ' Both Bin and unknown return the whole 256-element buffer, whatever
                        ' aDataLen is.
                        returnVal = byteArray
                    Case TCanType.unknown
                        returnVal = byteArray

                    ' Zero bytes are skipped rather than ending the string, and Chr turns each
                    ' remaining byte into a character; the loop reuses i from the retry loop.
                    Case TCanType.STR
                        Dim s As String = ""
                        For i = 0 To aDataLen - 1
                            If byteArray(i) <> 0 Then s = s & Chr(byteArray(i))
                        Next i
                        returnVal = s

                    ' Enum values without a case return a message string instead of throwing.
                    Case Else
                        returnVal = "Unexpected data type for SDORead"
                End Select
            End If
        Catch ex As ArgumentException
            ' The expected count comes from LengthOfCANType, which is 0 for types that are not
            ' fixed-size.
            Throw New CANException("ReadSDO returned error: bad length. Got " & aDataLen & " but expected " & LengthOfCANType(valType))
        End Try
        Return returnVal
    End Function

    ''' <summary>
    ''' Element count from the array bounds; bounds 0 To 9 give 10.
    ''' </summary>
    Private Function SizeOfByteArray(ByVal value() As Byte) As UInt32
        SizeOfByteArray = UBound(value) - LBound(value) + 1
    End Function

    ''' <summary>
    ''' Byte width of each fixed-size type and 0 for all others; only ReadSDO's length error message
    ''' uses it.
    ''' </summary>
    Private Function LengthOfCANType(ByVal type As TCanType) As Integer
        Select Case type
            Case TCanType.F32
                LengthOfCANType = 4
            Case TCanType.F64
                LengthOfCANType = 8
            Case TCanType.S16
                LengthOfCANType = 2
            Case TCanType.S32
                LengthOfCANType = 4
            Case TCanType.S64
                LengthOfCANType = 8
            Case TCanType.S8
                LengthOfCANType = 1
            Case TCanType.U16
                LengthOfCANType = 2
            Case TCanType.U32
                LengthOfCANType = 4
            Case TCanType.U64
                LengthOfCANType = 8
            Case TCanType.U8
                LengthOfCANType = 1
            Case Else
                LengthOfCANType = 0

        End Select
    End Function


End Class

''' <summary>
''' Raised by AddNode, the SDO retry loops and the operational-state calls, carrying the formatted
''' message text.
''' </summary>
Public Class CANException
    Inherits ApplicationException
    Public Sub New(ByVal messageValue As String)
        MyBase.New(messageValue)
    End Sub
End Class
