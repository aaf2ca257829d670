' Reports an exception's message, the given module name, the failing method and the full exception
' text in a critical message box, but only while g_bIsShowMsgDisplayException is set; it starts
' False.
Option Strict On
Option Explicit On
Option Infer Off

Module modDebug
    Public g_bIsShowMsgDisplayException As Boolean = False

    Public Sub DisplayException(moduleName As String, ByVal e As System.Exception)
        Dim sMessage As String = "Exception: " + e.Message + vbCrLf + "Module: " + moduleName _
             + vbCrLf + "Method: " + e.TargetSite.Name + vbCrLf + "Description: " + e.ToString()
        Dim sTitle As String = "Unexpected Exception"

        If g_bIsShowMsgDisplayException Then
            MsgBox(sMessage, MsgBoxStyle.Critical, sTitle)
        End If
    End Sub

End Module
