''' <summary>
''' Stands in for the magnetic-stripe card reader and its USB serial converter, so that
''' CalraDor.DORROVIK can be run without the hardware. It answers, on a pseudo-terminal, the GNet
''' text frames DORROVIK sends: STX, command, two hex checksum characters on "C" writes, CR. Replies
''' are STX "A" data CR on success and STX "N" two-hex error number CR on failure, without checksum;
''' the raw STX "Y" CR of DumpToRead gets the 256 converter registers as plain bytes.
''' The port is made findable the way Windows lists it for MSComm: serial enumerator keys in the
''' registry (Mono's own store under Mono) and a link named COMn to the pty in the given folder.
''' Usage: mono ReaderStandIn.exe [--port COM7] [--dir FOLDER] [--baud 9600] [--answer no]
''' (--answer no serves the port but answers nothing, as a converter with no reader behind it).
''' It prints "READY COMn" once serving. It stops on a line "quit" on standard input, at the end of
''' input from a pipe or terminal, on Ctrl+C, SIGTERM or SIGHUP, and then removes link and keys.
''' </summary>
Module ReaderStandIn
    Private Const STX As Byte = &H2
    Private Const CR As Byte = &HD
    Private Const VERSION As String = "DORROVIK STAND-IN 1.00"
    Private Const EEPROM_SIZE As Integer = &H200
    Private Const ENUM_PATH As String = "SYSTEM\CurrentControlSet\Enum\"
    Private Const SERVICES_PATH As String = "SYSTEM\CurrentControlSet\Services\"
    ' One character a byte, both ways, so that checksums and names pass unchanged.
    Private ReadOnly LATIN1 As Encoding = Encoding.GetEncoding(28591)

    ' Reader error numbers; ExcutedResult turns n into the code -(n + 1).
    Private Const ERR_PACKAGE As String = "N01"
    Private Const ERR_COMMAND As String = "N03"
    Private Const ERR_DATA As String = "N04"
    Private Const ERR_RANGE As String = "N05"
    Private Const ERR_CHECKSUM As String = "N07"

    <DllImport("libc", SetLastError:=True)> Private Function posix_openpt(flags As Integer) As Integer
    End Function
    <DllImport("libc")> Private Function grantpt(fd As Integer) As Integer
    End Function
    <DllImport("libc")> Private Function unlockpt(fd As Integer) As Integer
    End Function
    <DllImport("libc")> Private Function ptsname(fd As Integer) As IntPtr
    End Function
    <DllImport("libc")> Private Function open(path As String, flags As Integer) As Integer
    End Function
    <DllImport("libc")> Private Function close(fd As Integer) As Integer
    End Function
    <DllImport("libc")> Private Function tcgetattr(fd As Integer, termios As Byte()) As Integer
    End Function
    <DllImport("libc")> Private Sub cfmakeraw(termios As Byte())
    End Sub
    <DllImport("libc")> Private Function tcsetattr(fd As Integer, action As Integer, termios As Byte()) As Integer
    End Function
    <DllImport("libc")> Private Function read(fd As Integer, buffer As Byte(), count As IntPtr) As IntPtr
    End Function
    <DllImport("libc")> Private Function write(fd As Integer, buffer As Byte(), count As IntPtr) As IntPtr
    End Function
    <DllImport("libc")> Private Function symlink(target As String, linkPath As String) As Integer
    End Function
    <DllImport("libc")> Private Function readlink(path As String, buffer As Byte(), size As IntPtr) As IntPtr
    End Function

    Private _port As String = "COM7"
    Private _link As String
    Private _instance As String
    Private _master As Integer
    Private _stopping As Boolean
    Private _answer As Boolean = True
    Private ReadOnly _quitLock As New Object

    ' Writes go to the working copy; "R" stores it, and a new connection starts from what was
    ' stored, as a reader restarts from its EEPROM.
    Private _eeprom(EEPROM_SIZE - 1) As Byte
    Private _stored As Byte()
    Private _names As New Dictionary(Of Char, String) From {{"2"c, "DORROVIK"}}
    Private _storedNames As New Dictionary(Of Char, String)(_names)
    Private _converter(255) As Byte

    Sub Main(args As String())
        Dim folder As String = Directory.GetCurrentDirectory()
        Dim baud As Integer = 9600
        For i As Integer = 0 To args.Length - 2 Step 2
            Select Case args(i)
                Case "--port" : _port = args(i + 1)
                Case "--dir" : folder = args(i + 1)
                Case "--baud" : baud = CInt(args(i + 1))
                Case "--answer" : _answer = args(i + 1) <> "no"
            End Select
        Next

        SetDefaults(baud)
        Dim slave As String = Nothing
        _master = OpenPty(slave)
        _link = Path.Combine(folder, _port)
        _instance = "STANDIN\" & _port
        RemoveLinkAndKeys()
        If symlink(slave, _link) <> 0 Then
            Throw New IOException("cannot create the link " & _link)
        End If
        WriteKeys()

        Dim reader As New Thread(AddressOf Serve) With {.IsBackground = True}
        reader.Start()
        WatchSignal("SIGINT")
        WatchSignal("SIGTERM")
        WatchSignal("SIGHUP")
        Console.WriteLine("READY " & _port)

        ' End of input stops the stand-in only where input can end on purpose (a pipe or a
        ' terminal); started in the background with input from /dev/null it keeps serving.
        Dim stdinTarget As String = LinkTarget("/proc/self/fd/0")
        Do
            Dim line As String = Console.ReadLine()
            If line Is Nothing Then
                If stdinTarget Is Nothing OrElse stdinTarget = "/dev/null" Then Thread.Sleep(Timeout.Infinite)
                Exit Do
            End If
            If line.Trim() = "quit" Then Exit Do
        Loop
        Quit()
    End Sub

    Private Sub SetDefaults(baud As Integer)
        ' The settings frmSample starts with: volume High, track order 1-2-3, shutdown after 300 s
        ' (600 half seconds), all tracks decoded, sentinels % ; + and ?, an empty parsing rule.
        For i As Integer = 0 To EEPROM_SIZE - 1
            _eeprom(i) = &HFF
        Next
        _eeprom(0) = 3
        _eeprom(1) = &H2
        _eeprom(2) = &H58
        For i As Integer = 0 To 2
            _eeprom(&H10 + i) = 2
            _eeprom(&H21 + 2 * i) = AscW("?"c)
        Next
        _eeprom(&H20) = AscW("%"c)
        _eeprom(&H22) = AscW(";"c)
        _eeprom(&H24) = AscW("+"c)
        _eeprom(&H39) = 0
        _stored = CType(_eeprom.Clone(), Byte())

        For i As Integer = 0 To 3
            _converter(3 + i) = CByte((baud >> (8 * (3 - i))) And 255)
        Next
    End Sub

    ''' <summary> Opens a pty master in raw mode and returns it; slave gets the slave's path.</summary>
    Private Function OpenPty(ByRef slave As String) As Integer
        Const O_RDWR As Integer = 2, O_NOCTTY As Integer = &H100
        Dim master As Integer = posix_openpt(O_RDWR Or O_NOCTTY)
        If master < 0 OrElse grantpt(master) <> 0 OrElse unlockpt(master) <> 0 Then
            Throw New IOException("cannot open a pseudo-terminal")
        End If
        slave = Marshal.PtrToStringAnsi(ptsname(master))

        Dim fd As Integer = open(slave, O_RDWR Or O_NOCTTY)
        Dim termios(255) As Byte
        If fd < 0 OrElse tcgetattr(fd, termios) <> 0 Then
            Throw New IOException("cannot set " & slave & " to raw mode")
        End If
        cfmakeraw(termios)
        tcsetattr(fd, 0, termios)
        close(fd)
        Return master
    End Function

    Private Sub Serve()
        Dim buffer(255) As Byte, frame As New List(Of Byte), inFrame As Boolean, connected As Boolean
        Do
            Dim count As Integer = CInt(read(_master, buffer, New IntPtr(buffer.Length)))
            If count <= 0 Then
                ' No program has the port open: wait for the next one, which starts from the
                ' stored settings.
                If connected Then
                    connected = False
                    _eeprom = CType(_stored.Clone(), Byte())
                    _names = New Dictionary(Of Char, String)(_storedNames)
                End If
                Thread.Sleep(20)
                Continue Do
            End If
            connected = True
            For i As Integer = 0 To count - 1
                If buffer(i) = STX Then
                    frame.Clear()
                    inFrame = True
                ElseIf buffer(i) = CR AndAlso inFrame AndAlso Not _answer Then
                    inFrame = False
                ElseIf buffer(i) = CR AndAlso inFrame Then
                    Dim bytes As Byte() = Answer(LATIN1.GetString(frame.ToArray()))
                    write(_master, bytes, New IntPtr(bytes.Length))
                    inFrame = False
                ElseIf inFrame Then
                    frame.Add(buffer(i))
                End If
            Next
        Loop
    End Sub

    Private Function Answer(command As String) As Byte()
        If command = "Y" Then
            Return CType(_converter.Clone(), Byte())
        End If
        Return LATIN1.GetBytes(ChrW(STX) & Reply(command) & ChrW(CR))
    End Function

    Private Function Reply(command As String) As String
        If command.Length = 0 Then Return ERR_PACKAGE
        Dim param As String = command.Substring(1)
        Dim address As Integer

        Select Case command(0)
            Case "F"c
                Return "A" & VERSION
            Case "B"c
                If param.Length <> 4 OrElse Not ParseHex(param, address) Then Return ERR_PACKAGE
                If address >= EEPROM_SIZE Then Return ERR_RANGE
                Return "A" & _eeprom(address).ToString("X2")
            Case "C"c
                Return WriteValue(command)
            Case "Q"c
                If param.Length = 0 Then Return ERR_PACKAGE
                If param.Length = 1 Then
                    Dim name As String = Nothing
                    _names.TryGetValue(param(0), name)
                    Return "A" & name
                End If
                _names(param(0)) = param.Substring(1)
                Return "A"
            Case "R"c
                _stored = CType(_eeprom.Clone(), Byte())
                _storedNames = New Dictionary(Of Char, String)(_names)
                Return "A"
            Case "E"c
                For i As Integer = 0 To 255
                    _converter(i) = &HFF
                Next
                Return "A"
        End Select
        Return ERR_COMMAND
    End Function

    ''' <summary>
    ''' "C" address "," value and the checksum: a four-hex address writes the reader's EEPROM, a
    ''' two-hex one a converter register.
    ''' </summary>
    Private Function WriteValue(command As String) As String
        If command.Length < 3 Then Return ERR_PACKAGE
        Dim body As String = command.Substring(0, command.Length - 2)
        Dim sum As Integer
        For Each ch As Char In body
            sum = (sum + AscW(ch)) And 255
        Next
        If command.Substring(body.Length) <> sum.ToString("X2") Then Return ERR_CHECKSUM

        Dim parts As String() = body.Substring(1).Split(","c)
        Dim address As Integer, value As Integer
        If parts.Length <> 2 OrElse Not ParseHex(parts(0), address) OrElse Not ParseHex(parts(1), value) Then
            Return ERR_PACKAGE
        End If
        If value > 255 Then Return ERR_DATA

        Select Case parts(0).Length
            Case 2
                _converter(address) = CByte(value)
            Case 4
                If address >= EEPROM_SIZE Then Return ERR_RANGE
                _eeprom(address) = CByte(value)
            Case Else
                Return ERR_PACKAGE
        End Select
        Return "A"
    End Function

    Private Function ParseHex(text As String, ByRef value As Integer) As Boolean
        Return text.Length > 0 AndAlso Integer.TryParse(text, Globalization.NumberStyles.AllowHexSpecifier, Nothing, value)
    End Function

    ''' <summary>
    ''' The keys MSComm.EnumCommPortInfoList walks: a service's Enum list naming the device
    ''' instance, the instance of class Ports, and its Device Parameters with the port name.
    ''' </summary>
    Private Sub WriteKeys()
        Using key As RegistryKey = Registry.LocalMachine.CreateSubKey(SERVICES_PATH & "StandIn" & _port & "\Enum")
            key.SetValue("Count", 1, RegistryValueKind.DWord)
            key.SetValue("0", _instance)
        End Using
        Using key As RegistryKey = Registry.LocalMachine.CreateSubKey(ENUM_PATH & _instance)
            key.SetValue("Class", "Ports")
            key.SetValue("HardwareID", New String() {"STANDIN\GNETREADER"}, RegistryValueKind.MultiString)
            key.SetValue("Mfg", "Reader stand-in")
        End Using
        Using key As RegistryKey = Registry.LocalMachine.CreateSubKey(ENUM_PATH & _instance & "\Device Parameters")
            key.SetValue("PortName", _port)
        End Using
    End Sub

    ''' <summary> Also clears what a stand-in on the same port left behind when it was killed.</summary>
    Private Sub RemoveLinkAndKeys()
        If LinkTarget(_link) IsNot Nothing Then
            File.Delete(_link)
        End If
        Registry.LocalMachine.DeleteSubKeyTree(SERVICES_PATH & "StandIn" & _port, False)
        Registry.LocalMachine.DeleteSubKeyTree(ENUM_PATH & _instance, False)
        Using key As RegistryKey = Registry.LocalMachine.OpenSubKey(ENUM_PATH & "STANDIN")
            If key Is Nothing OrElse key.SubKeyCount > 0 Then Return
        End Using
        Registry.LocalMachine.DeleteSubKey(ENUM_PATH & "STANDIN", False)
    End Sub

    ''' <summary> The target of a symbolic link, or Nothing when path is no link.</summary>
    Private Function LinkTarget(path As String) As String
        Dim buffer(4095) As Byte
        Dim length As Integer = CInt(readlink(path, buffer, New IntPtr(buffer.Length)))
        If length < 0 Then Return Nothing
        Return Encoding.UTF8.GetString(buffer, 0, length)
    End Function

    ''' <summary>
    ''' Stops on the signal through Mono.Unix, which Mono has in its global assembly cache; it is
    ''' looked up by name so that the build needs no path to it. Without it only "quit" and the end
    ''' of input stop the stand-in cleanly.
    ''' </summary>
    Private Sub WatchSignal(name As String)
        Const MONO_POSIX As String = ", Mono.Posix, Version=4.0.0.0, Culture=neutral, PublicKeyToken=0738eb9f132ed756"
        Dim signalType As Type = Type.GetType("Mono.Unix.UnixSignal" & MONO_POSIX)
        Dim signumType As Type = Type.GetType("Mono.Unix.Native.Signum" & MONO_POSIX)
        If signalType Is Nothing OrElse signumType Is Nothing Then Return
        Dim signal As Object = Activator.CreateInstance(signalType, [Enum].Parse(signumType, name))
        Dim watcher As New Thread(Sub()
                                      signal.WaitOne()
                                      Quit()
                                  End Sub) With {.IsBackground = True}
        watcher.Start()
    End Sub

    Private Sub Quit()
        SyncLock _quitLock
            If _stopping Then Return
            _stopping = True
            RemoveLinkAndKeys()
            close(_master)
        End SyncLock
        Environment.Exit(0)
    End Sub
End Module
