Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' Listens for TCP connections and hands each accepted one to a NetTCPClient made by
''' NewTCPClient, which takes it over through Attach. Client errors are raised as OnError with
''' the client as sender; the listener's own errors have the listener as sender.
''' </summary>
<System.Diagnostics.DebuggerNonUserCode()> _
Friend Class NetTCPListener
    Inherits System.ComponentModel.Component

    Public Event OnError(sender As Object, source As String, e As Exception)

    Private m_oComm As TcpListener = Nothing
    Private m_oEndAcceptTcpClient As New AsyncCallback(AddressOf EndAcceptTcpClient)
    Protected m_oTcpClientList As New List(Of NetTCPClient)

    ''' <summary>
    ''' Override to make accepted connections use a subclass of NetTCPClient.
    ''' </summary>
    Protected Overridable Function NewTCPClient() As NetTCPClient
        Return New NetTCPClient()
    End Function

    ''' <summary>
    ''' Wires a new client's events to the listener before it takes over its connection.
    ''' </summary>
    Protected Overridable Sub AttachEvent(ByVal oClient As NetTCPClient)
        If oClient IsNot Nothing Then AddHandler oClient.OnError, AddressOf Client_OnError
    End Sub

    Private Sub Client_OnError(sender As Object, source As String, e As Exception)
        Try
            RaiseEvent OnError(sender, source, e)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Handler exceptions are swallowed, as in NetTCPClient.
    ''' </summary>
    Protected Overridable Sub FireOnError(ByVal source As String, ByVal e As Exception)
        Client_OnError(Me, source, e)
    End Sub

    ''' <summary>
    ''' Accepted clients in the order they connected.
    ''' </summary>
    Default Public ReadOnly Property Client(ByVal Index As Integer) As NetTCPClient
        Get
            Return m_oTcpClientList(Index)
        End Get
    End Property

    ''' <summary>
    ''' Stops any listening and listens on oLocalEP. Returns False, after OnError, on failure.
    ''' </summary>
    Public Function Listen(ByVal oLocalEP As IPEndPoint) As Boolean
        Close()
        Try
            m_oComm = New TcpListener(oLocalEP)
            m_oComm.Start()
            m_oComm.BeginAcceptTcpClient(m_oEndAcceptTcpClient, m_oComm)
            Return True
        Catch ex As Exception
            FireOnError("MyTCPListener.Listen()", ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs on a thread-pool thread for each accepted connection, then accepts the next one.
    ''' </summary>
    Private Sub EndAcceptTcpClient(ar As IAsyncResult)
        Try
            Dim oLstn As TcpListener = DirectCast(ar.AsyncState, TcpListener)
            Dim oAcceptedClient As TcpClient = oLstn.EndAcceptTcpClient(ar)
            Dim oClient As NetTCPClient = NewTCPClient()
            AttachEvent(oClient)
            m_oTcpClientList.Add(oClient)
            oClient.Attach(oAcceptedClient)
            oLstn.BeginAcceptTcpClient(m_oEndAcceptTcpClient, oLstn)
        Catch ex As ObjectDisposedException
            ' The listener was stopped while this accept was pending.
        Catch ex As Exception
            FireOnError("MyTCPListener.EndAcceptTcpClient()", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Stops listening and closes and forgets every accepted client.
    ''' </summary>
    Public Sub Close()
        If m_oComm IsNot Nothing Then
            m_oComm.Stop()
            m_oComm = Nothing
        End If
        For Each oClient As NetTCPClient In m_oTcpClientList.ToArray()
            oClient.Close()
        Next
        m_oTcpClientList.Clear()
    End Sub

End Class
