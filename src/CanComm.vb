' Declares P/Invoke entry points into the native cancomm.dll, plus integer constants that choose a
' baud table and a baud rate. QD_InitBoard writes a board handle back into its ByRef argument.
' That handle is the first argument of every later board call: interface setup, node registration,
' state changes and SDO transfers. All functions except QD_ReleaseBoard and QD_TimeStamp return an
' Int16 status code for the caller to check.
Imports System.Runtime.InteropServices

''' <summary>
''' Class containing interop definitions for cancomm.dll
''' </summary>
Public Class CANCOMM

    ''' <summary>
    ''' Baud-table selectors, passed as the baudtable argument of QD_InitInterface; QdCan always
    ''' passes COP_k_BAUD_CIA.
    ''' </summary>
    Public Const COP_k_BAUD_CIA As Integer = 0
    Public Const COP_k_BAUD_STZP As Integer = 1
    ''' <summary>
    ''' Rate indices 0 through 8, passed as the baudrate argument of QD_InitInterface together with
    ''' one of the table selectors above.
    ''' </summary>
    Public Const COP_k_1000_KB As Integer = 0
    Public Const COP_k_800_KB As Integer = 1
    Public Const COP_k_500_KB As Integer = 2
    Public Const COP_k_250_KB As Integer = 3
    Public Const COP_k_125_KB As Integer = 4
    Public Const COP_k_100_KB As Integer = 5
    Public Const COP_k_50_KB As Integer = 6
    Public Const COP_k_20_KB As Integer = 7
    Public Const COP_k_10_KB As Integer = 8

    ''' <summary>
    ''' boardhdl is ByRef so the native side can store the new handle in the caller's variable; the
    ''' other arguments go in by value.
    ''' </summary>
    <DllImport("cancomm.dll", CharSet:=CharSet.Auto, SetLastError:=True)> _
    Public Shared Function QD_InitBoard(ByRef boardhdl As UInt16, ByVal board_type As UInt16, ByVal base_address As UInt16, ByVal irq_num As Byte, ByVal o_download As Byte) As Int16
    End Function

    <DllImport("cancomm.dll", CharSet:=CharSet.Auto, SetLastError:=True)> _
    Public Shared Sub QD_ReleaseBoard(ByVal boardhdl As UInt16)
    End Sub

    <DllImport("cancomm.dll", CharSet:=CharSet.Auto, SetLastError:=True)> _
    Public Shared Function QD_InitInterface(ByVal boardhdl As UInt16, ByVal baudtable As Byte, ByVal baudrate As Byte) As Int16
    End Function

    ''' <summary>
    ''' guardtime and lifetime are plain UInt16 values; QdCan's TestNode supplies fixed numbers for
    ''' them and for profil and dev_type.
    ''' </summary>
    <DllImport("cancomm.dll", CharSet:=CharSet.Auto, SetLastError:=True)> _
    Public Shared Function QD_AddNode(ByVal boardhdl As UInt16, ByVal node_no As Byte, ByVal profil As UInt16, ByVal dev_type As UInt16, ByVal guardtime As UInt16, ByVal lifetime As UInt16) As Int16
    End Function

    <DllImport("cancomm.dll", CharSet:=CharSet.Auto, SetLastError:=True)> _
    Public Shared Function QD_SearchNode(ByVal boardhdl As UInt16, ByVal node_no As Byte) As Int16
    End Function

    <DllImport("cancomm.dll", CharSet:=CharSet.Auto, SetLastError:=True)> _
    Public Shared Function QD_DeleteNode(ByVal boardhdl As UInt16, ByVal node_no As Byte) As Int16
    End Function

    <DllImport("cancomm.dll", CharSet:=CharSet.Auto, SetLastError:=True)> _
    Public Shared Function QD_SetOperational(ByVal boardhdl As UInt16, ByVal node_no As Byte) As Int16
    End Function

    <DllImport("cancomm.dll", CharSet:=CharSet.Auto, SetLastError:=True)> _
    Public Shared Function QD_SetPreOperational(ByVal boardhdl As UInt16, ByVal node_no As Byte) As Int16
    End Function

    ''' <summary>
    ''' Each LPArray argument passes a pointer to the first element of a managed array. p_cnfdata
    ''' receives a confirmation block, and QdCan reads its first four bytes as a UInteger error
    ''' code.
    ''' </summary>
    <DllImport("cancomm.dll", CharSet:=CharSet.Auto, SetLastError:=True)> _
    Public Shared Function QD_WriteSDO(ByVal boardhdl As UInt16, ByVal node_no As Integer, ByVal sdo_no As Byte, ByVal idx As UInt16, ByVal subidx As UInt16, ByVal txlen As UInt16, <MarshalAs(UnmanagedType.LPArray)> ByVal p_txdata() As Byte, <MarshalAs(UnmanagedType.LPArray)> ByVal p_cnfdata() As Byte) As Int16
    End Function

    ''' <summary>
    ''' p_rxlen is ByRef and carries back the number of bytes received. Only a pointer to p_rxdat is
    ''' passed, so the array has to hold the whole reply.
    ''' </summary>
    <DllImport("cancomm.dll", CharSet:=CharSet.Auto, SetLastError:=True)> _
    Public Shared Function QD_ReadSDO(ByVal boardhdl As UInt16, ByVal node_no As Byte, ByVal sdo_no As Byte, ByVal idx As UInt16, ByVal subidx As UInt16, ByRef p_rxlen As UInt16, <MarshalAs(UnmanagedType.LPArray)> ByVal p_rxdat() As Byte, <MarshalAs(UnmanagedType.LPArray)> ByVal p_cnfdata() As Byte) As Int16
    End Function

    ''' <summary>
    ''' Takes no board handle and returns a Double timestamp straight from the native library.
    ''' </summary>
    <DllImport("cancomm.dll", CharSet:=CharSet.Auto, SetLastError:=True)> _
    Public Shared Function QD_TimeStamp() As Double
    End Function
End Class
