' Presents one byte range of a disk image as its own storage node, and finds such ranges by
' scanning a disk for GPT and MBR partition tables. ScanDisk reads the first and last MiB of the
' disk and has ParseGptArea turn GPT headers and entries found there into partitions, which it
' sorts and de-duplicates. ScanMbr then walks the MBR and any chain of extended boot records,
' adding to the same results list. Each Partition built by Create holds exactly one child, and
' reads, writes, zero tests and mounting are forwarded to it with StartOffset added. Reads also
' update performance counters under a lock.
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Threading

Public NotInheritable Class Partition
    Inherits CompositeStorage

    ''' <summary>
    ''' Byte offset of the region inside the child storage; ReadSectors, WriteSectors and
    ''' IsRangeZero add it to the caller's offset, so partition offset 0 maps to this child offset.
    ''' </summary>
    Friend StartOffset As Long ' in bytes
    ''' <summary>
    ''' Byte length of the region, reported as UncompressedSize and shown by Details, ToString and
    ''' FillDetailsView.
    ''' </summary>
    Friend Length As Long ' in bytes
    ''' <summary>
    ''' Stays Area unless a scanner sets it: ScanMbr sets Primary or Extended, and ParseGptArea sets
    ''' GPT.
    ''' </summary>
    Friend Kind As PartitionKind = PartitionKind.Area

    ''' <summary>
    ''' Maps an MBR partition type byte to a display name; ScanMbr turns only entries whose type is
    ''' a key here into partitions.
    ''' </summary>
    Private Shared ReadOnly MbrPartitionTypes As Dictionary(Of Byte, String) = New Dictionary(Of Byte, String) From
    {
        {1, "FAT12"},
        {4, "FAT16"},
        {6, "FAT16"},
        {7, "NTFS, exFAT or HPFS"},
        {11, "FAT32"},
        {12, "FAT32"},
        {14, "FAT16"},
        {18, StringTable.bea(2078642684)},
        {66, StringTable.bea(2078642661)},
        {131, "Linux filesystem"}
    }

    ''' <summary>
    ''' MBR type bytes that ScanMbr follows into a nested boot record instead of creating a
    ''' partition.
    ''' </summary>
    Private Shared ReadOnly ExtendedPartitionTypes As Byte() = New Byte(1) {
        5,
        15
    }

    ''' <summary>
    ''' Type bytes that ScanMbr skips without logging them as unknown, since GPT entries are found
    ''' separately by ParseGptArea.
    ''' </summary>
    Private Shared ReadOnly ProtectiveMbrTypes As Byte() = New Byte(0) {
        238
    }

    ''' <summary>
    ''' Keys use the form TypeGuidText produces, and being a key here is also one of the tests in
    ''' GptEntry.IsValid; three keys share one display name.
    ''' </summary>
    Private Shared GptPartitionTypes As Dictionary(Of String, String) = New Dictionary(Of String, String) From
    {
        {StringTable.bea(2078642486), "unused entry"},
        {StringTable.bea(2078642540), "MBR partition scheme"},
        {StringTable.bea(2078642858), "EFI System partition"},
        {StringTable.bea(2078642932), "BIOS Boot partition"},
        {StringTable.bea(2078642722), "Microsoft reserved partition"},
        {StringTable.bea(2078642786), "Linux filesystem data"},
        {StringTable.bea(2078643107), "Solaris reserved"},
        {StringTable.bea(2078643183), StringTable.bea(2078643002)},
        {StringTable.bea(2078642996), StringTable.bea(2078643002)},
        {StringTable.bea(2078642959), StringTable.bea(2078643002)}
    }

    Public Overrides Property KindName As String
        Get
            ' Any Kind outside the four enum values throws instead of returning a name.
            Select Case Me.Kind
                Case PartitionKind.Area
                    Return "Area"
                Case PartitionKind.Extended
                    Return "Extended"
                Case PartitionKind.GPT
                    Return "GPT"
                Case PartitionKind.Primary
                    Return "Primary"
                Case Else
                    Throw New Utilities.UnsupportedPlatformException()
            End Select
        End Get
        Set(value As String)
            ' Kind is fixed by the scanners, so the name cannot be set.
            Throw New NotSupportedException()
        End Set
    End Property

    Friend Overrides ReadOnly Property Summary As String
        Get
            ' Comma-joined start offset, length and the child's own summary, so two partitions of
            ' one disk differ in the first two fields.
            Return String.Format("{0},{1},{2}", Me.StartOffset, Me.Length, Me.GetChildren()(0).Summary)
        End Get
    End Property

    Public Function FormatStartOffset() As String
        Return Formatter.FormatSize(Me.StartOffset)
    End Function

    Public Sub AssignLabel(label As String)
        Throw New InvalidOperationException(StringTable.bea(2078645463))
    End Sub

    Protected Overrides ReadOnly Property ShortKindName As String
        Get
            Select Case Me.Kind
                Case PartitionKind.Area
                    Return "Area"
                Case PartitionKind.Extended
                    Return "Extended"
                Case PartitionKind.GPT
                    Return "GPT"
                Case PartitionKind.Primary
                    Return "Primary"
                Case Else
                    Throw New Utilities.UnsupportedPlatformException()
            End Select
        End Get
    End Property

    Public Overrides Property Details As String
        Get
            Select Case Me.Kind
                Case PartitionKind.Area
                    ' For an Area the text is the size plus the child's details; the other kinds
                    ' use the type name and the enum name, for example "FAT32 partition with
                    ' Primary".
                    Return String.Format("{0} region of {1}",
                                         Formatter.FormatSize(Me.Length),
                                         Me.GetChildren()(0).Details)
                Case PartitionKind.Primary,
                     PartitionKind.Extended,
                     PartitionKind.GPT
                    Return String.Format("{0} partition with {1}",
                                         Me.PartitionTypeName,
                                         Me.Kind)
                Case Else
                    Throw New Utilities.UnsupportedPlatformException()
            End Select
        End Get
        Set(v As String)
            Throw New InvalidOperationException(StringTable.bea(2078645375))
        End Set
    End Property

    Friend Overrides ReadOnly Property UncompressedSize As Long
        Get
            ' The region's own length, not the child's size.
            Return Me.Length
        End Get
    End Property

    Friend Overrides ReadOnly Property CompressedSize As Long
        Get
            ' Taken from the child, so it describes the whole underlying image, not this region
            ' alone.
            Return Me.GetChildren()(0).CompressedSize
        End Get
    End Property

    Friend Overrides ReadOnly Property FormatKind As DiskImage.ImageFormat
        Get
            Return DiskImage.ImageFormat.Partition
        End Get
    End Property

    Friend Overrides Sub FillDetailsView(list As ListView)
        MyBase.FillDetailsView(list)
        If Not String.IsNullOrEmpty(Me.PartitionTypeName) Then
            AddDetailsRow(list, 0, "Label:", Me.PartitionTypeName, String.Empty)
        End If
        AddDetailsRow(list, 0, "Offset in bytes:", Me.StartOffset.ToString("N0"), String.Empty)
        ' Sector counts here always divide by 512, whatever LogicalSectorSize is; an offset of
        ' 1,048,576 bytes shows as 2048.
        AddDetailsRow(list, 1, "Offset in sectors:", (Me.StartOffset \ 512).ToString(), String.Empty)
        AddDetailsRow(list, 0, "Size in bytes:", Formatter.FormatSize(Me.Length), String.Empty)
        AddDetailsRow(list, 1, "Size in sectors:", (Me.Length \ 512).ToString(), String.Empty)
        AddDetailsRow(list, 0, "Read speed:", CStr(Me.PhysicalSectorSize), String.Empty)
        AddDetailsRow(list, 0, "Write speed:", CStr(Me.LogicalSectorSize), String.Empty)
        AddDetailsRow(list, 0, "Contents:", String.Empty, String.Empty)
        ' The child's rows follow under the Contents heading, so it must run after the partition's
        ' own rows.
        Me.GetChildren()(0).FillDetailsView(list)
    End Sub

    Friend Overrides Sub Mount()
        Me.GetChildren()(0).Mount()
    End Sub

    Friend Overrides Sub Unmount()
        Me.GetChildren()(0).Unmount()
    End Sub

    Friend Overrides Function IsRangeZero(offset As Long, count As Long) As Boolean
        ' Shifts the range into child coordinates; count is passed unchanged.
        Return Me.GetChildren()(0).IsRangeZero(offset + Me.StartOffset, count)
    End Function

    Friend Overrides Function ReadSectors(offset As Long, buffer() As Byte, count As Long, bufferOffset As Integer, options As Integer) As Boolean
        ' Starting time for the duration that the Finally block records.
        Dim started As DateTime = Now
        Try
            Return Me.GetChildren()(0).ReadSectors(offset + Me.StartOffset, buffer, count, bufferOffset, options)
        Finally
            ' The counters are updated in Finally, so a read that throws is still counted with its
            ' requested byte count; the byte total uses Interlocked because it sits outside the
            ' lock.
            Interlocked.Add(Me._perf_TotalBytesRead, count)
            Dim elapsed As TimeSpan = DateTime.Now.Subtract(started)
            ' The lock covers the four counters: the total duration, the longest single read in ms,
            ' the reads over 750 ms, and the number of reads.
            SyncLock Me._perf_Lock
                Me._perf_TotalElapsed = Me._perf_TotalElapsed.Add(elapsed)
                ' Converted to whole milliseconds before comparing; a 750.4 ms read rounds to 750
                ' and is not counted as slow.
                Dim ms As Long = CLng(elapsed.TotalMilliseconds)
                If ms > Me._perf_MaximumElapsedMs Then
                    Me._perf_MaximumElapsedMs = CULng(ms)
                End If
                If ms > 750 Then
                    Me._perf_NumSlowResponses += 1
                End If
                Me._perf_NumReads += 1
            End SyncLock
        End Try
    End Function

    Friend Overrides Function WriteSectors(offset As Long, buffer() As Byte, count As Long, bufferOffset As Integer, options As Integer) As Boolean
        ' Same offset shift as ReadSectors, with no timing or counters.
        Return Me.GetChildren()(0).WriteSectors(offset + Me.StartOffset, buffer, count, bufferOffset, options)
    End Function

    Friend Overrides Function CanSeek() As Boolean
        Return Me.GetChildren()(0).CanSeek()
    End Function

    Private Shared Function ComparePartitions(left As Partition, right As Partition) As Integer
        ' Orders partitions by ascending start byte for the sort in ScanDisk, so entries at the
        ' same offset become neighbours.
        Return left.StartOffset.CompareTo(right.StartOffset)
    End Function

    ''' <summary>
    ''' When the flag is true, the child is what FillPattern.OpenDiskImage builds from disk.GetSourcePath(). Otherwise
    ''' the child is the disk itself, so reads go straight to it.
    ''' </summary>
    Friend Shared Function Create(offset As Long, size As Long, disk As DiskImage, reopenDisk As Boolean) As Partition
        Dim result = New Partition()
        ' Each partition starts with one child and no path; every other member reads
        ' GetChildren()(0).
        result.thePath = String.Empty
        result.StartOffset = offset
        result.Length = size
        If reopenDisk Then
            result.GetChildren().Add(FillPattern.OpenDiskImage(disk.GetSourcePath(), DiskImage.EntryType.None))
        Else
            result.GetChildren().Add(disk)
        End If

        Return result
    End Function

    Friend Shared Sub ScanDisk(disk As DiskImage, finished As AutoResetEvent, results As List(Of CompositeStorage), reopenDisk As Boolean)
        ' The caller must pass an empty list, because GPT results are added before MBR results and
        ' nothing is cleared.
        Trace.Assert(results.Count = 0, StringTable.bea(2078645529))

        Try
            ' An empty disk yields no results; the Finally block still signals finished.
            If disk.UncompressedSize = 0 Then
                Return
            End If

            Dim sectorSizeInBytes = CInt(disk.LogicalSectorSize)
            Dim partitions As New List(Of Partition)()
            ' Both buffers are 1 MiB (1,048,576 bytes); disks smaller than this skip the GPT scan
            ' and get only the MBR scan.
            Dim head As Byte() = New Byte(1048575) {}
            Dim tail As Byte() = New Byte(1048575) {}
            If disk.UncompressedSize >= head.Length Then
                Dim headOffset As Long = 0
                ' Tail start is rounded down to a 512 multiple; for a 10,000,000-byte disk,
                ' 8,951,424 becomes 8,951,296.
                Dim tailOffset As Long = Formatter.RoundDownToMultiple(disk.UncompressedSize - tail.Length, 512L)
                disk.ReadSectors(headOffset, head, head.Length, 0, 0)
                disk.ReadSectors(tailOffset, tail, tail.Length, 0, 0)
                ' sectorSizeInBytes is passed ByRef, and each call first resets it to
                ' disk.LogicalSectorSize, so the value left by the head call, the last one, is
                ' what ScanMbr later uses.
                ParseGptArea(disk, tailOffset, tail, partitions, sectorSizeInBytes, reopenDisk)
                ParseGptArea(disk, headOffset, head, partitions, sectorSizeInBytes, reopenDisk)
                ' A table read from both the head and the tail yields the same entries twice;
                ' after sorting, neighbours with equal ToString text are treated as duplicates,
                ' and only the first is kept.
                partitions.Sort(AddressOf ComparePartitions)
                Dim k As Integer = 0
                Do While k < partitions.Count - 1
                    If partitions(k).ToString() = partitions(k + 1).ToString() Then
                        DiagnosticLogger.LogMessage(StringTable.bea(2078645974), partitions(k + 1).ToString(), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                        partitions.RemoveAt(k + 1)
                    Else
                        ' k only advances when no entry was removed, so runs of three or more
                        ' duplicates all collapse into one.
                        k += 1
                    End If
                Loop
                For Each p As Partition In partitions
                    results.Add(p)
                Next
            End If

            ' The MBR scan starts at byte 0 with depth 0, and its partitions are added after the
            ' GPT ones.
            ScanMbr(disk, 0, 0, 0, sectorSizeInBytes, results, reopenDisk)
        Finally
            If finished IsNot Nothing Then
                finished.[Set]()
            End If
        End Try
    End Sub

    Private Shared Sub ScanMbr(disk As DiskImage, contentOffsetFromDisk As Long, extendedStartOffset As Long, recurseCounter As Int32, contentSectorSizeInBytes As Long, results As List(Of CompositeStorage), reopenDisk As Boolean)
        ' Depth 0 is the MBR itself; chains deeper than 20 linked boot records are abandoned with
        ' a log message.
        If recurseCounter > 20 Then
            DiagnosticLogger.LogMessage("Possible recursion bug. Aborting trace task.", disk.Details, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            Return
        End If

        DiagnosticLogger.LogMessage("trace of {0}, startOffsetForTrace={3}, recurseCounter={2}", disk.Details, contentOffsetFromDisk, recurseCounter, extendedStartOffset, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        Dim mbr As Byte() = New Byte(511) {}
        disk.ReadSectors(contentOffsetFromDisk, mbr, mbr.Length, 0, 0)

        ' Byte 510 forms the high byte, so a sector ending 0x55 0xAA gives 0x55AA.
        Dim endOfSectorMark As UShort = CUShort(mbr(510)) << 8 Or mbr(511)
        If endOfSectorMark <> &H55AA And endOfSectorMark <> &H55BB Then
            Return
        End If

        For i As Integer = 0 To 3
            ' The four 16-byte entries start at byte 446: type at +4, little-endian start sector
            ' at +8 and sector count at +12.
            Dim j As Integer = 446 + i * 16
            Dim partitionType As Byte = mbr(j + 4)
            Dim lba As Long = BitConverter.ToUInt32(mbr, j + 8)
            Dim mbrSizeInSectors As Long = BitConverter.ToUInt32(mbr, j + 12)
            ' An entry with a zero type, start or size is treated as empty.
            If lba = 0 Or mbrSizeInSectors = 0 Or partitionType = 0 Then
                Continue For
            End If

            ' Both values become bytes here; a start of 2048 with 512-byte sectors gives
            ' 1,048,576.
            lba *= contentSectorSizeInBytes
            mbrSizeInSectors *= contentSectorSizeInBytes

            If ExtendedPartitionTypes.Contains(partitionType) Then
                Dim newStartOffset = extendedStartOffset
                ' Only the top-level extended entry sets the base; inside the chain, links stay
                ' relative to that first extended partition.
                If recurseCounter = 0 Then
                    newStartOffset = lba
                End If
                ' The next boot record is read at link start plus that base; with a base of
                ' 1,048,576 and a link of 4096 sectors, it is read at 1,048,576 + 2,097,152.
                ScanMbr(disk, lba + extendedStartOffset, newStartOffset, recurseCounter + 1, contentSectorSizeInBytes, results, reopenDisk)
            ElseIf MbrPartitionTypes.ContainsKey(partitionType) Then
                ' Partition starts are relative to the boot record holding them; an entry at
                ' sector 63 in a record at 1,048,576 starts at 1,080,832.
                Dim mbrElement = Create(lba + contentOffsetFromDisk, mbrSizeInSectors, disk, reopenDisk)
                mbrElement.LogicalSectorSize = contentSectorSizeInBytes
                mbrElement.PhysicalSectorSize = disk.PhysicalSectorSize
                mbrElement.PartitionTypeName = MbrPartitionTypes(partitionType)
                ' Entries found in the MBR itself are Primary, and those inside the extended chain
                ' are Extended.
                mbrElement.Kind = IIf(recurseCounter = 0, PartitionKind.Primary, PartitionKind.Extended)
                results.Add(mbrElement)
                DiagnosticLogger.LogMessage("PhysicalDiskSource: {0}", mbrElement.ToString(), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            Else
                If Not ProtectiveMbrTypes.Contains(partitionType) Then
                    DiagnosticLogger.LogMessage("Unknown partition type 0x{0:x2}.", partitionType, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                End If
            End If
        Next
    End Sub

    Private Shared Sub ParseGptArea(disk As DiskImage, bufferOffset As Long, buffer As Byte(), partitions As List(Of Partition), ByRef contentSectorSizeInBytes As Long, reopenDisk As Boolean)
        ' Each call starts from the disk's own sector size and only overrides it when it finds a
        ' plausible header.
        contentSectorSizeInBytes = disk.LogicalSectorSize
        For j As Long = 0 To buffer.Length - 1L Step 512
            ' Only 512-byte-aligned positions are checked; the single-byte test avoids building a
            ' string at most positions before the full 8-byte signature comparison.
            If buffer(CInt(j)) <> 69 OrElse Not StringTable.bea(2078645804) = Encoding.ASCII.GetString(buffer, CInt(j), 8) Then
                Continue For
            End If

            Dim header = New GptHeader()
            Utilities.ReadStructOffset(buffer, j, header)

            ' Absolute byte position of the header on the disk.
            Dim partitionOffset = bufferOffset + j
            ' A header stores its own sector number, so its byte position divided by that number
            ' is the sector size; a header at byte 4096 claiming sector 1 gives 4096.
            If partitionOffset Mod header.HeaderLba <> 0 Then
                Continue For
            End If

            Dim contentSectorSize = partitionOffset \ CLng(header.HeaderLba)
            ' Any other ratio means the match is not a usable header, and it is ignored.
            If contentSectorSize <> 512 And contentSectorSize <> 4096 Then
                Continue For
            End If

            contentSectorSizeInBytes = contentSectorSize
            DiagnosticLogger.LogMessage("StartOffset=0x{0:x}, ContentSectorSize={1}", partitionOffset, contentSectorSize, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        Next

        Dim entry As New GptEntry()
        ' Entries are not located through the header: every 128-byte slot after the first is
        ' decoded, and any slot that passes IsKnownType becomes a partition.
        For j As Long = 1 * 128 To buffer.Length - 1L Step 128
            Utilities.ReadStructOffset(buffer, j, entry)

            If Not entry.IsKnownType() Then
                ' Only slots that look like real entries are logged, so zeroed space stays quiet.
                If entry.IsValid() Then
                    DiagnosticLogger.LogMessage("GPT entry not unused, but format not recognized. guid={0}", entry.TypeGuidText(), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                End If
                Continue For
            End If

            ' Byte range from the entry's start and end sectors; FirstLba 2048 and LastLba 4095 at
            ' 512 bytes give offset 1,048,576 and length 1,048,576.
            Dim gptPartition = Create(entry.FirstLba * contentSectorSizeInBytes, entry.SectorCount() * contentSectorSizeInBytes, disk, reopenDisk)
            gptPartition.LogicalSectorSize = contentSectorSizeInBytes
            gptPartition.PhysicalSectorSize = disk.PhysicalSectorSize
            ' The lookup cannot miss here, because IsKnownType already required the key.
            gptPartition.PartitionTypeName = GptPartitionTypes(entry.TypeGuidText())

            gptPartition.Kind = PartitionKind.GPT
            partitions.Add(gptPartition)
            DiagnosticLogger.LogMessage("PhysicalDiskSource: {0}", gptPartition.ToString(), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        Next
    End Sub

    Public Overrides Function ToString() As String
        ' Also the key that ScanDisk uses to detect duplicates, so changing this text changes
        ' which partitions count as equal.
        Dim label As String = "unnamed"
        If Not String.IsNullOrEmpty(Me.PartitionTypeName) Then
            label = Me.PartitionTypeName
        End If
        ' Placeholders are out of order: {0} short kind, {2} formatted size, {5} child details,
        ' {1} label, {3} raw byte count and {4} start offset with digit grouping.
        Return String.Format("{0} of {2} on {5}: {1}, {3} bytes, starting at {4}",
                             Me.ShortKindName,
                             label,
                             Formatter.FormatSize(Me.Length),
                             Me.Length,
                             Me.StartOffset.ToString("N0"),
                             Me.GetChildren()(0).Details)
    End Function

    ''' <summary>
    ''' Fields map the 128-byte on-disk entry by explicit byte offsets, so ReadStructOffset can fill
    ''' it directly from a buffer position.
    ''' </summary>
    <StructLayout(LayoutKind.Explicit, Pack:=1, CharSet:=CharSet.Unicode)>
    Private NotInheritable Class GptEntry
        <FieldOffset(0)>
        Friend TypeGuid As Guid
        <FieldOffset(16)>
        Private UniqueGuid As Guid
        <FieldOffset(32)>
        Friend FirstLba As Long
        <FieldOffset(40)>
        Friend LastLba As Long
        <FieldOffset(48)>
        Friend Attributes As Long
        <FieldOffset(56)>
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=36, ArraySubType:=UnmanagedType.U1)>
        Private NameChars As Char()

        Friend Function NameAsNumber() As Long
            ' Null characters become spaces and are trimmed; CLng throws if the remaining text is
            ' not numeric.
            Return CLng(New String(Me.NameChars).Replace(ChrW(0), " "c).Trim())
        End Function

        Friend Function SectorCount() As Long
            ' Both bounds are inclusive, so 2048 to 4095 is 2048 sectors.
            Return Me.LastLba - Me.FirstLba + 1
        End Function

        Friend Function IsValid() As Boolean
            ' Rejects zero or negative bounds, an end not after the start, any set attribute bit
            ' among bits 4 to 23, an empty unique GUID, or a type missing from GptPartitionTypes.
            If Me.FirstLba <= 0 Then
                Return False
            ElseIf Me.LastLba <= 0 Then
                Return False
            ElseIf Me.LastLba <= Me.FirstLba Then
                Return False
            ElseIf (Me.Attributes And &HFFFFF0L) <> 0 Then
                Return False
            ElseIf Me.UniqueGuid.Equals(Guid.Empty) Then
                Return False
            ElseIf Not Partition.GptPartitionTypes.ContainsKey(Me.TypeGuidText()) Then
                Return False
            Else
                Return True
            End If
        End Function

        Friend Function IsKnownType() As Boolean
            If Not Me.IsValid() Then
                Return False
            ElseIf Not Partition.GptPartitionTypes.ContainsKey(Me.TypeGuidText()) Then
                Return False
            Else
                Return True
            End If
        End Function

        Friend Function TypeGuidText() As String
            ' Upper-case GUID text with two StringTable substrings removed; this is the key form
            ' of GptPartitionTypes.
            Return Me.TypeGuid.ToString().ToUpperInvariant().Replace(StringTable.bea(2078619679), String.Empty).Replace(StringTable.bea(2078619732), String.Empty)
        End Function
    End Class

    <StructLayout(LayoutKind.Explicit, Pack:=1)>
    Private NotInheritable Class GptHeader
        <FieldOffset(0)>
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=8, ArraySubType:=UnmanagedType.U1)>
        Private ReadOnly Signature As Char()
        <FieldOffset(24)>
        Friend HeaderLba As ULong
    End Class

    ''' <summary>
    ''' Area is the default; the scanners assign the other three kinds.
    ''' </summary>
    Friend Enum PartitionKind As Integer
        Area = 0
        Primary = 1
        Extended = 2
        GPT = 3
    End Enum

End Class
