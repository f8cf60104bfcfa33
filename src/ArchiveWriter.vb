' Restores archive items to disk. ExtractAll walks the job's items, and each file that reaches
' ResolveAndQueue gets a name free of conflicts, is optionally checked against an existing copy,
' and is then queued. Small files gather in _PendingFiles until a byte or count limit is reached.
' ProcessPendingFiles then prepares their blocks and hands the batch to WritePendingFiles on a
' worker, and _WriterIdle marks when that worker is done. Large files, and every file under Skip
' with tail or full checking, go through WriteDirect, which streams blocks to WriteChunks in
' batches of 1000. All writers share _OutputStream, so each waits for the previous writer, and
' FlushPendingFiles must run at the end to write the last batch.
Imports System.IO
Imports System.Threading

Friend Module ArchiveWriter

  ''' <summary>
  ''' The job being run. Every method here reads its options and cancel flag, and its ProgressBytes
  ''' is updated under SyncLock on this object from both the caller thread and the writer threads.
  ''' </summary>
  Friend CurrentJob As ExtractJob
  ''' <summary>
  ''' Stream of the file being written, shared by WritePendingFiles, WriteChunks, WriteBufferWorker
  ''' and WriteDirect. It is set to Nothing before each open so that a failed open leaves nothing
  ''' for CloseOutputStream to close a second time.
  ''' </summary>
  Private _OutputStream As RestoreFiles.OutputFile
  ''' <summary>
  ''' Bytes of the current block written by WritePendingFiles, after clipping to what is left of the
  ''' file; the same value is added to progress.
  ''' </summary>
  Private _WriteLength As Long
  ''' <summary>
  ''' These fields and _ReadStream pass CompareBlock's inputs to ReadWorker, which takes no
  ''' arguments, so they must be set before the worker is queued.
  ''' </summary>
  Private _ReadOffset As Long
  Private _ReadLength As Long
  Private _ReadStream As RestoreFiles.OutputFile
  ''' <summary>
  ''' Bytes in _PendingFiles counted toward _MemoryThreshold, with each file counting at least 1024.
  ''' For example, ten 100-byte files count as 10240. The count is reset to 0 when a batch is handed
  ''' to the writer.
  ''' </summary>
  Private _QueuedBytes As Long
  ''' <summary>
  ''' Fill patterns for WriteFill and CompareBlock. At 131072 bytes each, one write or comparison
  ''' step covers at most 128 KiB.
  ''' </summary>
  Friend ReadOnly ZeroBuffer As Byte() = New Byte(131072 - 1) {}
  Friend ReadOnly DamagedBuffer As Byte() = New Byte(131072 - 1) {}
  ''' <summary>
  ''' Reader and block record shared by VerifyExistingFile and WriteDirect; both restart the reader
  ''' with StartObject, so the two must not run at the same time.
  ''' </summary>
  Private ReadOnly _BlockReader As New Catalog.BlockReader()
  Private ReadOnly _CurrentBlock As New BlockRecord()
  ''' <summary>
  ''' Holds one block of archive data in CompareBlock. This buffer and _ReadBuffer only ever grow,
  ''' to fit the largest block seen.
  ''' </summary>
  Private _VerifyBuffer() As Byte = New Byte(1024 - 1) {}
  Private _WriteBuffer() As Byte = New Byte(1024 - 1) {}
  ''' <summary>
  ''' Set by WriteBufferWorker when its write ends, whether or not the write failed.
  ''' </summary>
  Private ReadOnly _WriteDone As New AutoResetEvent(False)
  ''' <summary>
  ''' Starts empty and grows in CompareBlock; ReadWorker fills it from the existing file.
  ''' </summary>
  Private _ReadBuffer As Byte() = New Byte(-1) {}
  Private _ReadDone As New AutoResetEvent(False)
  ''' <summary>
  ''' Files waiting to have their blocks prepared. _WritingFiles holds the batch the background
  ''' writer is working through, and ProcessPendingFiles swaps the two lists.
  ''' </summary>
  Private _PendingFiles As New List(Of PendingFile)
  Private _WritingFiles As New List(Of PendingFile)
  ''' <summary>
  ''' Set while no background WritePendingFiles batch is running. It starts set because no batch has
  ''' been queued yet.
  ''' </summary>
  Private _WriterIdle As New ManualResetEvent(True)
  ''' <summary>
  ''' Limit for queued bytes: the larger of 128 MiB and one sixty-fourth of physical memory. For
  ''' example, 16 GiB of memory gives 256 MiB, while 4 GiB gives 64 MiB, so the 128 MiB floor
  ''' applies.
  ''' </summary>
  Private ReadOnly _MemoryThreshold As Long = Math.Max(128 * 1048576L, CLng(My.Computer.Info.TotalPhysicalMemory) \ 64L)
  Private ReadOnly _MaxPendingFiles As Integer = 10000
  ''' <summary>
  ''' Scratch lists that are filled and cleared within ProcessPendingFiles. _VerifyBlocks and
  ''' _VerifyChecksums stay index-aligned for the Parallel.For.
  ''' </summary>
  Private _SolveContainers As New List(Of Catalog.Container)
  Private _SolveBlocks As New List(Of List(Of BlockRecord))
  Private _VerifyBlocks As New List(Of BlockRecord)
  Private _VerifyChecksums As New List(Of Catalog.BlockChecksum)
  ''' <summary>
  ''' Double buffer for WriteDirect. Chunks collect in _ChunksFilling while WriteChunks drains
  ''' _ChunksWriting. _ChunkWriterBusy is True while a WriteChunks batch has been queued and its
  ''' _ChunksWritten signal has not yet been consumed.
  ''' </summary>
  Private _ChunksFilling As New List(Of WriteChunk)
  Private _ChunksWriting As New List(Of WriteChunk)
  Private _ChunkWriterBusy As Boolean = False
  Private ReadOnly _ChunksWritten As New AutoResetEvent(False)
  ''' <summary>
  ''' The first write error of the file WriteDirect is writing, set by WriteChunks.
  ''' </summary>
  Private _ChunkWriteError As Exception


  ''' <summary>
  ''' For each item, builds the target folder from the merge mode, creates it if needed, checks for
  ''' stop and cancel, then calls RestoreChecked. The Finally block always runs, even after Exit Sub
  ''' on cancel. It writes the last queued batch, closes the log, logs the totals and sets Finished.
  ''' </summary>
  Friend Sub ExtractAll()
    Dim filesRestored, bytesRestored As Long
    Dim restorePath As String
    Dim index As Integer
    Dim item As Catalog.ArchiveItem
    Dim mode As RestoreOptionsDialog.MergeMode
    Dim startTime As DateTime = Now

    DiagnosticLogger.LogMessage(StringTable.bea(2078612133))
    DiagnosticLogger.LogMessage(StringTable.bea(2078612110), CurrentJob.Output)
    DiagnosticLogger.LogMessage(StringTable.bea(2078612212), CurrentJob.ExistingAction)

    If CurrentJob.ExistingAction = RestoreOptionsDialog.ConflictPolicy.Skip Then
      DiagnosticLogger.LogMessage(StringTable.bea(2078612186), CurrentJob.VerifyMode)
      DiagnosticLogger.LogMessage(StringTable.bea(2078612163), CurrentJob.FailedAction)
    End If

    DiagnosticLogger.LogMessage(StringTable.bea(2078612012), CurrentJob.PaddingStyle)

    Try

      For index = 0 To CurrentJob.Items.Count - 1
        item = CurrentJob.Items(index)

        restorePath = String.Empty
        mode = CurrentJob.Output

        ' SeparateObjectSets appends a folder name built from the item's sanitized display name to
        ' DestinationRoot. MergeObjectSets writes every item straight into DestinationRoot.
        Select Case mode
          Case RestoreOptionsDialog.MergeMode.SeparateObjectSets
            restorePath = CurrentJob.DestinationRoot & Utilities.HostQueryLabel(Utilities.SanitizeFileName(item.GetDisplayName()))
          Case RestoreOptionsDialog.MergeMode.MergeObjectSets
            restorePath = CurrentJob.DestinationRoot
          Case Else
            Throw New Utilities.UnsupportedPlatformException()
        End Select

        If Not Directory.Exists(restorePath) Then
          Directory.CreateDirectory(restorePath)
        End If

        ' Checked after the folder is made and before each item starts, so here cancellation only
        ' takes effect between items; within an item, only the writers' own checks apply.
        If Utilities.StopRequested Then Exit Sub

        If CurrentJob.CancelRequested Then Exit Sub

        item.RestoreChecked(restorePath, filesRestored, bytesRestored)
      Next

    Catch ex As Exception
      ' An error skips the remaining items and closes the log writer. The original error is shown
      ' on the main window through Invoke only when closing the writer also fails.
      DiagnosticLogger.LogMessage(StringTable.bea(2078611986), ex.Message, ex.StackTrace)
      Try
        If CurrentJob.LogWriter IsNot Nothing Then
          CurrentJob.LogWriter.Close()
          CurrentJob.LogWriter = Nothing
        End If
      Catch
        DiagnosticLogger.LogMessage(StringTable.bea(2078612067), ex.Message, ex.StackTrace)
        MainWindow.Instance.Invoke(MainWindow.Instance.ShowErrorMessage, New Object() {ex.Message})
      End Try
    Finally

      Try
        ' Writes the files still in _PendingFiles; without this call the last batch of small files
        ' would never reach disk.
        FlushPendingFiles()
        If CurrentJob.LogWriter IsNot Nothing Then
          CurrentJob.LogWriter.Close()
          CurrentJob.LogWriter = Nothing
        End If
      Catch closeEx As Exception
        DiagnosticLogger.LogMessage(StringTable.bea(2078612392), closeEx.Message, closeEx.StackTrace)
        MainWindow.Instance.Invoke(MainWindow.Instance.ShowErrorMessage, New Object() {closeEx.Message})
      End Try
      DiagnosticLogger.LogMessage(StringTable.bea(2078612470), Now.Subtract(startTime).TotalMinutes, filesRestored, bytesRestored)
      CurrentJob.Finished = True

      ProcessFinalizer.CollectGarbage()

    End Try

  End Sub

  ''' <summary>
  ''' Writes the first _WriteLength bytes of _WriteBuffer to _OutputStream, so _WriteLength must fit
  ''' in _WriteBuffer. It sets _WriteDone even when the write throws, so a thread waiting on
  ''' _WriteDone is always released.
  ''' </summary>
  Private Sub WriteBufferWorker()
    Try
      _OutputStream.Write(_WriteBuffer, 0, CInt(_WriteLength))
    Catch
    End Try

    _WriteDone.Set()

  End Sub

  ''' <summary>
  ''' Writes length bytes by repeating buffer from its start. For example, 300000 bytes with a
  ''' 131072-byte buffer take writes of 131072, 131072 and 37856. A length of zero or less writes
  ''' nothing.
  ''' </summary>
  Private Sub WriteFill(stream As RestoreFiles.OutputFile, buffer As Byte(), length As Long)
    ' A write error ends the fill and goes on to the caller, which reports the file as failed.
    Do While length > 0
      Dim count As Long = Math.Min(buffer.Length, length)
      stream.Write(buffer, 0, CInt(count))
      length -= count
    Loop
  End Sub

  ''' <summary>
  ''' Seeks _ReadStream to _ReadOffset and reads _ReadLength bytes into _ReadBuffer. A short seek, a
  ''' short read or any exception clears the whole buffer instead, so the caller compares against
  ''' zeros rather than stale data. _ReadDone is set in every case.
  ''' </summary>
  Private Sub ReadWorker()
    Try
      If _ReadOffset <> _ReadStream.Seek(_ReadOffset, SeekOrigin.Begin) Then Throw New Utilities.LoadStateException(StringTable.bea(2078612256))
      If _ReadStream.Read(_ReadBuffer, 0, CInt(_ReadLength)) <> _ReadLength Then Throw New Utilities.LoadStateException(StringTable.bea(2078612240))
    Catch
      Array.Clear(_ReadBuffer, 0, _ReadBuffer.Length)
    End Try

    _ReadDone.Set()

  End Sub

  ''' <summary>
  ''' Returns True when the existing file's bytes for the block match what a restore would write
  ''' there. The file region is read on a worker while the archive data is read into _VerifyBuffer
  ''' here. If that data validates, the two buffers are compared over block.Length bytes; otherwise
  ''' the region must hold the fill pattern.
  ''' </summary>
  Private Function CompareBlock(stream As RestoreFiles.OutputFile, block As BlockRecord) As Boolean
    Dim chunk As Long
    Dim size As Integer
    Dim remaining, offset As Long
    Dim damaged As Boolean = False

    ' Both buffers must hold the larger of the block length and the pointer's decompressed size,
    ' because either read may fill that much.
    size = CInt(block.Length)
    If block.Pointer IsNot Nothing Then size = CInt(Math.Max(size, block.Pointer.GetDecompressedSize()))
    If _VerifyBuffer.Length < size Then _VerifyBuffer = New Byte(size - 1) {}
    If _ReadBuffer.Length < size Then _ReadBuffer = New Byte(size - 1) {}

    _ReadStream = stream
    _ReadOffset = block.Offset
    _ReadLength = block.Length

    ' Reset before queuing so that the waits below wait for this read, not for a signal left over
    ' from an earlier one. Every path waits on _ReadDone before using _ReadBuffer or returning,
    ' since the worker still writes into that buffer.
    _ReadDone.Reset()

    ParallelLoop.QueueAction(StringTable.bea(2078612224), AddressOf ReadWorker)

    Dim pattern As Byte()
    If block.Pointer Is Nothing Then
      _ReadDone.WaitOne()
      If block.Status = Catalog.BlockStatus.Bad Then
        damaged = True
      End If
    Else
      Dim valid As Boolean
      Trace.Assert(block.Pointer IsNot Nothing, StringTable.bea(2078640272))
      valid = block.Pointer.TryReadValidated(_VerifyBuffer)
      ' A block's status is set here only while it is still Unknown, from whether its data
      ' validated; a status that is already set is kept.
      If block.Status = Catalog.BlockStatus.Unknown Then
        If valid Then
          block.Status = Catalog.BlockStatus.Good
        Else
          block.Status = Catalog.BlockStatus.Bad
        End If
      End If
      If valid Then
        _ReadDone.WaitOne()
        Return NativeMethods.Compare(_VerifyBuffer, _ReadBuffer, New IntPtr(block.Length)) = 0
      End If
      _ReadDone.WaitOne()
      damaged = True
    End If

    ' With no valid archive data, the file should hold padding. The damaged pattern is expected
    ' only for a Bad pointerless block or a failed read, and only when PaddingStyle is Damaged. A
    ' pointerless block not marked Bad is always expected to hold zeros.
    pattern = ZeroBuffer
    If damaged AndAlso CurrentJob.PaddingStyle = RestoreOptionsDialog.PaddingMode.Damaged Then
      pattern = DamagedBuffer
    End If

    remaining = block.Length
    offset = block.Offset
    ' Checked in pattern-sized steps straight from the stream on this thread. For example, a
    ' 300000-byte block is compared as 131072, 131072 and 37856 bytes, and any short seek, short
    ' read or mismatch returns False.
    Do While remaining > 0
      chunk = Math.Min(pattern.Length, remaining)
      If offset <> stream.Seek(offset, SeekOrigin.Begin) Then Return False
      If _ReadBuffer.Length < chunk Then _ReadBuffer = New Byte(CInt(chunk - 1)) {}
      If chunk <> stream.Read(_ReadBuffer, 0, CInt(chunk)) Then Return False
      If NativeMethods.Compare(_ReadBuffer, pattern, New IntPtr(chunk)) <> 0 Then Return False
      offset += chunk
      remaining -= chunk
    Loop

    Return True

  End Function

  ''' <summary>
  ''' Compares an existing file with the container's blocks, clipping any block that runs past
  ''' FileLength. NameSizeTail checks only the blocks that reach the end of the file, while All
  ''' checks every block; the first mismatch returns False. An open or read error also returns
  ''' False, but cancellation returns True, so the file counts as matching.
  ''' </summary>
  Private Function VerifyExistingFile(filePath As String, container As Catalog.Container, mode As RestoreOptionsDialog.VerifyLevel) As Boolean
    Trace.Assert(mode = RestoreOptionsDialog.VerifyLevel.All Or mode = RestoreOptionsDialog.VerifyLevel.NameSizeTail)
    Dim stream As RestoreFiles.OutputFile

    Try
      stream = New RestoreFiles.OutputFile(filePath, FileMode.Open, FileAccess.Read)
      Try
        _BlockReader.StartObject(container, True)
        Do While _BlockReader.ReadNext(_CurrentBlock)
          If CurrentJob.CancelRequested Then Return True

          ' For example, with a FileLength of 1000, a block at offset 900 with length 256 is cut
          ' to 100, and a block starting at 1000 or later gets a length of zero or less and is
          ' skipped below. The shared _CurrentBlock is changed in place.
          If _CurrentBlock.Offset + _CurrentBlock.Length > container.FileLength Then
            _CurrentBlock.Length = container.FileLength - _CurrentBlock.Offset
          End If

          If _CurrentBlock.Length > 0 Then
            Select Case mode
              Case RestoreOptionsDialog.VerifyLevel.NameSizeTail
                If _CurrentBlock.Length + _CurrentBlock.Offset >= container.FileLength AndAlso Not CompareBlock(stream, _CurrentBlock) Then
                  DiagnosticLogger.LogMessage(StringTable.bea(2078612327), _CurrentBlock)
                  Return False
                End If
              Case RestoreOptionsDialog.VerifyLevel.All
                If Not CompareBlock(stream, _CurrentBlock) Then
                  DiagnosticLogger.LogMessage(StringTable.bea(2078612347), _CurrentBlock)
                  Return False
                End If
              Case Else
                Throw New Utilities.UnsupportedPlatformException()
            End Select
          End If
        Loop
      Finally
        stream.Close()
      End Try
    Catch ex As Exception
      DiagnosticLogger.LogMessage(StringTable.bea(2078606520), ex.Message)
      Return False
    End Try

    Return True

  End Function

  ''' <summary>
  ''' Picks the final name for one file and queues it. usedNames maps upper-cased names to file
  ''' lengths, so names match regardless of case. Under Skip, a name already present is checked
  ''' according to VerifyMode and switches to FailedAction on a mismatch, while an unused name falls
  ''' through to Rename. Rename adds a counter until the name is free or 100 tries pass; Skip adds
  ''' the length to progress and stops; Overwrite keeps the name.
  ''' </summary>
  Friend Sub ResolveAndQueue(record As CacheRecord, folder As String, fileName As String, container As Catalog.Container, usedNames As Dictionary(Of String, Long))
    Dim name, note As String
    Dim action As RestoreOptionsDialog.ConflictPolicy
    Dim baseName, extension As String
    Dim dotIndex As Integer
    Dim sourceName As String
    Dim existingLength, attempt As Long

    ' With no container there is nothing to write, but its length still goes to ProgressBytes so
    ' that progress can reach the total.
    If container Is Nothing Then
      DiagnosticLogger.LogMessage(StringTable.bea(2078606491), fileName)
      SyncLock CurrentJob
        CurrentJob.ProgressBytes += record.FileLength
      End SyncLock
    Else
      If CurrentJob.CancelRequested Then
        DiagnosticLogger.LogMessage(StringTable.bea(2078606591), fileName)
        Exit Sub
      End If

      baseName = String.Empty
      extension = String.Empty
      ' Split at the last occurrence of the separator string so that rename counters go before it.
      ' When the separator is at the very start, the whole name becomes the base and the extension
      ' is left empty.
      dotIndex = fileName.LastIndexOf(StringTable.bea(2078619299), StringComparison.Ordinal)
      If dotIndex >= 0 Then
        baseName = fileName.Substring(0, dotIndex)
        extension = fileName.Substring(dotIndex, fileName.Length - dotIndex)
      Else
        baseName = fileName
      End If
      If baseName = String.Empty AndAlso extension <> String.Empty Then
        baseName = extension
        extension = String.Empty
      End If

      sourceName = record.Source.GetDisplayName() & Path.DirectorySeparatorChar & record.ParentFolder.GetPath() & Path.DirectorySeparatorChar & fileName

      name = fileName
      action = CurrentJob.ExistingAction
      note = String.Empty

      If action = RestoreOptionsDialog.ConflictPolicy.Skip Then
        existingLength = 0
        ' Keys are upper-cased with the invariant culture, so "Report" and "REPORT" find the same
        ' entry and its stored length.
        If usedNames.TryGetValue(name.ToUpperInvariant(), existingLength) Then
          Select Case CurrentJob.VerifyMode
            Case RestoreOptionsDialog.VerifyLevel.NameOnly
              note = StringTable.bea(2078606529)
            Case RestoreOptionsDialog.VerifyLevel.NameSize
              If container.FileLength <> existingLength Then
                action = CurrentJob.FailedAction
                DiagnosticLogger.LogMessage(StringTable.bea(2078606376), container.FileLength, existingLength, name)
                note = StringTable.bea(2078606338)
              End If
            ' The length is checked first, and only an equal length leads to reading the file with
            ' VerifyExistingFile.
            Case RestoreOptionsDialog.VerifyLevel.NameSizeTail, RestoreOptionsDialog.VerifyLevel.All
              If container.FileLength <> existingLength Then
                action = CurrentJob.FailedAction
                DiagnosticLogger.LogMessage(StringTable.bea(2078606376), container.FileLength, existingLength, name)
                note = StringTable.bea(2078606338)
              ElseIf Not VerifyExistingFile(folder & name, container, CurrentJob.VerifyMode) Then
                action = CurrentJob.FailedAction
                DiagnosticLogger.LogMessage(StringTable.bea(2078606441), name)
                note = StringTable.bea(2078606411)
              End If
          End Select
        Else
          action = RestoreOptionsDialog.ConflictPolicy.Rename
        End If
      End If

      Select Case action
        Case RestoreOptionsDialog.ConflictPolicy.Rename
          attempt = 0
          ' Each try builds baseName, the first table string, the counter, the second table string
          ' and the extension. For example, the third try uses counter 3, and after 100 tries the
          ' loop stops with the last name it built.
          Do While attempt < 100 AndAlso usedNames.ContainsKey(name.ToUpperInvariant())
            If CurrentJob.CancelRequested Then Exit Sub
            DiagnosticLogger.LogMessage(StringTable.bea(2078606773), folder & name)
            attempt += 1
            name = baseName & StringTable.bea(2078606744) & attempt.ToString() & StringTable.bea(2078606737) & extension
          Loop
          usedNames.Add(name.ToUpperInvariant(), record.FileLength)
          DiagnosticLogger.LogMessage(StringTable.bea(2078606729), folder & name)
          If CurrentJob.LogWriter IsNot Nothing Then
            If attempt <> 0 Then
              CurrentJob.LogWriter.WriteLine(StringTable.bea(2078606844), sourceName, folder & name, StringTable.bea(2078606823), note)
            Else
              CurrentJob.LogWriter.WriteLine(StringTable.bea(2078606844), sourceName, folder & name, StringTable.bea(2078606795), note)
            End If
          End If
        Case RestoreOptionsDialog.ConflictPolicy.Skip
          DiagnosticLogger.LogMessage(StringTable.bea(2078606654), folder & name)
          If CurrentJob.LogWriter IsNot Nothing Then
            CurrentJob.LogWriter.WriteLine(StringTable.bea(2078606625), sourceName, folder & name, StringTable.bea(2078606601))
          End If
          ' Skipped files are never written, so their whole length is added to progress here.
          SyncLock CurrentJob
            CurrentJob.ProgressBytes += record.FileLength
          End SyncLock
          Exit Sub
        Case RestoreOptionsDialog.ConflictPolicy.Overwrite
          DiagnosticLogger.LogMessage(StringTable.bea(2078606717), folder & name)
          If CurrentJob.LogWriter IsNot Nothing Then
            CurrentJob.LogWriter.WriteLine(StringTable.bea(2078606844), sourceName, folder & name, StringTable.bea(2078606795), note)
          End If
      End Select

      ' The name gets the folder prefix, and the full path is also recorded under its upper-cased
      ' form before the file is queued.
      name = folder & name
      usedNames(name.ToUpperInvariant()) = record.FileLength
      QueueFile(record, container, name)
    End If

  End Sub

  ''' <summary>
  ''' Flushes the queue first when this file would take _QueuedBytes past _MemoryThreshold or the
  ''' queue already holds 10000 files. Files larger than the threshold, and every file under Skip
  ''' with NameSizeTail or All, go to WriteDirect; the rest wait in _PendingFiles.
  ''' </summary>
  Private Sub QueueFile(record As CacheRecord, container As Catalog.Container, targetPath As String)
    If _QueuedBytes + record.FileLength > _MemoryThreshold Or _PendingFiles.Count >= _MaxPendingFiles Then
      ProcessPendingFiles()
      Trace.Assert(_PendingFiles.Count = 0, StringTable.bea(2078606682))
    End If

    Dim verify As Boolean = False
    If CurrentJob.ExistingAction = RestoreOptionsDialog.ConflictPolicy.Skip Then
      Select Case CurrentJob.VerifyMode
        Case RestoreOptionsDialog.VerifyLevel.NameOnly, RestoreOptionsDialog.VerifyLevel.NameSize
          verify = False
        Case RestoreOptionsDialog.VerifyLevel.NameSizeTail, RestoreOptionsDialog.VerifyLevel.All
          verify = True
        Case Else
          Throw New NotImplementedException()
      End Select
    End If

    ' Waits for any background batch to finish before writing directly, since WriteDirect uses the
    ' same _OutputStream. The second wait follows the WritePendingFiles call, which resets and
    ' then sets _WriterIdle itself.
    If record.FileLength > _MemoryThreshold Or verify Then
      _WriterIdle.WaitOne()
      WritePendingFiles()
      _WriterIdle.WaitOne()
      WriteDirect(record, container, targetPath)
      Exit Sub
    End If

    Dim pending As New PendingFile()
    pending.Entry = record
    pending.Source = container
    pending.DestinationPath = targetPath
    _PendingFiles.Add(pending)
    _QueuedBytes += Math.Max(record.FileLength, 1024L)
  End Sub

  ''' <summary>
  ''' Prepares the queued files on the calling thread. SolveTree gets each file's Blocks list, each
  ''' block with a pointer gets a PrepareRead result, and WorkerPool.RunCycle runs. Every pointer
  ''' block is then read from cache or mirror in parallel and marked Good or Bad. Finally the method
  ''' waits for the previous batch, swaps the lists and queues WritePendingFiles, so writing one
  ''' batch overlaps preparing the next.
  ''' </summary>
  Private Sub ProcessPendingFiles()
    Dim i, j As Integer
    Dim totalBytes As Long
    Dim pending As PendingFile
    Dim block As BlockRecord
    Dim started As DateTime = Now
    Dim prepareSeconds, waitSeconds As Double

    totalBytes = 0
    For i = 0 To _PendingFiles.Count - 1
      totalBytes += _PendingFiles(i).Entry.FileLength
    Next

    DiagnosticLogger.LogMessage(StringTable.bea(2078606677), _PendingFiles.Count, Formatter.FormatSize(totalBytes))

    If _PendingFiles.Count > 0 Then
      For i = 0 To _PendingFiles.Count - 1
        pending = _PendingFiles(i)
        ' The lists added are the files' own Blocks lists, not copies, so whatever SolveTree puts
        ' into them is what the loops below read.
        _SolveContainers.Add(pending.Source)
        _SolveBlocks.Add(pending.Blocks)
      Next

      TreeSolver.SolveTree(_SolveContainers, _SolveBlocks, _SolveContainers.Count, False)
      _SolveContainers.Clear()
      _SolveBlocks.Clear()

      For i = 0 To _PendingFiles.Count - 1
        pending = _PendingFiles(i)
        For j = 0 To pending.Blocks.Count - 1
          block = pending.Blocks(j)
          ' Checksums gets exactly one entry per block, Nothing for blocks without a pointer, so
          ' index j names the same block in both Blocks and Checksums.
          If block.Pointer Is Nothing Then
            pending.Checksums.Add(Nothing)
          Else
            pending.Checksums.Add(block.Pointer.PrepareRead())
          End If
        Next
      Next

      WorkerPool.RunCycle()

      Trace.Assert(_VerifyBlocks.Count = 0)
      For i = 0 To _PendingFiles.Count - 1
        pending = _PendingFiles(i)
        For j = 0 To pending.Blocks.Count - 1
          If pending.Blocks(j).Pointer IsNot Nothing Then
            _VerifyBlocks.Add(pending.Blocks(j))
            _VerifyChecksums.Add(pending.Checksums(j))
          End If
        Next
      Next

      Parallel.For(0, _VerifyBlocks.Count,
        Sub(blockIndex As Integer)
          Dim verifyChecksum As Catalog.BlockChecksum = _VerifyChecksums(blockIndex)
          Dim verifyBlock As BlockRecord = _VerifyBlocks(blockIndex)
          If BlockPointer.TryReadFromCache(verifyChecksum, blockIndex) OrElse BlockPointer.TryRepairFromMirror(verifyChecksum, blockIndex) Then
            verifyBlock.Status = Catalog.BlockStatus.Good
            Return
          End If
          verifyBlock.Status = Catalog.BlockStatus.Bad
        End Sub)

      _VerifyBlocks.Clear()
      _VerifyChecksums.Clear()
    End If

    prepareSeconds = Now.Subtract(started).TotalSeconds
    started = Now
    ' The previous batch must finish before _WritingFiles can be replaced; the time spent waiting
    ' is logged separately from the preparing time.
    _WriterIdle.WaitOne()
    waitSeconds = Now.Subtract(started).TotalSeconds

    DiagnosticLogger.LogMessage(StringTable.bea(2078607019), _PendingFiles.Count, Formatter.FormatSize(totalBytes), prepareSeconds, waitSeconds)

    Trace.Assert(_WritingFiles.Count = 0)
    Utilities.Swap(_PendingFiles, _WritingFiles)
    _QueuedBytes = 0
    ' Reset before queuing, so a caller waiting on _WriterIdle cannot get past before this batch
    ' has run.
    _WriterIdle.Reset()
    ParallelLoop.QueueAction(StringTable.bea(2078607068), AddressOf WritePendingFiles)
  End Sub

  ''' <summary>
  ''' Writes each file in _WritingFiles in order, clipping each block to what is left of the file's
  ''' length. Bad blocks get the padding pattern, blocks without data get zeros and the rest get
  ''' their prepared data. A file whose blocks end early is padded with zeros. A failing file is
  ''' logged and the next one starts. Cancel or stop returns, but the stream still closes and
  ''' _WriterIdle is still set.
  ''' </summary>
  Private Sub WritePendingFiles()
    Dim pending As PendingFile
    Dim i, j As Integer
    Dim remaining, totalBytes As Long
    Dim started As DateTime = Now

    totalBytes = 0
    For i = 0 To _WritingFiles.Count - 1
      totalBytes += _WritingFiles(i).Entry.FileLength
    Next

    DiagnosticLogger.LogMessage(StringTable.bea(2078607048), _WritingFiles.Count, Formatter.FormatSize(totalBytes))

    _WriterIdle.Reset()
    Try
      For i = 0 To _WritingFiles.Count - 1
        pending = _WritingFiles(i)
        Try
          _OutputStream = Nothing
          ' The record's tick values are turned into the two dates passed to OutputFile.
          _OutputStream = New RestoreFiles.OutputFile(pending.DestinationPath, FileMode.Create, FileAccess.Write, New Date(CLng(pending.Entry.ModifiedTicks)), New Date(CLng(pending.Entry.CreationTicks)))
          remaining = pending.Entry.FileLength
          For j = 0 To pending.Blocks.Count - 1
            Dim block As BlockRecord = pending.Blocks(j)
            ' Blocks are clipped so that no more than the file's length (Entry.FileLength) is written.
            ' Any blocks left after that length is reached are ignored.
            _WriteLength = Math.Min(block.Length, remaining)
            If block.Status = Catalog.BlockStatus.Bad Then
              Select Case CurrentJob.PaddingStyle
                Case RestoreOptionsDialog.PaddingMode.Zeros
                  WriteFill(_OutputStream, ZeroBuffer, _WriteLength)
                Case RestoreOptionsDialog.PaddingMode.Damaged
                  WriteFill(_OutputStream, DamagedBuffer, _WriteLength)
                Case Else
                  Throw New Utilities.UnsupportedPlatformException()
              End Select
            ElseIf pending.Checksums(j) Is Nothing OrElse pending.Checksums(j).Pointer Is Nothing Then
              WriteFill(_OutputStream, ZeroBuffer, _WriteLength)
            Else
              Trace.Assert(pending.Checksums(j).Pointer IsNot Nothing, StringTable.bea(2078606894))
              WriteFill(_OutputStream, pending.Checksums(j).Data, _WriteLength)
            End If

            ' The prepared data is released as soon as its block has been written or padded.
            Catalog.ReleaseResidual(pending.Checksums(j))
            remaining -= _WriteLength
            SyncLock CurrentJob
              CurrentJob.ProgressBytes += _WriteLength
            End SyncLock
            If remaining = 0 Then Exit For
            If CurrentJob.CancelRequested Then Return
            If Utilities.StopRequested Then Return
          Next

          ' For example, a FileLength of 1000 with blocks totalling 600 leaves 400 bytes, which
          ' are written as zeros.
          If remaining > 0 Then
            _WriteLength = remaining
            WriteFill(_OutputStream, ZeroBuffer, _WriteLength)
            SyncLock CurrentJob
              CurrentJob.ProgressBytes += _WriteLength
            End SyncLock
          End If
        Catch ex As Exception
          DiagnosticLogger.LogMessage(StringTable.bea(2078606872), pending.DestinationPath, ex.Message)
        Finally
          CloseOutputStream(pending.DestinationPath)
        End Try
      Next
    Finally
      DiagnosticLogger.LogMessage(StringTable.bea(2078606962), _WritingFiles.Count, Formatter.FormatSize(totalBytes), Now.Subtract(started).TotalSeconds)
      _WritingFiles.Clear()
      _WriterIdle.Set()
    End Try
  End Sub

  ''' <summary>
  ''' The last ProcessPendingFiles queues the final batch, and the wait lasts until that batch has
  ''' been written and _WritingFiles cleared.
  ''' </summary>
  Private Sub FlushPendingFiles()
    ProcessPendingFiles()
    _WriterIdle.WaitOne()
    WritePendingFiles()
  End Sub

  ''' <summary>
  ''' Runs WorkerPool.RunCycle, then reads each chunk's prepared data from cache or mirror in
  ''' parallel. A chunk whose data neither read supplies is marked Damaged, so WriteChunks pads it;
  ''' chunks without a checksum are left unchanged.
  ''' </summary>
  Private Sub ResolveChunks()
    WorkerPool.RunCycle()
    Parallel.For(0, _ChunksFilling.Count,
      Sub(chunkIndex As Integer)
        Dim fillChunk As WriteChunk = _ChunksFilling(chunkIndex)
        If fillChunk.Checksum IsNot Nothing AndAlso Not BlockPointer.TryReadFromCache(fillChunk.Checksum, chunkIndex) AndAlso Not BlockPointer.TryRepairFromMirror(fillChunk.Checksum, chunkIndex) Then
          fillChunk.Damaged = True
        End If
      End Sub)
  End Sub

  ''' <summary>
  ''' Runs on a worker with _ChunkWriterBusy already True, writing the chunks of _ChunksWriting to
  ''' _OutputStream in order. Damaged chunks get the padding pattern, chunks without data get zeros
  ''' and the rest get their data. It then clears the list and sets _ChunksWritten, which
  ''' WriteDirect waits on before swapping lists again.
  ''' </summary>
  Private Sub WriteChunks()
    Trace.Assert(_ChunkWriterBusy, StringTable.bea(2078606917))
    Dim chunk As WriteChunk
    Dim index As Integer
    Dim count As Integer = _ChunksWriting.Count

    For index = 0 To _ChunksWriting.Count - 1
      Try
        chunk = _ChunksWriting(index)
      Catch ex As Exception
        ' Logs the list size at the start and now, with the index, before rethrowing.
        DiagnosticLogger.LogMessage(StringTable.bea(2078607281), ex.Message, count, index, _ChunksWriting.Count)
        Throw
      End Try

      ' After a failed write the file's later chunks are not written, and WriteDirect reports the
      ' error once the batch is done. The chunks are still released below.
      If _ChunkWriteError Is Nothing Then
        Try
          If chunk.Damaged Then
            Select Case CurrentJob.PaddingStyle
              Case RestoreOptionsDialog.PaddingMode.Zeros
                WriteFill(_OutputStream, ZeroBuffer, chunk.Length)
              Case RestoreOptionsDialog.PaddingMode.Damaged
                WriteFill(_OutputStream, DamagedBuffer, chunk.Length)
              Case Else
                Throw New Utilities.UnsupportedPlatformException()
            End Select
          ElseIf chunk.Checksum Is Nothing Then
            WriteFill(_OutputStream, ZeroBuffer, chunk.Length)
          Else
            _OutputStream.Write(chunk.Checksum.Data, 0, CInt(chunk.Length))
          End If
        Catch ex As Exception
          _ChunkWriteError = ex
        End Try
      End If

      If chunk.Checksum IsNot Nothing Then
        Catalog.ReleaseResidual(chunk.Checksum)
      End If

      Dim pool As ObjectPool(Of BlockRecord) = BlockRecord.Pool
      Dim block As BlockRecord = chunk.Block
      If block IsNot Nothing Then
        SyncLock pool.SyncRoot
          ' This returns to the pool the block that WriteDirect took with Rent.
          pool.Release(block)
        End SyncLock
      End If
    Next

    _ChunksWriting.Clear()
    _ChunksWritten.Set()
  End Sub

  ''' <summary>
  ''' Streams one file without queueing it. Each block read becomes a chunk clipped to the bytes
  ''' left in the file. Every 1000 chunks, the batch is resolved, the previous WriteChunks batch is
  ''' awaited and the lists are swapped, so one batch fills while the other writes. The last partial
  ''' batch is then written and awaited, and a stored write error is rethrown into the file's error
  ''' log. Bytes the reader did not cover are zero-filled unless the job was stopped.
  ''' </summary>
  Private Sub WriteDirect(record As CacheRecord, container As Catalog.Container, targetPath As String)
    DiagnosticLogger.LogMessage(StringTable.bea(2078607322), targetPath)
    Dim remaining As Long
    Dim chunk As WriteChunk

    Try
      _OutputStream = Nothing
      _ChunkWriteError = Nothing
      _OutputStream = New RestoreFiles.OutputFile(targetPath, FileMode.Create, FileAccess.Write, New Date(CLng(record.ModifiedTicks)), New Date(CLng(record.CreationTicks)))
      remaining = record.FileLength
      _BlockReader.StartObject(container, record.FileLength < 4398046511104L)

      Do While remaining > 0
        chunk = New WriteChunk()
        chunk.Block = BlockRecord.Pool.Rent()
        If Not _BlockReader.ReadNext(chunk.Block) Then Exit Do

        chunk.Length = Math.Min(chunk.Block.Length, remaining)
        ' A block without a pointer is padding: zeros when its status is Good; otherwise it is
        ' marked Damaged and padded according to PaddingStyle.
        If chunk.Block.Pointer Is Nothing Then
          chunk.Damaged = Not (chunk.Block.Status = Catalog.BlockStatus.Good)
          chunk.Checksum = Nothing
        Else
          chunk.Damaged = False
          chunk.Checksum = chunk.Block.Pointer.PrepareRead()
        End If

        remaining -= chunk.Length
        _ChunksFilling.Add(chunk)
        ' Progress counts a chunk when it is queued, before it is written.
        SyncLock CurrentJob
          CurrentJob.ProgressBytes += chunk.Length
        End SyncLock

        If _ChunksFilling.Count >= 1000 Then
          ResolveChunks()
          ' Waits only when a batch is outstanding, since _ChunksWritten is an AutoResetEvent and
          ' waiting without a queued batch would block.
          If _ChunkWriterBusy Then
            _ChunksWritten.WaitOne()
            _ChunkWriterBusy = False
          End If
          Utilities.Swap(_ChunksFilling, _ChunksWriting)
          _ChunkWriterBusy = True
          ParallelLoop.QueueAction(StringTable.bea(2078607161), AddressOf WriteChunks)
        End If

        ' A write error reported by the running batch stops reading further blocks.
        If CurrentJob.CancelRequested Or Utilities.StopRequested Or _ChunkWriteError IsNot Nothing Then Exit Do
      Loop

      If _ChunkWriterBusy Then
        _ChunksWritten.WaitOne()
        _ChunkWriterBusy = False
      End If

      ' The last batch is queued and awaited at once, so every chunk is written before the error
      ' check and before the stream closes.
      If _ChunksFilling.Count > 0 Then
        ResolveChunks()
        Utilities.Swap(_ChunksFilling, _ChunksWriting)
        _ChunkWriterBusy = True
        ParallelLoop.QueueAction(StringTable.bea(2078607158), AddressOf WriteChunks)
        _ChunksWritten.WaitOne()
        _ChunkWriterBusy = False
      End If
      If _ChunkWriteError IsNot Nothing Then Throw _ChunkWriteError

      If CurrentJob.CancelRequested Or Utilities.StopRequested Then Exit Sub

      ' For example, a FileLength of 1000 with blocks covering 700 leaves 300 zero bytes at the
      ' end.
      If remaining > 0 Then
        WriteFill(_OutputStream, ZeroBuffer, remaining)
      End If
    Catch ex As Exception
      DiagnosticLogger.LogMessage(StringTable.bea(2078606872), targetPath, ex.Message)
    Finally
      CloseOutputStream(targetPath)
    End Try
  End Sub

  ''' <summary>
  ''' Closing writes out what is still buffered, so it can fail like a write; the failure is
  ''' reported for the file in the same way.
  ''' </summary>
  Private Sub CloseOutputStream(targetPath As String)
    ' The field is Nothing when opening the file failed, because the callers clear it before each
    ' open.
    If _OutputStream Is Nothing Then Return
    Try
      _OutputStream.Close()
    Catch ex As Exception
      DiagnosticLogger.LogMessage(StringTable.bea(2078606872), targetPath, ex.Message)
    End Try
  End Sub

  ''' <summary>
  ''' A queued file: its record, container and target path. ProcessPendingFiles fills Checksums with
  ''' one entry for each entry in Blocks, at the same index.
  ''' </summary>
  Private Class PendingFile
    Friend Entry As CacheRecord
    Friend Source As Catalog.Container
    Friend DestinationPath As String
    Friend Blocks As New List(Of BlockRecord)
    Friend Checksums As New List(Of Catalog.BlockChecksum)
  End Class

  ''' <summary>
  ''' One block of a WriteDirect file. Length is already clipped to the bytes left in the file,
  ''' Block is the pool record that WriteChunks returns to the pool, and Checksum is Nothing for
  ''' blocks without data.
  ''' </summary>
  Private Class WriteChunk
    Friend Checksum As Catalog.BlockChecksum
    Friend Block As BlockRecord
    Friend Length As Long
    Friend Damaged As Boolean

    Public Overrides Function ToString() As String
      Return String.Format(StringTable.bea(2078611798), Length, Damaged, Block)
    End Function
  End Class

  ''' <summary>
  ''' Settings and state of one restore run. CancelRequested is polled by ExtractAll,
  ''' ResolveAndQueue, WritePendingFiles and WriteDirect. ProgressBytes grows from several threads
  ''' under SyncLock on the job. When LogWriter is Nothing, no per-file lines are written.
  ''' </summary>
  Friend Class ExtractJob
    Friend DestinationRoot As String
    Friend Items As New List(Of Catalog.ArchiveItem)
    Friend Finished As Boolean = False
    Friend TotalBytes As Long = 0
    Friend ProgressBytes As Long = 0
    Friend ProgressReporter As ProgressHelper.ProgressTracker
    Friend CancelRequested As Boolean = False
    Friend Label As String = String.Empty
    Friend Output As RestoreOptionsDialog.MergeMode
    Friend ExistingAction As RestoreOptionsDialog.ConflictPolicy
    Friend PaddingStyle As RestoreOptionsDialog.PaddingMode
    Friend VerifyMode As RestoreOptionsDialog.VerifyLevel
    Friend FailedAction As RestoreOptionsDialog.ConflictPolicy
    Friend LogWriter As StreamWriter
    Friend KeepPartial As Boolean
  End Class

End Module
