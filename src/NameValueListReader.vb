Imports System.IO
Imports System.Runtime.CompilerServices
Imports System.Text
Imports System.Threading

Public NotInheritable Class NameValueListReader
	''' <summary>
	''' Type codes are numbered from 0 in declaration order. ParseList casts the big-endian 32-bit
	''' code of each pair to this enum, but only a few members get their own case.
	''' </summary>
	Public Enum DataType As UInteger
		DATA_TYPE_UNKNOWN = 0
		DATA_TYPE_BOOLEAN
		DATA_TYPE_BYTE
		DATA_TYPE_INT16
		DATA_TYPE_UINT16
		DATA_TYPE_INT32
		DATA_TYPE_UINT32
		DATA_TYPE_INT64
		DATA_TYPE_UINT64
		DATA_TYPE_STRING
		DATA_TYPE_BYTE_ARRAY
		DATA_TYPE_INT16_ARRAY
		DATA_TYPE_UINT16_ARRAY
		DATA_TYPE_INT32_ARRAY
		DATA_TYPE_UINT32_ARRAY
		DATA_TYPE_INT64_ARRAY
		DATA_TYPE_UINT64_ARRAY
		DATA_TYPE_STRING_ARRAY
		DATA_TYPE_HRTIME
		DATA_TYPE_NVLIST
		DATA_TYPE_NVLIST_ARRAY
		DATA_TYPE_BOOLEAN_VALUE
		DATA_TYPE_INT8
		DATA_TYPE_UINT8
		DATA_TYPE_BOOLEAN_ARRAY
		DATA_TYPE_INT8_ARRAY
		DATA_TYPE_UINT8_ARRAY
	End Enum

	''' <summary>
	''' Maps each 64-bit value read under one particular top-level name to the index of the disk
	''' whose label held it. A repeated value keeps the last disk written. ResolveEntries uses this
	''' map to turn child values into disk indexes.
	''' </summary>
	Private Shared diskByGuid As New Dictionary(Of ULong, Integer)
	''' <summary>
	''' Set by ResolveEntries before each ReadLabel call, so that ParseList knows which disk the
	''' current list came from.
	''' </summary>
	Private Shared currentDisk As Integer
	Private Shared spareValue As ULong
	''' <summary>
	''' Gets one entry for each nested list or list array found at depth 1, across every disk. The
	''' same entry can appear once per disk until ResolveEntries removes the duplicates.
	''' </summary>
	Private Shared entries As New List(Of ListEntry)
	''' <summary>
	''' Replaced at each depth-1 nested list. Pairs at depths 2 and 3 write into whichever entry is
	''' current.
	''' </summary>
	Private Shared currentEntry As ListEntry
	''' <summary>
	''' Gets one block pointer for each 1024-byte label slot whose first eight bytes match the magic
	''' value in either byte order, collected over all disks.
	''' </summary>
	Friend Shared rootPointers As New List(Of BlockPointer)

	''' <summary>
	''' Writes nothing unless file logging is on. The lock keeps lines from different threads whole.
	''' A formatting failure is replaced by a line that describes the exception, and any exception
	''' from writing is swallowed so logging never throws into parsing.
	''' </summary>
	Private Shared Sub WriteLog(format As String, Optional arg0 As Object = Nothing, Optional arg1 As Object = Nothing, Optional arg2 As Object = Nothing, Optional arg3 As Object = Nothing, Optional arg4 As Object = Nothing, Optional arg5 As Object = Nothing, Optional arg6 As Object = Nothing, Optional arg7 As Object = Nothing, Optional arg8 As Object = Nothing, Optional arg9 As Object = Nothing)
		If DiagnosticLogger.IsFileLogging Then
			Try
				SyncLock DiagnosticLogger.LogLock
					Dim writer As StreamWriter = DiagnosticLogger.LogWriter
					Dim line As String
					Try
						Dim elapsed As TimeSpan = DateTime.Now.Subtract(DiagnosticLogger.StartTime)
						Dim prefix As String = String.Empty
						If DiagnosticLogger.IncludeTimingInfo Then
							' Prefixes the line with the time elapsed since the logger started and
							' with the managed thread id.
							prefix = String.Format(StringTable.bea(2078624209), New Object() {elapsed.Days, elapsed.Hours, elapsed.Minutes, elapsed.Seconds, elapsed.Milliseconds, Thread.CurrentThread.ManagedThreadId})
						End If
						Dim message As String = String.Format(format, New Object() {arg0, arg1, arg2, arg3, arg4, arg5, arg6, arg7, arg8, arg9})
						line = prefix & message
					Catch ex As Exception
						line = String.Format(StringTable.bea(2078624038), ex.Message, format, ex.StackTrace)
					End Try
					writer.WriteLine(line)
				End SyncLock
			Catch ex As Exception
			End Try
		End If
	End Sub

	Private Shared Function ReadUInt64LE(data As Byte(), index As Integer) As ULong
		' Little-endian: the byte at index is the lowest. For example, bytes 01 02 followed by six
		' zeros give 0x0201 = 513.
		Return CULng(data(index)) Or CULng(data(index + 1)) << 8 Or CULng(data(index + 2)) << 16 Or CULng(data(index + 3)) << 24 Or CULng(data(index + 4)) << 32 Or CULng(data(index + 5)) << 40 Or CULng(data(index + 6)) << 48 Or CULng(data(index + 7)) << 56
	End Function

	Private Shared Function ReadUInt64BE(data As Byte(), index As Integer) As ULong
		' Takes BitConverter's value and reverses its eight bytes, so the lowest byte (b0) becomes
		' the highest.
		Dim value As ULong = BitConverter.ToUInt64(data, index)
		Dim b0 As ULong = value And 255UL
		Dim b1 As ULong = (value >> 8) And 255UL
		Dim b2 As ULong = (value >> 16) And 255UL
		Dim b3 As ULong = (value >> 24) And 255UL
		Dim b4 As ULong = (value >> 32) And 255UL
		Dim b5 As ULong = (value >> 40) And 255UL
		Dim b6 As ULong = (value >> 48) And 255UL
		Return ((value >> 56) And 255UL) Or b6 << 8 Or b5 << 16 Or b4 << 24 Or b3 << 32 Or b2 << 40 Or b1 << 48 Or b0 << 56
	End Function

	Private Shared Function ReadUInt32BE(data As Byte(), index As Integer) As UInteger
		' Big-endian: the byte at index is the highest. For example, 00 00 01 02 gives 258.
		Return CUInt(data(index)) << 24 Or CUInt(data(index + 1)) << 16 Or CUInt(data(index + 2)) << 8 Or CUInt(data(index + 3))
	End Function

	''' <summary>
	''' Reads one disk's label areas and appends what it finds to the shared lists. The first region
	''' is scanned for matching slots. The second region is parsed as a name/value list, and the
	''' results are keyed to currentDisk, which the caller must set first.
	''' </summary>
	Private Shared Sub ReadLabel(diskIndex As Integer)
		Dim buffer As Byte()
		Dim offset As Integer

		Dim disk As DiskImage = Catalog.PoolDisks(diskIndex)
		WriteLog(StringTable.bea(2078617563), disk.Summary())
		' Reads 131072 bytes from position 131072 as ReadSectors takes it. That is 128 slots of
		' 1024 bytes each.
		buffer = New Byte(131071) {}
		disk.ReadSectors(131072L, buffer, buffer.Length, 0, 0)

		For offset = 0 To buffer.Length - 1 Step 1024
			Dim magic As ULong = ReadUInt64LE(buffer, offset)
			Dim swappedMagic As ULong = ReadUInt64BE(buffer, offset)
			' Within a slot, the version is at +8, the txg is at +16 and the block pointer at +40.
			' These are logged only for matching slots.
			Dim version As ULong = ReadUInt64LE(buffer, offset + 8)
			Dim txg As ULong = ReadUInt64LE(buffer, offset + 16)
			' Equivalent to the magic matching in either byte order.
			If Not (magic <> 12235020 And swappedMagic <> 12235020) Then
				WriteLog(StringTable.bea(2078617540), offset, magic, version, txg)
				Dim rootPointer As New BlockPointer()
				rootPointer.Populate(buffer, offset + 40, False, False)
				rootPointers.Add(rootPointer)
			End If
		Next
		' The second region is 114688 bytes read from position 16384. The list starts 4 bytes in,
		' and those 4 header bytes are skipped.
		buffer = New Byte(114687) {}
		disk.ReadSectors(16384L, buffer, buffer.Length, 0, 0)
		Dim position As UInteger = 4UI
		ParseList(buffer, position, 1)
	End Sub

	''' <summary>
	''' Recursive parser. Offset is passed ByRef and left just past whatever was consumed, so a
	''' caller continues right after a nested list. Any exception, such as reading past the buffer,
	''' is logged and ends only this level. The caller then resumes from wherever the offset
	''' stopped.
	''' </summary>
	Private Shared Sub ParseList(data As Byte(), ByRef offset As UInteger, depth As Integer)
		Try
			' Throws when nesting gets too deep. The Catch below turns that into a logged stop
			' instead of a stack overflow.
			RuntimeHelpers.EnsureSufficientExecutionStack()
			' The 8-byte list header (version and flags) is read but not used further.
			Dim listVersion As UInteger = ReadUInt32BE(data, CInt(offset))
			Dim listFlags As UInteger = ReadUInt32BE(data, CInt(offset + 4UI))
			offset += 8UI
			Do
				Dim pairStart As UInteger = offset
				Dim encodedSize As UInteger = ReadUInt32BE(data, CInt(offset))
				Dim decodedSize As UInteger = ReadUInt32BE(data, CInt(offset + 4UI))
				' A pair header with both sizes zero marks the end of the list. The offset moves
				' past it so that the parent continues after the list.
				If encodedSize = 0UI AndAlso decodedSize = 0UI Then
					offset += 8UI
					Exit Do
				End If
				Dim nameLength As UInteger = ReadUInt32BE(data, CInt(offset + 8UI))
				Dim name As String = Encoding.ASCII.GetString(data, CInt(offset + 12UI), CInt(nameLength))
				' Skips the 12-byte pair header and the name, padded to the multiple of 4 that
				' Formatter.RoundUpToMultiple gives.
				offset = CUInt(offset + 12L + Formatter.RoundUpToMultiple(nameLength, 4L))
				Dim valueType As DataType = CType(ReadUInt32BE(data, CInt(offset)), DataType)
				Dim elementCount As UInteger = ReadUInt32BE(data, CInt(offset + 4UI))
				offset += 8UI
				Select Case valueType
					Case DataType.DATA_TYPE_INT64, DataType.DATA_TYPE_UINT64
						Dim value As ULong = ReadUInt64BE(data, CInt(offset))
						WriteLog(StringTable.bea(2078617346), name, StrDup(depth, StringTable.bea(2078617441)), value)
						offset += 8UI
						' At the top level, this name records which disk the value came from.
						If depth = 1 AndAlso name = StringTable.bea(2078617433) Then
							diskByGuid(value) = currentDisk
						End If
						If depth = 2 Then
							If name = StringTable.bea(2078614211) Then
								currentEntry.DeviceNumber = value
							End If
							If name = StringTable.bea(2078617428) Then
								currentEntry.ParityCount = CInt(value)
							End If
							If name = StringTable.bea(2078617410) Then
								currentEntry.SizeShift = value
							End If
							' At depth 2, an entry of this one type name lists its own value as a
							' child. Other types get their children only from depth 3.
							If name = StringTable.bea(2078617433) AndAlso currentEntry.TypeName = StringTable.bea(2078615743) Then
								currentEntry.Children.Add(value)
							End If
						End If
						' Values at depth 3 come from lists nested inside an entry, such as
						' child-list arrays, and each one becomes a child of the current entry.
						If depth = 3 AndAlso name = StringTable.bea(2078617433) Then
							currentEntry.Children.Add(value)
						End If
					Case DataType.DATA_TYPE_STRING
						Dim stringLength As UInteger = ReadUInt32BE(data, CInt(offset))
						Dim text As String = Encoding.ASCII.GetString(data, CInt(offset + 4UI), CInt(stringLength))
						WriteLog(StringTable.bea(2078615722), name, StrDup(depth, StringTable.bea(2078617441)), text)
						' A string is a 4-byte length followed by its text padded to a multiple of
						' 4.
						offset = CUInt(offset + (4L + Formatter.RoundUpToMultiple(stringLength, 4L)))
						If depth = 2 AndAlso name = StringTable.bea(2078615690) Then
							currentEntry.TypeName = text
						End If
					Case DataType.DATA_TYPE_NVLIST
						' Only a depth-1 list starts a new entry, and it is added after its
						' contents are parsed. Deeper lists fill the same entry.
						If depth = 1 Then
							currentEntry = New ListEntry()
						End If
						WriteLog(StringTable.bea(2078615685), name)
						ParseList(data, offset, depth + 1)
						If depth = 1 Then
							entries.Add(currentEntry)
						End If
					Case DataType.DATA_TYPE_NVLIST_ARRAY
						If depth = 1 Then
							currentEntry = New ListEntry()
						End If
						For index As Integer = 0 To CInt(elementCount - 1)
							' Stops at the end of the buffer, or below if an element consumed
							' nothing, so the loop cannot spin on the same bytes.
							If offset >= CUInt(data.Length) Then
								Exit For
							End If
							WriteLog(StringTable.bea(2078615794), name, index)
							Dim elementStart As UInteger = offset
							ParseList(data, offset, depth + 1)
							If offset = elementStart Then
								Exit For
							End If
						Next
						If depth = 1 Then
							entries.Add(currentEntry)
						End If
					' Boolean pairs carry no value bytes, so the offset is not advanced.
					Case DataType.DATA_TYPE_BOOLEAN
						WriteLog(StringTable.bea(2078615783), name, StrDup(depth, StringTable.bea(2078617441)))
					Case Else
						WriteLog(StringTable.bea(2078615744), valueType, elementCount, offset)
						' A pair of a type not read here is stepped over by its encoded size; a size
						' that does not reach past the pair's header ends the list.
						If pairStart + encodedSize < offset Then Exit Do
						offset = pairStart + encodedSize
				End Select
			Loop
		Catch ex As Exception
			WriteLog(StringTable.bea(2078615582), ex.Message, ex.StackTrace)
		End Try
	End Sub

	''' <summary>
	''' Reads the labels of every pool disk and then fills Catalog.DiskMirrors, Catalog.Devices and
	''' Catalog.DiskDataOffsets from the collected entries.
	''' </summary>
	Friend Shared Sub ResolveEntries()
		Dim kind As Catalog.VdevKind
		For diskIndex As Integer = 0 To Catalog.PoolDisks.Count - 1
			currentDisk = diskIndex
			ReadLabel(currentDisk)
		Next

		Dim guids As ULong() = diskByGuid.Keys.ToArray()
		Dim diskIndices As Integer() = diskByGuid.Values.ToArray()
		' Orders the GUIDs by disk index for the log only.
		Array.Sort(diskIndices, guids)
		For i As Integer = 0 To guids.Length - 1
			WriteLog(StringTable.bea(2078615655), diskIndices(i), guids(i))
		Next

		Dim seen As New HashSet(Of String)()
		Dim uniqueEntries As New List(Of ListEntry)()
		For i As Integer = 0 To entries.Count - 1
			' Drops entries with no children and keeps the first of any entries whose text is
			' identical, such as the same label read from several disks.
			If entries(i).Children.Count <> 0 AndAlso Not seen.Contains(entries(i).ToString()) Then
				uniqueEntries.Add(entries(i))
				seen.Add(entries(i).ToString())
			End If
		Next

		entries = uniqueEntries
		' Sorts by DeviceNumber through ListEntry.CompareTo.
		entries.Sort()

		For i As Integer = 0 To entries.Count - 1
			WriteLog(StringTable.bea(2078615996), entries(i).ToString())
		Next

		' Every disk starts in its own group, containing only itself.
		Catalog.DiskMirrors = New List(Of Integer)(Catalog.PoolDisks.Count - 1) {}
		For i As Integer = 0 To Catalog.PoolDisks.Count - 1
			Dim group As New List(Of Integer)()
			group.Add(i)
			Catalog.DiskMirrors(i) = group
		Next

		For i As Integer = 0 To entries.Count - 1
			Dim entry As ListEntry = entries(i)
			Select Case entry.TypeName
				Case StringTable.bea(2078615743)
					kind = Catalog.VdevKind.Simple
				Case StringTable.bea(2078615990)
					kind = CType(entry.ParityCount, Catalog.VdevKind)
				' Every pair of distinct children that both map to disks links them. For example,
				' children on disks 0 and 2 give DiskMirrors(0) = {0, 2} and DiskMirrors(2) = {2,
				' 0}.
				Case StringTable.bea(2078615970)
					kind = Catalog.VdevKind.Simple
					For first As Integer = 0 To entry.Children.Count - 1
						Dim firstDisk As Integer = 0
						If diskByGuid.TryGetValue(entry.Children(first), firstDisk) Then
							For second As Integer = 0 To entry.Children.Count - 1
								If first <> second Then
									Dim secondDisk As Integer = 0
									If diskByGuid.TryGetValue(entry.Children(second), secondDisk) Then
										Catalog.DiskMirrors(firstDisk).Add(secondDisk)
									End If
								End If
							Next
						End If
					Next
				Case Else
					kind = Catalog.VdevKind.Simple
			End Select

			Dim width As Integer = entry.Children.Count
			' A kind whose value is 0 stores a single child disk.
			If kind = 0 Then
				width = 1
			End If
			' The block size is 1 << SizeShift, so a shift of 9 gives 512.
			Dim node As New Catalog.Dnode(kind, width, 1 << CInt(entry.SizeShift))
			' Children go into their own slots, clamped to width - 1, and an unknown GUID gives
			' -1. For kind 0, the loop stops at the first known child.
			For c As Integer = 0 To entry.Children.Count - 1
				Dim disk As Integer = 0
				If diskByGuid.TryGetValue(entry.Children(c), disk) Then
					node.ChildDisks(Math.Min(c, width - 1)) = disk
					If kind <> 0 Then
						Continue For
					End If
					Exit For
				End If
				node.ChildDisks(Math.Min(c, width - 1)) = -1L
			Next
			' Keyed by device number, so a later entry with the same number replaces an earlier
			' one.
			Catalog.Devices(CLng(entry.DeviceNumber)) = node
		Next

		For Each pair As KeyValuePair(Of Long, Catalog.Dnode) In Catalog.Devices
			WriteLog(StringTable.bea(2078615967), pair.Key, pair.Value)
		Next

		Catalog.DiskDataOffsets = New Long(Catalog.PoolDisks.Count - 1) {}
		For i As Integer = 0 To Catalog.PoolDisks.Count - 1
			' Every disk gets the same fixed data offset of 4194304.
			Catalog.DiskDataOffsets(i) = 4194304L
		Next
	End Sub

	''' <summary>
	''' Collects the fields of one depth-1 list. ToString gives the text that is used to detect
	''' duplicates.
	''' </summary>
	Private NotInheritable Class ListEntry
		Implements IComparable(Of ListEntry)

		Friend DeviceNumber As ULong
		Friend Children As New List(Of ULong)
		Friend TypeName As String = String.Empty
		Friend ParityCount As Integer = 0
		Friend SizeShift As ULong = 0UL

		Public Overrides Function ToString() As String
			' Shows the block size as 1 << SizeShift rather than the shift itself.
			Dim text As String = String.Format(StringTable.bea(2078617479), New Object() {Me.DeviceNumber, Me.TypeName, Me.ParityCount, 1 << CInt(Me.SizeShift)})
			For index As Integer = 0 To Me.Children.Count - 1
				text = text & StringTable.bea(2078615192) & Me.Children(index).ToString(StringTable.bea(2078617569))
			Next
			Return text
		End Function

		Public Function CompareTo(other As ListEntry) As Integer Implements IComparable(Of ListEntry).CompareTo
			' Orders by DeviceNumber only. List.Sort does not keep a fixed order for entries with
			' equal numbers.
			Return Me.DeviceNumber.CompareTo(other.DeviceNumber)
		End Function
	End Class

End Class
