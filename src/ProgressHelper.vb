''' <summary>
''' Passes progress and labels to the wider program through the resource store and tracks one named
''' job's progress over a set of disk images. A ProgressTracker turns amounts or fractions into a
''' fraction clamped to 0..1, ignores any value below the highest it has seen, and forwards the rest
''' through SetProgress and Report. At each new whole percent below 100, once at least a second has
''' passed since its last sample, it logs the projected total minutes with the images' read
''' throughput, their read time as a percentage of wall time and the process's CPU use over that
''' interval, then starts a new sample.
''' </summary>
Friend Module ProgressHelper

    Private ReadOnly ProgOuts As New Formatter.LockHandle

    Private LastProgName As String = String.Empty
    Private ProgSize As Double = -1

    Friend Sub Report(ByVal channel As String, ByVal jobName As Object, ByVal fraction As Object, ByVal parameter As Object)
        ResourceCache.GetStore().bbq(ResourceCache.GetResourceStream(), "gu$uG!SQ25", New Object() {channel, jobName, fraction, parameter})
    End Sub

    Friend Function GetLabel() As String
        Return DirectCast(ResourceCache.GetStore().arq(ResourceCache.GetResourceStream(), "gtpoF;;'[5", Nothing), String)
    End Function

    Friend Function GetProgress() As Double
        Return DirectCast(ResourceCache.GetStore().arq(ResourceCache.GetResourceStream(), "gtpoF7bQL0", Nothing), Double)
    End Function

    Friend Sub SetProgress(ByVal athis_progress As Double)
        ResourceCache.GetStore().bbq(ResourceCache.GetResourceStream(), "gtgiESCuWa", New Object() {athis_progress})
    End Sub

    Friend Sub SetProgress(ByVal progress_From As Long, ByVal progress_To As Long)
        ResourceCache.GetStore().bbq(ResourceCache.GetResourceStream(), "gtgiEe(NFZ", New Object() {progress_From, progress_To})
    End Sub

    Friend NotInheritable Class ProgressTracker
        Private ReadOnly progName As String
        ''' <summary>
        ''' Start time for the projected total; dieseRunde and the three baselines below mark the
        ''' start of the current sampling interval and are reset after each log line.
        ''' </summary>
        Private ReadOnly progStarted As Date = Date.Now
        Private putProgressValue As Int64 = 0
        Private flt_highestProgress As Double = 0

        Private ReadOnly newProgressLock As New Formatter.LockHandle
        Private attemptStarted As TimeSpan = Process.GetCurrentProcess.TotalProcessorTime
        Private dieseRunde As Date = Date.Now
        Private samplerSumReadBytes As Int64
        Private attemptCPU As TimeSpan
        Private perfOldSum As TimeSpan = Process.GetCurrentProcess.TotalProcessorTime
        Private perfSelectedConts As List(Of DiskImage)

        Sub New(ByVal x As String, ByVal cc As List(Of DiskImage))
            Me.progName = x
            TrackImages(cc)
        End Sub
        Sub New(ByVal x As String, ByVal cc As DiskImage)
            Me.progName = x
            TrackImages(New List(Of DiskImage) From {cc})
        End Sub
        ''' <summary>
        ''' The name is a format string filled with up to three arguments; any not given are passed
        ''' as Nothing.
        ''' </summary>
        Sub New(ByVal y As String, ByVal cntrs As List(Of DiskImage), ByVal parm1 As Object, Optional ByVal parm2 As Object = Nothing, Optional ByVal parm3 As Object = Nothing)
            Me.progName = String.Format(y, parm1, parm2, parm3)
            TrackImages(cntrs)
        End Sub
        ''' <summary>
        ''' Captures the images' byte and read-time totals so the first sample measures only what
        ''' happens after construction.
        ''' </summary>
        Private Sub TrackImages(ByVal newProgressCntrs As List(Of DiskImage))
            perfSelectedConts = newProgressCntrs
            samplerSumReadBytes = DiskImage.GetTotalBytesRead(perfSelectedConts)
            attemptCPU = DiskImage.GetTotalReadTime(perfSelectedConts)
        End Sub

        Friend Sub Report(ByVal currentAmount As Int64, ByVal totalAmount As Int64, ByVal DMS_Parameter As String)
            ' A zero total becomes 1 to avoid dividing by zero; 5 of 0 then gives 5, which the
            ' clamp turns into 1.
            If totalAmount = 0 Then
                totalAmount = 1
            End If
            Dim flt_progress As Double = currentAmount / totalAmount
            Dim flt_min As Double = 0
            Dim flt_max As Double = 1

            '... damit der Grobstatistik-Balken niemals über 100% fährt.
            Report(If(flt_progress <= flt_min, flt_min, (If(flt_progress >= flt_max, flt_max, flt_progress))), DMS_Parameter)
        End Sub
        Friend Sub Report(ByVal proz_flt_progress As Double, ByVal DMS_Parameter As String)
            Dim flt_min As Double = 0
            Dim flt_max As Double = 1
            proz_flt_progress = If(proz_flt_progress <= flt_min, flt_min, (If(proz_flt_progress >= flt_max, flt_max, proz_flt_progress)))

            SyncLock newProgressLock
                ' Progress never goes back: a smaller fraction is dropped, while an equal one is
                ' reported again.
                If proz_flt_progress < flt_highestProgress Then
                    Return
                End If
                flt_highestProgress = proz_flt_progress
                ' Floor gives the whole percent, so 0.4567 becomes 45.
                Dim wholePercent As Int32 = CInt(Math.Floor(proz_flt_progress * 100))
                If wholePercent > 100 Then
                    wholePercent = 100
                End If
                '=== Für das äußere Programm bereitstellen ===
                ProgressHelper.SetProgress(proz_flt_progress)
                ProgressHelper.Report(StringTable.bea(2078649763), progName, proz_flt_progress, Nothing)
                ' Logging happens once per new whole percent, and never at 100. putProgressValue
                ' is at least 1 below, since it exceeds a previous value that starts at 0, so the
                ' projection never divides by zero.
                If (wholePercent > putProgressValue) AndAlso (wholePercent < 100) Then
                    putProgressValue = wholePercent
                    Dim elapsed As TimeSpan = Date.Now.Subtract(progStarted)
                    ' Linear projection: 9 minutes elapsed at 30 percent gives 30 minutes total.
                    Dim projectedTotalMinutes As Double = elapsed.TotalMinutes / putProgressValue * 100

                    Dim samplerSamplingDuration As TimeSpan = Date.Now.Subtract(dieseRunde)
                    Dim attemptDurationSeconds As Double = samplerSamplingDuration.TotalSeconds
                    ' putProgressValue has already advanced, so a percent reached less than a
                    ' second after the last sample is never logged, and the interval runs on into
                    ' the next one.
                    If attemptDurationSeconds < 1 Then Return

                    Dim diffReadBytes As Int64 = DiskImage.GetTotalBytesRead(perfSelectedConts) - samplerSumReadBytes
                    samplerSamplingDuration = DiskImage.GetTotalReadTime(perfSelectedConts).Subtract(attemptCPU)
                    Dim diffCpuDuration As Double = samplerSamplingDuration.TotalSeconds
                    samplerSamplingDuration = Process.GetCurrentProcess.TotalProcessorTime
                    samplerSamplingDuration = samplerSamplingDuration.Subtract(perfOldSum)
                    Dim diffThisCpu As Double = samplerSamplingDuration.TotalSeconds
                    Dim readRate As Int64 = 0
                    Dim cpuPercent As Int32 = 0
                    Dim thisCpu As Double = 0
                    Try
                        readRate = CLng(diffReadBytes / attemptDurationSeconds)
                        ' cpuPercent compares the growth of the images' total read time with wall
                        ' time; thisCpu is process CPU seconds per wall second, so 3 CPU seconds
                        ' over 2 seconds gives 1.5.
                        cpuPercent = CInt(100 * diffCpuDuration / attemptDurationSeconds)
                        thisCpu = diffThisCpu / attemptDurationSeconds
                    Catch 'NaN oder MinValue oder .. führen zu Overflow
                    End Try
                    Dim rateText As String = String.Format(StringTable.bea(2078649749), Formatter.FormatSize(readRate), cpuPercent, thisCpu) 'Progress mit Geschwindigkeit ausgeben
                    ' New baselines are taken after the figures are computed so the next sample
                    ' covers only the time since this one.
                    dieseRunde = Date.Now
                    samplerSumReadBytes = DiskImage.GetTotalBytesRead(perfSelectedConts)
                    attemptCPU = DiskImage.GetTotalReadTime(perfSelectedConts)
                    perfOldSum = Process.GetCurrentProcess.TotalProcessorTime
                    ' Under VB string comparison Nothing equals String.Empty, so a Nothing
                    ' parameter also takes the shorter log form.
                    If DMS_Parameter <> String.Empty Then
                        DiagnosticLogger.LogMessage(progName & StringTable.bea(2078649837), wholePercent, projectedTotalMinutes, DMS_Parameter, rateText, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing) 'DMS ausgeben.
                        Return
                    End If
                    DiagnosticLogger.LogMessage(progName & StringTable.bea(2078649642), wholePercent, projectedTotalMinutes, rateText, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing) 'DMS ausgeben.
                End If
            End SyncLock
        End Sub

        Friend Sub Complete()
            ResourceCache.GetStore().bbq(ResourceCache.GetResourceStream(), "gt^cDCY@Eg", New Object() {Me})
        End Sub
    End Class

End Module
