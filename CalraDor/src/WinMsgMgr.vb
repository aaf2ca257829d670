' Extends the hidden message window to watch Windows device notifications: WM_DEVICECHANGE becomes
' DeviceNodesChange for node-list changes, and DeviceChange, with the port name, for port arrival
' or removal. Every message, including those, is then raised through WindowProc before default
' handling, and the two application messages are withheld from the base class. Exceptions thrown
' by event handlers are caught and ignored, so message processing continues after a failing
' handler.
Option Strict On
Option Explicit On
Option Infer Off


Imports System
Imports System.Windows.Forms
Imports System.Runtime.InteropServices

<DebuggerNonUserCode()> _
Friend Class WinMsgMgr
    Inherits MessageWindow

    ''' <summary>
    ''' Handlers receive the message by reference, so changes they make reach the base WndProc.
    ''' </summary>
    Public Event WindowProc(ByRef oMsg As Message)
    Public Event DeviceChange(ByVal szDevice As String, ByVal iAction As DeviceChangeConstants)

    Public Event DeviceNodesChange()

    Public Const WM_USER As Integer = &H400
    ''' <summary>
    ''' Application-defined IDs above WM_USER; WndProc raises them to WindowProc but never forwards
    ''' them to the base form.
    ''' </summary>
    Public Const WM_GNET_EVENT As Integer = WM_USER + &H1
    Public Const WM_GNET_POST_EVENT As Integer = WM_USER + &H2

    Private Const WM_DEVICECHANGE As Integer = &H219

    Private Const DBT_DEVTYP_OEM As Integer = &H0
    Private Const DBT_DEVTYP_DEVNODE As Integer = &H1
    Private Const DBT_DEVTYP_VOLUME As Integer = &H2
    Private Const DBT_DEVTYP_PORT As Integer = &H3
    Private Const DBT_DEVTYP_NET As Integer = &H4
    Private Const DBT_DEVNODES_CHANGED As Integer = &H7

    ''' <summary>
    ''' Only arrival and complete removal reach DeviceChange handlers, so the public enum exposes
    ''' just those two codes.
    ''' </summary>
    Public Enum DeviceChangeConstants As Integer
        DBT_DEVICEARRIVAL = &H8000    ' System detected a new device        
        DBT_DEVICEREMOVECOMPLETE = &H8004    ' Device is gone      
    End Enum

    Private Const DBT_DEVICEARRIVAL As Integer = &H8000 ' System detected a new device        
    Private Const DBT_DEVICEQUERYREMOVE As Integer = &H8001 ' Wants to remove, may fail       
    Private Const DBT_DEVICEQUERYREMOVEFAILED As Integer = &H8002 ' Removal aborted             
    Private Const DBT_DEVICEREMOVEPENDING As Integer = &H8003  ' About to remove, still avail.
    Private Const DBT_DEVICEREMOVECOMPLETE As Integer = &H8004 ' Device is gone              
    Private Const DBT_DEVICETYPESPECIFIC As Integer = &H8005 ' Type specific event           

    ''' <summary>
    ''' Managed view of a port broadcast: the size, type and reserved header followed by an inline
    ''' name of up to 32 characters.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Auto)>
    Private Structure DEV_BROADCAST_PORT
        Public DBCP_Size As Integer
        Public DBCP_DeviceType As Integer
        Public DBCP_Reserved As Integer
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=32)> Public DBCP_Names As String
    End Structure

    <DebuggerNonUserCode()> _
    Protected Overrides Sub WndProc(ByRef oMsg As Message)

        Dim oPort As DEV_BROADCAST_PORT
        Dim szDevice As String = Nothing

        Select Case oMsg.Msg
            Case WM_DEVICECHANGE
                Select Case oMsg.WParam.ToInt32()
                    Case DBT_DEVNODES_CHANGED
                        Try
                            RaiseEvent DeviceNodesChange()
                        Catch ex As Exception
                        End Try

                    Case DBT_DEVICEARRIVAL, DBT_DEVICEREMOVECOMPLETE
                        ' LParam is read with the port layout before the type is checked; the name
                        ' is used only when the header says the device is a port.
                        oPort = CType(Marshal.PtrToStructure(oMsg.LParam, GetType(DEV_BROADCAST_PORT)),
                                 DEV_BROADCAST_PORT)
                        If oPort.DBCP_DeviceType = DBT_DEVTYP_PORT Then
                            ' When the reported size is 14 or less, szDevice stays Nothing and
                            ' handlers still get the event.
                            If oPort.DBCP_Size > 14 Then
                                szDevice = oPort.DBCP_Names
                            End If
                            Try
                                If oMsg.WParam.ToInt32() = DBT_DEVICEARRIVAL Then
                                    RaiseEvent DeviceChange(szDevice, DeviceChangeConstants.DBT_DEVICEARRIVAL)
                                Else
                                    RaiseEvent DeviceChange(szDevice, DeviceChangeConstants.DBT_DEVICEREMOVECOMPLETE)
                                End If
                            Catch ex As Exception
                            End Try
                        End If
                End Select
        End Select

        Try
            RaiseEvent WindowProc(oMsg)
        Catch ex As Exception
        End Try

        Select Case oMsg.Msg
            Case WM_GNET_EVENT, WM_GNET_POST_EVENT
            Case Else
                MyBase.WndProc(oMsg)
        End Select

    End Sub

End Class
