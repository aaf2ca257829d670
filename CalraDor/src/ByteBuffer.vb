Imports System.Text

''' <summary>
''' A growable byte buffer, first in first out. The bytes held always start at Buffer(LBound).
''' </summary>
Friend Class ByteBuffer
    Protected m_bBuffer As Byte() = New Byte(255) {}
    Protected m_iSize As Integer

    Public Sub New()
    End Sub

    Public Sub New(ByVal bData As Byte())
        Append(bData)
    End Sub

    Public Sub New(ByVal bData As Byte(), ByVal iOffset As Integer, ByVal iLength As Integer)
        Append(bData, iOffset, iLength)
    End Sub

    Public ReadOnly Property Buffer As Byte()
        Get
            Return m_bBuffer
        End Get
    End Property

    Public ReadOnly Property LBound As Integer
        Get
            Return 0
        End Get
    End Property

    Public ReadOnly Property Size As Integer
        Get
            Return m_iSize
        End Get
    End Property

    Public Function GetSize() As Integer
        Return m_iSize
    End Function

    Public Sub Clear()
        m_iSize = 0
    End Sub

    ''' <summary>Sets the size to iSize bytes, keeping the bytes held and zeroing the rest.</summary>
    Public Sub AllocMem(ByVal iSize As Integer)
        If iSize > m_bBuffer.Length Then ReDim Preserve m_bBuffer(iSize * 2 - 1)
        If iSize > m_iSize Then Array.Clear(m_bBuffer, m_iSize, iSize - m_iSize)
        m_iSize = iSize
    End Sub

    Public Sub Append(ByVal bData As Byte)
        AllocMem(m_iSize + 1)
        m_bBuffer(m_iSize - 1) = bData
    End Sub

    Public Sub Append(ByVal bData As Byte())
        If bData IsNot Nothing Then Append(bData, 0, bData.Length)
    End Sub

    Public Sub Append(ByVal bData As Byte(), ByVal iOffset As Integer, ByVal iLength As Integer)
        If bData Is Nothing OrElse iLength <= 0 Then Exit Sub
        Dim iStart As Integer = m_iSize
        AllocMem(m_iSize + iLength)
        Array.Copy(bData, iOffset, m_bBuffer, iStart, iLength)
    End Sub

    ''' <summary>
    ''' Copies iLength bytes (all when -1) into Value from iOffset on, making or growing Value
    ''' as needed. Returns the count copied, 0 when fewer bytes are held.
    ''' </summary>
    Public Function CopyTo(ByRef Value As Byte(), ByVal iOffset As Integer, Optional ByVal iLength As Integer = -1) As Integer
        Return CopyFrom(0, m_iSize, Value, iOffset, iLength)
    End Function

    Public Function CopyTo(ByRef Value As Byte()) As Integer
        Return CopyTo(Value, 0)
    End Function

    Public Function CopyTo(ByRef Value As Byte) As Integer
        If m_iSize < 1 Then Return 0
        Value = m_bBuffer(0)
        Return 1
    End Function

    Public Function CopyTo(ByRef Value As Short) As Integer
        If m_iSize < 2 Then Return 0
        Value = BitConverter.ToInt16(m_bBuffer, 0)
        Return 2
    End Function

    ''' <summary>Reads up to four bytes, least significant first.</summary>
    Public Function CopyTo(ByRef Value As Integer) As Integer
        Return ToInteger(0, m_iSize, Value)
    End Function

    Public Function CopyTo(ByRef Value As String) As Integer
        Value = Encoding.Default.GetString(m_bBuffer, 0, m_iSize)
        Return m_iSize
    End Function

    ''' <summary>Takes the first byte out. Returns 1, or 0 when empty.</summary>
    Public Function Take(ByRef Value As Byte) As Integer
        If CopyTo(Value) = 0 Then Return 0
        Remove(1)
        Return 1
    End Function

    ''' <summary>Takes every byte out into a new array; Nothing when empty.</summary>
    Public Function Take(ByRef Value As Byte()) As Integer
        Value = Nothing
        Dim iSize As Integer = CopyTo(Value)
        Clear()
        Return iSize
    End Function

    ''' <summary>Takes up to iLength bytes out into bBuffer at iOffset; returns the count.</summary>
    Public Function Take(ByVal bBuffer As Byte(), ByVal iOffset As Integer, ByVal iLength As Integer) As Integer
        If iLength > m_iSize Then iLength = m_iSize
        If iLength <= 0 Then Return 0
        Array.Copy(m_bBuffer, 0, bBuffer, iOffset, iLength)
        Remove(iLength)
        Return iLength
    End Function

    Private Sub Remove(ByVal iCount As Integer)
        m_iSize -= iCount
        Array.Copy(m_bBuffer, iCount, m_bBuffer, 0, m_iSize)
    End Sub

    Protected Function CopyFrom(ByVal iStart As Integer, ByVal iSize As Integer, ByRef Value As Byte(), ByVal iOffset As Integer, ByVal iLength As Integer) As Integer
        If iLength < 0 Then iLength = iSize
        If iLength > iSize OrElse iLength = 0 Then Return 0
        If Value Is Nothing Then
            ReDim Value(iOffset + iLength - 1)
        ElseIf Value.Length < iOffset + iLength Then
            ReDim Preserve Value(iOffset + iLength - 1)
        End If
        Array.Copy(m_bBuffer, iStart, Value, iOffset, iLength)
        Return iLength
    End Function

    Protected Function ToInteger(ByVal iStart As Integer, ByVal iSize As Integer, ByRef Value As Integer) As Integer
        If iSize > 4 Then iSize = 4
        If iSize < 1 Then Return 0
        Value = 0
        For i As Integer = iSize - 1 To 0 Step -1
            Value = (Value << 8) Or m_bBuffer(iStart + i)
        Next
        Return iSize
    End Function
End Class
