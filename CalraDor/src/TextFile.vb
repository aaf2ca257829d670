Imports System.IO

''' <summary>
''' A text file read and written line by line through a FileStream, so positions are byte
''' offsets that can be saved and set again. Lines end in CR LF when written; LF, with or
''' without CR, ends a line when read. ANSI text is encoded with ANSIEncoding.
''' </summary>
<DebuggerNonUserCode()> _
Friend Class TextFile

    Public Enum iTXTFileTypeConstants As Integer
        TXT_FILETYPE_ANSI = 0
    End Enum

    Private m_szFullPath As String
    Private m_oStream As FileStream = Nothing
    Private m_lReadLinePos As Long = 0
    Private m_oANSIEncoding As System.Text.Encoding = System.Text.Encoding.Default

    Public Sub New(ByVal szFilePath As String)
        m_szFullPath = Path.GetFullPath(szFilePath)
    End Sub

    Public ReadOnly Property FullPath() As String
        Get
            Return m_szFullPath
        End Get
    End Property

    Public Property ANSIEncoding() As System.Text.Encoding
        Get
            Return m_oANSIEncoding
        End Get
        Set(ByVal value As System.Text.Encoding)
            m_oANSIEncoding = value
        End Set
    End Property

    Public ReadOnly Property IsFileExist() As Boolean
        Get
            Return File.Exists(m_szFullPath)
        End Get
    End Property

    Public ReadOnly Property IsOpenFile() As Boolean
        Get
            Return m_oStream IsNot Nothing
        End Get
    End Property

    ''' <summary>
    ''' The byte offset of the next read or write. Setting it moves there.
    ''' </summary>
    Public Property Position() As Long
        Get
            If m_oStream Is Nothing Then Return 0
            Return m_oStream.Position
        End Get
        Set(ByVal value As Long)
            If m_oStream IsNot Nothing Then m_oStream.Position = value
        End Set
    End Property

    ''' <summary>
    ''' The byte offset just after the last line ReadLine returned, its line break included.
    ''' </summary>
    Public ReadOnly Property ReadLinePos() As Long
        Get
            Return m_lReadLinePos
        End Get
    End Property

    ''' <summary>
    ''' Opens an existing file at its start, closing it first if it was open. Read-only opens let
    ''' others read and write the file meanwhile; otherwise it is opened for reading and writing
    ''' and others may only read it. Returns False when it cannot be opened.
    ''' </summary>
    Public Function OpenFile(ByVal bIsReadOnly As Boolean) As Boolean
        If bIsReadOnly Then Return Open(FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
        Return Open(FileMode.Open, FileAccess.ReadWrite, FileShare.Read)
    End Function

    ''' <summary>
    ''' Creates the file empty, replacing any file at the path, and leaves it open.
    ''' </summary>
    Public Function CreateFile(ByVal iFileType As iTXTFileTypeConstants) As Boolean
        Return Open(FileMode.Create, FileAccess.ReadWrite, FileShare.Read)
    End Function

    Private Function Open(ByVal iMode As FileMode, ByVal iAccess As FileAccess, ByVal iShare As FileShare) As Boolean
        CloseFile()
        Try
            m_oStream = New FileStream(m_szFullPath, iMode, iAccess, iShare)
            m_lReadLinePos = 0
        Catch ex As Exception
            m_oStream = Nothing
        End Try
        Return m_oStream IsNot Nothing
    End Function

    ''' <summary>
    ''' Creates and opens an empty file with a random name in this file's folder, so Rename can
    ''' move it over this file. It uses the same ANSIEncoding. Returns Nothing on failure.
    ''' </summary>
    Public Function CreateTempFile() As TextFile
        Dim oTempFile As New TextFile(Path.Combine(Path.GetDirectoryName(m_szFullPath), Path.GetRandomFileName()))
        oTempFile.ANSIEncoding = m_oANSIEncoding
        If Not oTempFile.CreateFile(iTXTFileTypeConstants.TXT_FILETYPE_ANSI) Then oTempFile = Nothing
        Return oTempFile
    End Function

    Public Sub CloseFile()
        If m_oStream IsNot Nothing Then
            Try
                m_oStream.Close()
            Catch ex As Exception
            End Try
            m_oStream = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Reads the next line without its line break. Returns False at the end of the file or when
    ''' the file is not open; szLine is then left as it was.
    ''' </summary>
    Public Function ReadLine(ByRef szLine As String) As Boolean
        If m_oStream Is Nothing Then Return False
        Dim oBytes As New List(Of Byte)
        Dim iByte As Integer = m_oStream.ReadByte()
        If iByte < 0 Then Return False
        Do Until iByte < 0 OrElse iByte = &HA
            oBytes.Add(CByte(iByte))
            iByte = m_oStream.ReadByte()
        Loop
        If oBytes.Count > 0 AndAlso oBytes(oBytes.Count - 1) = &HD Then oBytes.RemoveAt(oBytes.Count - 1)
        szLine = m_oANSIEncoding.GetString(oBytes.ToArray())
        m_lReadLinePos = m_oStream.Position
        Return True
    End Function

    ''' <summary>
    ''' Writes szLine and CR LF at the current position; Nothing writes an empty line. Returns
    ''' False when the file is not open or the write fails.
    ''' </summary>
    Public Function WriteLine(ByVal szLine As String) As Boolean
        If m_oStream Is Nothing Then Return False
        Try
            Dim bLine As Byte() = m_oANSIEncoding.GetBytes(szLine & vbCrLf)
            m_oStream.Write(bLine, 0, bLine.Length)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Closes the file and moves it to szNewPath, replacing a file there when bIsOverwrite is
    ''' True. FullPath then names the new path. Returns False when the move fails.
    ''' </summary>
    Public Function Rename(ByVal szNewPath As String, ByVal bIsOverwrite As Boolean) As Boolean
        CloseFile()
        Try
            szNewPath = Path.GetFullPath(szNewPath)
            If bIsOverwrite AndAlso File.Exists(szNewPath) Then File.Delete(szNewPath)
            File.Move(m_szFullPath, szNewPath)
            m_szFullPath = szNewPath
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

End Class
