' Wraps a native HID I/O library behind an MSComm-style serial port object, so code written for a
' COM port can talk to USB HID devices through properties such as PortOpen, Input, Output,
' Settings and the OnComm event. At construction the class picks the 32- or 64-bit binding by
' pointer size, probes which optional exports the loaded library offers, creates one native
' instance for the configured vendor and product IDs, and registers a callback. That callback
' turns native messages into OnComm, OnDevice and OnGHIDProc events. Opening a port detects
' whether the device accepts the USB300 command set. SendHIDCMD frames those commands as command,
' length and parameters on the control channel and waits for the reply by polling with a timeout.
' The flags m_bIsSendCMD and m_bIsSendCMDToData mark a running command, so readers, counters and
' the callback keep off the channel it owns.
Imports System.Runtime.InteropServices
Imports System.Reflection

<System.Diagnostics.DebuggerNonUserCodeAttribute()>
Friend Class GHIDIO
    Private Const GHIDIO_NAME As String = "HIDIO"

    Private Const USB300_SERIALTO_HIDEX As Short = 1
    Private Const USB300_SERIALTO_KEYBD As Short = 0
    Private Const USB300_PS2TO_KEYBD As Short = 1
    Private Const USB300_PS2TO_HIDEX As Short = 0
    Private Const USB300_HIDEXTO_SERIAL As Short = 1
    Private Const USB300_HIDEXTO_PS2 As Short = 0

    ''' <summary>
    ''' DeviceRemoveClosed is raised for the error-stop, remove-stop and close-remove messages.
    ''' DeviceRemove is raised for a plain removal message and DevicePlugin for an insertion
    ''' message.
    ''' </summary>
    Public Enum DeviceEventConstants
        DeviceRemove = 0
        DevicePlugin = 1
        DeviceRemoveClosed = 2
    End Enum

    ''' <summary>
    ''' Carries a plug or removal notice to OnDevice handlers. DeviceName is built by the callback
    ''' as DevicePrefix followed by the native index plus one. Device is the path string the library
    ''' reports through GetParamString for that same message.
    ''' </summary>
    <System.Diagnostics.DebuggerNonUserCodeAttribute()>
    <System.Diagnostics.DebuggerDisplay("DeviceName: {DeviceName}, Event: {[Event]}")>
    <System.Runtime.InteropServices.ProgId("OnDeviceEventArgs_NET.OnDeviceEventArgs")>
    Public NotInheritable Class OnDeviceEventArgs
        Inherits System.EventArgs
        Public ReadOnly [Event] As DeviceEventConstants
        Public ReadOnly DeviceName As String
        Public ReadOnly Device As String
        Sub New(iEvent As DeviceEventConstants, szDeviceName As String, szDevice As String)
            [Event] = iEvent
            DeviceName = szDeviceName
            Device = szDevice
        End Sub
    End Class

    ''' <summary>
    ''' Hands the raw callback arguments to OnGHIDProc handlers unchanged, so listeners can see
    ''' native messages that the typed events do not cover. While a USB300 command is running,
    ''' control-channel messages are withheld from this event.
    ''' </summary>
    <System.Diagnostics.DebuggerNonUserCodeAttribute()>
    <System.Diagnostics.DebuggerDisplay("wParam: {wParam}")>
    <System.Runtime.InteropServices.ProgId("OnGHIDProcEventArgs_NET.OnGHIDProcEventArgs")>
    Public NotInheritable Class OnGHIDProcEventArgs
        Inherits System.EventArgs
        Public ReadOnly wParam As Integer
        Public ReadOnly lParam As IntPtr

        Sub New(wParam As Integer, lParam As IntPtr)
            Me.wParam = wParam
            Me.lParam = lParam
        End Sub
    End Class

    ''' <summary>
    ''' Each of these three enums supplies one bit of the direction byte. Serial goes to bit 0, PS2
    ''' to bit 1 and the HID extension to bit 2, as packed in SetUSB300IODirect and unpacked in
    ''' GetUSB300IODirect.
    ''' </summary>
    Public Enum USB300SerialDirectConstants
        USB300_SERIALTO_HIDEX = 1
        USB300_SERIALTO_KEYBD = 0
    End Enum

    Public Enum USB300PS2DirectConstants
        USB300_PS2TO_KEYBD = 1
        USB300_PS2TO_HIDEX = 0
    End Enum

    ''' <summary>
    ''' USB300_HIDEXTO_PS2 and USB300_HIDEX_NULL share the value 0, so a stored 0 matches either
    ''' name when compared.
    ''' </summary>
    Public Enum USB300HIDDirectConstants
        USB300_HIDEXTO_SERIAL = 1
        USB300_HIDEXTO_PS2 = 0
        USB300_HIDEX_NULL = 0
    End Enum

    ''' <summary>
    ''' Set only while a port is open on a device detected as supporting the USB300 command set.
    ''' SendHIDCMD refuses to run while it is False. Closing the port also uses it to decide whether
    ''' the saved IO direction must be written back first.
    ''' </summary>
    Private m_bIsUSB300CmdSetEnabled As Boolean = False

    ''' <summary>
    ''' Kernel32 entry points used to find or load the native library by full path and to probe its
    ''' exports by name. The A aliases mean the path and the export name are passed as ANSI strings.
    ''' </summary>
    Private Declare Function GetModuleHandle Lib "kernel32" Alias "GetModuleHandleA" (ByVal lpModuleName As String) As IntPtr
    Private Declare Function LoadLibrary Lib "kernel32" Alias "LoadLibraryA" (ByVal lpLibFileName As String) As IntPtr
    Private Declare Function FreeLibrary Lib "kernel32" (ByVal hLibModule As IntPtr) As Boolean
    Private Declare Function GetProcAddress Lib "kernel32" (ByVal hModule As IntPtr, ByVal lpProcName As String) As IntPtr

    ''' <summary>
    ''' Holds one reference to the native library module. References go through a process-wide
    ''' use-count list, so several GHIDIO objects can share the same module and none frees it while
    ''' another still uses it.
    ''' </summary>
    <System.Diagnostics.DebuggerNonUserCodeAttribute()>
    Private Class GHIDIODLLHandle
        Private m_oDLLHandle As DLLHandle
        Public ReadOnly Handle As IntPtr
        ''' <summary>
        ''' Shared by every instance, so use counts are kept per module handle across all GHIDIO
        ''' objects in the process.
        ''' </summary>
        Private Shared m_oLoadHandleList As New DLLHandleList

        ''' <summary>
        ''' GetModuleHandle is tried first, so a module that is already mapped is reused without
        ''' raising the system load count. Only a handle obtained from LoadLibrary is marked as
        ''' loaded here, and only such a handle can later reach FreeLibrary. A zero handle, from a
        ''' missing file or an exception in the call, leaves m_oDLLHandle as Nothing, because
        ''' AddUseHandle ignores zero.
        ''' </summary>
        Public Sub New()
            Dim szDLLPath As String
            Dim bIsLoadHandle As Boolean = False
            m_oDLLHandle = Nothing
            szDLLPath = GetGHIDIODLLPath()
            Dim hHandle As IntPtr
            Try
                hHandle = GetModuleHandle(szDLLPath)
                If hHandle = IntPtr.Zero Then
                    hHandle = LoadLibrary(szDLLPath)
                    If hHandle <> IntPtr.Zero Then
                        bIsLoadHandle = True
                    End If
                End If
            Catch ex As Exception
                hHandle = IntPtr.Zero
            End Try
            Handle = hHandle
            m_oDLLHandle = m_oLoadHandleList.AddUseHandle(hHandle, bIsLoadHandle)
        End Sub

        ''' <summary>
        ''' True once the module was found or loaded and registered in the shared list. It turns
        ''' False again only after Close has actually freed the library.
        ''' </summary>
        Public ReadOnly Property IsHandleCreated As Boolean
            Get
                Dim bResult As Boolean = False
                If Not m_oDLLHandle Is Nothing Then
                    bResult = True
                End If
                Return bResult
            End Get
        End Property

        ''' <summary>
        ''' Drops this object's use of the module. RemoveUseHandle reports True only when the last
        ''' user releases a handle that this class loaded itself. That limits FreeLibrary to at most
        ''' once per load and keeps it off modules found by GetModuleHandle. In every other case
        ''' m_oDLLHandle keeps its value.
        ''' </summary>
        Public Sub Close()
            SyncLock Me
                If Not m_oDLLHandle Is Nothing Then
                    If m_oLoadHandleList.RemoveUseHandle(m_oDLLHandle) Then
                        FreeLibrary(m_oDLLHandle.Handle)
                        m_oDLLHandle = Nothing
                    End If
                End If
            End SyncLock
        End Sub

        ''' <summary>
        ''' Probes an export by its exact name with GetProcAddress. Returns False when the module
        ''' was never loaded, so callers treat a missing library and a missing export the same way.
        ''' </summary>
        Public Function IsFunctionSupported(szFunctionName As String) As Boolean
            Dim bResult As Boolean = False

            If IsHandleCreated Then
                If GetProcAddress(Handle, szFunctionName) <> IntPtr.Zero Then
                    bResult = True
                End If
            End If
            Return bResult
        End Function

    End Class

    ''' <summary>
    ''' Use-count record for one module handle. A new record starts at 1 because it is created for
    ''' its first user.
    ''' </summary>
    <System.Diagnostics.DebuggerNonUserCodeAttribute()>
    Private Class DLLHandle
        Public ReadOnly IsLoadHandle As Boolean
        Public ReadOnly Handle As IntPtr
        Public UseCount As Integer
        Public Sub New(hHandle As IntPtr, bIsLoadHandle As Boolean)
            IsLoadHandle = bIsLoadHandle
            Handle = hHandle
            UseCount = 1
        End Sub
    End Class

    ''' <summary>
    ''' List of use-count records, one per distinct module handle, guarded by locking on the inner
    ''' list.
    ''' </summary>
    <System.Diagnostics.DebuggerNonUserCodeAttribute()>
    Private Class DLLHandleList
        Private m_oDLLHandleList As List(Of DLLHandle)

        Public Sub New()
            m_oDLLHandleList = New List(Of DLLHandle)
        End Sub

        ''' <summary>
        ''' Linear search under the list lock. Returns Nothing when the handle has no record.
        ''' </summary>
        Public Function FindHandle(hHandle As IntPtr) As DLLHandle
            Dim oHandle As DLLHandle = Nothing
            Try
                SyncLock m_oDLLHandleList
                    Dim I As Integer

                    With m_oDLLHandleList
                        For I = 0 To .Count - 1
                            If hHandle = .Item(I).Handle Then
                                oHandle = .Item(I)
                                Exit For
                            End If
                        Next
                    End With
                End SyncLock
            Catch ex As Exception
                oHandle = Nothing
            End Try
            Return oHandle
        End Function

        ''' <summary>
        ''' Zero handles are rejected and give Nothing, which GHIDIODLLHandle reads as not created.
        ''' An existing record keeps the IsLoadHandle flag of the user that created it. The
        ''' bIsLoadHandle value of later callers for the same handle is ignored.
        ''' </summary>
        Public Function AddUseHandle(hHandle As IntPtr, bIsLoadHandle As Boolean) As DLLHandle
            Dim oHandle As DLLHandle = Nothing
            If IntPtr.Zero <> hHandle Then
                oHandle = FindHandle(hHandle)
                If Not oHandle Is Nothing Then
                    SyncLock Me
                        oHandle.UseCount += 1
                    End SyncLock
                Else
                    oHandle = New DLLHandle(hHandle, bIsLoadHandle)
                    SyncLock m_oDLLHandleList
                        m_oDLLHandleList.Add(oHandle)
                    End SyncLock
                End If
            End If
            Return oHandle
        End Function

        ''' <summary>
        ''' Decrements under the list lock and removes the record when the count reaches zero. It
        ''' returns the record's IsLoadHandle only at that moment. A Nothing record or a count
        ''' already at zero gives False. Example with two users of a module this class loaded: the
        ''' first release goes 2 to 1 and returns False; the second goes 1 to 0 and returns True,
        ''' and the caller then frees the library.
        ''' </summary>
        Public Function RemoveUseHandle(oHandle As DLLHandle) As Boolean
            Dim bResult As Boolean = False
            If Not oHandle Is Nothing Then
                SyncLock m_oDLLHandleList
                    With oHandle
                        If 0 < .UseCount Then
                            .UseCount -= 1
                            If .UseCount = 0 Then
                                bResult = oHandle.IsLoadHandle
                                m_oDLLHandleList.Remove(oHandle)
                            End If
                        End If
                    End With
                End SyncLock
            End If
            Return bResult
        End Function

        ''' <summary>
        ''' Overload that looks the record up by raw handle first. An unknown handle finds Nothing
        ''' and returns False.
        ''' </summary>
        Public Function RemoveUseHandle(hHandle As IntPtr) As Boolean
            Return RemoveUseHandle(FindHandle(hHandle))
        End Function

    End Class

    ''' <summary>
    ''' Common call surface for the two native bindings, so the rest of the class does not depend on
    ''' process bitness. Every member except Create takes the instance handle returned by Create as
    ''' its first argument.
    ''' </summary>
    Private Interface IGHIDIOLib
        Function Create(dwVendorID As Integer, dwProductID As Integer) As IntPtr
        Sub Destroy(hGHID As IntPtr)
        Function NumberOfDevice(hGHID As IntPtr) As Integer
        Function EnumDevice(hGHID As IntPtr, dwIndex As Integer) As String
        Function EnumDeviceName(hGHID As IntPtr, dwIndex As Integer) As String
        Function IsOpen(hGHID As IntPtr) As Boolean
        Function Open(hGHID As IntPtr, szDevice As String) As Boolean
        Sub Close(hGHID As IntPtr)
        Function Write(hGHID As IntPtr, ByRef bBuffer As Byte(), Optional dwStart As Integer = 0, Optional dwSize As Integer = 0) As Boolean
        Function BytesToWrite(hGHID As IntPtr) As Integer
        Sub DiscardWriteBuffer(hGHID As IntPtr)
        Sub SetWriteBufferSize(hGHID As IntPtr, dwSize As Integer)
        Function GetWriteBufferSize(hGHID As IntPtr) As Integer
        Function Read(hGHID As IntPtr, ByRef bBuffer As Byte(), Optional dwStart As Integer = 0, Optional dwSize As Integer = 0) As Integer
        Function BytesToRead(hGHID As IntPtr) As Integer
        Sub DiscardReadBuffer(hGHID As IntPtr)
        Sub SetReadBufferSize(hGHID As IntPtr, dwSize As Integer)
        Function GetReadBufferSize(hGHID As IntPtr) As Integer
        Function WriteCtrl(hGHID As IntPtr, ByRef bBuffer As Byte(), Optional dwStart As Integer = 0, Optional dwSize As Integer = 0) As Boolean
        Function BytesToWriteCtrl(hGHID As IntPtr) As Integer
        Sub DiscardWriteCtrlBuffer(hGHID As IntPtr)
        Function ReadCtrl(hGHID As IntPtr, ByRef bBuffer As Byte(), Optional dwStart As Integer = 0, Optional dwSize As Integer = 0) As Integer
        Function BytesToReadCtrl(hGHID As IntPtr) As Integer
        Sub DiscardReadCtrlBuffer(hGHID As IntPtr)
        Function GetScanTiming(hGHID As IntPtr) As Integer
        Sub SetScanTiming(hGHID As IntPtr, dwTiming As Integer)
        Function GetRequestTimeout(hGHID As IntPtr) As Integer
        Sub SetRequestTimeout(hGHID As IntPtr, dwTimeout As Integer)
        Sub SetCallBackWnd(hGHID As IntPtr, hWnd As Integer, uMsg As Integer)
        Sub SetCallBackProc(hGHID As IntPtr, pWndProc As PFGHIDCallBackProc, dwParam As Integer)
        Function GetEvent(hGHID As IntPtr, ByRef lParam As Integer) As Integer
        Function GetParamString(hGHID As IntPtr) As String
        Function GetDevicePrefix(hGHID As IntPtr) As String
        Sub SetDevicePrefix(hGHID As IntPtr, szPrefix As String)
        Function GetBreak(hGHID As IntPtr) As Boolean
        Sub SetBreak(hGHID As IntPtr, bIsBreak As Boolean)
        Function GetCTSHolding(hGHID As IntPtr) As Boolean
        Function GetAsyncIO(hGHID As IntPtr) As Boolean
        Sub SetAsyncIO(hGHID As IntPtr, bIsAsyncIO As Boolean)
        Function AddNewUSBID(hGHID As IntPtr, dwVendorID As Integer, dwProductID As Integer) As Boolean
        Function DeviceIsUSBID(hGHID As IntPtr, szDevice As String, dwVendorID As Integer, dwProductID As Integer) As Boolean
        Function GetDeviceUSBID(hGHID As IntPtr, szDevice As String, ByRef pdwVendorID As Integer, ByRef pdwProductID As Integer) As Boolean
        Function GetDeviceManufacturer(hGHID As IntPtr, szDevice As String) As String
        Function GetDeviceProduct(hGHID As IntPtr, szDevice As String) As String
        Function GetDeviceSerialNumber(hGHID As IntPtr, szDevice As String) As String 'Device Serial number
        Function GetInputReport(hGHID As IntPtr, ByRef bBuffer As Byte(), Optional dwStart As Integer = 0, Optional dwSize As Integer = 0) As Boolean
        Function SetOutputReport(hGHID As IntPtr, ByRef bBuffer As Byte(), Optional dwStart As Integer = 0, Optional dwSize As Integer = 0) As Boolean
        Function GetFeature(hGHID As IntPtr, ByRef bBuffer As Byte(), Optional dwStart As Integer = 0, Optional dwSize As Integer = 0) As Boolean
        Function SetFeature(hGHID As IntPtr, ByRef bBuffer As Byte(), Optional dwStart As Integer = 0, Optional dwSize As Integer = 0) As Boolean
        Function GetNumberInputBuffers(hGHID As IntPtr, ByRef pdwNumberOfBuffer As Integer) As Boolean
        Function SetNumberInputBuffers(hGHID As IntPtr, dwNumberOfBuffer As Integer) As Boolean
        Function GetIndexedString(hGHID As IntPtr, dwStringIndex As Integer) As String
        Function FlushQueue(hGHID As IntPtr) As Boolean
        Function CheckDevicesIsChanged(hGHID As IntPtr, bRaiseDeviceEvent As Boolean) As Boolean
        Function IsHIDIOReady(hGHID As IntPtr) As Boolean
    End Interface

    ''' <summary>
    ''' 32-bit binding. Declare statements without a charset modifier marshal strings as ANSI, and
    ''' string results are declared as String, so the marshaller converts them. The Write, Read,
    ''' WriteCtrl and ReadCtrl buffers are declared as SafeArrays of bytes. The report and feature
    ''' calls pass a plain byte array.
    ''' </summary>
    <System.Diagnostics.DebuggerNonUserCodeAttribute()>
    Private Class GHIDIOLib
        Implements IGHIDIOLib

        ''' <summary>
        ''' Each Declare is bound on its first call, so a missing export fails only when that call
        ''' is made. This is why createGHIDIO probes the optional exports before the wrappers that
        ''' use them are enabled.
        ''' </summary>
        Private Declare Function ghidCreate Lib "GHIDIO.dll" (dwVendorID As Integer, dwProductID As Integer) As IntPtr
        Private Declare Sub ghidDestroy Lib "GHIDIO.dll" (hGHID As IntPtr)
        Private Declare Function ghidNumberOfDevice Lib "GHIDIO.dll" (hGHID As IntPtr) As Integer
        Private Declare Function ghidEnumDevice Lib "GHIDIO.dll" (hGHID As IntPtr, dwIndex As Integer) As String
        Private Declare Function ghidEnumDeviceName Lib "GHIDIO.dll" (hGHID As IntPtr, dwIndex As Integer) As String
        Private Declare Function ghidIsOpen Lib "GHIDIO.dll" (hGHID As IntPtr) As Boolean
        Private Declare Function ghidOpen Lib "GHIDIO.dll" (hGHID As IntPtr, szDevice As String) As Boolean
        Private Declare Sub ghidClose Lib "GHIDIO.dll" (hGHID As IntPtr)
        Private Declare Function ghidWrite Lib "GHIDIO.dll" (hGHID As IntPtr, <MarshalAs(UnmanagedType.SafeArray, SafeArraySubType:=VarEnum.VT_UI1)> ByRef bBuffer As Byte(), Optional dwStart As Integer = 0, Optional dwSize As Integer = 0) As Boolean
        Private Declare Function ghidBytesToWrite Lib "GHIDIO.dll" (hGHID As IntPtr) As Integer
        Private Declare Sub ghidDiscardWriteBuffer Lib "GHIDIO.dll" (hGHID As IntPtr)
        Private Declare Sub ghidSetWriteBufferSize Lib "GHIDIO.dll" (hGHID As IntPtr, dwSize As Integer)
        Private Declare Function ghidGetWriteBufferSize Lib "GHIDIO.dll" (hGHID As IntPtr) As Integer
        Private Declare Function ghidRead Lib "GHIDIO.dll" (hGHID As IntPtr, <MarshalAs(UnmanagedType.SafeArray, SafeArraySubType:=VarEnum.VT_UI1)> ByRef bBuffer As Byte(), Optional dwStart As Integer = 0, Optional dwSize As Integer = 0) As Integer
        Private Declare Function ghidBytesToRead Lib "GHIDIO.dll" (hGHID As IntPtr) As Integer
        Private Declare Sub ghidDiscardReadBuffer Lib "GHIDIO.dll" (hGHID As IntPtr)
        Private Declare Sub ghidSetReadBufferSize Lib "GHIDIO.dll" (hGHID As IntPtr, dwSize As Integer)
        Private Declare Function ghidGetReadBufferSize Lib "GHIDIO.dll" (hGHID As IntPtr) As Integer
        Private Declare Function ghidWriteCtrl Lib "GHIDIO.dll" (hGHID As IntPtr, <MarshalAs(UnmanagedType.SafeArray, SafeArraySubType:=VarEnum.VT_UI1)> ByRef bBuffer As Byte(), Optional dwStart As Integer = 0, Optional dwSize As Integer = 0) As Boolean
        Private Declare Function ghidBytesToWriteCtrl Lib "GHIDIO.dll" (hGHID As IntPtr) As Integer
        Private Declare Sub ghidDiscardWriteCtrlBuffer Lib "GHIDIO.dll" (hGHID As IntPtr)
        Private Declare Function ghidReadCtrl Lib "GHIDIO.dll" (hGHID As IntPtr, <MarshalAs(UnmanagedType.SafeArray, SafeArraySubType:=VarEnum.VT_UI1)> ByRef bBuffer As Byte(), Optional dwStart As Integer = 0, Optional dwSize As Integer = 0) As Integer
        Private Declare Function ghidBytesToReadCtrl Lib "GHIDIO.dll" (hGHID As IntPtr) As Integer
        Private Declare Sub ghidDiscardReadCtrlBuffer Lib "GHIDIO.dll" (hGHID As IntPtr)
        Private Declare Function ghidGetScanTiming Lib "GHIDIO.dll" (hGHID As IntPtr) As Integer
        Private Declare Sub ghidSetScanTiming Lib "GHIDIO.dll" (hGHID As IntPtr, dwTiming As Integer)
        Private Declare Function ghidGetRequestTimeout Lib "GHIDIO.dll" (hGHID As IntPtr) As Integer
        Private Declare Sub ghidSetRequestTimeout Lib "GHIDIO.dll" (hGHID As IntPtr, dwTimeout As Integer)
        Private Declare Sub ghidSetCallBackWnd Lib "GHIDIO.dll" (hGHID As IntPtr, hWnd As Integer, uMsg As Integer)
        Private Declare Sub ghidSetCallBackProc Lib "GHIDIO.dll" (hGHID As IntPtr, pWndProc As PFGHIDCallBackProc, dwParam As Integer)
        Private Declare Function ghidGetEvent Lib "GHIDIO.dll" (hGHID As IntPtr, ByRef lParam As Integer) As Integer
        Private Declare Function ghidGetParamString Lib "GHIDIO.dll" (hGHID As IntPtr) As String
        Private Declare Function ghidGetDevicePrefix Lib "GHIDIO.dll" (hGHID As IntPtr) As String
        Private Declare Sub ghidSetDevicePrefix Lib "GHIDIO.dll" (hGHID As IntPtr, szPrefix As String)
        Private Declare Function ghidGetBreak Lib "GHIDIO.dll" (hGHID As IntPtr) As Boolean
        Private Declare Sub ghidSetBreak Lib "GHIDIO.dll" (hGHID As IntPtr, bIsBreak As Boolean)
        Private Declare Function ghidGetCTSHolding Lib "GHIDIO.dll" (hGHID As IntPtr) As Boolean
        Private Declare Function ghidGetAsyncIO Lib "GHIDIO.dll" (hGHID As IntPtr) As Boolean
        Private Declare Sub ghidSetAsyncIO Lib "GHIDIO.dll" (hGHID As IntPtr, bIsAsyncIO As Boolean)
        Private Declare Function ghidAddNewUSBID Lib "GHIDIO.dll" (hGHID As IntPtr, dwVendorID As Integer, dwProductID As Integer) As Boolean
        Private Declare Function ghidDeviceIsUSBID Lib "GHIDIO.dll" (hGHID As IntPtr, szDevice As String, dwVendorID As Integer, dwProductID As Integer) As Boolean
        Private Declare Function ghidGetDeviceUSBID Lib "GHIDIO.dll" (hGHID As IntPtr, szDevice As String, ByRef pdwVendorID As Integer, ByRef pdwProductID As Integer) As Boolean
        Private Declare Function ghidGetDeviceManufacturer Lib "GHIDIO.dll" (hGHID As IntPtr, szDevice As String) As String
        Private Declare Function ghidGetDeviceProduct Lib "GHIDIO.dll" (hGHID As IntPtr, szDevice As String) As String
        Private Declare Function ghidGetDeviceSerialNumber Lib "GHIDIO.dll" (hGHID As IntPtr, szDevice As String) As String
        Private Declare Function ghidGetInputReport Lib "GHIDIO.dll" (hGHID As IntPtr, ByRef bBuffer As Byte(), Optional dwStart As Integer = 0, Optional dwSize As Integer = 0) As Boolean
        Private Declare Function ghidSetOutputReport Lib "GHIDIO.dll" (hGHID As IntPtr, ByRef bBuffer As Byte(), Optional dwStart As Integer = 0, Optional dwSize As Integer = 0) As Boolean
        Private Declare Function ghidGetFeature Lib "GHIDIO.dll" (hGHID As IntPtr, ByRef bBuffer As Byte(), Optional dwStart As Integer = 0, Optional dwSize As Integer = 0) As Boolean
        Private Declare Function ghidSetFeature Lib "GHIDIO.dll" (hGHID As IntPtr, ByRef bBuffer As Byte(), Optional dwStart As Integer = 0, Optional dwSize As Integer = 0) As Boolean
        Private Declare Function ghidGetNumberInputBuffers Lib "GHIDIO.dll" (hGHID As IntPtr, ByRef pdwNumberOfBuffer As Integer) As Boolean
        Private Declare Function ghidSetNumberInputBuffers Lib "GHIDIO.dll" (hGHID As IntPtr, dwNumberOfBuffer As Integer) As Boolean
        Private Declare Function ghidGetIndexedString Lib "GHIDIO.dll" (hGHID As IntPtr, dwStringIndex As Integer) As String
        Private Declare Function ghidFlushQueue Lib "GHIDIO.dll" (hGHID As IntPtr) As Boolean
        Private Declare Function ghidCheckDevicesIsChanged Lib "GHIDIO.dll" (hGHID As IntPtr, bRaiseDeviceEvent As Boolean) As Boolean
        Private Declare Function ghidIsHIDIOReady Lib "GHIDIO.dll" (hGHID As IntPtr) As Boolean

        Public Sub New()
        End Sub
        Public Function Create(dwVendorID As Integer, dwProductID As Integer) As IntPtr Implements IGHIDIOLib.Create
            Return ghidCreate(dwVendorID, dwProductID)
        End Function
        Public Sub Destroy(hGHID As IntPtr) Implements IGHIDIOLib.Destroy
            ghidDestroy(hGHID)
        End Sub
        Public Function NumberOfDevice(hGHID As IntPtr) As Integer Implements IGHIDIOLib.NumberOfDevice
            Return ghidNumberOfDevice(hGHID)
        End Function
        Public Function EnumDevice(hGHID As IntPtr, dwIndex As Integer) As String Implements IGHIDIOLib.EnumDevice
            Return ghidEnumDevice(hGHID, dwIndex)
        End Function
        Public Function EnumDeviceName(hGHID As IntPtr, dwIndex As Integer) As String Implements IGHIDIOLib.EnumDeviceName
            Return ghidEnumDeviceName(hGHID, dwIndex)
        End Function
        Public Function IsOpen(hGHID As IntPtr) As Boolean Implements IGHIDIOLib.IsOpen
            Return ghidIsOpen(hGHID)
        End Function
        Public Function Open(hGHID As IntPtr, szDevice As String) As Boolean Implements IGHIDIOLib.Open
            Return ghidOpen(hGHID, szDevice)
        End Function
        Public Sub Close(hGHID As IntPtr) Implements IGHIDIOLib.Close
            ghidClose(hGHID)
        End Sub
        Public Function Write(hGHID As IntPtr, ByRef bBuffer() As Byte, Optional dwStart As Integer = 0, Optional dwSize As Integer = 0) As Boolean Implements IGHIDIOLib.Write
            Return ghidWrite(hGHID, bBuffer, dwStart, dwSize)
        End Function
        Public Function BytesToWrite(hGHID As IntPtr) As Integer Implements IGHIDIOLib.BytesToWrite
            Return ghidBytesToWrite(hGHID)
        End Function
        Public Sub DiscardWriteBuffer(hGHID As IntPtr) Implements IGHIDIOLib.DiscardWriteBuffer
            ghidDiscardWriteBuffer(hGHID)
        End Sub
        Public Sub SetWriteBufferSize(hGHID As IntPtr, dwSize As Integer) Implements IGHIDIOLib.SetWriteBufferSize
            ghidSetWriteBufferSize(hGHID, dwSize)
        End Sub
        Public Function GetWriteBufferSize(hGHID As IntPtr) As Integer Implements IGHIDIOLib.GetWriteBufferSize
            Return ghidGetWriteBufferSize(hGHID)
        End Function
        Public Function Read(hGHID As IntPtr, ByRef bBuffer() As Byte, Optional dwStart As Integer = 0, Optional dwSize As Integer = 0) As Integer Implements IGHIDIOLib.Read
            Return ghidRead(hGHID, bBuffer, dwStart, dwSize)
        End Function
        Public Function BytesToRead(hGHID As IntPtr) As Integer Implements IGHIDIOLib.BytesToRead
            Return ghidBytesToRead(hGHID)
        End Function
        Public Sub DiscardReadBuffer(hGHID As IntPtr) Implements IGHIDIOLib.DiscardReadBuffer
            ghidDiscardReadBuffer(hGHID)
        End Sub
        Public Sub SetReadBufferSize(hGHID As IntPtr, dwSize As Integer) Implements IGHIDIOLib.SetReadBufferSize
            ghidSetReadBufferSize(hGHID, dwSize)
        End Sub
        Public Function GetReadBufferSize(hGHID As IntPtr) As Integer Implements IGHIDIOLib.GetReadBufferSize
            Return ghidGetReadBufferSize(hGHID)
        End Function
        Public Function WriteCtrl(hGHID As IntPtr, ByRef bBuffer() As Byte, Optional dwStart As Integer = 0, Optional dwSize As Integer = 0) As Boolean Implements IGHIDIOLib.WriteCtrl
            Return ghidWriteCtrl(hGHID, bBuffer, dwStart, dwSize)
        End Function
        Public Function BytesToWriteCtrl(hGHID As IntPtr) As Integer Implements IGHIDIOLib.BytesToWriteCtrl
            Return ghidBytesToWriteCtrl(hGHID)
        End Function
        Public Sub DiscardWriteCtrlBuffer(hGHID As IntPtr) Implements IGHIDIOLib.DiscardWriteCtrlBuffer
            ghidDiscardWriteCtrlBuffer(hGHID)
        End Sub
        Public Function ReadCtrl(hGHID As IntPtr, ByRef bBuffer() As Byte, Optional dwStart As Integer = 0, Optional dwSize As Integer = 0) As Integer Implements IGHIDIOLib.ReadCtrl
            Return ghidReadCtrl(hGHID, bBuffer, dwStart, dwSize)
        End Function
        Public Function BytesToReadCtrl(hGHID As IntPtr) As Integer Implements IGHIDIOLib.BytesToReadCtrl
            Return ghidBytesToReadCtrl(hGHID)
        End Function
        Public Sub DiscardReadCtrlBuffer(hGHID As IntPtr) Implements IGHIDIOLib.DiscardReadCtrlBuffer
            ghidDiscardReadCtrlBuffer(hGHID)
        End Sub
        Public Function GetScanTiming(hGHID As IntPtr) As Integer Implements IGHIDIOLib.GetScanTiming
            Return ghidGetScanTiming(hGHID)
        End Function
        Public Sub SetScanTiming(hGHID As IntPtr, dwTiming As Integer) Implements IGHIDIOLib.SetScanTiming
            ghidSetScanTiming(hGHID, dwTiming)
        End Sub
        Public Function GetRequestTimeout(hGHID As IntPtr) As Integer Implements IGHIDIOLib.GetRequestTimeout
            Return ghidGetRequestTimeout(hGHID)
        End Function
        Public Sub SetRequestTimeout(hGHID As IntPtr, dwTimeout As Integer) Implements IGHIDIOLib.SetRequestTimeout
            ghidSetRequestTimeout(hGHID, dwTimeout)
        End Sub
        Public Sub SetCallBackWnd(hGHID As IntPtr, hWnd As Integer, uMsg As Integer) Implements IGHIDIOLib.SetCallBackWnd
            ghidSetCallBackWnd(hGHID, hWnd, uMsg)
        End Sub
        Public Sub SetCallBackProc(hGHID As IntPtr, pWndProc As PFGHIDCallBackProc, dwParam As Integer) Implements IGHIDIOLib.SetCallBackProc
            ghidSetCallBackProc(hGHID, pWndProc, dwParam)
        End Sub
        Public Function GetEvent(hGHID As IntPtr, ByRef lParam As Integer) As Integer Implements IGHIDIOLib.GetEvent
            Return ghidGetEvent(hGHID, lParam)
        End Function
        Public Function GetParamString(hGHID As IntPtr) As String Implements IGHIDIOLib.GetParamString
            Return ghidGetParamString(hGHID)
        End Function
        Public Function GetDevicePrefix(hGHID As IntPtr) As String Implements IGHIDIOLib.GetDevicePrefix
            Return ghidGetDevicePrefix(hGHID)
        End Function
        Public Sub SetDevicePrefix(hGHID As IntPtr, szPrefix As String) Implements IGHIDIOLib.SetDevicePrefix
            ghidSetDevicePrefix(hGHID, szPrefix)
        End Sub
        Public Function GetBreak(hGHID As IntPtr) As Boolean Implements IGHIDIOLib.GetBreak
            Return ghidGetBreak(hGHID)
        End Function
        Public Sub SetBreak(hGHID As IntPtr, bIsBreak As Boolean) Implements IGHIDIOLib.SetBreak
            ghidSetBreak(hGHID, bIsBreak)
        End Sub
        Public Function GetCTSHolding(hGHID As IntPtr) As Boolean Implements IGHIDIOLib.GetCTSHolding
            Return ghidGetCTSHolding(hGHID)
        End Function
        Public Function GetAsyncIO(hGHID As IntPtr) As Boolean Implements IGHIDIOLib.GetAsyncIO
            Return ghidGetAsyncIO(hGHID)
        End Function
        Public Sub SetAsyncIO(hGHID As IntPtr, bIsAsyncIO As Boolean) Implements IGHIDIOLib.SetAsyncIO
            ghidSetAsyncIO(hGHID, bIsAsyncIO)
        End Sub
        Public Function AddNewUSBID(hGHID As IntPtr, dwVendorID As Integer, dwProductID As Integer) As Boolean Implements IGHIDIOLib.AddNewUSBID
            Return ghidAddNewUSBID(hGHID, dwVendorID, dwProductID)
        End Function
        Public Function DeviceIsUSBID(hGHID As IntPtr, szDevice As String, dwVendorID As Integer, dwProductID As Integer) As Boolean Implements IGHIDIOLib.DeviceIsUSBID
            Return ghidDeviceIsUSBID(hGHID, szDevice, dwVendorID, dwProductID)
        End Function
        Public Function GetDeviceUSBID(hGHID As IntPtr, szDevice As String, ByRef pdwVendorID As Integer, ByRef pdwProductID As Integer) As Boolean Implements IGHIDIOLib.GetDeviceUSBID
            Return ghidGetDeviceUSBID(hGHID, szDevice, pdwVendorID, pdwProductID)
        End Function
        Public Function GetDeviceManufacturer(hGHID As IntPtr, szDevice As String) As String Implements IGHIDIOLib.GetDeviceManufacturer
            Return ghidGetDeviceManufacturer(hGHID, szDevice)
        End Function
        Public Function GetDeviceProduct(hGHID As IntPtr, szDevice As String) As String Implements IGHIDIOLib.GetDeviceProduct
            Return ghidGetDeviceProduct(hGHID, szDevice)
        End Function
        Public Function GetDeviceSerialNumber(hGHID As IntPtr, szDevice As String) As String Implements IGHIDIOLib.GetDeviceSerialNumber
            Return ghidGetDeviceSerialNumber(hGHID, szDevice)
        End Function
        Public Function GetInputReport(hGHID As IntPtr, ByRef bBuffer() As Byte, Optional dwStart As Integer = 0, Optional dwSize As Integer = 0) As Boolean Implements IGHIDIOLib.GetInputReport
            Return ghidGetInputReport(hGHID, bBuffer, dwStart, dwSize)
        End Function
        Public Function SetOutputReport(hGHID As IntPtr, ByRef bBuffer() As Byte, Optional dwStart As Integer = 0, Optional dwSize As Integer = 0) As Boolean Implements IGHIDIOLib.SetOutputReport
            Return ghidSetOutputReport(hGHID, bBuffer, dwStart, dwSize)
        End Function
        Public Function GetFeature(hGHID As IntPtr, ByRef bBuffer() As Byte, Optional dwStart As Integer = 0, Optional dwSize As Integer = 0) As Boolean Implements IGHIDIOLib.GetFeature
            Return ghidGetFeature(hGHID, bBuffer, dwStart, dwSize)
        End Function
        Public Function SetFeature(hGHID As IntPtr, ByRef bBuffer() As Byte, Optional dwStart As Integer = 0, Optional dwSize As Integer = 0) As Boolean Implements IGHIDIOLib.SetFeature
            Return ghidSetFeature(hGHID, bBuffer, dwStart, dwSize)
        End Function
        Public Function GetNumberInputBuffers(hGHID As IntPtr, ByRef pdwNumberOfBuffer As Integer) As Boolean Implements IGHIDIOLib.GetNumberInputBuffers
            Return ghidGetNumberInputBuffers(hGHID, pdwNumberOfBuffer)
        End Function
        Public Function SetNumberInputBuffers(hGHID As IntPtr, dwNumberOfBuffer As Integer) As Boolean Implements IGHIDIOLib.SetNumberInputBuffers
            Return ghidSetNumberInputBuffers(hGHID, dwNumberOfBuffer)
        End Function
        Public Function GetIndexedString(hGHID As IntPtr, dwStringIndex As Integer) As String Implements IGHIDIOLib.GetIndexedString
            Return ghidGetIndexedString(hGHID, dwStringIndex)
        End Function
        Public Function FlushQueue(hGHID As IntPtr) As Boolean Implements IGHIDIOLib.FlushQueue
            Return ghidFlushQueue(hGHID)
        End Function
        Public Function CheckDevicesIsChanged(hGHID As IntPtr, bRaiseDeviceEvent As Boolean) As Boolean Implements IGHIDIOLib.CheckDevicesIsChanged
            Return ghidCheckDevicesIsChanged(hGHID, bRaiseDeviceEvent)
        End Function
        Public Function IsHIDIOReady(hGHID As IntPtr) As Boolean Implements IGHIDIOLib.IsHIDIOReady
            Return ghidIsHIDIOReady(hGHID)
        End Function
    End Class

    ''' <summary>
    ''' 64-bit binding of the same exports. String results are declared as IntPtr and converted by
    ''' PtrToStringAnsi below. Every other call passes straight through, as in GHIDIOLib.
    ''' </summary>
    <System.Diagnostics.DebuggerNonUserCodeAttribute()>
    Private Class GHIDIOLibx64
        Implements IGHIDIOLib
        Private Declare Function ghidCreate Lib "GHIDIOx64.dll" (dwVendorID As Integer, dwProductID As Integer) As IntPtr
        Private Declare Sub ghidDestroy Lib "GHIDIOx64.dll" (hGHID As IntPtr)
        Private Declare Function ghidNumberOfDevice Lib "GHIDIOx64.dll" (hGHID As IntPtr) As Integer
        Private Declare Function ghidEnumDevice Lib "GHIDIOx64.dll" (hGHID As IntPtr, dwIndex As Integer) As IntPtr
        Private Declare Function ghidEnumDeviceName Lib "GHIDIOx64.dll" (hGHID As IntPtr, dwIndex As Integer) As IntPtr
        Private Declare Function ghidIsOpen Lib "GHIDIOx64.dll" (hGHID As IntPtr) As Boolean
        Private Declare Function ghidOpen Lib "GHIDIOx64.dll" (hGHID As IntPtr, szDevice As String) As Boolean
        Private Declare Sub ghidClose Lib "GHIDIOx64.dll" (hGHID As IntPtr)
        Private Declare Function ghidWrite Lib "GHIDIOx64.dll" (hGHID As IntPtr, <MarshalAs(UnmanagedType.SafeArray, SafeArraySubType:=VarEnum.VT_UI1)> ByRef bBuffer As Byte(), Optional dwStart As Integer = 0, Optional dwSize As Integer = 0) As Boolean
        Private Declare Function ghidBytesToWrite Lib "GHIDIOx64.dll" (hGHID As IntPtr) As Integer
        Private Declare Sub ghidDiscardWriteBuffer Lib "GHIDIOx64.dll" (hGHID As IntPtr)
        Private Declare Sub ghidSetWriteBufferSize Lib "GHIDIOx64.dll" (hGHID As IntPtr, dwSize As Integer)
        Private Declare Function ghidGetWriteBufferSize Lib "GHIDIOx64.dll" (hGHID As IntPtr) As Integer
        Private Declare Function ghidRead Lib "GHIDIOx64.dll" (hGHID As IntPtr, <MarshalAs(UnmanagedType.SafeArray, SafeArraySubType:=VarEnum.VT_UI1)> ByRef bBuffer As Byte(), Optional dwStart As Integer = 0, Optional dwSize As Integer = 0) As Integer
        Private Declare Function ghidBytesToRead Lib "GHIDIOx64.dll" (hGHID As IntPtr) As Integer
        Private Declare Sub ghidDiscardReadBuffer Lib "GHIDIOx64.dll" (hGHID As IntPtr)
        Private Declare Sub ghidSetReadBufferSize Lib "GHIDIOx64.dll" (hGHID As IntPtr, dwSize As Integer)
        Private Declare Function ghidGetReadBufferSize Lib "GHIDIOx64.dll" (hGHID As IntPtr) As Integer
        Private Declare Function ghidWriteCtrl Lib "GHIDIOx64.dll" (hGHID As IntPtr, <MarshalAs(UnmanagedType.SafeArray, SafeArraySubType:=VarEnum.VT_UI1)> ByRef bBuffer As Byte(), Optional dwStart As Integer = 0, Optional dwSize As Integer = 0) As Boolean
        Private Declare Function ghidBytesToWriteCtrl Lib "GHIDIOx64.dll" (hGHID As IntPtr) As Integer
        Private Declare Sub ghidDiscardWriteCtrlBuffer Lib "GHIDIOx64.dll" (hGHID As IntPtr)
        Private Declare Function ghidReadCtrl Lib "GHIDIOx64.dll" (hGHID As IntPtr, <MarshalAs(UnmanagedType.SafeArray, SafeArraySubType:=VarEnum.VT_UI1)> ByRef bBuffer As Byte(), Optional dwStart As Integer = 0, Optional dwSize As Integer = 0) As Integer
        Private Declare Function ghidBytesToReadCtrl Lib "GHIDIOx64.dll" (hGHID As IntPtr) As Integer
        Private Declare Sub ghidDiscardReadCtrlBuffer Lib "GHIDIOx64.dll" (hGHID As IntPtr)
        Private Declare Function ghidGetScanTiming Lib "GHIDIOx64.dll" (hGHID As IntPtr) As Integer
        Private Declare Sub ghidSetScanTiming Lib "GHIDIOx64.dll" (hGHID As IntPtr, dwTiming As Integer)
        Private Declare Function ghidGetRequestTimeout Lib "GHIDIOx64.dll" (hGHID As IntPtr) As Integer
        Private Declare Sub ghidSetRequestTimeout Lib "GHIDIOx64.dll" (hGHID As IntPtr, dwTimeout As Integer)
        Private Declare Sub ghidSetCallBackWnd Lib "GHIDIOx64.dll" (hGHID As IntPtr, hWnd As Integer, uMsg As Integer)
        Private Declare Sub ghidSetCallBackProc Lib "GHIDIOx64.dll" (hGHID As IntPtr, pWndProc As PFGHIDCallBackProc, dwParam As Integer)
        Private Declare Function ghidGetEvent Lib "GHIDIOx64.dll" (hGHID As IntPtr, ByRef lParam As Integer) As Integer
        Private Declare Function ghidGetParamString Lib "GHIDIOx64.dll" (hGHID As IntPtr) As IntPtr
        Private Declare Function ghidGetDevicePrefix Lib "GHIDIOx64.dll" (hGHID As IntPtr) As IntPtr
        Private Declare Sub ghidSetDevicePrefix Lib "GHIDIOx64.dll" (hGHID As IntPtr, szPrefix As String)
        Private Declare Function ghidGetBreak Lib "GHIDIOx64.dll" (hGHID As IntPtr) As Boolean
        Private Declare Sub ghidSetBreak Lib "GHIDIOx64.dll" (hGHID As IntPtr, bIsBreak As Boolean)
        Private Declare Function ghidGetCTSHolding Lib "GHIDIOx64.dll" (hGHID As IntPtr) As Boolean
        Private Declare Function ghidGetAsyncIO Lib "GHIDIOx64.dll" (hGHID As IntPtr) As Boolean
        Private Declare Sub ghidSetAsyncIO Lib "GHIDIOx64.dll" (hGHID As IntPtr, bIsAsyncIO As Boolean)
        Private Declare Function ghidAddNewUSBID Lib "GHIDIOx64.dll" (hGHID As IntPtr, dwVendorID As Integer, dwProductID As Integer) As Boolean
        Private Declare Function ghidDeviceIsUSBID Lib "GHIDIOx64.dll" (hGHID As IntPtr, szDevice As String, dwVendorID As Integer, dwProductID As Integer) As Boolean
        Private Declare Function ghidGetDeviceUSBID Lib "GHIDIOx64.dll" (hGHID As IntPtr, szDevice As String, ByRef pdwVendorID As Integer, ByRef pdwProductID As Integer) As Boolean
        Private Declare Function ghidGetDeviceManufacturer Lib "GHIDIOx64.dll" (hGHID As IntPtr, szDevice As String) As IntPtr
        Private Declare Function ghidGetDeviceProduct Lib "GHIDIOx64.dll" (hGHID As IntPtr, szDevice As String) As IntPtr
        Private Declare Function ghidGetDeviceSerialNumber Lib "GHIDIOx64.dll" (hGHID As IntPtr, szDevice As String) As IntPtr
        Private Declare Function ghidGetInputReport Lib "GHIDIOx64.dll" (hGHID As IntPtr, ByRef bBuffer As Byte(), Optional dwStart As Integer = 0, Optional dwSize As Integer = 0) As Boolean
        Private Declare Function ghidSetOutputReport Lib "GHIDIOx64.dll" (hGHID As IntPtr, ByRef bBuffer As Byte(), Optional dwStart As Integer = 0, Optional dwSize As Integer = 0) As Boolean
        Private Declare Function ghidGetFeature Lib "GHIDIOx64.dll" (hGHID As IntPtr, ByRef bBuffer As Byte(), Optional dwStart As Integer = 0, Optional dwSize As Integer = 0) As Boolean
        Private Declare Function ghidSetFeature Lib "GHIDIOx64.dll" (hGHID As IntPtr, ByRef bBuffer As Byte(), Optional dwStart As Integer = 0, Optional dwSize As Integer = 0) As Boolean
        Private Declare Function ghidGetNumberInputBuffers Lib "GHIDIOx64.dll" (hGHID As IntPtr, ByRef pdwNumberOfBuffer As Integer) As Boolean
        Private Declare Function ghidSetNumberInputBuffers Lib "GHIDIOx64.dll" (hGHID As IntPtr, dwNumberOfBuffer As Integer) As Boolean
        Private Declare Function ghidGetIndexedString Lib "GHIDIOx64.dll" (hGHID As IntPtr, dwStringIndex As Integer) As IntPtr
        Private Declare Function ghidFlushQueue Lib "GHIDIOx64.dll" (hGHID As IntPtr) As Boolean
        Private Declare Function ghidCheckDevicesIsChanged Lib "GHIDIOx64.dll" (hGHID As IntPtr, bRaiseDeviceEvent As Boolean) As Boolean
        Private Declare Function ghidIsHIDIOReady Lib "GHIDIOx64.dll" (hGHID As IntPtr) As Boolean

        Public Sub New()
        End Sub
        ''' <summary>
        ''' Reads the returned pointer as a null-terminated ANSI string, then releases it with
        ''' FreeBSTR. Each pointer from the string-returning exports is therefore freed here exactly
        ''' once and must not be used afterwards. A zero pointer yields Nothing.
        ''' </summary>
        Private Shared Function PtrToStringAnsi(pBSTR As IntPtr) As String
            Dim szString As String = Marshal.PtrToStringAnsi(pBSTR)
            Marshal.FreeBSTR(pBSTR)
            Return szString
        End Function
        Public Function Create(dwVendorID As Integer, dwProductID As Integer) As IntPtr Implements IGHIDIOLib.Create
            Return ghidCreate(dwVendorID, dwProductID)
        End Function
        Public Sub Destroy(hGHID As IntPtr) Implements IGHIDIOLib.Destroy
            ghidDestroy(hGHID)
        End Sub
        Public Function NumberOfDevice(hGHID As IntPtr) As Integer Implements IGHIDIOLib.NumberOfDevice
            Return ghidNumberOfDevice(hGHID)
        End Function
        Public Function EnumDevice(hGHID As IntPtr, dwIndex As Integer) As String Implements IGHIDIOLib.EnumDevice
            Return PtrToStringAnsi(ghidEnumDevice(hGHID, dwIndex))
        End Function
        Public Function EnumDeviceName(hGHID As IntPtr, dwIndex As Integer) As String Implements IGHIDIOLib.EnumDeviceName
            Return PtrToStringAnsi(ghidEnumDeviceName(hGHID, dwIndex))
        End Function
        Public Function IsOpen(hGHID As IntPtr) As Boolean Implements IGHIDIOLib.IsOpen
            Return ghidIsOpen(hGHID)
        End Function
        Public Function Open(hGHID As IntPtr, szDevice As String) As Boolean Implements IGHIDIOLib.Open
            Return ghidOpen(hGHID, szDevice)
        End Function
        Public Sub Close(hGHID As IntPtr) Implements IGHIDIOLib.Close
            ghidClose(hGHID)
        End Sub
        Public Function Write(hGHID As IntPtr, ByRef bBuffer() As Byte, Optional dwStart As Integer = 0, Optional dwSize As Integer = 0) As Boolean Implements IGHIDIOLib.Write
            Return ghidWrite(hGHID, bBuffer, dwStart, dwSize)
        End Function
        Public Function BytesToWrite(hGHID As IntPtr) As Integer Implements IGHIDIOLib.BytesToWrite
            Return ghidBytesToWrite(hGHID)
        End Function
        Public Sub DiscardWriteBuffer(hGHID As IntPtr) Implements IGHIDIOLib.DiscardWriteBuffer
            ghidDiscardWriteBuffer(hGHID)
        End Sub

        Public Sub SetWriteBufferSize(hGHID As IntPtr, dwSize As Integer) Implements IGHIDIOLib.SetWriteBufferSize
            ghidSetWriteBufferSize(hGHID, dwSize)
        End Sub

        Public Function GetWriteBufferSize(hGHID As IntPtr) As Integer Implements IGHIDIOLib.GetWriteBufferSize
            Return ghidGetWriteBufferSize(hGHID)
        End Function
        Public Function Read(hGHID As IntPtr, ByRef bBuffer() As Byte, Optional dwStart As Integer = 0, Optional dwSize As Integer = 0) As Integer Implements IGHIDIOLib.Read
            Return ghidRead(hGHID, bBuffer, dwStart, dwSize)
        End Function
        Public Function BytesToRead(hGHID As IntPtr) As Integer Implements IGHIDIOLib.BytesToRead
            Return ghidBytesToRead(hGHID)
        End Function
        Public Sub DiscardReadBuffer(hGHID As IntPtr) Implements IGHIDIOLib.DiscardReadBuffer
            ghidDiscardReadBuffer(hGHID)
        End Sub

        Public Sub SetReadBufferSize(hGHID As IntPtr, dwSize As Integer) Implements IGHIDIOLib.SetReadBufferSize
            ghidSetReadBufferSize(hGHID, dwSize)
        End Sub

        Public Function GetReadBufferSize(hGHID As IntPtr) As Integer Implements IGHIDIOLib.GetReadBufferSize
            Return ghidGetReadBufferSize(hGHID)
        End Function
        Public Function WriteCtrl(hGHID As IntPtr, ByRef bBuffer() As Byte, Optional dwStart As Integer = 0, Optional dwSize As Integer = 0) As Boolean Implements IGHIDIOLib.WriteCtrl
            Return ghidWriteCtrl(hGHID, bBuffer, dwStart, dwSize)
        End Function
        Public Function BytesToWriteCtrl(hGHID As IntPtr) As Integer Implements IGHIDIOLib.BytesToWriteCtrl
            Return ghidBytesToWriteCtrl(hGHID)
        End Function
        Public Sub DiscardWriteCtrlBuffer(hGHID As IntPtr) Implements IGHIDIOLib.DiscardWriteCtrlBuffer
            ghidDiscardWriteCtrlBuffer(hGHID)
        End Sub
        Public Function ReadCtrl(hGHID As IntPtr, ByRef bBuffer() As Byte, Optional dwStart As Integer = 0, Optional dwSize As Integer = 0) As Integer Implements IGHIDIOLib.ReadCtrl
            Return ghidReadCtrl(hGHID, bBuffer, dwStart, dwSize)
        End Function
        Public Function BytesToReadCtrl(hGHID As IntPtr) As Integer Implements IGHIDIOLib.BytesToReadCtrl
            Return ghidBytesToReadCtrl(hGHID)
        End Function
        Public Sub DiscardReadCtrlBuffer(hGHID As IntPtr) Implements IGHIDIOLib.DiscardReadCtrlBuffer
            ghidDiscardReadCtrlBuffer(hGHID)
        End Sub

        Public Function GetScanTiming(hGHID As IntPtr) As Integer Implements IGHIDIOLib.GetScanTiming
            Return ghidGetScanTiming(hGHID)
        End Function

        Public Sub SetScanTiming(hGHID As IntPtr, dwTiming As Integer) Implements IGHIDIOLib.SetScanTiming
            ghidSetScanTiming(hGHID, dwTiming)
        End Sub
        Public Function GetRequestTimeout(hGHID As IntPtr) As Integer Implements IGHIDIOLib.GetRequestTimeout
            Return ghidGetRequestTimeout(hGHID)
        End Function

        Public Sub SetRequestTimeout(hGHID As IntPtr, dwTimeout As Integer) Implements IGHIDIOLib.SetRequestTimeout
            ghidSetRequestTimeout(hGHID, dwTimeout)
        End Sub
        Public Sub SetCallBackWnd(hGHID As IntPtr, hWnd As Integer, uMsg As Integer) Implements IGHIDIOLib.SetCallBackWnd
            ghidSetCallBackWnd(hGHID, hWnd, uMsg)
        End Sub
        Public Sub SetCallBackProc(hGHID As IntPtr, pWndProc As PFGHIDCallBackProc, dwParam As Integer) Implements IGHIDIOLib.SetCallBackProc
            ghidSetCallBackProc(hGHID, pWndProc, dwParam)
        End Sub
        Public Function GetEvent(hGHID As IntPtr, ByRef lParam As Integer) As Integer Implements IGHIDIOLib.GetEvent
            Return ghidGetEvent(hGHID, lParam)
        End Function
        Public Function GetParamString(hGHID As IntPtr) As String Implements IGHIDIOLib.GetParamString
            Return PtrToStringAnsi(ghidGetParamString(hGHID))
        End Function
        Public Function GetDevicePrefix(hGHID As IntPtr) As String Implements IGHIDIOLib.GetDevicePrefix
            Return PtrToStringAnsi(ghidGetDevicePrefix(hGHID))
        End Function
        Public Sub SetDevicePrefix(hGHID As IntPtr, szPrefix As String) Implements IGHIDIOLib.SetDevicePrefix
            ghidSetDevicePrefix(hGHID, szPrefix)
        End Sub
        Public Function GetBreak(hGHID As IntPtr) As Boolean Implements IGHIDIOLib.GetBreak
            Return ghidGetBreak(hGHID)
        End Function

        Public Sub SetBreak(hGHID As IntPtr, bIsBreak As Boolean) Implements IGHIDIOLib.SetBreak
            ghidSetBreak(hGHID, bIsBreak)
        End Sub
        Public Function GetCTSHolding(hGHID As IntPtr) As Boolean Implements IGHIDIOLib.GetCTSHolding
            Return ghidGetCTSHolding(hGHID)
        End Function

        Public Function GetAsyncIO(hGHID As IntPtr) As Boolean Implements IGHIDIOLib.GetAsyncIO
            Return ghidGetAsyncIO(hGHID)
        End Function
        Public Sub SetAsyncIO(hGHID As IntPtr, bIsAsyncIO As Boolean) Implements IGHIDIOLib.SetAsyncIO
            ghidSetAsyncIO(hGHID, bIsAsyncIO)
        End Sub
        Public Function AddNewUSBID(hGHID As IntPtr, dwVendorID As Integer, dwProductID As Integer) As Boolean Implements IGHIDIOLib.AddNewUSBID
            Return ghidAddNewUSBID(hGHID, dwVendorID, dwProductID)
        End Function

        Public Function DeviceIsUSBID(hGHID As IntPtr, szDevice As String, dwVendorID As Integer, dwProductID As Integer) As Boolean Implements IGHIDIOLib.DeviceIsUSBID
            Return ghidDeviceIsUSBID(hGHID, szDevice, dwVendorID, dwProductID)
        End Function
        Public Function GetDeviceUSBID(hGHID As IntPtr, szDevice As String, ByRef pdwVendorID As Integer, ByRef pdwProductID As Integer) As Boolean Implements IGHIDIOLib.GetDeviceUSBID
            Return ghidGetDeviceUSBID(hGHID, szDevice, pdwVendorID, pdwProductID)
        End Function
        Public Function GetDeviceManufacturer(hGHID As IntPtr, szDevice As String) As String Implements IGHIDIOLib.GetDeviceManufacturer
            Return PtrToStringAnsi(ghidGetDeviceManufacturer(hGHID, szDevice))
        End Function
        Public Function GetDeviceProduct(hGHID As IntPtr, szDevice As String) As String Implements IGHIDIOLib.GetDeviceProduct
            Return PtrToStringAnsi(ghidGetDeviceProduct(hGHID, szDevice))
        End Function
        Public Function GetDeviceSerialNumber(hGHID As IntPtr, szDevice As String) As String Implements IGHIDIOLib.GetDeviceSerialNumber
            Return PtrToStringAnsi(ghidGetDeviceSerialNumber(hGHID, szDevice))
        End Function
        Public Function GetInputReport(hGHID As IntPtr, ByRef bBuffer() As Byte, Optional dwStart As Integer = 0, Optional dwSize As Integer = 0) As Boolean Implements IGHIDIOLib.GetInputReport
            Return ghidGetInputReport(hGHID, bBuffer, dwStart, dwSize)
        End Function
        Public Function SetOutputReport(hGHID As IntPtr, ByRef bBuffer() As Byte, Optional dwStart As Integer = 0, Optional dwSize As Integer = 0) As Boolean Implements IGHIDIOLib.SetOutputReport
            Return ghidSetOutputReport(hGHID, bBuffer, dwStart, dwSize)
        End Function
        Public Function GetFeature(hGHID As IntPtr, ByRef bBuffer() As Byte, Optional dwStart As Integer = 0, Optional dwSize As Integer = 0) As Boolean Implements IGHIDIOLib.GetFeature
            Return ghidGetFeature(hGHID, bBuffer, dwStart, dwSize)
        End Function
        Public Function SetFeature(hGHID As IntPtr, ByRef bBuffer() As Byte, Optional dwStart As Integer = 0, Optional dwSize As Integer = 0) As Boolean Implements IGHIDIOLib.SetFeature
            Return ghidSetFeature(hGHID, bBuffer, dwStart, dwSize)
        End Function
        Public Function GetNumberInputBuffers(hGHID As IntPtr, ByRef pdwNumberOfBuffer As Integer) As Boolean Implements IGHIDIOLib.GetNumberInputBuffers
            Return ghidGetNumberInputBuffers(hGHID, pdwNumberOfBuffer)
        End Function
        Public Function SetNumberInputBuffers(hGHID As IntPtr, dwNumberOfBuffer As Integer) As Boolean Implements IGHIDIOLib.SetNumberInputBuffers
            Return ghidSetNumberInputBuffers(hGHID, dwNumberOfBuffer)
        End Function
        Public Function GetIndexedString(hGHID As IntPtr, dwStringIndex As Integer) As String Implements IGHIDIOLib.GetIndexedString
            Return PtrToStringAnsi(ghidGetIndexedString(hGHID, dwStringIndex))
        End Function
        Public Function FlushQueue(hGHID As IntPtr) As Boolean Implements IGHIDIOLib.FlushQueue
            Return ghidFlushQueue(hGHID)
        End Function

        Public Function CheckDevicesIsChanged(hGHID As IntPtr, bRaiseDeviceEvent As Boolean) As Boolean Implements IGHIDIOLib.CheckDevicesIsChanged
            Return ghidCheckDevicesIsChanged(hGHID, bRaiseDeviceEvent)
        End Function

        Public Function IsHIDIOReady(hGHID As IntPtr) As Boolean Implements IGHIDIOLib.IsHIDIOReady
            Return ghidIsHIDIOReady(hGHID)
        End Function
    End Class

    ''' <summary>
    ''' Event signatures for OnComm, OnDevice and OnGHIDProc. OnComm passes Nothing as its event
    ''' data.
    ''' </summary>
    Public Delegate Sub OnCommEventHandler(Sender As Object, e As EventArgs)
    Public Delegate Sub OnDeviceEventHandler(Sender As Object, e As OnDeviceEventArgs)
    Public Delegate Sub OnGHIDProcEventHandler(Sender As Object, e As OnGHIDProcEventArgs)
    ''' <summary>
    ''' Signature of the native callback, called with the StdCall convention. wParam carries one of
    ''' the GHIDIO_MSG_ codes handled in GHIDIOCallBackProc, and lParam its argument, such as a
    ''' device index.
    ''' </summary>
    <UnmanagedFunctionPointer(CallingConvention.StdCall)>
    Private Delegate Function PFGHIDCallBackProc(hGHID As IntPtr, uMsg As Integer, wParam As Integer, lParam As IntPtr) As Integer

    ''' <summary>
    ''' True when pointers are 8 bytes wide. This single test selects both the DLL file name and the
    ''' binding class.
    ''' </summary>
    Private Shared ReadOnly Property Is64BitProcess() As Boolean
        Get
            Dim bResult As Boolean = False
            If 8 = IntPtr.Size Then
                bResult = True
            End If
            Return bResult
        End Get
    End Property

    ''' <summary>
    ''' Builds the path of the native library beside this assembly. It keeps the assembly location
    ''' up to its last backslash and appends the x64 file name for a 64-bit process, or the plain
    ''' name otherwise.
    ''' </summary>
    Private Shared Function GetGHIDIODLLPath() As String
        Dim szPath As String = Assembly.GetExecutingAssembly.Location
        Dim I As Integer = InStrRev(szPath, "\")
        If 0 < I Then
            szPath = Left(szPath, I)
        End If
        If Is64BitProcess Then
            szPath += "\GHIDIOx64.dll"
        Else
            szPath += "\GHIDIO.dll"
        End If
        Return szPath
    End Function

    ''' <summary>
    ''' Creates the module reference on demand, so exports can be probed before any port is opened.
    ''' </summary>
    Public Function IsFunctionSupported(szFunctionName As String) As Boolean
        If m_hDLLHandle Is Nothing Then
            m_hDLLHandle = New GHIDIODLLHandle
        End If
        Return m_hDLLHandle.IsFunctionSupported(szFunctionName)
    End Function

    ''' <summary>
    ''' Reference to the loaded native module, created once and kept for the object's lifetime. It
    ''' is used only to probe exports; the calls themselves go through m_hHIDIOLib.
    ''' </summary>
    Private m_hDLLHandle As GHIDIODLLHandle
    ''' <summary>
    ''' Bitness-specific binding chosen once in createGHIDIO and used for every native call.
    ''' </summary>
    Private m_hHIDIOLib As IGHIDIOLib
    Private m_iVendorID As Integer
    Private m_iProductID As Integer
    ''' <summary>
    ''' Default vendor and product IDs, used by the parameterless constructor. Under this same
    ''' vendor ID, the ISP and PCR330 product IDs mark devices that PortOpen treats as supporting
    ''' the USB300 command set and that GetHIDInformation labels by name.
    ''' </summary>
    Private Const GHID_DEFAULT_VID As Integer = &H1657
    Private Const GHID_DEFAULT_PID As Integer = &H5
    Public Const GHID_ISP_PID As Integer = &H15
    Public Const GHID_PCR330_PID As Integer = &HE
    Private Const GHIDIO_USB_DEVICE_ANY_PID As Integer = -1
    ''' <summary>
    ''' Message codes delivered in wParam to GHIDIOCallBackProc. Codes 0 to 3 report data-channel
    ''' activity, 4 to 7 control-channel activity, and the rest device state. Codes 4 to 7 are
    ''' hidden from OnGHIDProc while a USB300 command runs.
    ''' </summary>
    Private Const GHIDIO_MSG_READ As Integer = 0
    Private Const GHIDIO_MSG_READ_OVER As Integer = 1
    Private Const GHIDIO_MSG_WRITE As Integer = 2
    Private Const GHIDIO_MSG_WRITE_OVER As Integer = 3
    Private Const GHIDIO_MSG_READ_CTRL As Integer = 4
    Private Const GHIDIO_MSG_READ_CTRL_OVER As Integer = 5
    Private Const GHIDIO_MSG_WRITE_CTRL As Integer = 6
    Private Const GHIDIO_MSG_WRITE_CTRL_OVER As Integer = 7
    Private Const GHIDIO_MSG_DEV_ERR_STOP As Integer = 8
    Private Const GHIDIO_MSG_DEV_REMOVE_STOP As Integer = 9
    Private Const GHIDIO_MSG_DEV_INSERT As Integer = 16
    Private Const GHIDIO_MSG_DEV_REMOVE As Integer = 17
    Private Const GHIDIO_MSG_DEV_CLOSE_REMOVE As Integer = 18
    Private Const GHIDIO_MSG_DEV_CTS_CHANGE As Integer = 35

    ''' <summary>
    ''' Keeps the callback delegate in a field for the object's lifetime. The native library holds
    ''' only a function pointer, so without this reference the garbage collector could reclaim the
    ''' delegate while callbacks are still expected.
    ''' </summary>
    Private m_oGHIDIOCallBackProc As PFGHIDCallBackProc = AddressOf GHIDIOCallBackProc

    ''' <summary>
    ''' Handlers read CommEvent to find which condition fired, since the event data is Nothing.
    ''' </summary>
    Public Event OnComm As OnCommEventHandler

    Public Event OnDevice As OnDeviceEventHandler

    Public Event OnGHIDProc As OnGHIDProcEventHandler

    ''' <summary>
    ''' True once createGHIDIO has tried to create the native instance without an exception.
    ''' PortOpen uses it to retry creation while m_hGHID is still zero.
    ''' </summary>
    Private m_bIsLoadGHIDDLL As Boolean
    ''' <summary>
    ''' Windows Forms timer, so Tick runs on the thread that pumps messages. RThreshold arms it as a
    ''' one-shot check.
    ''' </summary>
    Private WithEvents m_oTimerReceive As New System.Windows.Forms.Timer
    ''' <summary>
    ''' Native instance handle. Zero means no instance, and nearly every member checks it before
    ''' calling into the library.
    ''' </summary>
    Private m_hGHID As IntPtr

    ''' <summary>
    ''' Can run repeatedly. It creates the binding and module reference only once, re-probes the
    ''' optional exports each time, and creates the native instance only while m_hGHID is zero. The
    ''' capability flags are cleared first, so if the module cannot be found the optional wrappers
    ''' stay disabled.
    ''' </summary>
    Private Sub createGHIDIO()
        m_bIsCanAddNewUSBID = False
        m_bIsCanGetUSBInfo = False
        m_bIsHIDStandardIOSupported = False
        m_bIsCheckDevicesIsChangedSupported = False
        If m_hHIDIOLib Is Nothing Then
            If Is64BitProcess Then
                m_hHIDIOLib = New GHIDIOLibx64
            Else
                m_hHIDIOLib = New GHIDIOLib
            End If
        End If
        If m_hDLLHandle Is Nothing Then
            m_hDLLHandle = New GHIDIODLLHandle
        End If

        If Not m_hDLLHandle Is Nothing Then
            With m_hDLLHandle
                If .IsHandleCreated Then
                    ' Each flag gates a group of wrappers below. The first gates AddNewUSBID and
                    ' DeviceIsUSBID, the second the USB ID and descriptor-string getters, the
                    ' third the report, feature and queue calls, and the fourth
                    ' CheckDevicesIsChanged and IsHIDIOReady.
                    m_bIsCanAddNewUSBID = .IsFunctionSupported("ghidAddNewUSBID")
                    m_bIsCanGetUSBInfo = .IsFunctionSupported("ghidGetDeviceUSBID")
                    m_bIsHIDStandardIOSupported = .IsFunctionSupported("ghidFlushQueue")
                    m_bIsCheckDevicesIsChangedSupported = .IsFunctionSupported("ghidCheckDevicesIsChanged")

                    If IntPtr.Zero = m_hGHID Then
                        Try
                            If Not m_hHIDIOLib Is Nothing Then
                                ' An exception here, such as a failed bind to the native export,
                                ' is caught and leaves m_bIsLoadGHIDDLL False. A zero handle
                                ' returned without an exception still sets it True, but no
                                ' callback is registered. The callback's user parameter is the
                                ' managed id of the calling thread.
                                m_hGHID = m_hHIDIOLib.Create(m_iVendorID, m_iProductID)
                                If IntPtr.Zero <> m_hGHID Then
                                    m_hHIDIOLib.SetCallBackProc(m_hGHID, m_oGHIDIOCallBackProc, Threading.Thread.CurrentThread.ManagedThreadId)
                                End If
                            End If
                            m_bIsLoadGHIDDLL = True
                        Catch ex As Exception
                            m_bIsLoadGHIDDLL = False
                        End Try
                    End If
                End If
            End With
        End If
    End Sub

    ''' <summary>
    ''' Creates the native instance immediately for the given IDs, so NumberOfCommPorts and
    ''' EnumCommPort work before any port is opened. RThreshold is stored in its field rather than
    ''' through its property, so the receive timer stays disabled until a caller sets RThreshold.
    ''' The stored baud rate of 19200 is only sent to a device when a USB300 port is opened.
    ''' </summary>
    Public Sub New(iVendorID As Integer, iProductID As Integer)
        m_iVendorID = iVendorID
        m_iProductID = iProductID

        createGHIDIO()

        With m_oTimerReceive
            .Enabled = False
            .Interval = 50
        End With

        m_iInputMode = IMSComm.InputModeConstants.comInputModeBinary
        m_iBaudrate = 19200
        m_iRThreshold = 1
    End Sub

    ''' <summary>
    ''' Uses the default vendor and product IDs.
    ''' </summary>
    Public Sub New()
        MyClass.New(GHID_DEFAULT_VID, GHID_DEFAULT_PID)
    End Sub

    ''' <summary>
    ''' Runs on whatever thread the native library calls from, and raises every event directly on
    ''' that thread. OnGHIDProc is raised first for each message, except control-channel ones while
    ''' a USB300 command is running. The message is then mapped to a CommEvent or a device event.
    ''' </summary>
    Private Function GHIDIOCallBackProc(hGHID As IntPtr, uMsg As Integer, wParam As Integer, lParam As IntPtr) As Integer
        If m_bIsSendCMD Then
            Select Case wParam
                Case GHIDIO_MSG_READ_CTRL, GHIDIO_MSG_READ_CTRL_OVER, GHIDIO_MSG_WRITE_CTRL, GHIDIO_MSG_WRITE_CTRL_OVER
                Case Else
                    RaiseEvent OnGHIDProc(Me, New OnGHIDProcEventArgs(wParam, lParam))
            End Select
        Else
            RaiseEvent OnGHIDProc(Me, New OnGHIDProcEventArgs(wParam, lParam))
        End If

        Select Case wParam
            Case GHIDIO_MSG_READ
                ' A data arrival raises comEvReceive only when RThreshold is positive and at least
                ' that many bytes wait in the buffer InBufferCount selects. Nothing is raised
                ' while a GNet command owns the data channel. Example: with RThreshold 4 and 3
                ' bytes buffered nothing is raised; the next arrival that brings the count to 5
                ' raises once.
                If Not m_bIsSendCMDToData AndAlso 0 < m_iRThreshold AndAlso m_iRThreshold <= InBufferCount Then
                    m_iCommEvent = IMSComm.CommEventConstants.comEvReceive
                    RaiseEvent OnComm(Me, Nothing)
                End If
            Case GHIDIO_MSG_READ_OVER
                m_iCommEvent = IMSComm.CommEventConstants.comEventRxOver
                RaiseEvent OnComm(Me, Nothing)
            Case GHIDIO_MSG_WRITE
                m_iCommEvent = IMSComm.CommEventConstants.comEvSend
                RaiseEvent OnComm(Me, Nothing)
            Case GHIDIO_MSG_WRITE_OVER
                m_iCommEvent = IMSComm.CommEventConstants.comEventTxFull
                RaiseEvent OnComm(Me, Nothing)
            Case GHIDIO_MSG_READ_CTRL
                ' Each control-channel arrival restarts the shared timeout. SendHIDCMD therefore
                ' waits relative to the latest packet rather than to when the command was sent.
                m_oTimeout.Reset()
            Case GHIDIO_MSG_READ_CTRL_OVER
            Case GHIDIO_MSG_WRITE_CTRL
            Case GHIDIO_MSG_WRITE_CTRL_OVER
            Case GHIDIO_MSG_DEV_ERR_STOP
                ' The device path comes from GetParamString for the current message. The display
                ' name is DevicePrefix plus the native index plus one, so index 0 gives the prefix
                ' followed by 1, the numbered form that IsMyCommPort accepts.
                Dim szDevice As String = m_hHIDIOLib.GetParamString(hGHID)
                RaiseEvent OnDevice(Me, New OnDeviceEventArgs(DeviceEventConstants.DeviceRemoveClosed,
                                                             DevicePrefix & CStr(lParam.ToInt32 + 1), szDevice))
            Case GHIDIO_MSG_DEV_INSERT
                Dim szDevice As String = m_hHIDIOLib.GetParamString(hGHID)
                RaiseEvent OnDevice(Me, New OnDeviceEventArgs(DeviceEventConstants.DevicePlugin,
                                                             DevicePrefix & CStr(lParam.ToInt32 + 1), szDevice))

            Case GHIDIO_MSG_DEV_REMOVE
                Dim szDevice As String = m_hHIDIOLib.GetParamString(hGHID)
                RaiseEvent OnDevice(Me, New OnDeviceEventArgs(DeviceEventConstants.DeviceRemove,
                                                             DevicePrefix & CStr(lParam.ToInt32 + 1), szDevice))
            ' Both stop-on-removal and close-on-removal map to DeviceRemoveClosed, the same kind
            ' used for an error stop.
            Case GHIDIO_MSG_DEV_REMOVE_STOP, GHIDIO_MSG_DEV_CLOSE_REMOVE
                Dim szDevice As String = m_hHIDIOLib.GetParamString(hGHID)
                RaiseEvent OnDevice(Me, New OnDeviceEventArgs(DeviceEventConstants.DeviceRemoveClosed,
                                                             DevicePrefix & CStr(lParam.ToInt32 + 1), szDevice))
            ' CTS changes surface only as comEvCTS. Handlers read CTSHolding for the new state.
            Case GHIDIO_MSG_DEV_CTS_CHANGE
                m_iCommEvent = IMSComm.CommEventConstants.comEvCTS
                RaiseEvent OnComm(Me, Nothing)
        End Select
    End Function

    ''' <summary>
    ''' Reads and writes pass straight through to the native instance. With no instance the getter
    ''' returns 0 and the setter does nothing, so the value is not remembered for later.
    ''' </summary>
    Public Shadows Property ScanTiming() As Integer
        Get
            Dim iResult As Integer
            If IntPtr.Zero <> m_hGHID Then
                iResult = m_hHIDIOLib.GetScanTiming(m_hGHID)
            End If
            Return iResult
        End Get
        Set(ByVal iTiming As Integer)
            If IntPtr.Zero <> m_hGHID Then
                m_hHIDIOLib.SetScanTiming(m_hGHID, iTiming)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Same pass-through rule as ScanTiming: the getter gives False and the setter does nothing
    ''' without a native instance.
    ''' </summary>
    Public Shadows Property [Break]() As Boolean
        Get
            Dim bIsBreak As Boolean
            If IntPtr.Zero <> m_hGHID Then
                bIsBreak = m_hHIDIOLib.GetBreak(m_hGHID)
            End If
            Return bIsBreak
        End Get
        Set(ByVal value As Boolean)
            If IntPtr.Zero <> m_hGHID Then
                m_hHIDIOLib.SetBreak(m_hGHID, value)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Always False, as is DSRHolding. No native call reports carrier detect.
    ''' </summary>
    Public Shadows ReadOnly Property CDHolding() As Boolean
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Returns the native instance handle, which exists even while no port is open.
    ''' </summary>
    Public ReadOnly Property CommID() As IntPtr
        Get
            Return m_hGHID
        End Get
    End Property
    Private m_szPortName As String
    ''' <summary>
    ''' Changing the name closes an open port first and does not reopen it. The new name is used by
    ''' the next PortOpen = True.
    ''' </summary>
    Public Shadows Property CommPort() As String
        Get
            Return m_szPortName
        End Get
        Set(ByVal value As String)
            If PortOpen Then
                PortOpen = False
            End If
            If Not PortOpen Then
                m_szPortName = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Asks the library each time and returns False when no native instance exists.
    ''' </summary>
    Public Shadows ReadOnly Property CTSHolding() As Boolean
        Get
            Dim bIsCTSHolding As Boolean
            If IntPtr.Zero <> m_hGHID Then
                'double check it can be changed when port close(ClearCommError)
                bIsCTSHolding = m_hHIDIOLib.GetCTSHolding(m_hGHID)
            End If
            Return bIsCTSHolding
        End Get
    End Property

    ''' <summary>
    ''' Always False; no native call reports this line.
    ''' </summary>
    Public Shadows ReadOnly Property DSRHolding() As Boolean
        Get
            Return False
        End Get
    End Property
    Private m_bIsDTREnable As Boolean
    ''' <summary>
    ''' DTREnable, EOFEnable and HandShaking are only stored; nothing here passes them to the native
    ''' library.
    ''' </summary>
    Public Shadows Property DTREnable() As Boolean
        Get
            Return m_bIsDTREnable
        End Get
        Set(ByVal value As Boolean)
            'not sure ghid support this feature
            m_bIsDTREnable = value
        End Set
    End Property
    Private m_bIsEOFEnable As Boolean
    Public Shadows Property EOFEnable() As Boolean
        Get
            Return m_bIsEOFEnable
        End Get
        Set(ByVal value As Boolean)
            'not sure ghid support this feature
            m_bIsEOFEnable = value
        End Set
    End Property
    Private m_iHandShaking As IMSComm.HandshakeConstants = IMSComm.HandshakeConstants.comNone
    Public Shadows Property HandShaking() As IMSComm.HandshakeConstants
        Get
            Return m_iHandShaking
        End Get
        Set(ByVal value As IMSComm.HandshakeConstants)
            'not sure ghid support this feature
            m_iHandShaking = value
        End Set
    End Property

    ''' <summary>
    ''' Counts the channel a reader would use. That is the control channel when control mode is on
    ''' and no USB300 command owns it, otherwise the data channel unless a GNet command owns it. In
    ''' the remaining cases, or with the port closed, it reports 0. Assigning 0 discards that same
    ''' buffer; any other value is ignored.
    ''' </summary>
    Public Shadows Property InBufferCount() As Integer
        Get
            Dim iCount As Integer
            If PortOpen Then
                If m_bIsHIDControlMode And Not m_bIsSendCMD Then
                    iCount = m_hHIDIOLib.BytesToReadCtrl(m_hGHID)
                ElseIf Not m_bIsSendCMDToData Then
                    iCount = m_hHIDIOLib.BytesToRead(m_hGHID)
                End If
            End If
            Return iCount
        End Get
        Set(ByVal value As Integer)
            If value = 0 AndAlso PortOpen Then
                If m_bIsHIDControlMode And Not m_bIsSendCMD Then
                    m_hHIDIOLib.DiscardReadCtrlBuffer(m_hGHID)
                ElseIf Not m_bIsSendCMDToData Then
                    m_hHIDIOLib.DiscardReadBuffer(m_hGHID)
                End If
            End If
        End Set
    End Property
    Private m_iInBufferSize As Integer = 4069
    ''' <summary>
    ''' The requested size is clamped to at least 4096 (for example 1000 becomes 4096) and
    ''' remembered, so PortOpen can reapply it after each open. The getter asks the library and
    ''' returns 0 while closed, not the remembered value.
    ''' </summary>
    Public Shadows Property InBufferSize() As Integer
        Get
            Dim iSize As Integer
            If PortOpen Then
                iSize = m_hHIDIOLib.GetReadBufferSize(m_hGHID)
            End If
            Return iSize
        End Get
        Set(ByVal value As Integer)
            If value < 4096 Then
                value = 4096
            End If
            m_iInBufferSize = value
            If PortOpen Then
                m_hHIDIOLib.SetReadBufferSize(m_hGHID, value)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Reads into a fresh zero-based array and copies the bytes into the caller's buffer at
    ''' iOffset, because the native call is always given offset 0. The length is trimmed to the room
    ''' after iOffset: a buffer of length 10 with offset 6 and length 8 requests 4 bytes. Returns
    ''' the count read, or 0 for a Nothing buffer or an empty request. The channel follows
    ''' IsHIDControlMode and is not checked against a running command.
    ''' </summary>
    Public Shadows Function Read(ByVal bBuffer() As Byte, ByVal iOffset As Integer, ByVal iLength As Integer) As Integer
        Dim iBytes As Integer = 0
        If Not bBuffer Is Nothing Then
            If iOffset + iLength > bBuffer.Length Then
                iLength = bBuffer.Length - iOffset
            End If
            If 0 < iLength Then
                Dim bBuf As Byte()
                ReDim bBuf(0 To iLength - 1)

                If m_bIsHIDControlMode Then
                    iBytes = m_hHIDIOLib.ReadCtrl(m_hGHID, bBuf, 0, bBuf.Length)
                Else
                    iBytes = m_hHIDIOLib.Read(m_hGHID, bBuf, 0, bBuf.Length)
                End If
                If 0 < iBytes Then
                    Array.Copy(bBuf, 0, bBuffer, iOffset, iBytes)
                End If
            End If
        End If
        Return iBytes
    End Function

    ''' <summary>
    ''' Same trimming and copying as Read, but always on the control channel, whatever
    ''' IsHIDControlMode says.
    ''' </summary>
    Public Shadows Function ReadCtrl(ByVal bBuffer() As Byte, ByVal iOffset As Integer, ByVal iLength As Integer) As Integer
        Dim iBytes As Integer = 0
        If Not bBuffer Is Nothing Then
            If iOffset + iLength > bBuffer.Length Then
                iLength = bBuffer.Length - iOffset
            End If
            If 0 < iLength Then
                Dim bBuf As Byte()
                ReDim bBuf(0 To iLength - 1)
                iBytes = m_hHIDIOLib.ReadCtrl(m_hGHID, bBuf, 0, bBuf.Length)
                If 0 < iBytes Then
                    Array.Copy(bBuf, 0, bBuffer, iOffset, iBytes)
                End If
            End If
        End If
        Return iBytes
    End Function

    ''' <summary>
    ''' Reads everything currently waiting on the channel chosen by IsHIDControlMode, capped by
    ''' InputLen when it is non-zero; InputLen 8 with 20 bytes waiting reads 8. A short read trims
    ''' the array to the count received, and a zero read gives Nothing. Binary mode returns the
    ''' array or Nothing. Text mode returns a string decoded with the system default code page, or
    ''' Nothing when no byte was read.
    ''' </summary>
    Public Shadows ReadOnly Property Input() As Object
        Get
            Dim iBytes As Integer
            Dim iCount As Integer
            Dim bBytes() As Byte = Nothing

            Dim vResult As Object = Nothing
            iCount = 0
            If PortOpen Then
                Dim bRead As Boolean = False
                If m_bIsHIDControlMode Then
                    bRead = True
                End If
                If bRead Then
                    iBytes = m_hHIDIOLib.BytesToReadCtrl(m_hGHID)
                Else
                    iBytes = m_hHIDIOLib.BytesToRead(m_hGHID)
                End If
                If m_iInputLen <> 0 AndAlso iBytes > m_iInputLen Then
                    iBytes = m_iInputLen
                End If
                If 0 < iBytes Then
                    ReDim bBytes(0 To iBytes - 1)
                    If bRead Then
                        iCount = m_hHIDIOLib.ReadCtrl(m_hGHID, bBytes, 0, bBytes.Length)
                    Else
                        iCount = m_hHIDIOLib.Read(m_hGHID, bBytes, 0, bBytes.Length)
                    End If
                    If 0 = iCount Then
                        bBytes = Nothing
                    ElseIf iCount <> iBytes Then
                        ReDim Preserve bBytes(0 To iCount - 1)
                    End If
                End If
            End If
            If m_iInputMode = IMSComm.InputModeConstants.comInputModeBinary Then
                vResult = bBytes
            ElseIf 0 < iCount Then
                vResult = System.Text.Encoding.Default.GetString(bBytes)
            End If
            Return vResult
        End Get
    End Property

    Private m_iInputLen As Integer
    ''' <summary>
    ''' 0 means no cap. Input, DataInput and ControlInput all use this limit.
    ''' </summary>
    Public Shadows Property InputLen() As Integer
        Get
            Return m_iInputLen
        End Get
        Set(ByVal value As Integer)
            m_iInputLen = value
        End Set
    End Property
    Private m_iInputMode As IMSComm.InputModeConstants
    ''' <summary>
    ''' Decides whether Input, DataInput and ControlInput return a byte array or a string. The
    ''' constructor starts in binary mode.
    ''' </summary>
    Public Shadows Property InputMode() As IMSComm.InputModeConstants
        Get
            Return m_iInputMode
        End Get
        Set(ByVal value As IMSComm.InputModeConstants)
            m_iInputMode = value
        End Set
    End Property
    Private m_bIsNullDiscard As Boolean
    ''' <summary>
    ''' Only stored. Incoming null bytes are returned as they arrive.
    ''' </summary>
    Public Shadows Property NullDiscard() As Boolean
        Get
            Return m_bIsNullDiscard
        End Get
        Set(ByVal value As Boolean)
            m_bIsNullDiscard = value
        End Set
    End Property

    ''' <summary>
    ''' Reports bytes still queued on the data channel, whatever the control-mode setting. Assigning
    ''' 0 discards them; other values are ignored.
    ''' </summary>
    Public Shadows Property OutBufferCount() As Integer
        Get
            Dim iCount As Integer
            If PortOpen Then
                iCount = m_hHIDIOLib.BytesToWrite(m_hGHID)
            End If
            Return iCount
        End Get
        Set(ByVal value As Integer)
            If value = 0 AndAlso PortOpen Then
                m_hHIDIOLib.DiscardWriteBuffer(m_hGHID)
            End If
        End Set
    End Property
    Private m_iOutBufferSize As Integer = 4096
    ''' <summary>
    ''' Same rules as InBufferSize: clamped to at least 4096, remembered for the next open, and
    ''' reported as 0 while closed.
    ''' </summary>
    Public Shadows Property OutBufferSize() As Integer
        Get
            Dim iSize As Integer
            If PortOpen Then
                iSize = m_hHIDIOLib.GetWriteBufferSize(m_hGHID)
            End If
            Return iSize
        End Get
        Set(ByVal value As Integer)
            If value < 4096 Then
                value = 4096
            End If
            m_iOutBufferSize = value
            If PortOpen Then
                m_hHIDIOLib.SetWriteBufferSize(m_hGHID, value)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Passes the caller's array, offset and length straight to the library on the channel chosen
    ''' by IsHIDControlMode, after trimming the length to the end of the buffer. The native call
    ''' reports only success or failure, so the result is iLength on success and 0 otherwise.
    ''' </summary>
    Public Shadows Function Write(ByVal bBuffer() As Byte, ByVal iOffset As Integer, ByVal iLength As Integer) As Integer
        Dim iBytes As Integer = 0
        If Not bBuffer Is Nothing Then
            If iOffset + iLength > bBuffer.Length Then
                iLength = bBuffer.Length - iOffset
            End If
            If 0 < iLength Then
                Dim bResult As Boolean
                If m_bIsHIDControlMode Then
                    bResult = m_hHIDIOLib.WriteCtrl(m_hGHID, bBuffer, iOffset, iLength)
                Else
                    bResult = m_hHIDIOLib.Write(m_hGHID, bBuffer, iOffset, iLength)
                End If
                If bResult Then
                    iBytes = iLength
                End If
            End If
        End If
        Return iBytes
    End Function

    ''' <summary>
    ''' Same as Write but always on the control channel.
    ''' </summary>
    Public Shadows Function WriteCtrl(ByVal bBuffer() As Byte, ByVal iOffset As Integer, ByVal iLength As Integer) As Integer
        Dim iBytes As Integer = 0
        If Not bBuffer Is Nothing Then
            If iOffset + iLength > bBuffer.Length Then
                iLength = bBuffer.Length - iOffset
            End If
            If 0 < iLength Then
                If m_hHIDIOLib.WriteCtrl(m_hGHID, bBuffer, iOffset, iLength) Then
                    iBytes = iLength
                End If
            End If
        End If
        Return iBytes
    End Function

    ''' <summary>
    ''' Converts the value with m_bVarToBytes and writes it on the current channel. Values of
    ''' unsupported types, Nothing, empty arrays or a closed port write nothing and give no error,
    ''' and the native write result is not reported.
    ''' </summary>
    Public Shadows WriteOnly Property Output() As Object
        Set(ByVal vData As Object)
            Dim bBytes As Byte() = m_bVarToBytes(vData)
            If BytesSize(bBytes) > 0 AndAlso PortOpen Then
                If m_bIsHIDControlMode Then
                    m_hHIDIOLib.WriteCtrl(m_hGHID, bBytes, 0, bBytes.Length)
                Else
                    m_hHIDIOLib.Write(m_hGHID, bBytes, 0, bBytes.Length)
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Reads give Nothing and writes are dropped.
    ''' </summary>
    Public Shadows Property ParityReplace() As String
        Get
            Return Nothing
        End Get
        Set(ByVal value As String)
            ' this API not support, but need to fit MSCOMM API
        End Set
    End Property

    ''' <summary>
    ''' Asks the native library each time. With no instance or no binding the port counts as closed.
    ''' </summary>
    Public Shadows Property PortOpen() As Boolean
        Get
            Dim bIsOpen As Boolean = False
            If IntPtr.Zero <> m_hGHID AndAlso Not m_hHIDIOLib Is Nothing Then
                bIsOpen = m_hHIDIOLib.IsOpen(m_hGHID)
            End If
            Return bIsOpen
        End Get
        Set(ByVal value As Boolean)
            ' Assigning any value first closes the port if it is open, so True on an open port
            ' reopens it and False on a closed port does nothing. With no native instance, True
            ' retries createGHIDIO only if an earlier attempt ran without an exception.
            If IntPtr.Zero = m_hGHID Then
                If value And m_bIsLoadGHIDDLL Then
                    createGHIDIO()
                End If
            ElseIf m_hHIDIOLib.IsOpen(m_hGHID) Then
                ' Before a USB300 device is closed, the IO direction read when it was opened is
                ' written back. If that write fails, the device gets 50 ms, its buffers are
                ' discarded and the write is tried once more. A 50 ms pause follows the close,
                ' before any reopen below.
                If m_bIsUSB300CmdSetEnabled AndAlso Not SetUSB300IODirect(m_bSerial, m_bPS2, m_bHIDEx) Then
                    'flush data from module
                    Threading.Thread.Sleep(50)
                    USB300DiscardBuffer()
                    SetUSB300IODirect(m_bSerial, m_bPS2, m_bHIDEx)
                End If
                m_hHIDIOLib.Close(m_hGHID)
                Threading.Thread.Sleep(50)
            End If

            If IntPtr.Zero <> m_hGHID Then
                If value Then
                    ' Each open starts from the default command data size. The later
                    ' USB300DiscardBuffer call replaces it with the size the device reports.
                    m_iMaxCommandDataSize = DEFAULT_MAX_CMD_DATA_SIZE
                    ' Opens by the stored CommPort name, then reapplies the remembered buffer
                    ' sizes.
                    If m_hHIDIOLib.Open(m_hGHID, m_szPortName) Then
                        InBufferSize = m_iInBufferSize
                        OutBufferSize = m_iOutBufferSize
                        m_bIsUSB300CmdSetEnabled = False
                        ' USB300 support is reset and then detected by the ISP or PCR330 product
                        ' ID under the default vendor ID, or by a product string that contains
                        ' USB300 in any letter case. DeviceIsUSBID and GetDeviceProduct return
                        ' False or Nothing when their exports are missing, which leaves the flag
                        ' False.
                        If DeviceIsUSBID(m_szPortName, GHID_DEFAULT_VID, GHID_ISP_PID) Then
                            m_bIsUSB300CmdSetEnabled = True
                        ElseIf DeviceIsUSBID(m_szPortName, GHID_DEFAULT_VID, GHID_PCR330_PID) Then
                            m_bIsUSB300CmdSetEnabled = True
                        ElseIf 0 < InStr(GetDeviceProduct(m_szPortName), "USB300", CompareMethod.Text) Then
                            m_bIsUSB300CmdSetEnabled = True
                        End If

                        ' The callback is registered again after every open, with the current
                        ' thread's managed id as its parameter.
                        m_hHIDIOLib.SetCallBackProc(m_hGHID, m_oGHIDIOCallBackProc, Threading.Thread.CurrentThread.ManagedThreadId)

                        ' For USB300 devices the stored baud rate is sent, then the current IO
                        ' direction is read into m_bSerial, m_bPS2 and m_bHIDEx, with one retry
                        ' after a discard. If both reads fail, the fields fall back to
                        ' serial-to-keyboard, PS2-to-keyboard and HID-extension-to-serial. The
                        ' final USB300DiscardBuffer also sets m_iMaxCommandDataSize from the
                        ' device.
                        If m_bIsUSB300CmdSetEnabled Then
                            SetHIDBaudrate(m_iBaudrate)
                            Dim bGetResult As Boolean = GetUSB300IODirect(m_bSerial, m_bPS2, m_bHIDEx)
                            If Not bGetResult Then
                                'flush data from module
                                Threading.Thread.Sleep(50)
                                USB300DiscardBuffer()
                                bGetResult = GetUSB300IODirect(m_bSerial, m_bPS2, m_bHIDEx)
                            End If
                            If Not bGetResult Then
                                m_bSerial = USB300SerialDirectConstants.USB300_SERIALTO_KEYBD
                                m_bPS2 = USB300PS2DirectConstants.USB300_PS2TO_KEYBD
                                m_bHIDEx = USB300HIDDirectConstants.USB300_HIDEXTO_SERIAL
                            End If
                            USB300DiscardBuffer()
                        End If
                    End If
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' IO direction saved at open and written back at close. Exposed read-only through the three
    ''' USB300Default properties below.
    ''' </summary>
    Private m_bSerial As USB300SerialDirectConstants
    Private m_bPS2 As USB300PS2DirectConstants
    Private m_bHIDEx As USB300HIDDirectConstants

    Public ReadOnly Property USB300DefaultSerialTo() As USB300SerialDirectConstants
        Get
            Return m_bSerial
        End Get
    End Property

    Public ReadOnly Property USB300DefaultPS2To() As USB300PS2DirectConstants
        Get
            Return m_bPS2
        End Get
    End Property

    Public ReadOnly Property USB300DefaultHIDExTo() As USB300HIDDirectConstants
        Get
            Return m_bHIDEx
        End Get
    End Property
    Private m_iRThreshold As Integer
    ''' <summary>
    ''' A positive value arms the receive timer, and its Tick disables it again. Each assignment
    ''' therefore gives one delayed check of data already waiting; later arrivals are reported by
    ''' the callback. A value of 0 or less turns off receive events in both places.
    ''' </summary>
    Public Shadows Property RThreshold() As Integer
        Get
            Return m_iRThreshold
        End Get
        Set(ByVal value As Integer)
            m_iRThreshold = value
            If 0 < m_iRThreshold Then
                m_oTimerReceive.Enabled = True
            End If
        End Set
    End Property
    Private m_bIsRTSEnable As Boolean
    Public Shadows Property RTSEnable() As Boolean
        Get
            Return m_bIsRTSEnable
        End Get
        Set(ByVal value As Boolean)
            m_bIsRTSEnable = value
        End Set
    End Property
    Private m_iBaudrate As Integer
    ''' <summary>
    ''' The getter reports only the baud rate. Parity, data bits and stop bits always read as N,8,1.
    ''' </summary>
    Public Shadows Property Settings() As String
        Get
            Return m_iBaudrate & ",N,8,1"
        End Get
        Set(ByVal szSettings As String)
            ' Each comma-separated field is classified. The numbers 1, 1.5 and 2 and any number
            ' from 4 to 8 are skipped. Letters are recognised but ignored. Any other number
            ' becomes the baud rate, and the last such field wins. Example: 9600,N,8,1 keeps 9600;
            ' a string with no such number sets the rate to 0.
            Dim vItems() As String
            Dim iBaudrate As Integer
            Dim dData As Double

            vItems = Split(szSettings, ",")
            For I As Integer = 0 To UBound(vItems)
                If IsNumeric(vItems(I)) Then
                    dData = Val(vItems(I))
                    Select Case dData
                        Case 1.0, 1.5, 2.0
                        Case 4 To 8
                        Case Else
                            iBaudrate = CInt(dData)
                    End Select
                Else
                    Select Case UCase(Left(vItems(I), 1))
                        Case "E"
                        Case "M"
                        Case "N"
                        Case "O"
                        Case "S"
                    End Select
                End If
            Next I

            ' On an open USB300 device the rate is sent up to three times, 50 ms apart, and is
            ' stored only on success; SetHIDBaudrate stores it too. Otherwise the rate is only
            ' stored, and it is sent at the next USB300 open.
            If PortOpen AndAlso m_bIsUSB300CmdSetEnabled Then
                For J As Integer = 1 To 3
                    If SetHIDBaudrate(iBaudrate) Then
                        m_iBaudrate = iBaudrate
                        Exit For
                    Else
                        Threading.Thread.Sleep(50)
                    End If
                Next

            Else
                m_iBaudrate = iBaudrate
            End If
        End Set
    End Property
    Private m_iSThreshold As Integer
    ''' <summary>
    ''' Only stored. Nothing here raises a send-threshold event.
    ''' </summary>
    Public Shadows Property SThreshold() As Integer
        Get
            Return m_iSThreshold
        End Get
        Set(ByVal value As Integer)
            m_iSThreshold = value
        End Set
    End Property
    Private m_iCommEvent As IMSComm.CommEventConstants
    ''' <summary>
    ''' Holds the condition of the most recent OnComm event. It is overwritten before each raise and
    ''' never cleared.
    ''' </summary>
    Public Shadows ReadOnly Property CommEvent() As IMSComm.CommEventConstants
        Get
            Return m_iCommEvent
        End Get
    End Property

    ''' <summary>
    ''' Read from and written to the native instance each time; Nothing when no instance exists.
    ''' Callback device names and IsMyCommPort both depend on this value.
    ''' </summary>
    Public Property DevicePrefix() As String
        Get
            Dim szPrefix As String = Nothing
            If IntPtr.Zero <> m_hGHID Then
                szPrefix = m_hHIDIOLib.GetDevicePrefix(m_hGHID)
            End If
            Return szPrefix
        End Get
        Set(ByVal value As String)
            If IntPtr.Zero <> m_hGHID Then
                m_hHIDIOLib.SetDevicePrefix(m_hGHID, value)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Pass-through like ScanTiming. Without a native instance the getter gives False and the
    ''' setter does nothing.
    ''' </summary>
    Public Shadows Property AsyncIO() As Boolean
        Get
            Dim bIsAsyncIO As Boolean
            If IntPtr.Zero <> m_hGHID Then
                bIsAsyncIO = m_hHIDIOLib.GetAsyncIO(m_hGHID)
            End If
            Return bIsAsyncIO
        End Get
        Set(ByVal value As Boolean)
            If IntPtr.Zero <> m_hGHID Then
                m_hHIDIOLib.SetAsyncIO(m_hGHID, value)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Disables itself first, which makes the timer one-shot. It then raises comEvReceive if the
    ''' threshold is already met.
    ''' </summary>
    Private Sub m_oTimerReceive_Tick(eventSender As Object, eventArgs As EventArgs) Handles m_oTimerReceive.Tick
        m_oTimerReceive.Enabled = False
        If 0 < m_iRThreshold AndAlso m_iRThreshold <= InBufferCount Then
            m_iCommEvent = IMSComm.CommEventConstants.comEvReceive
            RaiseEvent OnComm(Me, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Accepts two name forms. A name starting with DevicePrefix, ignoring case, must continue with
    ''' a number from 1 to 256. Any other name must contain, in this order, \hid, vid, the
    ''' four-digit hex vendor ID, pid and the four-digit hex product ID, each searched for after the
    ''' previous match. Example: product ID 5 gives Hex(&amp;H10005) = 10005, whose last four
    ''' characters 0005 are searched for.
    ''' </summary>
    Public Function IsMyCommPort(szPortName As String) As Boolean
        Dim szCount As String
        Dim I As Integer
        Dim bIsMyCommPort As Boolean

        If InStr(szPortName, DevicePrefix, CompareMethod.Text) = 1 Then
            szCount = Mid(szPortName, Len(DevicePrefix) + 1)
            If IsNumeric(szCount) Then
                I = CInt(szCount)
                If 1 <= I AndAlso I <= 256 Then
                    bIsMyCommPort = True
                End If
            End If
        Else
            I = InStr(1, szPortName, "\hid", CompareMethod.Text)
            If 0 < I Then
                I = InStr(I + 1, szPortName, "vid", CompareMethod.Text)
            End If
            If 0 < I Then
                I = InStr(I + 1, szPortName, Right(Hex(&H10000 + m_iVendorID), 4), CompareMethod.Text)
            End If
            If 0 < I Then
                I = InStr(I + 1, szPortName, "pid", CompareMethod.Text)
            End If
            If 0 < I Then
                I = InStr(I + 1, szPortName, Right(Hex(&H10000 + m_iProductID), 4), CompareMethod.Text)
            End If
            If 0 < I Then
                bIsMyCommPort = True
            End If
        End If
        Return bIsMyCommPort
    End Function

    ''' <summary>
    ''' Calls createGHIDIO first, so the count works even if construction could not create the
    ''' instance. Returns 0 when there is still none.
    ''' </summary>
    Public Shadows Function NumberOfCommPorts() As Integer
        createGHIDIO()
        Dim iResult As Integer
        If IntPtr.Zero <> m_hGHID Then
            iResult = m_hHIDIOLib.NumberOfDevice(m_hGHID)
        End If
        Return iResult
    End Function

    ''' <summary>
    ''' Returns the library's device name for the index through EnumDeviceName, not the path that
    ''' EnumDevice gives. Also calls createGHIDIO first, and returns Nothing without an instance.
    ''' </summary>
    Public Shadows Function EnumCommPort(ByVal Index As Integer) As String
        Dim szPortName As String = Nothing
        createGHIDIO()
        If IntPtr.Zero <> m_hGHID Then
            szPortName = m_hHIDIOLib.EnumDeviceName(m_hGHID, Index)
        End If
        Return szPortName
    End Function

    ''' <summary>
    ''' Both overloads return the fixed HIDIO name, whatever the index.
    ''' </summary>
    Public Function EnumCommPortEx(ByVal Index As Integer) As String
        Return GHIDIO_NAME
    End Function

    Public Function EnumCommPortEx(ByVal Index As String) As String
        Return GHIDIO_NAME
    End Function

    ''' <summary>
    ''' m_bIsSendCMD is set while any USB300 or GNet command runs, and it stops another command from
    ''' starting. m_bIsSendCMDToData marks that the running GNet command uses the data channel.
    ''' m_iBusy counts calls in progress, including calls rejected because a command was already
    ''' running.
    ''' </summary>
    Private m_bIsSendCMD As Boolean
    Private m_bIsSendCMDToData As Boolean
    Private m_iTimeout As Integer = 1000
    ''' <summary>
    ''' Shared by all command loops and restarted by the callback when control-channel data arrives.
    ''' </summary>
    Private m_oTimeout As New Timeout
    Private m_bIsCancel As Boolean
    Private m_iBusy As Integer

    ''' <summary>
    ''' Convenience overloads that send a command and drop any reply payload.
    ''' </summary>
    Public Function SendHIDCMD(bCmd As Byte) As Boolean
        Dim bResults() As Byte = Nothing
        Dim bResult As Boolean = SendHIDCMD(bCmd, Nothing, bResults)
        bResults = Nothing
        Return bResult
    End Function

    Public Function SendHIDCMD(bCmd As Byte, bParams As Byte()) As Boolean
        Dim bResults() As Byte = Nothing
        Dim bResult As Boolean = SendHIDCMD(bCmd, bParams, bResults)
        bResults = Nothing
        Return bResult
    End Function

    ''' <summary>
    ''' Runs only when no other command is active and the open device supports the USB300 command
    ''' set; otherwise it returns False at once. The frame is command byte, parameter count, then
    ''' the parameters, so command 1 with four parameters is sent as the 6 bytes [01 04 p0 p1 p2
    ''' p3]. More than 255 parameter bytes makes CByte throw, and the outer Try turns that into
    ''' False. True means an ACK header arrived, not that a payload was received.
    ''' </summary>
    Public Function SendHIDCMD(bCmd As Byte, bParams As Byte(), ByRef bResults As Byte()) As Boolean
        Dim bResult As Boolean
        m_iBusy += 1
        If Not m_bIsSendCMD AndAlso m_bIsUSB300CmdSetEnabled Then
            m_bIsSendCMD = True
            Try
                If PortOpen Then
                    bResults = Nothing
                    Dim bACK As Boolean
                    Dim iBytes As Integer
                    Dim bCommand() As Byte
                    Dim bHeader(0 To 1) As Byte

                    iBytes = BytesSize(bParams)
                    ReDim bCommand(0 To iBytes + 1)

                    bCommand(0) = bCmd
                    bCommand(1) = CByte(iBytes)
                    If 0 < iBytes Then
                        Array.Copy(bParams, 0, bCommand, 2, iBytes)
                    End If

                    'flush no reading byte
                    m_hHIDIOLib.DiscardReadCtrlBuffer(m_hGHID)
                    If m_hHIDIOLib.WriteCtrl(m_hGHID, bCommand, 0, bCommand.Length) Then
                        bResult = False
                        m_oTimeout.dwTimeoutValue = m_iTimeout
                        m_oTimeout.Reset()

                        bACK = False
                        m_bIsCancel = False
                        ' Polls every millisecond and pumps window messages with DoEvents, which
                        ' lets the callback restart the timeout and lets CancelHIDCommand set
                        ' m_bIsCancel. The loop ends on cancel, on timeout, on a zero-length
                        ' header or after a completed payload read.
                        While Not m_bIsCancel AndAlso Not m_oTimeout.IsTimeout
                            iBytes = m_hHIDIOLib.BytesToReadCtrl(m_hGHID)
                            If 0 < iBytes Then
                                If Not bACK Then
                                    ' The first two bytes are the reply header. Byte 0 equal to
                                    ' &H6 is an ACK and makes the result True; byte 1 is the
                                    ' payload length, and a length of 0 ends the wait at once. A
                                    ' lone byte stays in the buffer until the second one arrives.
                                    If iBytes > 1 Then
                                        bACK = m_hHIDIOLib.ReadCtrl(m_hGHID, bHeader, 0, bHeader.Length) = 2
                                        ' ACK
                                        If bHeader(0) = &H6 Then
                                            bResult = True
                                        End If
                                        If bHeader(1) = 0 Then
                                            Exit While
                                        End If
                                    End If
                                ElseIf iBytes >= bHeader(1) Then
                                    Dim iSize As Integer
                                    If Not bResults Is Nothing Then
                                        iSize = bResults.Length
                                    Else
                                        iSize = m_hHIDIOLib.BytesToReadCtrl(m_hGHID)
                                        ReDim bResults(0 To iSize - 1)
                                    End If
                                    If m_hHIDIOLib.ReadCtrl(m_hGHID, bResults, 0, iSize) >= iBytes Then
                                        Exit While
                                    End If
                                End If
                            End If
                            Threading.Thread.Sleep(1)
                            Try
                                Application.DoEvents()
                            Catch ex As Exception

                            End Try
                        End While
                    End If
                End If
            Catch ex As Exception
            End Try
            m_bIsSendCMD = False
        End If
        m_iBusy -= 1
        Return bResult
    End Function

    ''' <summary>
    ''' Only sets a flag, which a running command loop sees at its next poll. It takes effect when
    ''' called from another thread or from a handler run by the loops' DoEvents calls.
    ''' </summary>
    Public Sub CancelHIDCommand()
        m_bIsCancel = True
    End Sub

    ''' <summary>
    ''' True while any command call is in progress, counting calls that were refused because another
    ''' command was running.
    ''' </summary>
    Public ReadOnly Property IsBusy() As Boolean
        Get
            Return 0 <> m_iBusy
        End Get
    End Property

    ''' <summary>
    ''' Sends command &amp;H4 and decodes the reply with the system default code page, dropping one
    ''' trailing zero byte. Returns Nothing when the command fails or the reply is empty.
    ''' </summary>
    Public Function GetHIDVersion() As String
        Dim bResults() As Byte = Nothing
        Dim szVersion As String = Nothing
        If SendHIDCMD(&H4, Nothing, bResults) Then
            Dim iSize As Integer = BytesSize(bResults)
            If 0 < iSize AndAlso bResults(iSize - 1) = 0 Then
                iSize -= 1
            End If
            If 0 < iSize Then
                szVersion = System.Text.Encoding.Default.GetString(bResults, 0, iSize)
            End If
        End If
        Return szVersion
    End Function

    ''' <summary>
    ''' Sends the rate as four bytes, most significant first: 19200 is &amp;H4B00 and becomes [00 00
    ''' 4B 00]. The rate is stored only when the device acknowledges.
    ''' </summary>
    Public Function SetHIDBaudrate(iBaudrate As Integer) As Boolean
        Dim bParam(0 To 3) As Byte

        Dim bResult As Boolean
        Dim dwData As Integer = iBaudrate
        For I As Integer = 3 To 0 Step -1
            bParam(I) = CByte(dwData And &HFF)
            dwData = dwData >> 8
        Next
        bResult = SendHIDCMD(&H1, bParam)
        If bResult Then
            m_iBaudrate = iBaudrate
        End If
        Return bResult
    End Function

    ''' <summary>
    ''' Sends command &amp;H2 with the ASCII byte, key code and shift byte, in that order.
    ''' </summary>
    Public Function SetUSB300KeyCode(bASCII As Byte, bKeyCode As Byte, bShift As Byte) As Boolean
        Dim bParam(0 To 2) As Byte

        bParam(0) = bASCII
        bParam(1) = bKeyCode
        bParam(2) = bShift

        Return SendHIDCMD(&H2, bParam)
    End Function

    ''' <summary>
    ''' Packs the three directions into bits 0, 1 and 2. Serial 1, PS2 0 and HIDEx 1 give 1 + 0 + 4
    ''' = 5.
    ''' </summary>
    Public Function SetUSB300IODirect(bSerial As USB300SerialDirectConstants,
                                      bPS2 As USB300PS2DirectConstants,
                                      bHIDEx As USB300HIDDirectConstants) As Boolean
        Dim bParam(0 To 0) As Byte

        bParam(0) = CByte((bSerial And &H1) + ((bPS2 And &H1) << 1) + ((bHIDEx And &H1) << 2))
        Return SendHIDCMD(&H3, bParam)
    End Function

    ''' <summary>
    ''' Reads the status byte with command &amp;H5. Bit &amp;H10 sets USB300IsKeyboardExist. When
    ''' bit 0 is clear, the outputs become serial-to-keyboard, PS2-to-keyboard and
    ''' HID-extension-to-serial, whatever bits 1 and 2 hold. When bit 0 is set, bits 1 and 2 choose
    ''' the PS2 and HID-extension directions: &amp;H05 gives serial to HIDEx, PS2 to HIDEx and HIDEx
    ''' to serial. On failure or an empty reply the ByRef arguments are left unchanged.
    ''' </summary>
    Public Function GetUSB300IODirect(ByRef bSerial As USB300SerialDirectConstants,
                                      ByRef bPS2 As USB300PS2DirectConstants,
                                      ByRef bHIDEx As USB300HIDDirectConstants) As Boolean
        Dim bResults() As Byte = Nothing
        Dim bResult As Boolean

        bResult = SendHIDCMD(&H5, Nothing, bResults)
        If bResult AndAlso BytesSize(bResults) > 0 Then
            If 0 <> (bResults(0) And GHIDIO_MSG_DEV_INSERT) Then
                m_bIsKeyboardExist = True
            Else
                m_bIsKeyboardExist = False
            End If

            If 0 = CByte(bResults(0) And &H1) Then
                bSerial = USB300SerialDirectConstants.USB300_SERIALTO_KEYBD
                bPS2 = USB300PS2DirectConstants.USB300_PS2TO_KEYBD
                bHIDEx = USB300HIDDirectConstants.USB300_HIDEXTO_SERIAL
            Else
                bSerial = USB300SerialDirectConstants.USB300_SERIALTO_HIDEX
                If 0 = CByte(bResults(0) And &H2) Then
                    bPS2 = USB300PS2DirectConstants.USB300_PS2TO_HIDEX
                Else
                    bPS2 = USB300PS2DirectConstants.USB300_PS2TO_KEYBD
                End If
                If 0 = CByte(bResults(0) And &H4) Then
                    bHIDEx = USB300HIDDirectConstants.USB300_HIDEXTO_PS2
                Else
                    bHIDEx = USB300HIDDirectConstants.USB300_HIDEXTO_SERIAL
                End If
            End If
        End If

        Return bResult
    End Function

    ''' <summary>
    ''' Sends command &amp;HCB and takes the first reply byte as the device's maximum command data
    ''' size, falling back to 12 when no reply byte arrives. It always waits 50 ms afterwards. That
    ''' size limits the register chunks in USB300GetRegister and USB300SetRegister.
    ''' </summary>
    Public Function USB300DiscardBuffer() As Boolean
        Dim bResults() As Byte = Nothing
        Dim bRet As Boolean
        bRet = SendHIDCMD(&HCB, Nothing, bResults)
        If Not bResults Is Nothing AndAlso bResults.Length > 0 Then
            m_iMaxCommandDataSize = bResults(0)
        Else
            m_iMaxCommandDataSize = DEFAULT_MAX_CMD_DATA_SIZE
        End If
        Threading.Thread.Sleep(50)
        Return bRet
    End Function

    ''' <summary>
    ''' Splits the read into chunks of m_iMaxCommandDataSize minus 3 bytes, each requested with a
    ''' little-endian 16-bit start address and a length byte. With the default size 12, reading 20
    ''' bytes from &amp;H100 sends three requests: 9 bytes at &amp;H100, 9 at &amp;H109 and 2 at
    ''' &amp;H112. It stops with False when a reply is missing, is not exactly the chunk length, or
    ''' would overrun bBuffer. An iLength of 0 sends nothing and returns False.
    ''' </summary>
    Public Function USB300GetRegister(iRegister As Integer, bBuffer As Byte(), iOffset As Integer, iLength As Integer) As Boolean
        Dim bResult As Boolean
        If m_iMaxCommandDataSize > 3 AndAlso Not bBuffer Is Nothing Then
            Dim iMaxReadLen As Integer = m_iMaxCommandDataSize - 3
            Dim bResults() As Byte
            Dim bCommand(0 To 2) As Byte
            Dim iCmdLen As Integer
            Dim iChunkAddress As Integer
            Dim I As Integer

            For I = 0 To iLength - 1 Step iMaxReadLen
                iCmdLen = iLength - I
                If iCmdLen > iMaxReadLen Then
                    iCmdLen = iMaxReadLen
                End If
                iChunkAddress = iRegister + I
                bCommand(0) = CByte(iChunkAddress And &HFF)
                bCommand(1) = CByte(iChunkAddress >> 8 And &HFF)
                bCommand(2) = CByte(iCmdLen)
                bResults = Nothing
                bResult = SendHIDCMD(&H9, bCommand, bResults)
                If Not (bResult AndAlso Not bResults Is Nothing AndAlso bResults.Length() = iCmdLen) Then
                    Exit For
                ElseIf iOffset + I + iCmdLen > bBuffer.Length() Then
                    bResult = False
                    Exit For
                End If
                Array.Copy(bResults, 0, bBuffer, iOffset + I, iCmdLen)
            Next
            bResults = Nothing
        End If
        Return bResult
    End Function

    ''' <summary>
    ''' Writes in the same chunk sizes; each command is address low byte, address high byte, length,
    ''' then the data. For a final, shorter chunk the command array is reallocated to the exact
    ''' size, so no bytes from the previous chunk are sent. The overrun check runs before each send,
    ''' so an out-of-range chunk never reaches the device, although earlier chunks have already been
    ''' written.
    ''' </summary>
    Public Function USB300SetRegister(iRegister As Integer, bBuffer As Byte(), iOffset As Integer, iLength As Integer) As Boolean
        Dim bResult As Boolean
        If m_iMaxCommandDataSize > 3 AndAlso Not bBuffer Is Nothing Then

            Dim iMaxSendLen As Integer = m_iMaxCommandDataSize - 3
            Dim bCommand(0 To iMaxSendLen + 3 - 1) As Byte
            Dim iCmdLen As Integer
            Dim iChunkAddress As Integer
            Dim I As Integer

            For I = 0 To iLength - 1 Step iMaxSendLen
                iCmdLen = iLength - I
                If iCmdLen > iMaxSendLen Then
                    iCmdLen = iMaxSendLen
                Else
                    ReDim bCommand(0 To iCmdLen + 3 - 1)
                End If
                If iOffset + I + iCmdLen > bBuffer.Length() Then
                    bResult = False
                    Exit For
                End If
                iChunkAddress = iRegister + I
                bCommand(0) = CByte(iChunkAddress And &HFF)
                bCommand(1) = CByte(iChunkAddress >> 8 And &HFF)
                bCommand(2) = CByte(iCmdLen)

                Array.Copy(bBuffer, iOffset + I, bCommand, 3, iCmdLen)
                bResult = SendHIDCMD(&HA, bCommand)
                If Not bResult Then
                    Exit For
                End If
            Next
        End If
        Return bResult
    End Function

    ''' <summary>
    ''' Only bit 0 of iFlashPage is sent, so 2 behaves like 0 and 3 like 1.
    ''' </summary>
    Public Function USB300EraseFlash(iFlashPage As Integer) As Boolean
        Dim bCommand() As Byte = Nothing, bResults() As Byte = Nothing
        ReDim bCommand(0 To 0)
        'iFlashPage = 0 (clear bank 1)
        'iFlashPage = 1 (clear bank 2)
        bCommand(0) = CByte(iFlashPage And 1)
        Return SendHIDCMD(&HB, bCommand, bResults)
    End Function
    Private m_bIsKeyboardExist As Boolean
    Public ReadOnly Property USB300IsKeyboardExist() As Boolean
        Get
            Return m_bIsKeyboardExist
        End Get
    End Property

    ''' <summary>
    ''' Set by createGHIDIO from export probes, and cleared at the start of every probe.
    ''' </summary>
    Private m_bIsCanAddNewUSBID As Boolean, m_bIsCanGetUSBInfo As Boolean, m_bIsHIDStandardIOSupported As Boolean, m_bIsCheckDevicesIsChangedSupported As Boolean

    ''' <summary>
    ''' Returns False without calling the library when the export is missing or there is no native
    ''' instance.
    ''' </summary>
    Public Function AddNewUSBID(dwVendorID As Integer, dwProductID As Integer) As Boolean
        Dim bResult As Boolean
        If m_bIsCanAddNewUSBID And IntPtr.Zero <> m_hGHID Then
            bResult = m_hHIDIOLib.AddNewUSBID(m_hGHID, dwVendorID, dwProductID)
        End If
        Return bResult
    End Function

    ''' <summary>
    ''' Gated on the same AddNewUSBID export flag. PortOpen and GetHIDInformation rely on this check
    ''' to recognise device types.
    ''' </summary>
    Public Function DeviceIsUSBID(szDevice As String, dwVendorID As Integer, dwProductID As Integer) As Boolean
        Dim bResult As Boolean
        If m_bIsCanAddNewUSBID And IntPtr.Zero <> m_hGHID Then
            bResult = m_hHIDIOLib.DeviceIsUSBID(m_hGHID, szDevice, dwVendorID, dwProductID)
        End If
        Return bResult

    End Function

    ''' <summary>
    ''' These ID and descriptor-string getters share the ghidGetDeviceUSBID probe. Each returns
    ''' False or Nothing without touching the library when that export is missing; a failed ID read
    ''' leaves the ByRef values as they were.
    ''' </summary>
    Public Function GetDeviceUSBID(szDevice As String, ByRef pdwVendorID As Integer, ByRef pdwProductID As Integer) As Boolean
        Dim bResult As Boolean
        If m_bIsCanGetUSBInfo And IntPtr.Zero <> m_hGHID Then
            bResult = m_hHIDIOLib.GetDeviceUSBID(m_hGHID, szDevice, pdwVendorID, pdwProductID)
        End If
        Return bResult
    End Function

    Public Function GetDeviceManufacturer(szDevice As String) As String
        Dim szResult As String = Nothing
        If m_bIsCanGetUSBInfo And IntPtr.Zero <> m_hGHID Then
            szResult = m_hHIDIOLib.GetDeviceManufacturer(m_hGHID, szDevice)
        End If
        Return szResult
    End Function

    Public Function GetDeviceProduct(szDevice As String) As String
        Dim szResult As String = Nothing
        If m_bIsCanGetUSBInfo And IntPtr.Zero <> m_hGHID Then
            szResult = m_hHIDIOLib.GetDeviceProduct(m_hGHID, szDevice)
        End If
        Return szResult
    End Function

    Public Function GetDeviceSerialNumber(szDevice As String) As String
        Dim szResult As String = Nothing
        If m_bIsCanGetUSBInfo And IntPtr.Zero <> m_hGHID Then
            szResult = m_hHIDIOLib.GetDeviceSerialNumber(m_hGHID, szDevice)
        End If
        Return szResult
    End Function

    ''' <summary>
    ''' The report, feature, buffer-count, indexed-string and queue calls are all gated on the
    ''' ghidFlushQueue probe. They pass dwStart and dwSize through unchanged, without the length
    ''' trimming that Read and Write apply.
    ''' </summary>
    Public Function GetInputReport(ByRef bBuffer As Byte(), dwStart As Integer, dwSize As Integer) As Boolean
        Dim bResult As Boolean
        If m_bIsHIDStandardIOSupported And IntPtr.Zero <> m_hGHID Then
            bResult = m_hHIDIOLib.GetInputReport(m_hGHID, bBuffer, dwStart, dwSize)
        End If
        Return bResult
    End Function

    Public Function SetOutputReport(bBuffer As Byte(), dwStart As Integer, dwSize As Integer) As Boolean
        Dim bResult As Boolean
        If m_bIsHIDStandardIOSupported And IntPtr.Zero <> m_hGHID Then
            bResult = m_hHIDIOLib.SetOutputReport(m_hGHID, bBuffer, dwStart, dwSize)
        End If
        Return bResult
    End Function

    Public Function GetFeature(ByRef bBuffer As Byte(), dwStart As Integer, dwSize As Integer) As Boolean
        Dim bResult As Boolean
        If m_bIsHIDStandardIOSupported And IntPtr.Zero <> m_hGHID Then
            bResult = m_hHIDIOLib.GetFeature(m_hGHID, bBuffer, dwStart, dwSize)
        End If
        Return bResult
    End Function

    Public Function SetFeature(bBuffer As Byte(), dwStart As Integer, dwSize As Integer) As Boolean
        Dim bResult As Boolean
        If m_bIsHIDStandardIOSupported And IntPtr.Zero <> m_hGHID Then
            bResult = m_hHIDIOLib.SetFeature(m_hGHID, bBuffer, dwStart, dwSize)
        End If
        Return bResult
    End Function

    Public Function GetNumberInputBuffers(ByRef pdwNumberOfBuffer As Integer) As Boolean
        Dim bResult As Boolean
        If m_bIsHIDStandardIOSupported And IntPtr.Zero <> m_hGHID Then
            bResult = m_hHIDIOLib.GetNumberInputBuffers(m_hGHID, pdwNumberOfBuffer)
        End If
        Return bResult
    End Function

    Public Function SetNumberInputBuffers(dwNumberOfBuffer As Integer) As Boolean
        Dim bResult As Boolean
        If m_bIsHIDStandardIOSupported And IntPtr.Zero <> m_hGHID Then
            bResult = m_hHIDIOLib.SetNumberInputBuffers(m_hGHID, dwNumberOfBuffer)
        End If
        Return bResult
    End Function

    Public Function GetIndexedString(dwStringIndex As Integer) As String
        Dim szResult As String = Nothing
        If m_bIsHIDStandardIOSupported And IntPtr.Zero <> m_hGHID Then
            szResult = m_hHIDIOLib.GetIndexedString(m_hGHID, dwStringIndex)
        End If
        Return szResult
    End Function

    Public Function FlushQueue() As Boolean
        Dim bResult As Boolean
        If m_bIsHIDStandardIOSupported And IntPtr.Zero <> m_hGHID Then
            bResult = m_hHIDIOLib.FlushQueue(m_hGHID)
        End If
        Return bResult
    End Function

    ''' <summary>
    ''' Gated on its own probe. bRaiseDeviceEvent is passed to the library, which may then deliver
    ''' device messages through the callback.
    ''' </summary>
    Public Function CheckDevicesIsChanged(bRaiseDeviceEvent As Boolean) As Boolean
        Dim bResult As Boolean
        If m_bIsCheckDevicesIsChangedSupported And IntPtr.Zero <> m_hGHID Then
            bResult = m_hHIDIOLib.CheckDevicesIsChanged(m_hGHID, bRaiseDeviceEvent)
        End If
        Return bResult
    End Function
    Private m_bIsNewDevicePlugin As Boolean
    ''' <summary>
    ''' Read-and-clear, so a second read in a row returns False.
    ''' </summary>
    Public ReadOnly Property IsNewDevicePlugin() As Boolean
        Get
            Dim bResult As Boolean
            bResult = m_bIsNewDevicePlugin
            m_bIsNewDevicePlugin = False
            Return bResult
        End Get
    End Property

    ''' <summary>
    ''' Falls back to PortOpen when the ghidCheckDevicesIsChanged export is missing or no native
    ''' instance exists.
    ''' </summary>
    Public ReadOnly Property IsHIDIOReady() As Boolean
        Get
            Dim bResult As Boolean
            If m_bIsCheckDevicesIsChangedSupported And IntPtr.Zero <> m_hGHID Then
                bResult = m_hHIDIOLib.IsHIDIOReady(m_hGHID)
            Else
                bResult = PortOpen
            End If
            Return bResult
        End Get
    End Property

    Private m_bIsHIDControlMode As Boolean
    ''' <summary>
    ''' After switching channels, raises comEvReceive if the newly selected channel already holds
    ''' data. A listener that waits for OnComm then reads bytes that arrived before the switch.
    ''' </summary>
    Public Property IsHIDControlMode() As Boolean
        Get
            Return m_bIsHIDControlMode
        End Get
        Set(ByVal value As Boolean)
            m_bIsHIDControlMode = value
            If 0 < InBufferCount Then
                m_iCommEvent = IMSComm.CommEventConstants.comEvReceive
                RaiseEvent OnComm(Me, Nothing)
            End If
        End Set
    End Property
    ''' <summary>
    ''' False while a command owns the control channel, even if control mode is on.
    ''' </summary>
    Public ReadOnly Property IsHIDControlModeWorking() As Boolean
        Get
            Dim bResult As Boolean
            If Not m_bIsSendCMD Then
                bResult = m_bIsHIDControlMode
            End If
            Return bResult
        End Get
    End Property

    ''' <summary>
    ''' Data-channel count that ignores control mode and running commands, unlike InBufferCount.
    ''' </summary>
    Public ReadOnly Property BytesToRead() As Integer
        Get
            Dim iBytesToRead As Integer
            If PortOpen Then
                iBytesToRead = m_hHIDIOLib.BytesToRead(m_hGHID)
            End If
            Return iBytesToRead
        End Get
    End Property

    ''' <summary>
    ''' Same as OutBufferCount's getter: bytes still queued on the data channel, 0 while closed.
    ''' </summary>
    Public ReadOnly Property BytesToWrite() As Integer
        Get
            Dim iBytesToWrite As Integer
            If PortOpen Then
                iBytesToWrite = m_hHIDIOLib.BytesToWrite(m_hGHID)
            End If
            Return iBytesToWrite
        End Get
    End Property

    ''' <summary>
    ''' Reports 0 unless control mode is on and no command owns the control channel.
    ''' </summary>
    Public ReadOnly Property BytesToReadCtrl() As Integer
        Get
            Dim iBytesToRead As Integer
            If PortOpen AndAlso (m_bIsHIDControlMode And Not m_bIsSendCMD) Then
                iBytesToRead = m_hHIDIOLib.BytesToReadCtrl(m_hGHID)
            End If
            Return iBytesToRead
        End Get
    End Property

    Public ReadOnly Property BytesToWriteCtrl() As Integer
        Get
            Dim iBytesToWrite As Integer
            If PortOpen AndAlso (m_bIsHIDControlMode And Not m_bIsSendCMD) Then
                iBytesToWrite = m_hHIDIOLib.BytesToWriteCtrl(m_hGHID)
            End If
            Return iBytesToWrite
        End Get
    End Property

    ''' <summary>
    ''' Same reading and conversion rules as Input, but always on the data channel. It reads nothing
    ''' while a GNet command is using that channel.
    ''' </summary>
    Public ReadOnly Property DataInput() As Object
        Get
            Dim iBytes As Integer
            Dim iCount As Integer = 0
            Dim bBytes() As Byte = Nothing

            Dim vResult As Object = Nothing
            If PortOpen And Not m_bIsSendCMDToData Then
                iBytes = m_hHIDIOLib.BytesToRead(m_hGHID)
                If iBytes > m_iInputLen And m_iInputLen <> 0 Then
                    iBytes = m_iInputLen
                End If
                If 0 < iBytes Then
                    ReDim bBytes(0 To iBytes - 1)
                    iCount = m_hHIDIOLib.Read(m_hGHID, bBytes, 0, bBytes.Length)
                    If 0 = iCount Then
                        bBytes = Nothing
                    ElseIf iCount <> iBytes Then
                        ReDim Preserve bBytes(0 To iCount - 1)
                    End If
                End If
            End If
            If m_iInputMode = IMSComm.InputModeConstants.comInputModeBinary Then
                vResult = bBytes
            ElseIf 0 < iCount Then
                vResult = System.Text.Encoding.Default.GetString(bBytes)
            End If
            Return vResult
        End Get
    End Property

    ''' <summary>
    ''' Same rules on the control channel, and blocked while any command runs, since both command
    ''' kinds may use it.
    ''' </summary>
    Public ReadOnly Property ControlInput() As Object
        Get
            Dim iCount As Integer = 0
            Dim iBytes As Integer
            Dim bBytes() As Byte = Nothing

            Dim vResult As Object = Nothing
            If PortOpen And Not m_bIsSendCMD Then
                iBytes = m_hHIDIOLib.BytesToReadCtrl(m_hGHID)
                If iBytes > m_iInputLen And m_iInputLen <> 0 Then
                    iBytes = m_iInputLen
                End If
                If 0 < iBytes Then
                    ReDim bBytes(0 To iBytes - 1)
                    iCount = m_hHIDIOLib.ReadCtrl(m_hGHID, bBytes, 0, bBytes.Length)
                    If 0 = iCount Then
                        bBytes = Nothing
                    ElseIf iCount <> iBytes Then
                        ReDim Preserve bBytes(0 To iCount - 1)
                    End If
                End If
            End If
            If m_iInputMode = IMSComm.InputModeConstants.comInputModeBinary Then
                vResult = bBytes
            ElseIf 0 < iCount Then
                vResult = System.Text.Encoding.Default.GetString(bBytes)
            End If
            Return vResult
        End Get
    End Property

    ''' <summary>
    ''' Writes only on the data channel and skips the write while a GNet command owns it.
    ''' </summary>
    Public WriteOnly Property DataOutput() As Object
        Set(ByVal vData As Object)
            Dim bBytes As Byte() = m_bVarToBytes(vData)
            Dim iSize As Integer = BytesSize(bBytes)
            If iSize > 0 AndAlso (PortOpen And Not m_bIsSendCMDToData) Then
                m_hHIDIOLib.Write(m_hGHID, bBytes, 0, iSize)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Writes only on the control channel and skips the write while any command runs.
    ''' </summary>
    Public WriteOnly Property ControlOutput() As Object
        Set(ByVal vData As Object)
            Dim bBytes As Byte() = m_bVarToBytes(vData)
            Dim iSize As Integer = BytesSize(bBytes)
            If iSize > 0 AndAlso PortOpen AndAlso Not m_bIsSendCMD Then
                m_hHIDIOLib.WriteCtrl(m_hGHID, bBytes, 0, iSize)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Frame delimiters for GNet text commands and their replies.
    ''' </summary>
    Private Const ASC_STX As Byte = &H2
    Private Const ASC_CR As Byte = &HD
    ''' <summary>
    ''' Sends one STX…CR framed text command on the channel chosen by IsHIDControlMode and waits for
    ''' one framed reply. With bIsTxCheckSum, the byte sum modulo 256 of the command in the default
    ''' code page is appended as two uppercase hex digits: AB sums to &amp;H41 + &amp;H42 =
    ''' &amp;H83, so STX A B 8 3 CR is sent. Unlike SendHIDCMD it does not need the USB300 command
    ''' set, but it shares the same guard, busy count and timeout.
    ''' </summary>
    Public Function SendHIDGNetCmd(szCommand As String, bIsTxCheckSum As Boolean, ByRef szResult As String, bIsRxCheckSum As Boolean) As Boolean
        Dim bResult As Boolean, iLen As Integer
        m_iBusy += 1
        szResult = Nothing
        If Not m_bIsSendCMD AndAlso Not szCommand Is Nothing Then
            m_bIsSendCMD = True
            Try
                If PortOpen Then
                    Dim bUseHIDControlMode As Boolean = m_bIsHIDControlMode
                    ' Marks the data channel as owned when it is the one used. InBufferCount,
                    ' DataInput, DataOutput and the read callback then stay off it until the reply
                    ' is parsed.
                    m_bIsSendCMDToData = Not bUseHIDControlMode
                    m_bIsResultNAK = False
                    Dim iSize As Integer
                    Dim bBuffer() As Byte
                    Dim iBytes As Integer
                    Dim bCmd() As Byte
                    Dim bHeader As Boolean
                    Dim iTemp As Integer
                    If bIsTxCheckSum Then
                        bCmd = System.Text.Encoding.Default.GetBytes(szCommand)
                        iLen = bCmd.Length
                        iBytes = 0
                        For I As Integer = 0 To iLen - 1
                            iBytes = (iBytes + bCmd(I)) And &HFF
                        Next
                        szCommand = ChrW(ASC_STX) + szCommand + iBytes.ToString("X").PadLeft(2, "0"c) + ChrW(ASC_CR)
                    Else
                        szCommand = ChrW(ASC_STX) + szCommand + ChrW(ASC_CR)
                    End If
                    bCmd = System.Text.Encoding.Default.GetBytes(szCommand)
                    If bUseHIDControlMode Then
                        'flush no reading byte
                        m_hHIDIOLib.DiscardReadCtrlBuffer(m_hGHID)
                        bResult = m_hHIDIOLib.WriteCtrl(m_hGHID, bCmd, 0, bCmd.Length)
                    Else
                        'flush no reading byte
                        m_hHIDIOLib.DiscardReadBuffer(m_hGHID)
                        bResult = m_hHIDIOLib.Write(m_hGHID, bCmd, 0, bCmd.Length)
                    End If
                    If bResult Then
                        bResult = False
                        m_oTimeout.dwTimeoutValue = m_iTimeout
                        m_oTimeout.Reset()

                        bHeader = False
                        m_bIsCancel = False
                        bBuffer = Nothing
                        ' Pumps messages each millisecond. Once any byte arrives, the timeout
                        ' value drops from Timeout to 150 for the rest of the wait. The received
                        ' bytes are gathered into bCmd, which is reused as the reply buffer.
                        While Not m_bIsCancel And Not m_oTimeout.IsTimeout
                            Threading.Thread.Sleep(1)
                            Application.DoEvents()
                            If bUseHIDControlMode Then
                                iSize = m_hHIDIOLib.BytesToReadCtrl(m_hGHID)
                            Else
                                iSize = m_hHIDIOLib.BytesToRead(m_hGHID)
                            End If
                            If 0 < iSize Then
                                If bBuffer Is Nothing OrElse bBuffer.Length < iSize Then
                                    ReDim bBuffer(0 To iSize - 1)
                                End If
                                m_oTimeout.dwTimeoutValue = 150
                                If bUseHIDControlMode Then
                                    iSize = m_hHIDIOLib.ReadCtrl(m_hGHID, bBuffer, 0, bBuffer.Length)
                                Else
                                    iSize = m_hHIDIOLib.Read(m_hGHID, bBuffer, 0, bBuffer.Length)
                                End If
                                For I As Integer = 0 To iSize - 1
                                    ' An STX starts or restarts a frame and discards the bytes
                                    ' gathered so far; bytes before the first STX are ignored. A
                                    ' CR ends the frame and sets the result True, even for an
                                    ' empty payload. bCmd grows by 16 bytes whenever it fills.
                                    If bBuffer(I) = ASC_STX Then
                                        bHeader = True
                                        iLen = 0
                                    ElseIf bHeader Then
                                        If bBuffer(I) = ASC_CR Then
                                            bResult = True
                                            ' With bIsRxCheckSum and more than two payload bytes,
                                            ' the last two are the hex sum of the others. After
                                            ' the For loop, iTemp equals iLen minus 2, so
                                            ' GetString reads exactly those two digits. Example:
                                            ' OK9A sums &H4F + &H4B = &H9A, which matches, and OK
                                            ' is returned; a mismatch returns False with szResult
                                            ' Nothing. Payloads of two bytes or fewer are returned
                                            ' unchecked.
                                            If 2 < iLen Then
                                                If bIsRxCheckSum Then
                                                    Dim szData As String
                                                    iBytes = 0
                                                    For iTemp = 0 To iLen - 3
                                                        iBytes = (iBytes + bCmd(iTemp)) And &HFF
                                                    Next
                                                    szData = System.Text.Encoding.Default.GetString(bCmd, iTemp, 2)
                                                    If iBytes = Val("&H" & szData & "&") Then
                                                        iLen -= 2
                                                    Else
                                                        bResult = False
                                                        iLen = 0
                                                    End If
                                                End If
                                            End If
                                            If 0 < iLen Then
                                                szResult = System.Text.Encoding.Default.GetString(bCmd, 0, iLen)
                                            End If

                                            Exit While
                                        ElseIf iLen > UBound(bCmd) Then
                                            ReDim Preserve bCmd(0 To iLen + 15)
                                        End If
                                        bCmd(iLen) = bBuffer(I)
                                        iLen += 1
                                    End If
                                Next
                            End If
                        End While
                    End If
                End If
            Catch ex As Exception
            End Try
            ' Both ownership flags are cleared here even after an exception, because the Try above
            ' swallows it.
            m_bIsSendCMDToData = False
            m_bIsSendCMD = False
        End If
        m_iBusy -= 1
        Return bResult
    End Function

    ''' <summary>
    ''' Sends the fixed frame STX Y CR and collects every byte that arrives until cancel or timeout.
    ''' No terminator is parsed, so the dump ends only when the wait runs out; the timeout value
    ''' drops to 250 once data starts arriving.
    ''' </summary>
    Public Function SendHIDGNetDumpCmd(ByRef bDumpBuffer As Byte()) As Boolean
        m_iBusy += 1
        bDumpBuffer = Nothing
        Dim bResult As Boolean
        If Not m_bIsSendCMD Then
            m_bIsSendCMD = True
            Try
                If PortOpen Then
                    Dim bUseHIDControlMode As Boolean = m_bIsHIDControlMode
                    m_bIsSendCMDToData = Not bUseHIDControlMode
                    Dim iBytes As Integer
                    Dim bBuffer() As Byte
                    Dim iSize As Integer
                    Dim bTemp(0 To 2) As Byte
                    bTemp(0) = ASC_STX
                    bTemp(1) = CByte(Asc("Y"))
                    bTemp(2) = ASC_CR
                    If bUseHIDControlMode Then
                        'flush no reading byte
                        m_hHIDIOLib.DiscardReadCtrlBuffer(m_hGHID)
                        bResult = m_hHIDIOLib.WriteCtrl(m_hGHID, bTemp, 0, bTemp.Length)
                    Else
                        'flush no reading byte
                        m_hHIDIOLib.DiscardReadBuffer(m_hGHID)
                        bResult = m_hHIDIOLib.Write(m_hGHID, bTemp, 0, bTemp.Length)
                    End If
                    iSize = 0
                    If bResult Then
                        bResult = False
                        m_oTimeout.dwTimeoutValue = m_iTimeout
                        m_oTimeout.Reset()

                        m_bIsCancel = False
                        bBuffer = Nothing
                        ReDim bTemp(0 To 512 - 1)
                        While Not m_bIsCancel And Not m_oTimeout.IsTimeout
                            If bUseHIDControlMode Then
                                iBytes = m_hHIDIOLib.BytesToReadCtrl(m_hGHID)
                            Else
                                iBytes = m_hHIDIOLib.BytesToRead(m_hGHID)
                            End If
                            If 0 < iBytes Then
                                If iBytes > BytesSize(bBuffer) Then
                                    ReDim bBuffer(0 To iBytes - 1)
                                End If
                                m_oTimeout.dwTimeoutValue = 250
                                If bUseHIDControlMode Then
                                    iBytes = m_hHIDIOLib.ReadCtrl(m_hGHID, bBuffer, 0, bBuffer.Length)
                                Else
                                    iBytes = m_hHIDIOLib.Read(m_hGHID, bBuffer, 0, bBuffer.Length)
                                End If
                                ' Grows the collection buffer to the needed size plus 256 spare
                                ' bytes whenever the next chunk would not fit.
                                If iSize + iBytes >= UBound(bTemp) Then
                                    ReDim Preserve bTemp(0 To iSize + iBytes + 256)
                                End If
                                Array.Copy(bBuffer, 0, bTemp, iSize, iBytes)
                                iSize += iBytes
                            End If
                            Threading.Thread.Sleep(1)
                            Try
                                Application.DoEvents()
                            Catch ex As Exception
                            End Try
                        End While
                        ' Success needs at least 128 bytes: the mask clears the low seven bits, so
                        ' 127 gives 0 and fails while 128 passes. The returned array is trimmed to
                        ' the bytes actually received.
                        If 0 < (iSize And &H7FFFFF80) Then
                            ReDim bDumpBuffer(0 To iSize - 1)
                            Array.Copy(bTemp, 0, bDumpBuffer, 0, iSize)
                            bResult = True
                        End If
                    End If
                End If
            Catch ex As Exception
            End Try
            m_bIsSendCMDToData = False
            m_bIsSendCMD = False
        End If
        m_iBusy -= 1
        Return bResult
    End Function

    ''' <summary>
    ''' Returns Nothing for a name that IsMyCommPort rejects. Otherwise it returns key=value lines
    ''' joined with CRLF, with the port line tagged USB300, ISP or PCR330 by product ID. IDs print
    ''' as four hex digits, for example product ID 5 as 0x0005, and as 0x0000 when they cannot be
    ''' read. The firmware version comes from GetHIDVersion, which queries the open port rather than
    ''' szDevice, and is asked a second time if the first answer is empty.
    ''' </summary>
    Public Function GetHIDInformation(szDevice As String, bIsGetVersion As Boolean) As String
        Dim szManufacturerName As String, szProductName As String, szSerialNumber As String
        Dim iVendorID As Integer, iProductID As Integer
        Dim szFirmwareVersion As String
        Dim szRet As String = Nothing
        If IsMyCommPort(szDevice) Then
            szManufacturerName = GetDeviceManufacturer(szDevice)
            szProductName = GetDeviceProduct(szDevice)
            szSerialNumber = GetDeviceSerialNumber(szDevice)
            GetDeviceUSBID(szDevice, iVendorID, iProductID)
            szRet = Nothing
            If DeviceIsUSBID(szDevice, GHID_DEFAULT_VID, GHID_DEFAULT_PID) Then
                szRet = " (USB300)"
            ElseIf DeviceIsUSBID(szDevice, GHID_DEFAULT_VID, GHID_ISP_PID) Then
                szRet = " (ISP)"
            ElseIf DeviceIsUSBID(szDevice, GHID_DEFAULT_VID, GHID_PCR330_PID) Then
                szRet = " (PCR330)"
            End If
            szRet = "Port=" & szDevice & szRet &
                    vbCrLf & "VendorID=0x" & iVendorID.ToString("X").PadLeft(4, "0"c) &
                    vbCrLf & "ProductID=0x" & iProductID.ToString("X").PadLeft(4, "0"c) &
                    vbCrLf & "ManufacturerName=" & szManufacturerName &
                    vbCrLf & "ProductName=" & szProductName &
                    vbCrLf & "SerialNumber=" & szSerialNumber
            If bIsGetVersion Then
                szFirmwareVersion = Trim(GetHIDVersion())
                If 0 = Len(szFirmwareVersion) Then
                    szFirmwareVersion = Trim(GetHIDVersion())
                End If
                szRet = szRet & vbCrLf & "FirmwareVersion=" & szFirmwareVersion
            End If
        End If
        Return szRet
    End Function

    ''' <summary>
    ''' Starting wait loaded into m_oTimeout at the start of every command. A change applies to the
    ''' next command, not to one already waiting.
    ''' </summary>
    Public Property Timeout() As Integer
        Get
            Return m_iTimeout
        End Get
        Set(ByVal value As Integer)
            m_iTimeout = value
        End Set
    End Property

    ''' <summary>
    ''' Reflects detection at the last open and stays False for devices without the USB300 command
    ''' set.
    ''' </summary>
    Public ReadOnly Property USB300IsUSB300CmdSetSupported() As Boolean
        Get
            Return m_bIsUSB300CmdSetEnabled
        End Get
    End Property

    ''' <summary>
    ''' Fallback for m_iMaxCommandDataSize, applied at each open and whenever the device reports no
    ''' size. With 12, each register transfer moves 9 data bytes after its 3-byte address and length
    ''' header.
    ''' </summary>
    Private Const DEFAULT_MAX_CMD_DATA_SIZE As Integer = 12
    Private m_iMaxCommandDataSize As Integer = DEFAULT_MAX_CMD_DATA_SIZE
    Public ReadOnly Property USB300MaxCommandDataSize() As Integer
        Get
            Return m_iMaxCommandDataSize
        End Get
    End Property

    Private m_bIsResultNAK As Boolean

    ''' <summary>
    ''' Length of an array, treating Nothing as 0.
    ''' </summary>
    Private Function BytesSize(bBytes As Byte()) As Integer
        Dim iSize As Integer = 0
        If Not bBytes Is Nothing Then
            iSize = bBytes.Length
        End If
        Return iSize
    End Function

    ''' <summary>
    ''' Byte length of a string in the default code page. A Nothing string makes GetBytes throw, and
    ''' that case is reported as 0.
    ''' </summary>
    Private Function LenX(szData As String) As Integer
        Dim iLen As Integer
        Try
            iLen = System.Text.Encoding.Default.GetBytes(szData).Length
        Catch ex As Exception
        End Try
        Return iLen
    End Function

    ''' <summary>
    ''' Numeric values are converted with BitConverter at full width in the machine's byte order, so
    ''' an Integer 1 becomes four bytes. A Char becomes two bytes and a String is encoded with the
    ''' system default code page. A Byte array is returned as the same array. Any other type,
    ''' including Nothing, gives Nothing, which the output properties treat as nothing to send.
    ''' </summary>
    Private Function m_bVarToBytes(vData As Object) As Byte()
        Dim bBytes() As Byte = Nothing
        If TypeOf (vData) Is Byte Then
            ReDim bBytes(0 To 0)
            bBytes(0) = CByte(vData)
        ElseIf TypeOf (vData) Is Short Then
            bBytes = BitConverter.GetBytes(CShort(vData))
        ElseIf TypeOf (vData) Is UShort Then
            bBytes = BitConverter.GetBytes(CUShort(vData))
        ElseIf TypeOf (vData) Is Integer Then
            bBytes = BitConverter.GetBytes(CInt(vData))
        ElseIf TypeOf (vData) Is UInteger Then
            bBytes = BitConverter.GetBytes(CUInt(vData))
        ElseIf TypeOf (vData) Is Long Then
            bBytes = BitConverter.GetBytes(CLng(vData))
        ElseIf TypeOf (vData) Is ULong Then
            bBytes = BitConverter.GetBytes(CULng(vData))
        ElseIf TypeOf (vData) Is Char Then
            bBytes = BitConverter.GetBytes(CChar(vData))
        ElseIf TypeOf (vData) Is String Then
            bBytes = System.Text.Encoding.Default.GetBytes(CStr(vData))
        ElseIf TypeOf (vData) Is Byte() Then
            bBytes = CType(vData, Byte())
        End If
        Return bBytes
    End Function

End Class
