' Serves as a hidden message target: construction makes sure the window handle exists and records
' it, and PostMessage queues a message back onto the form's own thread, where the (possibly
' overridden) WndProc handles it later.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.Windows.Forms
Imports System.ComponentModel
Imports System.Runtime.InteropServices

Friend Class MessageWindow
    Inherits Form


    Private Delegate Sub WndProcDelegate(ByRef oMsg As System.Windows.Forms.Message)

    Private m_oWndProcDelegate As WndProcDelegate = AddressOf WndProc

    Public ReadOnly hWnd As Integer

    <DebuggerNonUserCode()> _
    Protected Overrides Sub WndProc(ByRef oMsg As Message)

        Try

            MyBase.WndProc(oMsg)

        Catch ex As Exception
        End Try

 
    End Sub

    Public Sub New()
        Me.Capture = True
        Me.Capture = False
        ' Reading Handle creates the window if needed, so hWnd is set once the constructor
        ' returns.
        Me.hWnd = Me.Handle.ToInt32
    End Sub


    <DebuggerNonUserCode()> _
    Public Sub PostMessage(ByVal oMsg As Message)

        ' WndProc will be called asynchronously.
        Me.BeginInvoke(m_oWndProcDelegate, New Object() {oMsg})

    End Sub


End Class
