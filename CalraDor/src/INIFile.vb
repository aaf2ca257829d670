' Reads and rewrites INI-style text through a TextFile wrapper, with bracketed section headers and
' "key = value" lines. Lookups open the file and call FindSection, which resumes from a cached
' section position unless the watcher or a write has flagged the file as changed. They then scan
' key lines up to the next header and close the file. SetKeyValue, DeleteKey and DeleteSection
' copy the file line by line into a temp file from CreateTempFile, trimming lines and collapsing
' blank runs, then rename it over the original on success or delete it on failure. Values carry
' \\, \n and \t escapes, and the shared version settings steer the directory search in
' FindINIFile.
Option Strict On
Option Explicit On

Imports System.Text
Imports System.IO
Imports System.Collections.Specialized

<DebuggerNonUserCode()> _
Friend Class INIFile

    ''' <summary>
    ''' Every public member opens this file itself and closes it before returning, so no handle
    ''' stays open between calls.
    ''' </summary>
    Private m_oTextFile As TextFile
    ''' <summary>
    ''' Created only on Win32NT and enabled only when the path contains a backslash. Its handlers do
    ''' nothing but raise m_bIsFileChanged.
    ''' </summary>
    Private WithEvents m_oFileWatcher As FileSystemWatcher
    ''' <summary>
    ''' Starts True so the first FindSection scans from the start of the file. Watcher events and
    ''' each successful rename set it again, and FindSection clears it once it has reset the cached
    ''' position.
    ''' </summary>
    Private m_bIsFileChanged As Boolean
    ''' <summary>
    ''' The last section FindSection matched. GetKeyValue, SetKeyValue, DeleteKey and DeleteSection
    ''' fall back to it when given a blank or Nothing section name.
    ''' </summary>
    Private m_szSectionName As String
    ''' <summary>
    ''' The ReadLinePos value taken just after the last matched header was read. FindSection resumes
    ''' its search from here.
    ''' </summary>
    Private m_lSectionPos As Long

    ''' <summary>
    ''' Shared by all instances, these three settings make FindINIFile also require this key in this
    ''' section to parse as a number no lower than m_dblFindVersion. A version of 0 or less, or a
    ''' blank name, turns that check off.
    ''' </summary>
    Private Shared m_szVersionSection As String = "General"
    Private Shared m_szVersionKey As String = "Version"
    Private Shared m_dblFindVersion As Double = 1

    ''' <summary>
    ''' All four watcher handlers compare the event path with this file's path and only set the
    ''' flag. The cached section position is dropped lazily, on the next FindSection.
    ''' </summary>
    Private Sub m_oFileWatcher_Changed(ByVal sender As Object, ByVal e As System.IO.FileSystemEventArgs) Handles m_oFileWatcher.Changed
        If (Not (m_oTextFile Is Nothing)) AndAlso (e.FullPath = m_oTextFile.FullPath) Then
            m_bIsFileChanged = True
        End If
    End Sub

    Private Sub m_oFileWatcher_Created(ByVal sender As Object, ByVal e As System.IO.FileSystemEventArgs) Handles m_oFileWatcher.Created
        If (Not (m_oTextFile Is Nothing)) AndAlso (e.FullPath = m_oTextFile.FullPath) Then
            m_bIsFileChanged = True
        End If
    End Sub

    Private Sub m_oFileWatcher_Deleted(ByVal sender As Object, ByVal e As System.IO.FileSystemEventArgs) Handles m_oFileWatcher.Deleted
        If (Not (m_oTextFile Is Nothing)) AndAlso (e.FullPath = m_oTextFile.FullPath) Then
            m_bIsFileChanged = True
        End If
    End Sub

    ''' <summary>
    ''' For a rename, e.FullPath is the new name, so the flag is raised when some other file is
    ''' renamed to this file's name.
    ''' </summary>
    Private Sub m_oFileWatcher_Renamed(ByVal sender As Object, ByVal e As System.IO.RenamedEventArgs) Handles m_oFileWatcher.Renamed
        If (Not (m_oTextFile Is Nothing)) AndAlso (e.FullPath = m_oTextFile.FullPath) Then
            m_bIsFileChanged = True
        End If
    End Sub

    ''' <summary>
    ''' Builds through the path-only constructor, then optionally swaps the TextFile encoding via
    ''' SetANSIEncodingToINIDefault.
    ''' </summary>
    Public Sub New(ByVal szFilePath As String, _
                                      ByVal bIsINIDefaultANSIEncoding As Boolean)
        Me.New(szFilePath)
        If bIsINIDefaultANSIEncoding Then SetANSIEncodingToINIDefault()
    End Sub

    ''' <summary>
    ''' The encoding is set after construction and is simply handed to the TextFile.
    ''' </summary>
    Public Sub New(ByVal szFilePath As String, ByVal oANSIEncoding As System.Text.Encoding)
        Me.New(szFilePath)
        Me.ANSIEncoding = oANSIEncoding
    End Sub

    ''' <summary>
    ''' Opens nothing: it only sets the cache state and wraps the path. Files are opened per call by
    ''' the other methods.
    ''' </summary>
    Public Sub New(ByVal szFilePath As String)
        Dim iPos As Integer

        m_szSectionName = Nothing
        m_lSectionPos = 0
        m_bIsFileChanged = True
        m_oTextFile = New TextFile(szFilePath)
        ' The watcher path and filter split at the last backslash. For "C:\cfg\app.ini", iPos is
        ' 7, Path becomes "C:\cfg" and Filter becomes "app.ini".
        iPos = InStrRev(szFilePath, "\")
        If Environment.OSVersion.Platform = PlatformID.Win32NT Then
            m_oFileWatcher = New FileSystemWatcher
            With m_oFileWatcher
                If iPos > 0 Then
                    .Path = Left(szFilePath, iPos - 1)
                    If iPos < szFilePath.Length Then
                        .Filter = Mid(szFilePath, iPos + 1)
                    Else
                        .Filter = "*.*"
                    End If
                    .EnableRaisingEvents = True
                Else
                    ' With no backslash there is no folder to watch. Only this object's own writes
                    ' will then mark the file as changed.
                    .EnableRaisingEvents = False
                End If
            End With

        Else
            ' Off Win32NT no watcher exists, so the WithEvents handlers never run and only this
            ' object's writes invalidate the cache.
            m_oFileWatcher = Nothing
        End If
    End Sub

    Public ReadOnly Property FullPath() As String
        Get
            Return m_oTextFile.FullPath
        End Get
    End Property

    ''' <summary>
    ''' A header is a "[" preceded only by whitespace and followed later by "]" with at least one
    ''' character between them. Text after "]" is ignored. For "  [ Main ] ;x", the "[" is at 3, the
    ''' name runs from 4 up to the "]" at 10, and trimming gives "Main". szSectionName is assigned
    ''' only when the result is True.
    ''' </summary>
    Private Function IsSectionName(ByRef szLine As String, _
                                    ByRef szSectionName As String) As Boolean
        Dim bIsSectionName As Boolean, iPos1 As Integer, iPos2 As Integer

        bIsSectionName = False
        iPos1 = InStr(szLine, "[")
        ' Any non-blank text before "[" (as in "key=[x]") means the line is not a header.
        If iPos1 > 1 Then
            If LTrim(Left(szLine, iPos1 - 1)).Length > 0 Then iPos1 = 0
        End If
        If iPos1 > 0 Then
            iPos1 = iPos1 + 1
            iPos2 = InStr(iPos1, szLine, "]")
            ' "[]" leaves iPos2 equal to iPos1 and is rejected, so an empty header never counts as
            ' a section.
            If iPos2 > iPos1 Then
                szSectionName = Trim(Mid(szLine, iPos1, iPos2 - iPos1))
                bIsSectionName = True
            End If
        End If
        IsSectionName = bIsSectionName
    End Function

    ''' <summary>
    ''' Requires the file to be open already. The search runs forward from the cached position to
    ''' the end of the file and, if that fails, wraps to the start and stops once reading passes the
    ''' cached position. Names compare case-insensitively. On success the file is left just past the
    ''' header, so the caller's next ReadLine returns the section body. On failure the cache and
    ''' m_szSectionName are unchanged.
    ''' </summary>
    Private Function FindSection(ByVal szSectionName As String) As Boolean
        Dim szLine As String = Nothing, szNewSectionName As String = Nothing
        Dim bIsFound As Boolean = False

        If m_oTextFile.IsOpenFile Then
            ' After an outside change or a rewrite, the cached position may point into different
            ' content, so the scan restarts at 0.
            If m_bIsFileChanged Then
                m_lSectionPos = 0
                m_bIsFileChanged = False
            End If
            m_oTextFile.Position = m_lSectionPos
            Do While m_oTextFile.ReadLine(szLine)
                If IsSectionName(szLine, szNewSectionName) AndAlso _
                    StrComp(szNewSectionName, szSectionName, CompareMethod.Text) = 0 Then
                    m_lSectionPos = m_oTextFile.ReadLinePos
                    m_szSectionName = szSectionName
                    bIsFound = True
                    Exit Do
                End If
            Loop

            ' A cached position of 0 means the forward pass already covered the whole file, so no
            ' second pass is needed.
            If bIsFound = False AndAlso m_lSectionPos <> 0 Then
                m_oTextFile.Position = 0
                Do
                    If m_oTextFile.ReadLine(szLine) = False OrElse _
                        m_oTextFile.ReadLinePos > m_lSectionPos Then
                        Exit Do
                    End If
                    If IsSectionName(szLine, szNewSectionName) AndAlso _
                        StrComp(szNewSectionName, szSectionName, CompareMethod.Text) = 0 Then
                        m_lSectionPos = m_oTextFile.ReadLinePos
                        m_szSectionName = szSectionName
                        bIsFound = True
                        Exit Do
                    End If
                Loop
            End If
        End If
        FindSection = bIsFound
    End Function

    ''' <summary>
    ''' Returns True and sets szValue when the key is found in the section. Otherwise szValue gets
    ''' szDefault. Matching is case-insensitive. Every occurrence of the key in the section is
    ''' concatenated in file order, which rejoins the word-wrapped lines SetKeyValue writes.
    ''' Unescaping happens only after joining, so an escape split across two lines still decodes.
    ''' </summary>
    Public Function GetKeyValue(ByVal szKeyName As String, _
                                    ByRef szValue As String, _
                                    Optional ByVal szDefault As String = Nothing, _
                                    Optional ByVal szSectionName As String = Nothing) As Boolean
        Dim iPos As Integer, iPos1 As Integer, iPos2 As Integer
        Dim szLine As String = Nothing, szNewSectionName As String = Nothing, szNewValue As String
        Dim szExtValue As New StringBuilder
        Dim bIsFound As Boolean = False

        If m_oTextFile.OpenFile(True) Then
            ' Trim turns Nothing into an empty string, so an omitted section name falls through to
            ' the cached one.
            szSectionName = Trim(szSectionName)
            If szSectionName Is Nothing OrElse szSectionName.Length = 0 Then
                szSectionName = m_szSectionName
            End If
            If FindSection(szSectionName) Then
                Do While m_oTextFile.ReadLine(szLine)
                    ' Reaching the next header ends the section. Keys beyond it belong elsewhere.
                    If IsSectionName(szLine, szNewSectionName) Then
                        Exit Do
                    End If
                    iPos = InStr(szLine, "=")
                    ' A ";" or "'" before the "=" makes the line a comment. One after the "="
                    ' stays part of the value, so "a = b ; c" yields "b ; c".
                    If iPos > 0 Then
                        iPos1 = InStr(szLine, ";")
                        If iPos1 > 0 AndAlso iPos1 < iPos Then
                            iPos = 0
                        Else
                            iPos1 = InStr(szLine, "'")
                            If iPos1 > 0 AndAlso iPos1 < iPos Then iPos = 0
                        End If
                    End If
                    If iPos > 0 AndAlso StrComp(Trim(Left(szLine, iPos - 1)), szKeyName, CompareMethod.Text) = 0 Then
                        szNewValue = Trim$(Mid(szLine, iPos + 1))
                        iPos1 = InStr(1, szNewValue, """")
                        ' A value starting with a quote runs to the first quote not followed by
                        ' another. Doubled quotes inside become single ones, and text after the
                        ' closing quote is dropped. For "say ""hi"" " ;c the quote pairs at 6-7
                        ' and 10-11 are skipped, the closer is at 13, and the result is say "hi"
                        ' with its trailing space kept.
                        If iPos1 = 1 Then
                            Do
                                ' With no closing quote, InStr returns 0, the loop ends, and the
                                ' value keeps its leading quote.
                                iPos2 = InStr(iPos1 + 1, szNewValue, """")
                                If iPos2 > iPos1 Then
                                    If iPos2 < szNewValue.Length AndAlso Mid(szNewValue, iPos2 + 1, 1) = """" Then
                                        iPos1 = iPos2 + 1
                                    Else
                                        szNewValue = Mid(szNewValue, 2, iPos2 - 2).Replace("""""", """")
                                        Exit Do
                                    End If
                                End If
                            Loop While iPos2 <> 0
                        End If
                        szExtValue.Append(szNewValue)
                        bIsFound = True
                    End If
                Loop
                If bIsFound Then
                    ' Escaped backslashes are parked as Chr(0) first so that "\\n" decodes to a
                    ' literal backslash followed by n rather than a line break. "a\\nb" becomes
                    ' a\nb.
                    szExtValue.Replace("\\", Chr(0))
                    szExtValue.Replace("\n", vbNewLine)
                    szExtValue.Replace("\t", vbTab)
                    szExtValue.Replace(Chr(0), "\")
                    szValue = szExtValue.ToString
                End If
            End If
            m_oTextFile.CloseFile()
        End If

        ' Also reached when the file fails to open or the section is missing.
        If bIsFound = False Then szValue = szDefault
        GetKeyValue = bIsFound
    End Function

    ''' <summary>
    ''' Writes the escaped value at the first existing occurrence of the key in the target section
    ''' and drops every later occurrence there. With no such key, the line goes after the section's
    ''' last line, before the next header. With no such section, a blank line, the header and the
    ''' key are appended at the end of the file. The original is replaced only after the temp copy
    ''' has been written in full.
    ''' </summary>
    Public Function SetKeyValue(ByVal szKeyName As String, _
                                    ByRef szValue As String, _
                                    Optional ByVal szSectionName As String = Nothing, _
                                    Optional ByVal iWordWrap As Integer = 0) As Boolean
        Dim szLine As String = Nothing
        Dim bIsEmpty As Boolean, bIsEmptyLine As Boolean, bIsKey As Boolean, _
            bIsKeyWritten As Boolean, _
            bIsTargetSection As Boolean, _
            bIsSectionFound As Boolean, _
            bIsWriteKey As Boolean, _
            bIsNotEOF As Boolean
        Dim szNewSectionName As String = Nothing
        Dim oTempFile As TextFile = Nothing
        Dim szExtValue As New StringBuilder
        Dim szNewKeyName As String, szNewValue As String, szExtNewValue As String
        Dim iPos As Integer, iNewPos As Integer
        Dim bSuccess As Boolean = False

        ' This is the inverse of GetKeyValue's decoding. Backslashes are parked as Chr(0) so the
        ' ones that \n and \t introduce are not doubled. "C:\a" plus a newline becomes "C:\\a\n".
        szExtValue.Append(szValue)
        szExtValue.Replace("\", Chr(0))
        szExtValue.Replace(vbNewLine, "\n")
        szExtValue.Replace(vbTab, "\t")
        szExtValue.Replace(Chr(0), "\\")
        szExtNewValue = szExtValue.ToString

        With m_oTextFile
            If .IsFileExist Then
                If .OpenFile(False) Then
                    oTempFile = m_oTextFile.CreateTempFile
                End If
            Else
                ' A missing file is created as ANSI, so the first SetKeyValue on a new path still
                ' succeeds.
                If .CreateFile(TextFile.iTXTFileTypeConstants.TXT_FILETYPE_ANSI) Then
                    oTempFile = m_oTextFile.CreateTempFile
                End If
            End If
        End With
        If Not (oTempFile Is Nothing) Then
            szSectionName = Trim$(szSectionName)
            If szSectionName Is Nothing OrElse szSectionName.Length = 0 Then szSectionName = m_szSectionName
            bIsSectionFound = False
            bIsTargetSection = False
            bIsEmpty = True
            bIsKeyWritten = False
            bIsNotEOF = True
            ' One extra pass runs when ReadLine reports end of file, so a key or section that is
            ' still pending can be appended there.
            Do While bIsNotEOF
                bIsKey = True
                bIsWriteKey = False

                bIsNotEOF = m_oTextFile.ReadLine(szLine)
                If bIsNotEOF Then
                    ' Every copied line is trimmed, so any indentation is lost when the file is
                    ' rewritten.
                    szLine = Trim$(szLine)
                    If IsSectionName(szLine, szNewSectionName) Then
                        If StrComp(szSectionName, szNewSectionName, CompareMethod.Text) = 0 Then
                            bIsTargetSection = True
                            bIsSectionFound = True
                        Else
                            ' Leaving the target section without having written the key means it
                            ' was absent, so it is written before this header is copied.
                            If bIsTargetSection AndAlso Not bIsKeyWritten Then bIsWriteKey = True
                            bIsTargetSection = False
                        End If
                        ' A blank line is queued before every header except the first content in
                        ' the file.
                        If Not bIsEmpty Then bIsEmptyLine = True
                    End If
                    If bIsTargetSection Then
                        iPos = InStr(1, szLine, "=")
                        If iPos > 0 Then
                            szNewKeyName = Trim$(Left$(szLine, iPos - 1))
                            If StrComp(szNewKeyName, szKeyName, CompareMethod.Text) = 0 Then
                                ' The file's existing spelling is kept. Setting "name" where the
                                ' file has "Name" writes "Name = ...".
                                If szKeyName <> szNewKeyName Then szKeyName = szNewKeyName
                                If bIsKeyWritten = False Then bIsWriteKey = True
                                bIsKey = False
                            End If
                        End If
                    End If
                Else
                    If bIsKeyWritten = False Then bIsWriteKey = True
                    bIsKey = False
                End If
                If bIsWriteKey Then
                    If bIsSectionFound = False Then
                        ' bSuccess still holds the result of the latest write. When the section
                        ' was found, its copied header set it True, so the check below only fails
                        ' on a real write error.
                        If bIsEmpty = False Then bSuccess = oTempFile.WriteLine(Nothing)
                        bSuccess = oTempFile.WriteLine("[" & szSectionName & "]")
                    End If
                    If bSuccess Then
                        If iWordWrap = 0 Then
                            ' A value with leading or trailing whitespace is quoted, with inner
                            ' quotes doubled, so GetKeyValue's trim does not strip that
                            ' whitespace.
                            If Trim(szExtNewValue).Length <> szExtNewValue.Length Then
                                bSuccess = oTempFile.WriteLine(szKeyName & " = """ & szExtNewValue.Replace("""", """""") & """")
                            Else
                                bSuccess = oTempFile.WriteLine(szKeyName & " = " & szExtNewValue)
                            End If
                        Else
                            ' A positive iWordWrap splits the escaped value into chunks of that
                            ' length, each on its own "key = chunk" line. "abcdefg" with 3 gives
                            ' abc, def and g, and each chunk is quoted on its own if needed.
                            For iNewPos = 1 To szExtNewValue.Length Step iWordWrap
                                szNewValue = Mid(szExtNewValue, iNewPos, iWordWrap)
                                If Trim(szNewValue).Length <> szNewValue.Length Then
                                    bSuccess = oTempFile.WriteLine(szKeyName & " = """ & szNewValue.Replace("""", """""") & """")
                                Else
                                    bSuccess = oTempFile.WriteLine(szKeyName & " = " & szNewValue)
                                End If
                                If bSuccess = False Then Exit For
                            Next
                        End If
                        If bSuccess Then
                            bIsKeyWritten = True
                        End If
                    End If
                End If

                ' Non-key lines are copied. Leading blank lines are dropped, runs of blanks
                ' collapse to one, and blank lines at the end of the file are never written.
                If bIsKey Then
                    If szLine.Length = 0 Then
                        If bIsEmptyLine = False AndAlso bIsEmpty = False Then bIsEmptyLine = True
                    Else
                        bIsEmpty = False
                        If bIsEmptyLine Then
                            bSuccess = oTempFile.WriteLine(Nothing)
                            bIsEmptyLine = False
                            If bSuccess = False Then Exit Do
                        End If
                        bSuccess = oTempFile.WriteLine(szLine)
                        If bSuccess = False Then Exit Do
                    End If
                End If
            Loop
            ' Both files must be closed before the rename. The changed flag then forces
            ' FindSection to rescan, because offsets in the rewritten file may have moved.
            oTempFile.CloseFile()
            m_oTextFile.CloseFile()
            If bSuccess Then
                bSuccess = oTempFile.Rename(m_oTextFile.FullPath, True)
                m_bIsFileChanged = True
            Else
                Try
                    ' The temp file is discarded on failure, leaving the original untouched.
                    ' Delete errors are ignored.
                    File.Delete(oTempFile.FullPath)
                Catch ex As Exception
                End Try
            End If
        Else
            m_oTextFile.CloseFile()
        End If

        SetKeyValue = bSuccess
    End Function

    ''' <summary>
    ''' Rewrites the file through a temp copy, dropping every line in the target section whose key
    ''' matches case-insensitively. It returns True whenever the copy and rename succeed, even if
    ''' nothing matched. A file with no non-blank lines never sets bSuccess, so it returns False.
    ''' </summary>
    Public Function DeleteKey(ByVal szKeyName As String, _
                                Optional ByVal szSectionName As String = Nothing) As Boolean
        Dim szLine As String = Nothing
        Dim bIsEmpty As Boolean, bIsEmptyLine As Boolean, bIsKey As Boolean, _
                bIsNotEOF As Boolean, _
                bIsTargetSection As Boolean
        Dim szNewSectionName As String = Nothing
        Dim oTempFile As TextFile = Nothing
        Dim iPos As Integer

        Dim bSuccess As Boolean = False

        If m_oTextFile.OpenFile(False) Then oTempFile = m_oTextFile.CreateTempFile
        If Not (oTempFile Is Nothing) Then
            szSectionName = Trim(szSectionName)
            If szSectionName Is Nothing OrElse szSectionName.Length = 0 Then szSectionName = m_szSectionName
            bIsTargetSection = False
            bIsEmpty = True
            bIsNotEOF = True
            Do While bIsNotEOF
                bIsKey = True

                bIsNotEOF = m_oTextFile.ReadLine(szLine)
                If bIsNotEOF Then
                    szLine = Trim(szLine)
                    If IsSectionName(szLine, szNewSectionName) Then
                        If StrComp(szSectionName, szNewSectionName, CompareMethod.Text) = 0 Then
                            bIsTargetSection = True
                        Else
                            bIsTargetSection = False
                        End If
                        If bIsEmpty = False Then bIsEmptyLine = True
                    End If
                    If bIsTargetSection Then
                        iPos = InStr(1, szLine, "=")
                        If iPos > 0 AndAlso StrComp(Trim(Left(szLine, iPos - 1)), szKeyName, CompareMethod.Text) = 0 Then
                            bIsKey = False
                        End If
                    End If
                Else
                    bIsKey = False
                End If
                If bIsKey Then
                    If szLine.Length = 0 Then
                        If bIsEmptyLine = False AndAlso bIsEmpty = False Then bIsEmptyLine = True
                    Else
                        bIsEmpty = False
                        If bIsEmptyLine Then
                            bSuccess = oTempFile.WriteLine(Nothing)
                            bIsEmptyLine = False
                            If bSuccess = False Then Exit Do
                        End If
                        bSuccess = oTempFile.WriteLine(szLine)
                        If bSuccess = False Then Exit Do
                    End If
                End If
            Loop
            oTempFile.CloseFile()
            m_oTextFile.CloseFile()
            If bSuccess Then
                bSuccess = oTempFile.Rename(m_oTextFile.FullPath, True)
                m_bIsFileChanged = True
            Else
                Try
                    File.Delete(oTempFile.FullPath)
                Catch ex As Exception
                End Try
            End If
        Else
            m_oTextFile.CloseFile()
        End If

        DeleteKey = bSuccess
    End Function

    ''' <summary>
    ''' Copies everything except each header matching the name and the lines under it until the next
    ''' header. Repeated sections with that name are all removed.
    ''' </summary>
    Public Function DeleteSection(ByVal szSectionName As String) As Boolean
        Dim szLine As String = Nothing
        Dim bIsEmpty As Boolean, bIsEmptyLine As Boolean, bIsNotEOF As Boolean, _
                bIsTargetSection As Boolean
        Dim szNewSectionName As String = Nothing
        Dim oTempFile As TextFile = Nothing
        Dim bIsKey As Boolean

        Dim bSuccess As Boolean = False

        If m_oTextFile.OpenFile(False) Then oTempFile = m_oTextFile.CreateTempFile
        If Not (oTempFile Is Nothing) Then
            szSectionName = Trim(szSectionName)
            If szSectionName Is Nothing OrElse szSectionName.Length = 0 Then szSectionName = m_szSectionName
            bIsTargetSection = False
            bIsEmpty = True
            bIsNotEOF = True
            ' Starts True, unlike DeleteKey, so deleting the only section still renames an empty
            ' file over the original.
            bSuccess = True
            Do While bIsNotEOF
                bIsNotEOF = m_oTextFile.ReadLine(szLine)
                If bIsNotEOF Then
                    szLine = Trim(szLine)
                    If IsSectionName(szLine, szNewSectionName) Then
                        If StrComp(szSectionName, szNewSectionName, CompareMethod.Text) = 0 Then
                            bIsTargetSection = True
                        Else
                            bIsTargetSection = False
                        End If
                        If bIsEmpty = False Then bIsEmptyLine = True
                    End If
                    bIsKey = Not bIsTargetSection
                Else
                    bIsKey = False
                End If
                If bIsKey Then
                    If szLine.Length = 0 Then
                        If bIsEmptyLine = False AndAlso bIsEmpty = False Then bIsEmptyLine = True
                    Else
                        bIsEmpty = False
                        If bIsEmptyLine Then
                            bSuccess = oTempFile.WriteLine(Nothing)
                            bIsEmptyLine = False
                            If bSuccess = False Then Exit Do
                        End If
                        bSuccess = oTempFile.WriteLine(szLine)
                        If bSuccess = False Then Exit Do
                    End If
                End If
            Loop
            oTempFile.CloseFile()
            m_oTextFile.CloseFile()
            If bSuccess Then
                bSuccess = oTempFile.Rename(m_oTextFile.FullPath, True)
                m_bIsFileChanged = True
            Else
                Try
                    File.Delete(oTempFile.FullPath)
                Catch ex As Exception
                End Try
            End If
        Else
            m_oTextFile.CloseFile()
        End If

        Return bSuccess
    End Function

    ''' <summary>
    ''' Collects every header name in file order, duplicates included, reusing or creating the
    ''' collection. Returns True only when at least one header exists.
    ''' </summary>
    Public Function EnumSectionNames(ByRef oSectionNames As StringCollection) As Boolean
        Dim szLine As String = Nothing, szNewSectionName As String = Nothing
        Dim bSuccess As Boolean = False

        If oSectionNames Is Nothing Then
            oSectionNames = New StringCollection
        Else
            oSectionNames.Clear()
        End If
        If m_oTextFile.OpenFile(False) Then
            Do While m_oTextFile.ReadLine(szLine)
                If IsSectionName(szLine, szNewSectionName) Then
                    oSectionNames.Add(szNewSectionName)
                End If
            Loop
            If oSectionNames.Count > 0 Then bSuccess = True
            m_oTextFile.CloseFile()
        End If

        Return bSuccess
    End Function

    ''' <summary>
    ''' Fills oKeyNames and oKeyValues as parallel lists, index for index. Repeated keys merge into
    ''' one entry whose value is the concatenation, then unescaped as in GetKeyValue.
    ''' StringDictionary keys are case-insensitive, so "Name" and "name" merge under the first
    ''' spelling seen. Returns False when the section has no wanted keys or an error occurs. The
    ''' section name is passed straight to FindSection, without falling back to the cached one.
    ''' </summary>
    Public Function EnumSectionKeys(ByRef szSectionName As String, _
                                    ByRef oKeyNames As StringCollection, _
                                    ByRef oKeyValues As StringCollection, _
                                    Optional ByVal szKeyPrefix As String = Nothing) As Boolean
        Dim bSuccess As Boolean = False
        Dim bEnumCertainKeys As Boolean, bIsWanted As Boolean
        Dim iPos As Integer, iPos1 As Integer, iPos2 As Integer, iCount As Integer
        Dim szLine As String = Nothing, szNewSectionName As String = Nothing, _
                                szNewKeyName As String = Nothing, szNewValue As String = Nothing
        Dim szExtValue As New StringBuilder
        Dim oNewValues As New StringDictionary

        If oKeyNames Is Nothing Then
            oKeyNames = New StringCollection
        Else
            oKeyNames.Clear()
        End If
        If oKeyValues Is Nothing Then
            oKeyValues = New StringCollection
        Else
            oKeyValues.Clear()
        End If
        ' Trim turns an omitted prefix into an empty string, which disables filtering.
        szKeyPrefix = Trim(szKeyPrefix)
        If szKeyPrefix.Length > 0 Then
            bEnumCertainKeys = True
        Else
            bEnumCertainKeys = False
        End If

        If m_oTextFile.OpenFile(False) AndAlso FindSection(szSectionName) Then
            szLine = Nothing
            szNewSectionName = Nothing
            Do While m_oTextFile.ReadLine(szLine)
                If IsSectionName(szLine, szNewSectionName) Then
                    Exit Do
                End If
                iPos = InStr(szLine, "=")
                If iPos > 0 Then
                    iPos1 = InStr(szLine, ";")
                    If iPos1 > 0 AndAlso iPos1 < iPos Then
                        iPos = 0
                    Else
                        iPos1 = InStr(szLine, "'")
                        If iPos1 > 0 AndAlso iPos1 < iPos Then iPos = 0
                    End If
                End If
                If iPos > 0 Then
                    szNewKeyName = Trim$(Left$(szLine, iPos - 1))
                    szNewValue = Trim$(Mid(szLine, iPos + 1))
                    iPos1 = InStr(1, szNewValue, """")
                    If iPos1 = 1 Then
                        Do
                            iPos2 = InStr(iPos1 + 1, szNewValue, """")
                            If iPos2 > iPos1 Then
                                If iPos2 < szNewValue.Length AndAlso Mid(szNewValue, iPos2 + 1, 1) = """" Then
                                    iPos1 = iPos2 + 1
                                Else
                                    szNewValue = Mid(szNewValue, 2, iPos2 - 2).Replace("""""", """")
                                    Exit Do
                                End If
                            End If
                        Loop While iPos2 <> 0
                    End If
                    bIsWanted = True
                    If bEnumCertainKeys = True Then
                        ' A key is wanted only if it starts with the prefix, ignoring case.
                        ' "ItemA" matches the prefix "item", but "MyItem" does not.
                        If InStr(szNewKeyName, szKeyPrefix, CompareMethod.Text) <> 1 Then
                            bIsWanted = False
                        End If
                    End If
                    If bIsWanted Then
                        Try
                            If oNewValues.ContainsKey(szNewKeyName) Then
                                oNewValues(szNewKeyName) &= szNewValue
                            Else
                                oNewValues.Add(szNewKeyName, szNewValue)
                                oKeyNames.Add(szNewKeyName)
                            End If
                            bSuccess = True
                        Catch ex As Exception
                            bSuccess = False
                            Exit Do
                        End Try
                    End If
                End If
            Loop

            If bSuccess Then
                For iCount = 0 To oKeyNames.Count - 1
                    ' The builder is reused, so it is emptied before each key's value is decoded.
                    If szExtValue.Length > 0 Then szExtValue.Remove(0, szExtValue.Length)
                    With oNewValues
                        szExtValue.Append(.Item(oKeyNames.Item(iCount)))
                        szExtValue.Replace("\\", Chr(0))
                        szExtValue.Replace("\n", vbNewLine)
                        szExtValue.Replace("\t", vbTab)
                        szExtValue.Replace(Chr(0), "\")
                        oKeyValues.Add(szExtValue.ToString)
                    End With
                Next
            End If
            m_oTextFile.CloseFile()
        End If

        EnumSectionKeys = bSuccess
    End Function

    ''' <summary>
    ''' Changes the shared criteria for every later FindINIFile call.
    ''' </summary>
    Public Shared Sub SetFindVersion(ByVal dblVersion As Double, _
                                        ByVal szVersionKey As String, _
                                        ByVal szVersionSection As String)
        m_szVersionSection = Trim$(szVersionSection)
        m_szVersionKey = Trim$(szVersionKey)
        m_dblFindVersion = dblVersion
    End Sub

    ''' <summary>
    ''' Changes only the minimum version, keeping the section and key names.
    ''' </summary>
    Public Shared Sub SetFindVersion(ByVal dblVersion As Double)
        m_dblFindVersion = dblVersion
    End Sub

    ''' <summary>
    ''' Same search as the overload below, without switching the encoding to the INI default.
    ''' </summary>
    Public Shared Function FindINIFile(ByVal szDirPath As String, _
                                ByVal szFindKey As String, _
                                ByVal szFindValue As String, _
                                ByVal szSection As String, _
                                Optional ByVal szSubName As String = "ini,inf", _
                                Optional ByVal szDelimiter As String = ",") As INIFile
        Return FindINIFile(False, szDirPath, szFindKey, szFindValue, szSection, szSubName, szDelimiter)
    End Function

    ''' <summary>
    ''' Returns a fresh INIFile for the first file, in enumeration order, whose key in the given
    ''' section matches, or Nothing. Any blank argument also gives Nothing. The extension list is
    ''' always split on commas, while szDelimiter applies only to splitting the stored value. Errors
    ''' while listing files are swallowed, keeping the names gathered so far.
    ''' </summary>
    Public Shared Function FindINIFile(ByVal bIsINIDefaultANSIEncoding As Boolean, _
                                ByVal szDirPath As String, _
                                ByVal szFindKey As String, _
                                ByVal szFindValue As String, _
                                ByVal szSection As String, _
                                Optional ByVal szSubName As String = "ini,inf", _
                                Optional ByVal szDelimiter As String = ",") As INIFile
        Dim oFileNames As New StringCollection
        Dim iCount As Integer
        Dim szTypes() As String, szFilePath As String
        Dim szValue As String = Nothing
        Dim iPos, iPos1, iPos2 As Integer
        Dim oINIFile As INIFile
        Dim bIsFound As Boolean
        Dim oReturnFile As INIFile = Nothing

        szDirPath = Trim(szDirPath)
        szFindKey = Trim(szFindKey)
        szFindValue = Trim(szFindValue)
        szSection = Trim(szSection)
        szSubName = Trim(szSubName)
        If szDirPath.Length > 0 AndAlso _
            szFindKey.Length > 0 AndAlso _
            szFindValue.Length > 0 AndAlso _
            szSection.Length > 0 AndAlso _
            szSubName.Length > 0 Then
            If Right(szDirPath, 1) <> "\" Then
                szDirPath &= "\"
            End If
            szTypes = Split(szSubName, ",")
            Try
                For iCount = 0 To szTypes.Length - 1
                    szFilePath = Dir(szDirPath & "*." & Trim(szTypes(iCount)), vbNormal)
                    Do While Not (szFilePath Is Nothing OrElse szFilePath.Length = 0)
                        oFileNames.Add(szDirPath & szFilePath)
                        szFilePath = Dir()
                    Loop
                Next
            Catch ex As Exception
            End Try
            szFilePath = Nothing
            For iCount = 0 To oFileNames.Count - 1
                szFilePath = oFileNames(iCount)
                oINIFile = New INIFile(szFilePath, bIsINIDefaultANSIEncoding)
                ' Each candidate is a throwaway probe, so its watcher is disposed at once.
                If Not (oINIFile.m_oFileWatcher Is Nothing) Then
                    oINIFile.m_oFileWatcher.Dispose()
                    oINIFile.m_oFileWatcher = Nothing
                End If
                If oINIFile.GetKeyValue(szFindKey, szValue, Nothing, szSection) Then
                    ' The whole value matches ignoring case. Failing that, szFindValue must equal
                    ' one trimmed, delimited item, compared case-sensitively. For "a, b ,c" and
                    ' "b", the hit is at 4, the previous "," is at 2, so the item starts at 3, and
                    ' the next "," is at 6, giving " b ", which trims to "b". After the first hit,
                    ' the loop steps item by item through the rest of the value.
                    bIsFound = (StrComp(szFindValue, szValue, CompareMethod.Text) = 0)
                    If bIsFound = False Then
                        iPos2 = InStr(szValue, szFindValue)
                        Do While iPos2 > 0
                            If iPos2 = 1 Then
                                iPos = 1
                            Else
                                iPos = InStrRev(szValue, szDelimiter, iPos2 - 1)
                                If iPos > 0 Then iPos += 1
                            End If
                            iPos1 = InStr(iPos2, szValue, szDelimiter)
                            iPos2 = iPos1
                            If iPos1 = 0 Then
                                iPos1 = szValue.Length + 1
                            Else
                                iPos2 += 1
                            End If
                            If iPos > 0 AndAlso _
                                StrComp(Trim$(Mid(szValue, iPos, iPos1 - iPos)), _
                                            szFindValue) = 0 Then
                                bIsFound = True
                                Exit Do
                            End If
                        Loop
                    End If
                    If bIsFound Then
                        ' With the version check on, a match counts only if the version key parses
                        ' with CDbl, which follows the current culture, to at least
                        ' m_dblFindVersion. Parse errors count as a mismatch and the search moves
                        ' on.
                        If m_dblFindVersion > 0 AndAlso _
                            m_szVersionSection.Length > 0 AndAlso _
                            m_szVersionKey.Length > 0 Then
                            bIsFound = False
                            If oINIFile.GetKeyValue(m_szVersionKey, szValue, Nothing, m_szVersionSection) Then
                                Try
                                    If CDbl(szValue) >= m_dblFindVersion Then
                                        bIsFound = True
                                        Exit For
                                    End If
                                Catch ex As Exception
                                End Try
                            End If
                        Else
                            Exit For
                        End If
                    End If
                End If
            Next

            ' bIsFound is True only on the Exit For paths, so szFilePath still names the matching
            ' file here.
            If bIsFound Then
                oReturnFile = New INIFile(szFilePath, bIsINIDefaultANSIEncoding)
            End If
        End If

        Return oReturnFile
    End Function

    ''' <summary>
    ''' The encoding belongs to the TextFile, and every read and write uses it.
    ''' </summary>
    Public Property ANSIEncoding() As System.Text.Encoding
        Get
            Return m_oTextFile.ANSIEncoding
        End Get
        Set(value As System.Text.Encoding)
            m_oTextFile.ANSIEncoding = value
        End Set
    End Property

    ''' <summary>
    ''' Tries the "big5" code page and falls back to ASCII when the runtime cannot supply it.
    ''' </summary>
    Public Sub SetANSIEncodingToINIDefault()
        Dim bUseASCII As Boolean
        Try
            m_oTextFile.ANSIEncoding = System.Text.Encoding.GetEncoding("big5")
        Catch ex As Exception
            bUseASCII = True
        End Try
        If bUseASCII Then m_oTextFile.ANSIEncoding = Encoding.ASCII
    End Sub

End Class
