''' <summary>
''' Friend by default; the enums are nested, so outside code names them as
''' IMSComm.CommEventConstants and so on.
''' </summary>
Interface IMSComm

#Region "ENUM"
    ''' <summary>
    ''' Error events start at 1001 and ordinary events stay at 256 or below, so the two groups never
    ''' overlap.
    ''' </summary>
    Enum CommEventConstants
        comEventBreak = 1001 'A Break was received.
        comEventFrame = 1004 'Framing Error
        comEventOverrun = 1006 'Port Overrun
        comEventRxOver = 1008 'Receive buffer overflow
        comEventRxParity = 1009 'Parity Error
        comEventTxFull = 1010 'Transmit buffer full
        comEvSend = 1 'There are fewer than SThreshold number of characters in the transmit buffer.
        comEvReceive = 2 'Received RThreshold number of characters.
        comEvCTS = 3 'Change in the CTS line.
        comEvDSR = 4 'Change in the DSR line.
        comEvCD = 5 'Change in the CD line.
        comEvRing = 6 'Change in the Ring Indicator.
        comEvEOF = 7 'An EndOfFile character was found in the input stream
        comEvPower = 256 'Power Failure.
    End Enum

    Enum CommPortEventConstants
        comEvRemove = 0 'Port was removed
        comEvPlugin = 1 'Port was added
        comEvRemoveClosed = 2 'Port was removed after it was closed.
    End Enum

    ''' <summary>
    ''' Implicit values 0 to 3; reordering members changes the numbers behind them.
    ''' </summary>
    Enum HandshakeConstants
        comNone
        comXonXoff
        comRtsCts
        comBoth
    End Enum

    Enum InputModeConstants
        comInputModeText 'Data is returned in text format.
        comInputModeBinary 'Data is returned in binary format
    End Enum

#End Region

#Region "Property"

    Property Break() As Boolean
    ReadOnly Property CDHolding() As Boolean
    Property CommPort() As String
    ReadOnly Property CTSHolding() As Boolean
    ReadOnly Property DSRHolding() As Boolean
    Property DTREnable() As Boolean
    Property EOFEnable() As Boolean
    Property HandShaking() As HandshakeConstants
    Property InBufferCount() As Integer
    Property InBufferSize() As Integer
    ''' <summary>
    ''' Typed Object because the data comes back as text or binary, depending on InputMode.
    ''' </summary>
    ReadOnly Property Input() As Object
    Property InputLen() As Integer
    Property InputMode() As InputModeConstants
    Property NullDiscard() As Boolean
    Property OutBufferCount() As Integer
    Property OutBufferSize() As Integer
    ''' <summary>
    ''' Write-only, so data sent cannot be read back here.
    ''' </summary>
    WriteOnly Property Output() As Object
    Property ParityReplace() As String
    Property PortOpen() As Boolean
    ReadOnly Property CommEvent() As CommEventConstants
    ''' <summary>
    ''' comEvReceive is raised after this many characters arrive.
    ''' </summary>
    Property RThreshold() As Integer
    Property RTSEnable() As Boolean
    Property Settings() As String
    Property SThreshold() As Integer

#End Region

#Region "Subs and Functions"

    Function IsMyCommPort(ByVal szPortName As String) As Boolean
    Function NumberOfCommPorts() As Integer
    Function EnumCommPort(ByVal Index As Integer) As String
    Function EnumCommPortEx(ByVal Index As Integer) As String
    ''' <summary>
    ''' Overloads differ only by parameter type; a String argument binds here even if it holds
    ''' digits.
    ''' </summary>
    Function EnumCommPortEx(ByVal Index As String) As String
    Function Write(ByVal bBuffer() As Byte, ByVal iOffset As Integer, ByVal iLength As Integer) As Integer
    Function Read(ByVal bBuffer() As Byte, ByVal iOffset As Integer, ByVal iLength As Integer) As Integer
#End Region

#Region "EVENTS"
    ''' <summary>
    ''' Only the sender is passed; read CommEvent to learn which event fired.
    ''' </summary>
    Event OnComm(sender As Object)
    ''' <summary>
    ''' comEvRemoveClosed marks a port that was removed after it had been closed.
    ''' </summary>
    Event OnPort(sender As Object, iAction As CommPortEventConstants, CommPort As String)
#End Region

End Interface
