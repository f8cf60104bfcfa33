Imports System.Threading

Friend Module RetryingReader

    Private ReadOnly RecoveryLock As New Formatter.LockHandle
    Private ReadOnly testBuffer As Byte() = New Byte(1) {}

    Friend Interactive As Boolean = False 'Bei selbstrepariertem Lesefehler eine Meldung anzeigen

    ''' <summary>
    ''' container is ByRef because it can be replaced by a new source during recovery, and the
    ''' caller keeps the replacement. Returns True when a read works. Returns False after filling
    ''' the range with the fill pattern or zeros, or without filling when container.LastGoodOffset is below
    ''' zero.
    ''' </summary>
    Friend Function TryReadWithRecovery(ByRef container As DiskImage, ByVal offset As Long, ByVal buf() As Byte, ByVal count As Long, ByVal bufferOffset As Integer, ByVal options As Integer) As Boolean
        ' The first attempt runs without the lock, so successful reads never wait on each other.
        ' Only failures are serialized.
        If container.ReadSectors(offset, buf, count, bufferOffset, options) Then
            If offset Mod container.ProbeAlignment = 0L Then
                container.LastGoodOffset = offset
            End If
            Return True
        End If
        SyncLock RecoveryLock
            Dim attempt As Int32 = 0
            While True
                attempt += 1
                ' The first pass skips the read because the unlocked attempt just failed. Later
                ' passes retry with a replaced container.
                If attempt > 1 AndAlso container.ReadSectors(offset, buf, count, bufferOffset, options) Then
                    If offset Mod container.ProbeAlignment = 0L Then
                        container.LastGoodOffset = offset
                    End If
                    Return True
                End If
                If container.LastGoodOffset < 0L Then
                    Return False
                End If
                ' If a read at container.LastGoodOffset still works, the range is filled and no replacement
                ' source is sought.
                If container.ReadSectors(container.LastGoodOffset, testBuffer, 1L, 0, 0) Then
                    ' An empty pattern means zero fill. Otherwise the pattern repeats from its
                    ' start; for example, a 3-byte pattern over 7 bytes uses pattern indices
                    ' 0,1,2,0,1,2,0.
                    If FillPattern.PatternBytes.Length = 0 Then
                        NativeMethods.ZeroFill(buf, bufferOffset, CInt(count))
                    Else
                        Dim patternIndex As Integer = 0
                        For pos As Long = bufferOffset To bufferOffset + count - 1L
                            buf(CInt(pos)) = FillPattern.PatternBytes(patternIndex)
                            patternIndex = (patternIndex + 1) Mod FillPattern.PatternBytes.Length
                        Next
                    End If
                    Return False
                End If
                Dim Replace As DiskImage
                ' USB only. After RepairHelper.WaitForSourceToReturn succeeds, the source is looked up again after
                ' 1, 2 and then 5 seconds. If all three fail, the code falls through to the
                ' dialog.
                If Interactive AndAlso container.ImageType() = Kernel32Methods.MediaKind.Usb Then
                    Dim Meldung As Form
                    Meldung = Utilities.HostQueryForm(StringTable.bea(2078650144), MainWindow.Instance)
                    Try
                        Utilities.PumpEventsIfDue()
                        Dim LastPath As String = String.Empty
                        If RepairHelper.WaitForSourceToReturn(container, LastPath) Then
                            Thread.Sleep(1000)
                            Replace = FillPattern.OpenDiskImage(container.GetSourcePath(), DiskImage.EntryType.None)
                            If Not Replace Is Nothing Then
                                ' The old container gets Unmount before being replaced, and the loop
                                ' retries the read on the new one.
                                container.Unmount()
                                container = Replace
                                Continue While
                            End If
                            Thread.Sleep(2000)
                            Replace = FillPattern.OpenDiskImage(container.GetSourcePath(), DiskImage.EntryType.None)
                            If Not Replace Is Nothing Then
                                container.Unmount()
                                container = Replace
                                Continue While
                            End If
                            Thread.Sleep(5000)
                            Replace = FillPattern.OpenDiskImage(container.GetSourcePath(), DiskImage.EntryType.None)
                            If Not Replace Is Nothing Then
                                container.Unmount()
                                container = Replace
                                Continue While
                            End If
                        Else
                            Meldung.Hide()
                            ' Turned off for the whole module, so later failures skip this wait
                            ' path.
                            Interactive = False
                        End If
                    Finally
                        Meldung?.Dispose()
                    End Try
                End If
                ' The user can be asked again and again until a read works or no replacement is
                ' chosen.
                Dim dialog As SourceReplacementDialog = New SourceReplacementDialog
                Try
                    dialog.LostSource = container
                    Utilities.HostApplyForms(dialog, MainWindow.Instance)

                    dialog.ShowDialog()
                    If dialog.Replacement Is Nothing Then
                        If FillPattern.PatternBytes.Length = 0 Then
                            NativeMethods.ZeroFill(buf, bufferOffset, CInt(count))
                        Else
                            Dim patternIndex As Integer = 0
                            For pos As Long = bufferOffset To bufferOffset + count - 1L
                                buf(CInt(pos)) = FillPattern.PatternBytes(patternIndex)
                                patternIndex = (patternIndex + 1) Mod FillPattern.PatternBytes.Length
                            Next
                        End If
                        Return False
                    Else
                        container.Unmount()
                        container = dialog.Replacement
                    End If
                Finally
                    dialog?.Dispose()
                End Try
            End While
        End SyncLock
    End Function

End Module
