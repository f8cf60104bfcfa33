' Hides platform differences for directory creation, directory checks, directory listing and
' memory queries, switching each method on a platform value fixed once at startup. Windows paths
' go through Kernel32 calls and Linux paths through System.IO or a text file. Directory listing is
' not implemented on Linux, and any other platform value throws UnsupportedPlatformException.
' MemoryInfo caches total memory in a shared field and falls back to fixed sizes when the Linux
' figures cannot be read.
Imports System.IO

Friend Module PlatformFiles
    Friend Enum PlatformKind
        Windows
        Linux
    End Enum
    ''' <summary>
    ''' The platform is Linux only when Type.GetType finds the type named by the string table entry,
    ''' otherwise Windows.
    ''' </summary>
    Friend _platform As PlatformKind = IIf(Type.GetType(StringTable.bea(2078618725)) IsNot Nothing, PlatformKind.Linux, PlatformKind.Windows)

    ''' <summary>
    ''' A module's Sub New runs once before first use of any member, after the _platform initializer
    ''' it tests.
    ''' </summary>
    Sub New()
        If _platform = PlatformKind.Windows Then
            ' FailCriticalErrors makes Windows return errors to the caller instead of showing
            ' critical-error message boxes.
            Kernel32Methods.SetErrorMode(Kernel32Methods.ErrorMode.FailCriticalErrors)
            Kernel32Methods.SetProcessDEPPolicy(1UI)
        End If
    End Sub

    ''' <summary>
    ''' Determines if it was this call that created the directory.
    ''' </summary>
    ''' <param name="dirName"></param>
    ''' <returns></returns>
    Friend Function CreateDirectoryIfMissing(ByVal dirName As String) As Boolean
        Select Case _platform
            Case PlatformKind.Windows
                ' CreateDirectory returns nonzero only on success, so an existing directory and a
                ' failure both give False.
                Return 0 <> Kernel32Methods.CreateDirectory(StringTable.bea(2078605466) & dirName, IntPtr.Zero)
            Case PlatformKind.Linux
                If Directory.Exists(dirName) Then   'does an existing directory count?
                    Return False
                Else
                    ' An existing directory gives False and a new one gives True, as on Windows,
                    ' but failures here throw instead of returning False.
                    Directory.CreateDirectory(dirName)
                    Return True
                End If
            Case Else
                Throw New Utilities.UnsupportedPlatformException
        End Select
    End Function

    ''' <summary>
    ''' As above, but return only existence of the directory.
    ''' </summary>
    ''' <param name="dirName"></param>
    ''' <returns>True only if the directory already exists</returns>
    Friend Function DirectoryExists(ByVal dirName As String) As Boolean
        Select Case _platform
            Case PlatformKind.Windows
                Dim attributes As UInt32 = Kernel32Methods.GetFileAttributes(StringTable.bea(2078605466) & dirName)
                ' Once the &HFFFFFFFF failure value is ruled out, only bit &H10 decides:
                ' attributes &H30 give True and &H20 give False.
                If attributes = &HFFFFFFFFUI Then
                    Return False    'path does not exist or the file system is not available
                ElseIf (attributes And &H10UI) <> 0 Then
                    Return True     'the file exists and is a directory
                Else
                    Return False    'it's some other kind of file
                End If
            Case PlatformKind.Linux
                Return Directory.Exists(dirName)
            Case Else
                Throw New Utilities.UnsupportedPlatformException
        End Select
    End Function

    ''' <summary>
    ''' Collects the sizes of all files on the root; directories are given a size of -1.
    ''' </summary>
    ''' <param name="rootPath"></param>
    ''' <param name="fileSizes"></param>
    Friend Sub ReadDirectorySizes(ByVal rootPath As String, ByVal fileSizes As Dictionary(Of String, Int64))
        ' Precondition: the dictionary must be empty on entry.
        System.Diagnostics.Trace.Assert(fileSizes.Count = 0)
        Select Case _platform
            Case PlatformKind.Windows
                ' The pattern joins a string table prefix, the label HostQueryLabel derives from
                ' rootPath, and a suffix. FindFirstFile does not recurse, so the contents of
                ' subdirectories are not listed.
                Dim lookingForFileName As String = StringTable.bea(2078605466) & Utilities.HostQueryLabel(rootPath) & StringTable.bea(2078618804)   'prepend path to the drive and look for all files
                Dim findData As New Kernel32Methods.FindData
                Dim findHandle As IntPtr = Kernel32Methods.FindFirstFile(lookingForFileName, findData)
                ' An invalid handle leaves the dictionary empty and skips FindClose, which only
                ' applies to an opened handle.
                If findHandle.ToInt64 <> Kernel32Methods.InvalidHandleValue.ToInt64 Then

                    Dim fileSize As Int64
                    ' The first entry comes from FindFirstFile, so the body runs before
                    ' FindNextFile, and the loop ends when FindNextFile reports no more entries.
                    Do
                        fileSize = findData.FileLength
                        ' This is the same bit 16 (&H10) as in DirectoryExists; directories get -1
                        ' so they stand apart from zero-length files.
                        If (findData.dwFileAttributes And 16UI) <> 0 Then
                            fileSize = -1
                        End If

                        ' Keys are upper-cased with the invariant culture, so lookups ignore case;
                        ' a repeated key keeps the last size.
                        If Not String.IsNullOrEmpty(findData.cFileName) Then fileSizes(findData.cFileName.ToUpperInvariant) = fileSize
                        ' The alternate short name, when present, becomes a second key with the
                        ' same size.
                        If Not String.IsNullOrEmpty(findData.cAlternateFileName) Then fileSizes(findData.cAlternateFileName.ToUpperInvariant) = fileSize
                    Loop While Kernel32Methods.FindNextFile(findHandle, findData)
                    Kernel32Methods.FindClose(findHandle)
                End If
            Case PlatformKind.Linux
                Throw New NotImplementedException
            Case Else
                Throw New Utilities.UnsupportedPlatformException
        End Select
    End Sub

    Friend NotInheritable Class MemoryInfo
        ''' <summary>
        ''' Zero means not yet computed; once set, the total is reused by all callers for the life
        ''' of the process.
        ''' </summary>
        Private Shared _totalMemory As Long = 0
        ''' <summary>
        ''' Set by the first warning in GetAvailableMemory, so later calls fall back silently.
        ''' </summary>
        Private Shared _warned As Boolean = False

        Friend Shared Function GetTotalMemory() As Long
            If _totalMemory = 0 Then
                Select Case _platform
                    Case PlatformKind.Windows
                        'commence querying the state of the system
                        _totalMemory = New Microsoft.VisualBasic.Devices.Computer().Info.TotalPhysicalMemory
                    Case PlatformKind.Linux
                        Try
                            Dim allLines() As String = System.IO.File.ReadAllLines(StringTable.bea(2078649481))
                            For Each currentLine As String In allLines
                                If currentLine.Contains(StringTable.bea(2078649597)) Then
                                    ' Tokens are read from the end: the last is the unit and the
                                    ' one before it is the number.
                                    Dim lineValues() As String = Split(currentLine, StringTable.bea(2078611283))
                                    Dim units As String = lineValues(lineValues.Length - 1)
                                    Dim value As String = lineValues(lineValues.Length - 2)
                                    If units.ToUpperInvariant <> StringTable.bea(2078621254) Then
                                        Call DiagnosticLogger.LogMessage(StringTable.bea(2078649580), units, currentLine, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)      'expect kb units
                                    Else
                                        ' Example: a value of 8000 gives 8000 * 1024 = 8,192,000
                                        ' bytes; a non-numeric token makes CLng throw, and the
                                        ' Catch below swallows it.
                                        _totalMemory = CLng(value) * 1024L
                                        Exit For
                                    End If
                                End If
                            Next
                        Catch 'brush this exception aside silently 
                        End Try

                        If _totalMemory = 0 Then
                            Call DiagnosticLogger.LogMessage(StringTable.bea(2078649542), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                            ' Reached when no line matched, every match had another unit, or
                            ' reading threw. The nonzero fallback of 17,179,869,184 bytes is then
                            ' cached like a real reading.
                            _totalMemory = 16UL * 1024UL * 1024UL * 1024UL     '16GB, a typical figure for a modern computer
                        End If
                    Case Else
                        Throw New Utilities.UnsupportedPlatformException
                End Select
            End If
            Return _totalMemory
        End Function

        ''' <summary>
        ''' Returns the currently available RAM.
        ''' </summary>
        ''' <returns></returns>
        Friend Shared Function GetAvailableMemory() As Long
            Select Case _platform
                Case PlatformKind.Windows
                    ' Available memory is not cached and is queried again on every call.
                    Return New Microsoft.VisualBasic.Devices.Computer().Info.AvailablePhysicalMemory
                Case PlatformKind.Linux
                    Try
                        Dim allLines() As String = System.IO.File.ReadAllLines(StringTable.bea(2078649481))
                        Dim currentLine As String
                        Dim lineIndex As Integer
                        For lineIndex = 0 To allLines.Length - 1
                            currentLine = allLines(lineIndex)

                            ' Uses the same parsing as GetTotalMemory with a different key entry,
                            ' returning on the first line whose unit matches.
                            If currentLine.Contains(StringTable.bea(2078649360)) Then
                                Dim lineValues() As String = Split(currentLine, StringTable.bea(2078611283))
                                Dim units As String = lineValues(lineValues.Length - 1)
                                Dim value As String = lineValues(lineValues.Length - 2)
                                If units.ToUpperInvariant <> StringTable.bea(2078621254) Then
                                    ' Only the first problem is logged; unit mismatches,
                                    ' exceptions and a missing line share one message per process
                                    ' through _warned.
                                    If Not _warned Then Call DiagnosticLogger.LogMessage(StringTable.bea(2078649358), units, currentLine, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing) : _warned = True      'expect kb units
                                Else
                                    Return CLng(value) * 1024L
                                End If
                            End If
                        Next
                    Catch ex As Exception
                        If Not _warned Then Call DiagnosticLogger.LogMessage(StringTable.bea(2078649447), ex.Message, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing) : _warned = True
                    End Try
                    If Not _warned Then Call DiagnosticLogger.LogMessage(StringTable.bea(2078649411), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing) : _warned = True
                    ' 4 * 1024^3 = 4,294,967,296 bytes, returned uncached whenever the file gives
                    ' no usable value.
                    Return (4UL * 1024UL * 1024UL * 1024UL)      'as long as we want the program to work, let's say that we have at least 4GB of RAM available.
                Case Else
                    Throw New Utilities.UnsupportedPlatformException
            End Select
        End Function
    End Class
End Module


Namespace My
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Editors.SettingsDesigner.SettingsSingleFileGenerator", "17.3.0.0"), _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        ''' <summary>
        ''' ApplicationSettingsBase.Synchronized wraps the single instance, so every caller of
        ''' Default shares one thread-synchronized settings object.
        ''' </summary>
        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings), MySettings)

        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                Return defaultInstance
            End Get
        End Property
    End Class
End Namespace
