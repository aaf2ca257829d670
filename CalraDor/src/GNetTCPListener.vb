''' <summary>
''' A listener whose clients are GNetTCPClient instances. It relays their protocol events as its own
''' events and keeps the client as sender.
''' </summary>
<System.Diagnostics.DebuggerNonUserCodeAttribute()> _
Friend Class GNetTCPListener
    Inherits NetTCPListener

    Public Event OnGNetPlusEvent As GNetTCPClient.OnGNetPlusEventHandler
    Public Event OnGNetEvent As GNetTCPClient.OnGNetEventHandler

    ''' <summary>
    ''' The same delegate instances are attached to every client, so the same references can be used
    ''' to detach them.
    ''' </summary>
    Private m_oOnGNetPlusEventHandler As GNetTCPClient.OnGNetPlusEventHandler = New GNetTCPClient.OnGNetPlusEventHandler(AddressOf GNetTCPClient_OnGNetPlusEvent)
    Private m_oOnGNetEventHandler As GNetTCPClient.OnGNetEventHandler = New GNetTCPClient.OnGNetEventHandler(AddressOf GNetTCPClient_OnGNetEventHandler)


    Private Sub GNetTCPClient_OnGNetPlusEvent(ByVal sender As Object, ByVal e As GNetTCPClient.GNetPlusEventArgs)
        RaiseEvent OnGNetPlusEvent(sender, e)
    End Sub
    Private Sub GNetTCPClient_OnGNetEventHandler(ByVal sender As Object, ByVal szEvent As String)
        RaiseEvent OnGNetEvent(sender, szEvent)
    End Sub

    ' If something needs to be implemented in a client being created by the class (GNetTCPClient), then
    ' override NewTCPClient.  Take note of the fact you should call all other overriden functions and
    ' defer to base functionality first before implementing custom code.  

    ' If you want to do something extra on the clients being created, place it in
    ' NewTCPClient() override.

    ' This NewTCPClient() method is specifically used because the class
    ' is designed to receive and maintain reading of input.  If you don't
    ' use the NewTCPClient() method to connect the input of the new clients
    ' can be dropped or lost and you would have no control of this via the class.
    ' (This is how I am writing this Class so that this is handled internally.)
    Protected Overrides Function NewTCPClient() As NetTCPClient
        Return New GNetTCPClient()
    End Function

    Protected Overrides Sub AttachEvent(ByVal oClient As NetTCPClient)
        ' Call Base since we did not alter anything in this Function
        MyBase.AttachEvent(oClient)
        ' The base wiring always runs first. Clients of any other type get only that base wiring.
        If (oClient IsNot Nothing) AndAlso (TypeOf oClient Is GNetTCPClient) Then
            ' Extract the Client out for processing
            Dim oGNetClient As GNetTCPClient = CType(oClient, GNetTCPClient)
            ' Pass the client's protocol events on to our listeners
            AddHandler oGNetClient.OnGNetPlusEvent, m_oOnGNetPlusEventHandler
            AddHandler oGNetClient.OnGNetEvent, m_oOnGNetEventHandler
        End If
    End Sub

    ' We need to add shadowing & overriding if we want to override the object
    ' that we intend to use.  Because we want to make sure that none of the 
    ' underlying code is using the wrong objects any lazy derivations are made
    ' impossible in the underlying class (They must be cast as NetTCPClient -- the
    ' stored object.)

    ' Anyway....  If I expose this property at all, this what it would be exposed as
    ' so processing is a-ok, but access and interop would not be allowed, as a generic
    ' object is typed to return but it is cast as a specific object to return so that
    ' you are guaranteed an object that is created as the generic returns.

    ' All derived objects you may need to return would need to be overriden (check the
    ' base class and make sure that you get all the objects you return.
    Default Public Shadows ReadOnly Property Client(ByVal Index As Integer) As GNetTCPClient
        Get
            Dim oClient As GNetTCPClient = Nothing
            Try
                ' A failing lookup or a client of another type is reported through FireOnError.
                ' The property then returns Nothing instead of throwing.
                oClient = CType(m_oTcpClientList(Index), GNetTCPClient)
            Catch oEx As Exception
                FireOnError("MyTCPListener.Client()", oEx)
            End Try
            Return oClient
        End Get
    End Property

End Class 'GNetTCPListener
