<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs the reader stand-in (stubs/ReaderStandIn) on COM7 for one test; the program's serial port
''' opens it from the current folder. Needs the modem-line shim preloaded (README).
''' </summary>
Friend Class StandIn
    Implements IDisposable

    Private ReadOnly m_oProcess As Process

    Public Sub New(ParamArray args As String())
        Dim oInfo As New ProcessStartInfo("mono", String.Format("""{0}"" --port COM7 --dir ""{1}"" {2}",
            IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ReaderStandIn.exe"), Environment.CurrentDirectory, String.Join(" ", args)))
        oInfo.UseShellExecute = False
        oInfo.RedirectStandardInput = True
        oInfo.RedirectStandardOutput = True
        m_oProcess = Process.Start(oInfo)
        Dim szLine As String
        Do
            szLine = m_oProcess.StandardOutput.ReadLine()
        Loop Until szLine Is Nothing OrElse szLine.StartsWith("READY")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        m_oProcess.StandardInput.WriteLine("quit")
        m_oProcess.WaitForExit(10000)
    End Sub
End Class
