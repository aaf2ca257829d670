' Parses a raw device reply into a success flag, the text after a leading "A", and an error code.
' A reply starting with "A" succeeds with code 0, a Nothing reply keeps the timeout code -257, "N"
' followed by two hex digits is mapped through parseErrorCode, and any other reply gives -258.
Namespace Parameters
Friend Class ExcutedResult
    Private Const ERROR_CODE_TIMEOUT As Integer = -257
    Private Const ERROR_CODE_UNKNOWN As Integer = -258

    Private _IsSuccessful As Boolean = False
    Public ReadOnly Property IsSuccessful As Boolean
        Get
            Return _IsSuccessful
        End Get
    End Property

    Public ReadOnly ReplyParameter As String

    Private _ErrorCode As Integer = ERROR_CODE_TIMEOUT
    Public ReadOnly Property ErrorCode As Integer
        Get
            Return _ErrorCode
        End Get
    End Property

    Friend Sub New(ByVal replyValue As String)
        If (replyValue Is Nothing) Then
            Exit Sub
        End If

        If (replyValue.StartsWith("A")) Then '執行成功
            _IsSuccessful = True
            _ErrorCode = 0
            If (replyValue.Length > 1) Then
                ' A reply of "A" alone leaves ReplyParameter as Nothing.
                ReplyParameter = replyValue.Substring(1)
            Else
                ReplyParameter = Nothing
            End If
            Exit Sub
        End If

        '執行失敗
        _ErrorCode = ERROR_CODE_UNKNOWN
        Dim iNumber As Integer
        Dim parseSuccessful As Boolean = False
        ' Only three-character replies qualify: "N05" parses to 5 and becomes -6, while "N1" or
        ' "N123" stay at -258.
        If (replyValue.Length = 3 AndAlso replyValue.StartsWith("N")) Then
            parseSuccessful = Integer.TryParse(replyValue.Substring(1), System.Globalization.NumberStyles.HexNumber, Nothing, iNumber)
        End If

        If (parseSuccessful) Then
            _ErrorCode = parseErrorCode(iNumber)
        End If
    End Sub

    Private Function parseErrorCode(ByVal originalErrorCode As Integer) As Integer
        ' Turns the device's failure number into a negative code: 0 becomes -1 and 0x0B becomes
        ' -12, the range DORROVIK.GetErrorDescription names.
        Return originalErrorCode * (-1) - 1
    End Function
End Class
End Namespace
