''' <summary>Support to output status, diagnostic, and error information via file</summary>
Friend Module DiagnosticLogger
  ''' <summary>Whether the log file writer is available</summary>
  Friend IsFileLogging As Boolean = False

  ''' <summary>Whether to emit time stamps before every trace line</summary>
  Friend ReadOnly IncludeTimingInfo As Boolean = True

  ''' <summary>File writer for the trace file</summary>
  Friend ReadOnly LogWriter As System.IO.StreamWriter = Nothing

  ''' <summary>Lock guarding the file writer</summary>
  Friend ReadOnly LogLock As New Formatter.LockHandle

  ''' <summary>WebClient object</summary>
  Private ReadOnly DownloadClient As New System.Net.WebClient()

  ''' <summary>Time when this process was started</summary>
  Friend ReadOnly StartTime As Date = Date.Now

  ''' <summary>Time when the previous trace was sent</summary>
  Private LastTraceTime As Date = Date.Now

  ''' <summary>Buffer receiving all trace output</summary>
  Private ReadOnly TraceBuffer As New System.Text.StringBuilder(1024 * 128)

  ''' <summary>Background thread</summary>
  Private ReadOnly BackgroundThread As New System.Threading.Thread(AddressOf BackgroundThreadMain)

  ''' <summary>Whether to block all trace events from being submitted to the file writer.</summary>
  Private BlockTrace As Boolean = False

  ''' <summary>Second lock handle</summary>
  Private ReadOnly SecondLock As New Formatter.LockHandle

  ''' <summary>Number of messages</summary>
  Friend MessageCount As Long

  ''' <summary>Trace listener that throws an exception when an assertion fails</summary>
  Public NotInheritable Class ThrowingTraceListener
    Inherits TraceListener

    ''' <summary>
    ''' Turns assertion failures into exceptions instead of dialogs, so a failed Trace.Assert stops
    ''' the calling code the way any other error would.
    ''' </summary>
    Public Overrides Sub Fail(message As String, detailMessage As String)
      Throw New ApplicationException(String.Format(StringTable.bea(2078625554), message, detailMessage))
    End Sub

    ''' <summary>
    ''' Ordinary trace text is discarded; this listener only reacts to failures.
    ''' </summary>
    Public Overrides Sub Write(message As String)
      '   Do nothing
    End Sub

    Public Overrides Sub WriteLine(message As String)
      '   Do nothing
    End Sub
  End Class

  ''' <summary>Enable trace output to file</summary>
  Sub New()
    Dim FileName As String = String.Empty
    If CommandLineOptions.TryGetOptionValue(StringTable.bea(2078625656), FileName) Then
      Try
        ' FileMode.Create truncates any existing log from an earlier run, and FileShare.Read lets
        ' other processes read the log while this process holds it open.
        Dim Stream As New System.IO.FileStream(FileName, System.IO.FileMode.Create, System.IO.FileAccess.Write, System.IO.FileShare.Read)
        ' AutoFlush puts each line on disk at once, so lines written just before
        ' Environment.FailFast are not lost in the buffer.
        LogWriter = New System.IO.StreamWriter(Stream) With {.AutoFlush = True}
        ' Set only after the writer exists; if opening fails, the flag stays False and messages go
        ' to the in-memory buffer only.
        IsFileLogging = True
      Catch
      End Try
    End If
    '
    '   Start background thread
    BackgroundThread.Start()
    '
    '   Read operating system product information.
    Try
      ' Any exception here, including the unsupported-platform exception, is caught below and goes
      ' to the file only, so start-up continues.
      LogSystemInfo()
    Catch ex As Exception
      WriteTraceLine(StringTable.bea(2078625650), ex.Message, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
    End Try
    '
    If CommandLineOptions.HasSwitch(StringTable.bea(2078625610)) Then
      ' IncludeTimingInfo is read as True until this point, so the system-information lines
      ' written above always carry time stamps, whatever the setting says.
      IncludeTimingInfo = False
    End If
  End Sub

  Friend Sub LogListView(List As System.Windows.Forms.ListView)
    ResourceCache.GetStore().bbq(ResourceCache.GetResourceStream(), "gu$uGaP#:-", New Object() {List})
  End Sub

  ''' <summary>Handle any exception that we didn't expect</summary>
  ''' <param name="ex">Exception</param>
  Private Sub ReportException(ex As Exception)
    ResourceCache.GetStore().bbq(ResourceCache.GetResourceStream(), "gtpoF1tgTA", New Object() {ex})
  End Sub

  ''' <summary>Last-chance handling of unhandled exceptions on interactive threads</summary>
  ''' <param name="sender">Called from</param>
  ''' <param name="e">Exception event arguments</param>
  Friend Sub OnThreadException(sender As Object, e As System.Threading.ThreadExceptionEventArgs)
    ' The report is made first because Environment.FailFast ends the process without running
    ' Finally blocks or finalizers.
    ReportException(e.Exception)
    If TypeOf e.Exception Is OutOfMemoryException Then
      System.Windows.Forms.MessageBox.Show(MainWindow.Instance, StringTable.bea(2078623954), StringTable.bea(2078623942), System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error)
    End If
    ' FailFast never returns, so nothing placed after this line would run.
    Environment.FailFast(StringTable.bea(2078623794), e.Exception)
  End Sub

  ''' <summary>Last-chance handling of unhandled exceptions on non-interactive threads</summary>
  ''' <param name="sender">Called from</param>
  ''' <param name="e">Exception event arguments</param>
  Friend Sub OnUnhandledException(sender As Object, e As UnhandledExceptionEventArgs)
    ' ExceptionObject is typed as Object; DirectCast fails if a non-Exception object was thrown.
    ReportException(DirectCast(e.ExceptionObject, Exception))
    If TypeOf e.ExceptionObject Is OutOfMemoryException Then
      System.Windows.Forms.MessageBox.Show(MainWindow.Instance, StringTable.bea(2078623954), StringTable.bea(2078623942), System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error)
    End If
    Environment.FailFast(StringTable.bea(2078623771), DirectCast(e.ExceptionObject, Exception))
  End Sub

  ''' <summary>Entry for the background thread</summary>
  Private Sub BackgroundThreadMain()
    ResourceCache.GetStore().bbq(ResourceCache.GetResourceStream(), "gtgiEO4i5'", Nothing)
  End Sub

  Friend Sub LogHeader()
    ResourceCache.GetStore().bbq(ResourceCache.GetResourceStream(), "gt^cDo%D_o", Nothing)
  End Sub

  Private Sub TraceText(Text As String)
    ResourceCache.GetStore().bbq(ResourceCache.GetResourceStream(), "gtpoFOP/?7", New Object() {Text})
  End Sub

  ''' <summary>Format a trace line, prepending the time stamp</summary>
  Private Function FormatTraceLine(Format As String, Arg0 As Object, Arg1 As Object, Arg2 As Object, Arg3 As Object, Arg4 As Object, Arg5 As Object, Arg6 As Object, Arg7 As Object, Arg8 As Object, Arg9 As Object) As String
    Dim Signature As String
    Try
      Dim timeStamp As String
      Dim Detail As String
      ' The time stamp is the time elapsed since the module was initialised, not the time of day,
      ' together with the managed thread id.
      Dim ts As TimeSpan = Date.Now.Subtract(StartTime)
      timeStamp = String.Empty
      If IncludeTimingInfo Then
        timeStamp = String.Format(StringTable.bea(2078624209), ts.Days, ts.Hours, ts.Minutes, ts.Seconds, ts.Milliseconds, System.Threading.Thread.CurrentThread.ManagedThreadId)
      End If
      Detail = String.Format(Format, Arg0, Arg1, Arg2, Arg3, Arg4, Arg5, Arg6, Arg7, Arg8, Arg9)
      Signature = timeStamp & Detail
    Catch ex As Exception
      ' A bad format string or bad arguments produce a line describing the error rather than an
      ' exception, so logging calls never throw from here.
      Signature = String.Format(StringTable.bea(2078624038), ex.Message, Format, ex.StackTrace)
    End Try
    Return Signature
  End Function

  ''' <summary>Write a trace line to the log file, if available</summary>
  Private Sub WriteTraceLine(Format As String, Arg0 As Object, Arg1 As Object, Arg2 As Object, Arg3 As Object, Arg4 As Object, Arg5 As Object, Arg6 As Object, Arg7 As Object, Arg8 As Object, Arg9 As Object)
    ' When no log file is open, LogWriter is Nothing, so this check must come before any use of
    ' it.
    If IsFileLogging Then
      Try
        ' LogLock serialises writers so lines from different threads are not interleaved.
        SyncLock LogLock
          LogWriter.WriteLine(FormatTraceLine(Format, Arg0, Arg1, Arg2, Arg3, Arg4, Arg5, Arg6, Arg7, Arg8, Arg9))
        End SyncLock
      Catch
      End Try
    End If
  End Sub

  ''' <summary>Emit prefixed trace output, passing format arguments</summary>
  ''' <param name="Format">Format string</param>
  Friend Sub LogPrefixedMessage(Format As String, Arg0 As Object, Arg1 As Object, Arg2 As Object, Arg3 As Object, Arg4 As Object, Arg5 As Object, Arg6 As Object, Arg7 As Object, Arg8 As Object, Arg9 As Object)
    '   Prepend time stamp, and emit message
    Dim Signature As String = FormatTraceLine(StringTable.bea(2078624226) & Format, Arg0, Arg1, Arg2, Arg3, Arg4, Arg5, Arg6, Arg7, Arg8, Arg9)
    Try
      ' The line is formatted a second time inside WriteTraceLine, with a new Date.Now, so the
      ' file copy and the buffered copy can differ in their time stamps by a few milliseconds.
      WriteTraceLine(StringTable.bea(2078624226) & Format, Arg0, Arg1, Arg2, Arg3, Arg4, Arg5, Arg6, Arg7, Arg8, Arg9)
    Catch
      '   No special handling.
    End Try
    '
    '   Accumulate trace list
    SyncLock TraceBuffer
      ' TraceBuffer has its own lock, separate from LogLock, so two threads can put their lines in
      ' a different order in the file than in the buffer.
      TraceBuffer.AppendLine(Signature)
    End SyncLock
  End Sub

  ''' <summary>Emit trace output, passing format arguments</summary>
  ''' <param name="Format">Format string</param>
  Friend Sub LogMessage(Format As String, Optional Arg0 As Object = Nothing, Optional Arg1 As Object = Nothing, Optional Arg2 As Object = Nothing, Optional Arg3 As Object = Nothing, Optional Arg4 As Object = Nothing, Optional Arg5 As Object = Nothing, Optional Arg6 As Object = Nothing, Optional Arg7 As Object = Nothing, Optional Arg8 As Object = Nothing, Optional Arg9 As Object = Nothing)
    '   Prepend time stamp, and emit message
    Dim Signature As String = FormatTraceLine(Format, Arg0, Arg1, Arg2, Arg3, Arg4, Arg5, Arg6, Arg7, Arg8, Arg9)
    Try
      WriteTraceLine(Format, Arg0, Arg1, Arg2, Arg3, Arg4, Arg5, Arg6, Arg7, Arg8, Arg9)
    Catch
      '   No special handling.
    End Try
    '
    '   Accumulate trace list
    SyncLock TraceBuffer
      TraceBuffer.AppendLine(Signature)
    End SyncLock
  End Sub

  ''' <summary>Read operating system product information.</summary>
  ''' <param name="ProductName">Operating system name string</param>
  ''' <param name="ProcessorCount">String containing the processor count</param>
  ''' <param name="OsNameAndVersion">Operating system version string</param>
  ''' <param name="LocaleInfo">Language and time zone string</param>
  ''' <param name="CpuName">CPU description</param>
  Private Sub ReadWindowsInfo(ByRef ProductName As String, ByRef ProcessorCount As String, ByRef OsNameAndVersion As String, ByRef LocaleInfo As String, ByRef CpuName As String)
    '
    '   Get operating system product name.
    Try
      ' Registry.GetValue returns the third argument when the value name does not exist under the
      ' key.
      ProductName = CStr(Microsoft.Win32.Registry.GetValue(StringTable.bea(2078624122), StringTable.bea(2078624434), StringTable.bea(2078624412)))
    Catch
      ProductName = StringTable.bea(2078624398)
    End Try
    ProductName = ProductName.Trim()
    '
    '   Operating system name, including version.
    Try
      ' If this fails, OsNameAndVersion keeps the value the caller passed in, and the service pack
      ' text below is still appended to it.
      OsNameAndVersion = New Microsoft.VisualBasic.Devices.Computer().Info.OSFullName
    Catch
      '   No special handling necessary.
    End Try
    '
    '   Append the service pack information.
    Try
      OsNameAndVersion &= StringTable.bea(2078611283) & Environment.OSVersion.ServicePack
    Catch
      '   No special handling necessary.
    End Try
    '
    '   Get CPU core count.
    Try
      ' Each field is filled in its own Try; any field that fails keeps the default value set by
      ' LogSystemInfo.
      ProcessorCount = Environment.ProcessorCount.ToString
    Catch
      '   No special handling.
    End Try
    '
    Try
      Dim LanguageUI As String = Globalization.CultureInfo.CurrentCulture.ThreeLetterWindowsLanguageName & StringTable.bea(2078615192) &
                                 Globalization.CultureInfo.CurrentUICulture.ThreeLetterWindowsLanguageName & StringTable.bea(2078615192) &
                                 Globalization.CultureInfo.InstalledUICulture.ThreeLetterWindowsLanguageName & StringTable.bea(2078615192) &
                                 TimeZoneInfo.Local.StandardName
      Dim LanguageInput As String = StringTable.bea(2078611283)
      For Each Input As System.Windows.Forms.InputLanguage In System.Windows.Forms.InputLanguage.InstalledInputLanguages
        LanguageInput = LanguageInput & StringTable.bea(2078611283) & Input.Culture.ThreeLetterWindowsLanguageName
      Next Input
      LocaleInfo = String.Format(StringTable.bea(2078624493), LanguageUI, LanguageInput.Trim)
    Catch
      '   No special handling
    End Try
    '
    '   Get CPU cores and threads.
    Try
      Using query As New System.Management.ManagementObjectSearcher(StringTable.bea(2078624477))
        Using queryCollection As System.Management.ManagementObjectCollection = query.Get()
          ' Each object is read in its own Try, so a missing or null property skips that object
          ' instead of ending the loop; when several objects match, CpuName holds the last one.
          For Each Package As System.Management.ManagementBaseObject In queryCollection
            Try
              Dim cpuMake As String = Package(StringTable.bea(2078624310)).ToString
              Dim cpuModel As String = Package(StringTable.bea(2078624281)).ToString
              Dim MakeModel As String = (cpuMake & StringTable.bea(2078611283) & cpuModel).ToUpperInvariant
              If MakeModel.Contains(StringTable.bea(2078624277)) Or MakeModel.Contains(StringTable.bea(2078624258)) Or MakeModel.Contains(StringTable.bea(2078624368)) Then
                CpuName = cpuMake & StringTable.bea(2078624363) & cpuModel
              End If
            Catch
              '   No special handling necessary.
            End Try
          Next Package
        End Using
      End Using
    Catch ex As Exception
      WriteTraceLine(StringTable.bea(2078624357), ex.Message, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
    End Try
  End Sub

  ''' <summary>Read operating system product information on Linux.</summary>
  ''' <param name="ProductName">Operating system name string</param>
  ''' <param name="ProcessorCount">String containing the processor count</param>
  ''' <param name="OsNameAndVersion">Operating system version string</param>
  ''' <param name="LocaleInfo">Language and time zone string</param>
  ''' <param name="CpuName">CPU description</param>
  Private Sub ReadLinuxInfo(ByRef ProductName As String, ByRef ProcessorCount As String, ByRef OsNameAndVersion As String, ByRef LocaleInfo As String, ByRef CpuName As String)
    ProductName = StringTable.bea(2078624412)
    '
    '   Open operating system name file
    Try
      ' Later matching lines overwrite earlier ones; ProductName is set to the text after the
      ' first separator on the last matching line.
      For Each Line As String In System.IO.File.ReadAllLines(StringTable.bea(2078624321))
        If Line.ToUpperInvariant.Contains(StringTable.bea(2078624693)) Then
          Dim i As Integer = Line.IndexOf(StringTable.bea(2078615192))
          If i >= 0 Then
            ProductName = Line.Remove(0, i + 1).Trim
          End If
        End If
      Next Line
    Catch
      '   No special handling necessary.
    End Try
    '
    '   Get operating system version information.
    OsNameAndVersion = Environment.OSVersion.VersionString
    '
    LocaleInfo = String.Empty
    ' Left empty so LogSystemInfo skips its CPU line on this platform.
    CpuName = String.Empty
    '
    '   Get CPU core count.
    ProcessorCount = Environment.ProcessorCount.ToString
  End Sub

  ''' <summary>Read and log operating system product information.</summary>
  Private Sub LogSystemInfo()
    Dim ProductBitness As String
    Dim CpuName As String
    Dim Header As String = ConfigReader.ReadTextSetting() & StringTable.bea(2078624678) & CStr(ConfigReader.ReadIntSetting()) & StringTable.bea(2078624671)
    '
    '   Get operating system bitness.
    ProductBitness = StringTable.bea(2078624649)
    Try
      ' On NotImplementedException the bitness keeps its default string and a note is logged
      ' instead.
      If Environment.Is64BitOperatingSystem Then
        ProductBitness = StringTable.bea(2078624643)
      Else
        ProductBitness = StringTable.bea(2078624765)
      End If
    Catch ex As NotImplementedException
      LogMessage(StringTable.bea(2078624759), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
    End Try
    Dim OsNameAndVersion As String = StringTable.bea(2078624743)
    Dim LocaleInfo As String = StringTable.bea(2078624649)
    Dim ProductName As String = String.Empty
    CpuName = String.Empty
    Dim ProcessorCount As String = StringTable.bea(2078624709)
    '
    '   Dispatch to OS type specific harvester.
    Select Case PlatformFiles._platform
      Case PlatformFiles.PlatformKind.Windows
        ReadWindowsInfo(ProductName, ProcessorCount, OsNameAndVersion, LocaleInfo, CpuName)
      Case PlatformFiles.PlatformKind.Linux
        ReadLinuxInfo(ProductName, ProcessorCount, OsNameAndVersion, LocaleInfo, CpuName)
      Case Else
        ' Caught by the module constructor, which logs the message and continues start-up.
        Throw New Utilities.UnsupportedPlatformException
    End Select
    '
    '   Post information
    Try
      ' Commas inside the values are turned into underscores, so each value adds no commas of its
      ' own to the line.
      Dim str As String = Header & String.Format(StringTable.bea(2078624573), ProductBitness, ProductName.Replace(","c, "_"c), ProcessorCount, Formatter.FormatSize(PlatformFiles.MemoryInfo.GetTotalMemory()), OsNameAndVersion.Trim().Replace(","c, "_"c), LocaleInfo.Replace(","c, "_"c))
      LogMessage(StringTable.bea(2078624524), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
      LogMessage(str, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
      ' Logged only when a log file is open.
      If IsFileLogging Then
        LogMessage(StringTable.bea(2078624594), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
      End If
      LogMessage(StringTable.bea(2078651569), IIf(NativeMethods.AesUsesHardware() = 1, StringTable.bea(2078651557), StringTable.bea(2078651540)), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
      If Not String.IsNullOrEmpty(CpuName) Then
        LogMessage(StringTable.bea(2078651523), CpuName, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
      End If
    Catch
      ' A failure while collecting memory or hardware details yields a single note instead of
      ' partial lines.
      LogMessage(StringTable.bea(2078651633), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
    End Try
    '
    System.Diagnostics.Trace.Assert(ConfigReader.ReadIntSetting() > 0, StringTable.bea(2078615021))
  End Sub

  Friend Function FormatHexDump(bz() As Byte) As String
    ' Without a log file every overload returns an empty string at once, so callers pay nothing
    ' for dumps that would not be written.
    If Not IsFileLogging Then
      Return String.Empty
    Else
      Return FormatHexDump(bz, 0, bz.Length)
    End If
  End Function

  Friend Function FormatHexDump(bz() As Byte, Count As Integer) As String
    If Not IsFileLogging Then
      Return String.Empty
    Else
      Return FormatHexDump(bz, 0, Count)
    End If
  End Function

  Friend Function FormatHexDump(bz() As Byte, Skip As Integer, Count As Integer) As String
    If Not IsFileLogging Then
      Return String.Empty
    End If
    '
    '   Emit input buffer in hex.  Put 16 bytes on each line
    Dim sb As System.Text.StringBuilder = New System.Text.StringBuilder(6 * Count)
    sb.Append(Environment.NewLine & Environment.NewLine)
    ' Count is clamped to the bytes that remain after Skip; a Skip at or past the end of the
    ' buffer makes Count zero or less, and an empty string is returned.
    Count = Math.Min(Count, bz.Length - Skip)
    If Count <= 0 Then
      Return String.Empty
    End If
    '
    '   Number of lines that will print.
    Dim Start As Integer = Skip
    Dim ColumnBase As Integer = CInt(Formatter.RoundDownToMultiple(Skip, CLng(1 * 16)))
    ' Count is widened so that it runs from ColumnBase to the same last byte. For example, with
    ' Skip 5, Count 20 and a ColumnBase of 0, Count becomes 25.
    Count += Skip - ColumnBase
    Skip = ColumnBase
    Dim LineCount As Integer = Count
    ' Rounds up to a whole number of 16-byte lines, for example 25 becomes 32, which prints two
    ' lines.
    If LineCount Mod 1 * 16 <> 0 Then
      LineCount = (LineCount \ (1 * 16) + 1) * 1 * 16 ' First byte on the next line
    End If
    '
    '   Limit last byte to be traced.
    Count = Skip + Count
    '
    '   Hex encoder
    For l As Integer = 0 To (LineCount \ (1 * 16)) - 1
      '
      '   Write the beginning of the line
      Dim LineBase As Integer = Skip + l * (1 * 16) ' Index of first byte in the current line
      sb.Append(LineBase.ToString(StringTable.bea(2078627814)))
      sb.Append(StringTable.bea(2078651616))
      '
      '   Write the first 8 bytes in hex.
      For Column As Integer = 0 To 7
        Dim Index As Integer = LineBase + Column
        ' Positions before the first requested byte or after the last one are padded, so the
        ' columns stay aligned on the first and last lines.
        If Index >= Count Or Index < Start Then
          sb.Append(StringTable.bea(2078651610))
        Else
          sb.Append(bz(Index).ToString(StringTable.bea(2078651604)) & StringTable.bea(2078611283))
        End If
      Next Column
      sb.Append(StringTable.bea(2078651597))
      '
      '   Write the last 8 bytes in hex.
      For Column As Integer = 8 To 15
        Dim Index As Integer = LineBase + Column
        If Index >= Count Or Index < Start Then
          sb.Append(StringTable.bea(2078651610))
        Else
          sb.Append(bz(Index).ToString(StringTable.bea(2078651604)) & StringTable.bea(2078611283))
        End If
      Next Column
      sb.Append(StringTable.bea(2078651597))
      '
      '   Write the bytes as text.  Use dot if the byte not a permitted character.
      For Column As Integer = 0 To 15
        Dim Index As Integer = LineBase + Column
        '   Initialize to a safe character to print
        Dim b As Byte = 0
        ' Positions outside the requested range print as a dot, because b stays 0.
        If Index < Count And Index >= Start Then
          b = bz(LineBase + Column)
        End If
        '   Map control characters to dots in first 128 chars of ASCII
        If b > 31 And b < 128 Then
          ' Only bytes 32 to 127 are printed as themselves; all others print as a dot.
          sb.Append(Char.ConvertFromUtf32(b))
        Else
          sb.Append("."c)
        End If
      Next Column
      sb.Append(Environment.NewLine)
    Next l
    Return sb.ToString
  End Function

End Module
