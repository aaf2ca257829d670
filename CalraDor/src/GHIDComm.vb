' Adapts a GHIDIO device object to the IMSComm interface, so callers drive it like a classic comm
' control. Most members pass straight through to GHIDIO, but port names can carry a product-name
' suffix, and RTS changes reroute the USB300 I/O paths. A constructor taking a prefix such as
' "COM3 ({Name})" splits it into a bare port and a suffix template. GetPortName fills that
' template and records bare-to-decorated pairs so removal events can report the same name later.
' FixSerialPort is a SerialPort that opens on a worker thread with a timeout and, before closing
' or disposing, stops the base class's internal event loop through reflection.
Option Compare Text

Imports System
Imports System.Diagnostics.Debug
Imports System.Threading
Imports System.Threading.Timer
Imports System.Runtime.InteropServices
Imports System.Runtime.InteropServices.GCHandle

Imports System.ComponentModel
Imports System.Collections.Generic

Imports System.Windows.Forms
Imports System.Drawing

Imports System.IO.Ports

<DebuggerNonUserCode()> _
Friend Class GHIDComm
	Implements IMSComm

	''' <summary>
	''' WithEvents lets the Handles clauses below receive GHIDIO's OnComm and OnDevice events.
	''' </summary>
	Private WithEvents m_oGHIDIO As GHIDIO
	''' <summary>
	''' Suffix template containing "{Name}". Nothing means port names are returned bare.
	''' </summary>
	Private m_szPortNameFormat As String = Nothing
	''' <summary>
	''' Set by SetRTSEnable after every routing change, whether or not the routing command
	''' succeeded.
	''' </summary>
	Private m_bIsCommInPS2 As Boolean
	Private m_szSettings As String
	''' <summary>
	''' Maps a bare port name to the decorated name built for it. Entries are added on enumeration
	''' or plugin and removed on any other device event.
	''' </summary>
	Private m_oPortNameList As New Dictionary(Of String, String)
	Public Event OnComm As IMSComm.OnCommEventHandler Implements IMSComm.OnComm
	Public Event OnPort As IMSComm.OnPortEventHandler Implements IMSComm.OnPort

	Public Sub New(ByVal oGHIDIO As GHIDIO)
		m_oGHIDIO = oGHIDIO
	End Sub
	''' <summary>
	''' Example: "COM3 (Name)" gives bare port "COM3" and suffix " (Name)", which is rewritten to "
	''' ({Name})" and kept as the template. A prefix of just "COM3" compares equal to its bare port,
	''' so no template is set. A Nothing prefix leaves DevicePrefix Nothing.
	''' </summary>
	Public Sub New(ByVal szDevicePrefix As String)
		Me.New(New GHIDIO)
		Dim szCommPort As String
		szCommPort = GetCommPort(szDevicePrefix)
		If Nothing IsNot szCommPort Then
			If szDevicePrefix IsNot Nothing AndAlso String.Compare(szDevicePrefix, szCommPort) <> 0 Then
				Dim sz As String = szDevicePrefix.Substring(szCommPort.Length)
				' A suffix lacking "{Name}" may still use "(Name)" or "[Name]". The inner word is
				' wrapped in braces so GetPortName can substitute it.
				If -1 = sz.IndexOf("{Name}", StringComparison.OrdinalIgnoreCase) Then
					If (-1 <> sz.IndexOf("(Name)", StringComparison.OrdinalIgnoreCase)) Then
						' Option Compare Text makes this Replace case-insensitive, which matches
						' the OrdinalIgnoreCase search that chose this branch.
						sz = Replace(sz, "(Name)", "({Name})")
					ElseIf (-1 <> sz.IndexOf("[Name]", StringComparison.OrdinalIgnoreCase)) Then
						sz = Replace(sz, "[Name]", "[{Name}]")
					End If
				End If
				' A suffix with no recognised placeholder is dropped, so names stay undecorated.
				If (-1 <> sz.IndexOf("{Name}", StringComparison.OrdinalIgnoreCase)) Then
					m_szPortNameFormat = sz
				End If
			End If
		End If
		m_oGHIDIO.DevicePrefix = szCommPort
	End Sub
	Public Sub New()
		Me.New(New GHIDIO)
	End Sub
	''' <summary>
	''' Cuts the name at its first space. Only if there is none does it cut at the first "(", and
	''' then at the first "[". For example, "COM3 (Reader)" and "COM3[Reader]" both give "COM3".
	''' "A(b c" gives "A(b", because the space wins even though it comes later. Nothing, or a name
	''' without delimiters, is returned unchanged.
	''' </summary>
	Private Shared Function GetCommPort(ByVal szPortName As String) As String
		If (szPortName IsNot Nothing) Then
			Dim i As Integer
			i = szPortName.IndexOf(" ")
			If (-1 = i) Then
				i = szPortName.IndexOf("(")
				If (-1 = i) Then
					i = szPortName.IndexOf("[")
				End If
			End If
			If (-1 <> i) Then
				szPortName = szPortName.Substring(0, i)
			End If
		End If
		Return szPortName
	End Function

	''' <summary>
	''' Appends the template, filled with the device's trimmed product string, to the bare name. For
	''' example, template " ({Name})" and product "  Reader " give "COM3 (Reader)". The method
	''' returns the bare name unchanged and records nothing if there is no template or the product
	''' string is Nothing or blank.
	''' </summary>
	Private Function GetPortName(ByVal szCommPort As String) As String
		If (m_szPortNameFormat IsNot Nothing) Then
			Dim sz As String
			sz = m_oGHIDIO.GetDeviceProduct(szCommPort)
			If (sz IsNot Nothing) Then
				sz = Trim(sz)
				If (Not sz.Length <= 0) Then
					Dim szPortName As String
					szPortName = szCommPort
					szCommPort &= Replace(m_szPortNameFormat, "{Name}", sz)
					With m_oPortNameList
						' Dictionary.Add throws on a duplicate key, so an older entry for the same
						' port is removed first.
						If (0 < .Count AndAlso .ContainsKey(szPortName)) Then
							.Remove(szPortName)
						End If
						.Add(szPortName, szCommPort)
					End With
				End If
			End If
		End If
		Return szCommPort
	End Function

	''' <summary>
	''' Exposes the wrapped GHIDIO. This and the following IMSComm members forward straight to it
	''' unless a comment here says otherwise.
	''' </summary>
	Public ReadOnly Property GHIDIO() As GHIDIO
		Get
			Return m_oGHIDIO
		End Get
	End Property

	Public Property [Break]() As Boolean Implements IMSComm.Break
		Get
			Return m_oGHIDIO.Break
		End Get
		Set(ByVal xValue As Boolean)
			m_oGHIDIO.Break = xValue
		End Set
	End Property

	Public ReadOnly Property CDHolding() As Boolean Implements IMSComm.CDHolding
		Get
			Return m_oGHIDIO.CDHolding
		End Get
	End Property

	Public Property CommPort() As String Implements IMSComm.CommPort
		Get
			Return m_oGHIDIO.CommPort
		End Get
		Set(ByVal xValue As String)
			m_oGHIDIO.CommPort = xValue
		End Set
	End Property

	Public ReadOnly Property CTSHolding() As Boolean Implements IMSComm.CTSHolding
		Get
			Return m_oGHIDIO.CTSHolding
		End Get
	End Property

	Public ReadOnly Property DSRHolding() As Boolean Implements IMSComm.DSRHolding
		Get
			Return m_oGHIDIO.DSRHolding
		End Get
	End Property

	Public Property DTREnable() As Boolean Implements IMSComm.DTREnable
		Get
			Return m_oGHIDIO.DTREnable
		End Get
		Set(ByVal xValue As Boolean)
			m_oGHIDIO.DTREnable = xValue
		End Set
	End Property

	Public Property EOFEnable() As Boolean Implements IMSComm.EOFEnable
		Get
			Return m_oGHIDIO.EOFEnable
		End Get
		Set(ByVal xValue As Boolean)
			m_oGHIDIO.EOFEnable = xValue
		End Set
	End Property

	Public Property HandShaking() As IMSComm.HandshakeConstants Implements IMSComm.HandShaking
		Get
			Return m_oGHIDIO.HandShaking
		End Get
		Set(ByVal xValue As IMSComm.HandshakeConstants)
			m_oGHIDIO.HandShaking = xValue
		End Set
	End Property

	Public Property InBufferCount() As Integer Implements IMSComm.InBufferCount
		Get
			Return m_oGHIDIO.InBufferCount
		End Get
		Set(ByVal xValue As Integer)
			m_oGHIDIO.InBufferCount = xValue
		End Set
	End Property

	Public Property InBufferSize() As Integer Implements IMSComm.InBufferSize
		Get
			Return m_oGHIDIO.InBufferSize
		End Get
		Set(ByVal xValue As Integer)
			m_oGHIDIO.InBufferSize = xValue
		End Set
	End Property
	Public Function Read(ByVal bBuffer As Byte(), ByVal iOffset As Integer, ByVal iLength As Integer) As Integer Implements IMSComm.Read
		Return m_oGHIDIO.Read(bBuffer, iOffset, iLength)
	End Function

	Public ReadOnly Property Input() As Object Implements IMSComm.Input
		Get
			Return m_oGHIDIO.Input
		End Get
	End Property

	Public Property InputLen() As Integer Implements IMSComm.InputLen
		Get
			Return m_oGHIDIO.InputLen
		End Get
		Set(ByVal xValue As Integer)
			m_oGHIDIO.InputLen = xValue
		End Set
	End Property

	Public Property InputMode() As IMSComm.InputModeConstants Implements IMSComm.InputMode
		Get
			Return m_oGHIDIO.InputMode
		End Get
		Set(ByVal xValue As IMSComm.InputModeConstants)
			m_oGHIDIO.InputMode = xValue
		End Set
	End Property

	Public Property NullDiscard() As Boolean Implements IMSComm.NullDiscard
		Get
			Return m_oGHIDIO.NullDiscard
		End Get
		Set(ByVal xValue As Boolean)
			m_oGHIDIO.NullDiscard = xValue
		End Set
	End Property

	Public Property OutBufferCount() As Integer Implements IMSComm.OutBufferCount
		Get
			Return m_oGHIDIO.OutBufferCount
		End Get
		Set(ByVal xValue As Integer)
			m_oGHIDIO.OutBufferCount = xValue
		End Set
	End Property

	Public Property OutBufferSize() As Integer Implements IMSComm.OutBufferSize
		Get
			Return m_oGHIDIO.OutBufferSize
		End Get
		Set(ByVal xValue As Integer)
			m_oGHIDIO.OutBufferSize = xValue
		End Set
	End Property
	''' <summary>
	''' Turning RTS on goes through the RTSEnable setter, so the first write reroutes the USB300
	''' paths. If rerouting fails, RTS stays off but the write still proceeds.
	''' </summary>
	Public Function Write(ByVal bBuffer As Byte(), ByVal iOffset As Integer, ByVal iLength As Integer) As Integer Implements IMSComm.Write
		If Not RTSEnable Then
			RTSEnable = True
		End If
		Return m_oGHIDIO.Write(bBuffer, iOffset, iLength)
	End Function
	''' <summary>
	''' Same RTS handling as Write, applied before the value is handed to GHIDIO.
	''' </summary>
	Public WriteOnly Property Output() As Object Implements IMSComm.Output
		Set(ByVal xValue As Object)
			If Not RTSEnable Then
				RTSEnable = True
			End If
			m_oGHIDIO.Output = xValue
		End Set
	End Property

	Public Property ParityReplace() As String Implements IMSComm.ParityReplace
		Get
			Return m_oGHIDIO.ParityReplace
		End Get
		Set(ByVal xValue As String)
			m_oGHIDIO.ParityReplace = xValue
		End Set
	End Property

	''' <summary>
	''' Does nothing and returns False unless the USB300 command set is supported. In that case the
	''' RTSEnable setter does not record the change. Enabling sends the serial and PS2 paths to
	''' HIDEX, and sends HIDEX to serial, or to PS2 when a keyboard is present. Disabling restores
	''' the device's default directions. Break is saved, cleared while the command is sent, and then
	''' restored.
	''' </summary>
	Private Function SetRTSEnable(ByVal bIsEnable As Boolean) As Boolean
		Dim bKeepBreak As Boolean
		Dim i As Integer
		Dim iCommSerialTo As GHIDIO.USB300SerialDirectConstants
		Dim iCommPS2To As GHIDIO.USB300PS2DirectConstants
		Dim iCommHIDTo As GHIDIO.USB300HIDDirectConstants
		Dim bRet As Boolean
		With m_oGHIDIO
			If (.USB300IsUSB300CmdSetSupported) Then
				bKeepBreak = .Break
				.Break = False
				If bIsEnable Then
					iCommSerialTo = GHIDIO.USB300SerialDirectConstants.USB300_SERIALTO_HIDEX
					iCommPS2To = GHIDIO.USB300PS2DirectConstants.USB300_PS2TO_HIDEX
					iCommHIDTo = GHIDIO.USB300HIDDirectConstants.USB300_HIDEXTO_SERIAL
					If .USB300IsKeyboardExist Then
						iCommHIDTo = GHIDIO.USB300HIDDirectConstants.USB300_HIDEXTO_PS2
					End If
				Else
					iCommSerialTo = .USB300DefaultSerialTo
					iCommPS2To = .USB300DefaultPS2To
					iCommHIDTo = .USB300DefaultHIDExTo
				End If
				' Up to three attempts. After each failure, buffered data is discarded and the
				' loop waits 100 ms, so a total failure costs about 300 ms and returns False.
				For i = 1 To 3
					bRet = .SetUSB300IODirect(iCommSerialTo, iCommPS2To, iCommHIDTo)
					If bRet Then
						Exit For
					End If
					.USB300DiscardBuffer()
					Threading.Thread.Sleep(100)
				Next
				' PS2 mode is set when enabling with a keyboard present. When disabling, it is set
				' if a keyboard is present or if the default HIDEX direction is NULL.
				m_bIsCommInPS2 = False
				If bIsEnable Then
					If .USB300IsKeyboardExist Then
						m_bIsCommInPS2 = True
					End If
				Else
					If .USB300IsKeyboardExist OrElse (GHIDIO.USB300HIDDirectConstants.USB300_HIDEX_NULL = .USB300DefaultHIDExTo) Then
						m_bIsCommInPS2 = True
					End If
				End If
				.Break = bKeepBreak
			End If
		End With
		Return bRet
	End Function

	''' <summary>
	''' Closing acts only on an open port. Opening always sets PortOpen and then reapplies the
	''' routing for the current RTSEnable value, so a reopened port regains its RTS routing.
	''' </summary>
	Public Property PortOpen() As Boolean Implements IMSComm.PortOpen
		Get
			Return m_oGHIDIO.PortOpen
		End Get
		Set(ByVal xValue As Boolean)
			With m_oGHIDIO
				If (Not xValue) AndAlso (.PortOpen) Then
					.PortOpen = False
				End If
				If (xValue) Then
					.PortOpen = True
					SetRTSEnable(RTSEnable)
				End If
			End With
		End Set
	End Property

	Public Property RThreshold() As Integer Implements IMSComm.RThreshold
		Get
			Return m_oGHIDIO.RThreshold
		End Get
		Set(ByVal xValue As Integer)
			m_oGHIDIO.RThreshold = xValue
		End Set
	End Property

	''' <summary>
	''' Unchanged values are ignored. GHIDIO's RTS flag is updated only when SetRTSEnable succeeds,
	''' so the getter reflects the last successful routing.
	''' </summary>
	Public Property RTSEnable() As Boolean Implements IMSComm.RTSEnable
		Get
			Return m_oGHIDIO.RTSEnable
		End Get
		Set(ByVal xValue As Boolean)
			With m_oGHIDIO
				If (.RTSEnable <> xValue) Then
					If (SetRTSEnable(xValue)) Then
						.RTSEnable = xValue
					End If
				End If
			End With
		End Set
	End Property

	''' <summary>
	''' Len treats Nothing as 0, so the first read caches GHIDIO's settings. The value returned is
	''' always GHIDIO's current one, not the cache.
	''' </summary>
	Public Property Settings() As String Implements IMSComm.Settings
		Get
			If (0 = Len(m_szSettings)) Then
				m_szSettings = m_oGHIDIO.Settings
			End If
			Return m_oGHIDIO.Settings
		End Get
		Set(ByVal xValue As String)
			m_oGHIDIO.Settings = xValue
			m_szSettings = xValue
		End Set
	End Property

	Public Property SThreshold() As Integer Implements IMSComm.SThreshold
		Get
			Return m_oGHIDIO.SThreshold
		End Get
		Set(ByVal xValue As Integer)
			m_oGHIDIO.SThreshold = xValue
		End Set
	End Property

	Public ReadOnly Property CommEvent() As IMSComm.CommEventConstants Implements IMSComm.CommEvent
		Get
			Return m_oGHIDIO.CommEvent
		End Get
	End Property

	''' <summary>
	''' Strips any name decoration first, so "COM3 (Reader)" is checked as "COM3".
	''' </summary>
	Public Function IsMyCommPort(ByVal szPortName As String) As Boolean Implements IMSComm.IsMyCommPort
		szPortName = GetCommPort(szPortName)
		Return m_oGHIDIO.IsMyCommPort(szPortName)
	End Function
	Public Function NumberOfCommPorts() As Integer Implements IMSComm.NumberOfCommPorts
		Return m_oGHIDIO.NumberOfCommPorts
	End Function
	''' <summary>
	''' Decorates the enumerated name and records the mapping as a side effect. The index overload
	''' of EnumCommPortEx below returns names undecorated.
	''' </summary>
	Public Function EnumCommPort(ByVal Index As Integer) As String Implements IMSComm.EnumCommPort
		Return GetPortName(m_oGHIDIO.EnumCommPort(Index))
	End Function
	Public Function EnumCommPortEx(ByVal Index As Integer) As String Implements IMSComm.EnumCommPortEx
		Return m_oGHIDIO.EnumCommPortEx(Index)
	End Function
	''' <summary>
	''' Accepts a decorated name by reducing it to the bare port before the lookup.
	''' </summary>
	Public Function EnumCommPortEx(ByVal Index As String) As String Implements IMSComm.EnumCommPortEx
		Index = GetCommPort(Index)
		Return m_oGHIDIO.EnumCommPortEx(Index)
	End Function

	''' <summary>
	''' Re-raises with this wrapper as the sender, so subscribers see the IMSComm object rather than
	''' GHIDIO.
	''' </summary>
	Private Sub m_oGHIDComm_OnComm(ByVal Sender As Object, ByVal e As System.EventArgs) Handles m_oGHIDIO.OnComm
		RaiseEvent OnComm(Me)
	End Sub
	''' <summary>
	''' On plugin, the device name is decorated and recorded. On any other event, the recorded
	''' decorated name is looked up and its entry removed, so removal reports the same name that
	''' plugin reported. Lookup failures fall back to the raw device name. Exceptions from OnPort
	''' subscribers are swallowed, and events other than the three listed are not forwarded.
	''' </summary>
	Private Sub m_oGHIDComm_OnDevice(ByVal Sender As Object, ByVal e As GHIDIO.OnDeviceEventArgs) Handles m_oGHIDIO.OnDevice
		Dim szPortName As String
		Try
			If (GHIDIO.DeviceEventConstants.DevicePlugin = e.Event) Then
				szPortName = GetPortName(e.DeviceName)
			Else
				szPortName = e.DeviceName
				With m_oPortNameList
					If (0 < .Count AndAlso .ContainsKey(szPortName)) Then
						Dim sz As String
						sz = szPortName
						szPortName = .Item(szPortName)
						.Remove(sz)
					End If
				End With
			End If
		Catch ex As Exception
			szPortName = e.DeviceName
		End Try
		Try
			Select Case (e.Event)
				Case GHIDIO.DeviceEventConstants.DevicePlugin
					RaiseEvent OnPort(Me, IMSComm.CommPortEventConstants.comEvPlugin, szPortName)
				Case GHIDIO.DeviceEventConstants.DeviceRemove
					RaiseEvent OnPort(Me, IMSComm.CommPortEventConstants.comEvRemove, szPortName)
				Case GHIDIO.DeviceEventConstants.DeviceRemoveClosed
					RaiseEvent OnPort(Me, IMSComm.CommPortEventConstants.comEvRemoveClosed, szPortName)
			End Select
		Catch ex As Exception
		End Try
	End Sub
End Class

#Region " USB300 Comm Port Disable Fix "
''' <summary>
''' Open, Close and IsOpen are Shadows, so they apply only when the object is typed as
''' FixSerialPort. Dispose is Overrides, so its cleanup runs through any reference.
''' </summary>
<DebuggerNonUserCode()> _
Friend Class FixSerialPort
	Inherits SerialPort

	Public Sub New()
		MyBase.New()
	End Sub
	Public Sub New(ByVal portName As String)
		MyBase.New(portName)
	End Sub
	Public Sub New(ByVal portName As String, ByVal baudRate As Integer)
		MyBase.New(portName, baudRate)
	End Sub
	Public Sub New(ByVal portName As String, ByVal baudRate As Integer, ByVal parity As Parity)
		MyBase.New(portName, baudRate, parity)
	End Sub
	Public Sub New(ByVal portName As String, ByVal baudRate As Integer, ByVal parity As Parity, ByVal dataBits As Integer)
		MyBase.New(portName, baudRate, parity, dataBits)
	End Sub
	Public Sub New(ByVal portName As String, ByVal baudRate As Integer, ByVal parity As Parity, ByVal dataBits As Integer, ByVal stopBits As StopBits)
		MyBase.New(portName, baudRate, parity, dataBits, stopBits)
	End Sub
	Public Sub New(ByVal container As System.ComponentModel.IContainer)
		MyBase.New(container)
	End Sub
	''' <summary>
	''' Reads the stream's private "eventRunner" object, sets its "endEventLoop" flag, and then
	''' waits for "eventLoopEndedSignal". If any field is missing, nothing is changed. With a
	''' Nothing stream the type stays Nothing, so the first GetField throws and the catch ends the
	''' method quietly.
	''' </summary>
	Private Sub ShutdownEventLoopHandler(ByVal oInternalSerialStream As IO.Stream)
		Dim typInternalSerialStream As Type = Nothing
		Dim typInternalSerialLoop As Type
		Dim fldInfoEventRunner As System.Reflection.FieldInfo
		Dim oInternalSerialLoop As Object
		Dim fldInfoEndEventLoop As System.Reflection.FieldInfo
		Dim fldInfoEndLoopEvent As System.Reflection.FieldInfo
		Dim fldInfoEndLoopWaitHandle As System.Reflection.FieldInfo
		Dim oEndLoopEvent As System.Threading.WaitHandle
		Dim oEndLoopWaitHandle As System.Threading.ManualResetEvent
		Dim oNativeOverlappedWaitHandle As Microsoft.Win32.SafeHandles.SafeWaitHandle
		If (Nothing IsNot oInternalSerialStream) Then
			typInternalSerialStream = oInternalSerialStream.GetType
		End If
		Try
			fldInfoEventRunner = typInternalSerialStream.GetField("eventRunner", (Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic))
			If (Nothing IsNot fldInfoEventRunner) Then
				oInternalSerialLoop = fldInfoEventRunner.GetValue(oInternalSerialStream)
				If (Nothing IsNot oInternalSerialLoop) Then
					typInternalSerialLoop = oInternalSerialLoop.GetType
					fldInfoEndEventLoop = typInternalSerialLoop.GetField("endEventLoop", (Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic))
					fldInfoEndLoopEvent = typInternalSerialLoop.GetField("eventLoopEndedSignal", (Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic))
					fldInfoEndLoopWaitHandle = typInternalSerialLoop.GetField("waitCommEventWaitHandle", (Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic))
					If (Nothing IsNot fldInfoEndEventLoop) AndAlso (Nothing IsNot fldInfoEndLoopEvent) AndAlso (Nothing IsNot fldInfoEndLoopWaitHandle) Then
						oEndLoopEvent = DirectCast(fldInfoEndLoopEvent.GetValue(oInternalSerialLoop), System.Threading.WaitHandle)
						oEndLoopWaitHandle = DirectCast(fldInfoEndLoopWaitHandle.GetValue(oInternalSerialLoop), System.Threading.ManualResetEvent)
						fldInfoEndEventLoop.SetValue(oInternalSerialLoop, True)
						If (Nothing IsNot oEndLoopWaitHandle) AndAlso (Nothing IsNot oEndLoopWaitHandle.SafeWaitHandle) Then
							oNativeOverlappedWaitHandle = oEndLoopWaitHandle.SafeWaitHandle
							' Each pass waits up to 200 ms for the loop to report it has ended. If
							' it has not, the stream is closed and the pass repeats until the comm
							' wait handle is closed or invalid.
							Do Until (oNativeOverlappedWaitHandle.IsClosed) OrElse (oNativeOverlappedWaitHandle.IsInvalid)
								If (oEndLoopEvent.WaitOne(200, False)) Then Exit Do
								oInternalSerialStream.Close()
							Loop
							oNativeOverlappedWaitHandle = Nothing
						End If
					End If
				End If
			End If
		Catch ex As Exception
		End Try
	End Sub
	''' <summary>
	''' Returns the private "_handle" SafeHandle of the port's internal stream. It returns Nothing
	''' if either reflected field is absent or unreadable.
	''' </summary>
	Private Shared Function GetCommPortHandle(ByVal oSerialPort As SerialPort) As Runtime.InteropServices.SafeHandle
		Dim SafeFileHandle As Runtime.InteropServices.SafeHandle = Nothing
		Try
			Dim fldInfo As Reflection.FieldInfo

			fldInfo = GetType(SerialPort).GetField("internalSerialStream", (Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic))
			If (Nothing IsNot fldInfo) Then
				Dim oInternalSerialStream As IO.Stream
				oInternalSerialStream = TryCast(fldInfo.GetValue(oSerialPort), IO.Stream)
				If (Nothing IsNot oInternalSerialStream) Then
					Dim oTypOfInternalSerialStream As Type
					oTypOfInternalSerialStream = oInternalSerialStream.GetType
					Try
						fldInfo = oTypOfInternalSerialStream.GetField("_handle", (Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic))
						If (Nothing IsNot fldInfo) Then
							SafeFileHandle = TryCast(fldInfo.GetValue(oInternalSerialStream), Runtime.InteropServices.SafeHandle)
						End If
					Catch ex As Exception
					End Try
				End If
			End If
		Catch ex As Exception
		End Try
		Return SafeFileHandle
	End Function
	''' <summary>
	''' Stops the internal stream's event loop and then disposes the stream, ignoring errors, before
	''' the caller runs the base Close or Dispose.
	''' </summary>
	Private Sub TerminalSerialPort()
		Try
			Dim fldInfo As Reflection.FieldInfo

			fldInfo = GetType(SerialPort).GetField("internalSerialStream", (Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic))
			If (Nothing IsNot fldInfo) Then
				Dim oInternalSerialStream As IO.Stream
				oInternalSerialStream = TryCast(fldInfo.GetValue(Me), IO.Stream)
				If (Nothing IsNot oInternalSerialStream) Then
					ShutdownEventLoopHandler(oInternalSerialStream)
					Try
						oInternalSerialStream.Dispose()
					Catch ex As Exception
					End Try
				End If
			End If
		Catch ex As Exception
		End Try
	End Sub
	''' <summary>
	''' Base Close runs after the internal stream is shut down, and any exception it throws is
	''' discarded.
	''' </summary>
	Public Shadows Sub Close()
		TerminalSerialPort()
		Try
			MyBase.Close()
		Catch ex As Exception
		End Try
	End Sub
	''' <summary>
	''' Reports False instead of propagating an exception from the base property.
	''' </summary>
	Public Shadows ReadOnly Property IsOpen() As Boolean
		Get
			Try
				Return MyBase.IsOpen
			Catch ex As Exception
			End Try
			Return False
		End Get
	End Property
	''' <summary>
	''' The Boolean result from PortActionInfo.Open is not passed on, so callers learn the outcome
	''' through IsOpen.
	''' </summary>
	Public Shadows Sub Open(ByVal iTimeout As Integer)
		PortActionInfo.Open(Me, iTimeout)
	End Sub
	''' <summary>
	''' Uses a 3000 ms open timeout.
	''' </summary>
	Public Shadows Sub Open()
		Me.Open(3000)
	End Sub
	Protected Overrides Sub Dispose(ByVal disposing As Boolean)
		TerminalSerialPort()
		Try
			MyBase.Dispose(disposing)
		Catch ex As Exception
		End Try
	End Sub

	#Region " Status Fix "
	''' <summary>
	''' A port action moves from Idle to WattingForOpen, then ends at Opened or OpenFailed.
	''' </summary>
	Private Enum PortActionStatus
		Idle ' = 0
		WattingForOpen
		Opened
		OpenFailed
	End Enum
	''' <summary>
	''' Runs one open attempt on its own thread and sets ActionWaitHandle when the attempt finishes.
	''' A shared list blocks a second concurrent open of the same port.
	''' </summary>
	<DebuggerNonUserCode()> _
	Private Class PortActionInfo
		Public ReadOnly Port As FixSerialPort
		Public ReadOnly ActionThread As Threading.Thread
		Public ReadOnly ActionWaitHandle As Threading.ManualResetEvent
		Private m_iStatus As PortActionStatus
		Private m_oException As Exception
		''' <summary>
		''' Ports with an open in progress, guarded by locking the list itself.
		''' </summary>
		Private Shared ReadOnly m_oOpenPortList As New List(Of FixSerialPort)
		Protected Sub New(ByVal oPort As FixSerialPort)
			Me.Port = oPort
			m_oException = Nothing
			m_iStatus = PortActionStatus.Idle
			ActionWaitHandle = New Threading.ManualResetEvent(False)
			ActionThread = New Threading.Thread(AddressOf OpenThreadProc)
		End Sub
		''' <summary>
		''' Polls about every millisecond, for at most 50 ms, until the worker has left Idle. This
		''' lets the caller's timed wait start once the worker is running.
		''' </summary>
		Public Sub Start()
			Dim iStart As Integer
			ActionThread.Start()
			iStart = Environment.TickCount
			While 50 > Math.Abs(Environment.TickCount - iStart)
				Threading.Thread.Sleep(1)
				If PortActionStatus.Idle <> m_iStatus Then
					Exit Sub
				End If
			End While
		End Sub
		''' <summary>
		''' The port is typed as SerialPort so that Open reaches the base method rather than the
		''' shadowing one, which would recurse into PortActionInfo. There are up to five tries, each
		''' after a 50 ms pause. An exception ends the tries and is kept in m_oException. The status
		''' then comes from the shadowed IsOpen.
		''' </summary>
		Private Sub OpenThreadProc()
			ActionWaitHandle.Reset()
			m_iStatus = PortActionStatus.WattingForOpen
			SyncLock Port
				Try
					Dim oPort As SerialPort
					oPort = Port
					If (oPort IsNot Nothing) Then
						For i As Integer = 1 To 5
							Threading.Thread.Sleep(50)
							With oPort
								.Open()
								If (.IsOpen) Then
									Exit For
								End If
							End With
						Next
					End If
				Catch ex As Exception
					m_oException = ex
				End Try
				Try
					If Port.IsOpen Then
						m_iStatus = PortActionStatus.Opened
					Else
						m_iStatus = PortActionStatus.OpenFailed
					End If
				Catch ex As Exception
					m_oException = ex
				End Try
			End SyncLock
			' Signalled after the port lock is released, whatever the outcome.
			ActionWaitHandle.Set()
		End Sub
		Public ReadOnly Property Status() As PortActionStatus
			Get
				Return m_iStatus
			End Get
		End Property
		Public ReadOnly Property LastException() As Exception
			Get
				Return m_oException
			End Get
		End Property
		Public ReadOnly Property IsUnauthorizedAccessException() As Boolean
			Get
				Dim bRet As Boolean = False
				If (TypeOf m_oException Is UnauthorizedAccessException) Then
					bRet = True
				End If
				Return bRet
			End Get
		End Property
		''' <summary>
		''' Wakes any waiter, closes the port (which also stops its event loop), and aborts the
		''' worker, ignoring errors at each step.
		''' </summary>
		Private Sub Abort()
			Try
				ActionWaitHandle.Set()
			Catch ex As Exception
			End Try
			Try
				Port.Close()
			Catch ex As Exception
			End Try
			Try
				ActionThread.Abort()
			Catch ex As Exception
			End Try
		End Sub
		''' <summary>
		''' Returns Nothing for a Nothing port. Open checks for that before calling.
		''' </summary>
		Public Shared Function BeginOpen(ByVal oPort As FixSerialPort) As PortActionInfo
			Dim oActionInfo As PortActionInfo = Nothing
			If (oPort IsNot Nothing) Then
				oActionInfo = New PortActionInfo(oPort)
				oActionInfo.Start()
			End If
			Return oActionInfo
		End Function
		''' <summary>
		''' Only timeouts from 1 to 9999 ms are waited on. Any other value returns False at once.
		''' Every False result aborts the attempt. For example, 3000 waits up to 3 s, and a signal
		''' with status OpenFailed still returns False. The wait handle is closed only after it was
		''' signalled.
		''' </summary>
		Public Function WaitForOpen(ByVal iTimeout As Integer) As Boolean
			Dim bRet As Boolean = False
			Dim bSignaled As Boolean = False
			If (0 < iTimeout) AndAlso (10000 > iTimeout) Then
				bSignaled = ActionWaitHandle.WaitOne(iTimeout, False)
				If (bSignaled) AndAlso (PortActionStatus.Opened = m_iStatus) Then
					bRet = True
				End If
			End If
			If Not bRet Then
				Abort()
			End If
			If bSignaled Then
				ActionWaitHandle.Close()
			End If
			Return bRet
		End Function
		''' <summary>
		''' If two calls arrive for the same port, the second finds it listed and returns False
		''' without opening. The first removes the entry after its wait ends, whether or not the
		''' open succeeded.
		''' </summary>
		Public Shared Function Open(ByVal oPort As FixSerialPort, ByVal iTimeout As Integer) As Boolean
			Dim bRet As Boolean = False
			If (oPort IsNot Nothing) Then
				SyncLock m_oOpenPortList
					If Not m_oOpenPortList.Contains(oPort) Then
						bRet = True
						m_oOpenPortList.Add(oPort)
					End If
				End SyncLock
				If (bRet) Then
					bRet = BeginOpen(oPort).WaitForOpen(iTimeout)
					SyncLock m_oOpenPortList
						m_oOpenPortList.Remove(oPort)
					End SyncLock
				End If
			End If
			Return bRet
		End Function
	End Class
	#End Region
End Class
''' <summary>
''' Identifies the device and whether the event came from its GPIO or Status source.
''' </summary>
<DebuggerNonUserCode()> _
<DebuggerDisplay("DeviceID: {DeviceID}, SourceID: {SourceID}")> _
Friend Class DeviceEventArgsBase
	Inherits EventArgs

	Public ReadOnly DeviceID As Integer
	Public ReadOnly SourceID As DeviceSourceIDConstants
	Public Sub New(ByVal iDeviceID As Integer, ByVal iSourceID As DeviceSourceIDConstants)
		DeviceID = iDeviceID
		SourceID = iSourceID
	End Sub

	#Region " Result Constants "
	Public Enum DeviceSourceIDConstants
		GPIO
		Status
	End Enum
	#End Region

End Class
''' <summary>
''' Adds the kind of status reported and its integer value to the device identity.
''' </summary>
<DebuggerNonUserCode()> _
<DebuggerDisplay("DeviceID: {DeviceID}, SourceID: {SourceID}, ID: {ID}, Status: {Status}")> _
Friend Class DeviceStatusChangedArgs
	Inherits DeviceEventArgsBase

	Public ReadOnly ID As StatusIDConstants
	Public ReadOnly Status As Integer
	Public Sub New(ByVal iDeviceID As Integer, ByVal iSourceID As DeviceSourceIDConstants, ByVal iStatusID As StatusIDConstants, ByVal iStatus As Integer)
		MyBase.New(iDeviceID, iSourceID)
		ID = iStatusID
		Status = iStatus
	End Sub
	''' <summary>
	''' Each value is the character code of its letter, so Asc("P") gives 80, which is Power.
	''' </summary>
	Public Enum StatusIDConstants
		Battery = Asc("B"c) ' &H42
		Power = Asc("P"c) ' &H50
		ScanTag = Asc("S"c) ' &H53
	End Enum
End Class
#End Region
