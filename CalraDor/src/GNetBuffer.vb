''' <summary>
''' A ByteBuffer that holds one GNetPlus frame without its SOH: address, function, data length,
''' data, CRC high and CRC low. The GNet members read the data part.
''' </summary>
Friend Class GNetBuffer : Inherits ByteBuffer
    Private Const GNET_DATA_INDEX As Integer = 3
    Private Const GNET_FRAME_OVERHEAD As Integer = 5

    Public Sub New()
    End Sub

    Public Sub New(ByVal bData As Byte())
        MyBase.New(bData)
    End Sub

    Public Sub New(ByVal bData As Byte(), ByVal iOffset As Integer, ByVal iLength As Integer)
        MyBase.New(bData, iOffset, iLength)
    End Sub

    Public Function GetDataSize() As Integer
        Return Math.Max(0, m_iSize - GNET_FRAME_OVERHEAD)
    End Function

    ''' <summary>True when the frame holds fewer data bytes than its length byte gives.</summary>
    Public ReadOnly Property IsLostByte As Boolean
        Get
            Return m_iSize > 2 AndAlso m_iSize < m_bBuffer(2) + GNET_FRAME_OVERHEAD
        End Get
    End Property

    ''' <summary>Copies the whole frame into bBuffer from iOffset on.</summary>
    Public Function GNetCopyTo(ByVal bBuffer As Byte(), ByVal iOffset As Integer) As Integer
        Return CopyFrom(0, m_iSize, bBuffer, iOffset, -1)
    End Function

    ''' <summary>Copies iLength data bytes into bBuffer from iOffset on.</summary>
    Public Function GNetCopyTo(ByVal bBuffer As Byte(), ByVal iOffset As Integer, ByVal iLength As Integer) As Integer
        Return CopyFrom(GNET_DATA_INDEX, GetDataSize(), bBuffer, iOffset, iLength)
    End Function

    ''' <summary>Copies the data into a new array; Nothing when there is none.</summary>
    Public Function GNetCopyTo(ByRef Value As Byte()) As Integer
        Value = Nothing
        Return CopyFrom(GNET_DATA_INDEX, GetDataSize(), Value, 0, -1)
    End Function

    Public Function GNetCopyTo(ByRef Value As Byte) As Integer
        If GetDataSize() < 1 Then Return 0
        Value = m_bBuffer(GNET_DATA_INDEX)
        Return 1
    End Function

    Public Function GNetCopyTo(ByRef Value As Short) As Integer
        If GetDataSize() < 2 Then Return 0
        Value = BitConverter.ToInt16(m_bBuffer, GNET_DATA_INDEX)
        Return 2
    End Function

    Public Function GNetCopyTo(ByRef Value As String) As Integer
        Value = System.Text.Encoding.Default.GetString(m_bBuffer, GNET_DATA_INDEX, GetDataSize())
        Return GetDataSize()
    End Function

    ''' <summary>Reads up to four data bytes, least significant first.</summary>
    Public Function GNetCopyTo(ByRef Value As Integer) As Integer
        Return ToInteger(GNET_DATA_INDEX, GetDataSize(), Value)
    End Function
End Class
