' Holds one block of tag memory as raw bytes together with the memory bank it came from, and
' renders it as hex or as text. The bytes are passed in directly, or come from a string encoded
' with Encoding.Default. The array is stored as given rather than copied. ToString shows text when
' every byte is printable ASCII and falls back to hex otherwise.
Imports System.Text

<DebuggerNonUserCode(), DebuggerDisplay("Type: {DataType}, Data: {ToString()}")> _
Friend Class TagData

    ''' <summary>
    ''' Values 0 to 3 follow the Gen2 memory bank numbering.
    ''' </summary>
    Public Enum DataTypeConstants
        Reserved = 0
        EPC = 1
        TID = 2
        User = 3
    End Enum

    Public ReadOnly DataType As DataTypeConstants
    Public ReadOnly Datas() As Byte

#Region " Constructors "

    Public Sub New(ByVal iDataType As DataTypeConstants, ByVal bDatas() As Byte)
        Me.DataType = iDataType
        Me.Datas = bDatas
    End Sub

    Public Sub New(ByVal iDataType As DataTypeConstants, ByVal szText As String)

        Me.New(iDataType, GetBytes(szText))
    End Sub

    ''' <summary>
    ''' Returns Nothing for a Nothing string, so the text constructor then stores a Nothing array
    ''' and Length reports 0.
    ''' </summary>
    Private Shared Function GetBytes(ByVal szText As String) As Byte()

        Dim bReturn() As Byte = Nothing

        If szText IsNot Nothing Then

            bReturn = Encoding.Default.GetBytes(szText)
        End If

        Return bReturn
    End Function

#End Region

#Region " Datas "

    Public ReadOnly Property Length() As Integer
        Get

            Dim iLength As Integer = 0

            If Me.Datas IsNot Nothing Then

                iLength = Me.Datas.Length
            End If

            Return iLength
        End Get
    End Property

    Public ReadOnly Property Hex(ByVal szDelimiter As String) As String
        Get

            Dim szHex As String = Nothing

            If Me.Datas IsNot Nothing Then

                ' BitConverter yields pairs like "0A-FF" and the dashes are swapped for the
                ' delimiter, so {0x0A,0xFF} with ":" gives "0A:FF".
                szHex = BitConverter.ToString(Me.Datas).Replace("-", szDelimiter)
            End If

            Return szHex
        End Get
    End Property

    Public ReadOnly Property Hex() As String
        Get

            Return Me.Hex("")
        End Get
    End Property

    Public ReadOnly Property Text(ByVal oEncoding As Encoding) As String
        Get

            Dim szText As String = Nothing

            If Me.Datas IsNot Nothing Then

                szText = oEncoding.GetString(Me.Datas)
            End If

            Return szText
        End Get
    End Property

    Public ReadOnly Property Text() As String
        Get

            Return Me.Text(Encoding.[Default])
        End Get
    End Property

    Public Overrides Function ToString() As String

        Dim szText As String = MyBase.ToString

        If Me.Datas IsNot Nothing Then

            Dim iLen As Integer = Me.Datas.Length
            Dim bIsValidText As Boolean = False

            ' Stops at the first byte outside 0x20 to 0x7F. An empty array leaves the flag False,
            ' so it prints as an empty hex string.
            For i As Integer = 0 To iLen - 1

                Dim iData As Integer = Me.Datas(i)

                If iData >= Asc(" "c) AndAlso iData <= 127 Then

                    bIsValidText = True
                Else

                    bIsValidText = False
                    Exit For
                End If
            Next

            ' For example, {0x41,0x42} prints as "AB", while {0x41,0x0A} prints as "410A".
            If bIsValidText Then

                szText = Me.Text
            Else

                szText = Me.Hex
            End If
        End If

        Return szText
    End Function

#End Region

End Class
