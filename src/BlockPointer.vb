''' <summary>
''' Decodes 128-byte block-pointer records into objects, then reads, checks and repairs the blocks
''' they point to. Decode and DecodeAll take a digest of each record and pass it to Populate.
''' Populate splits the properties word, then fills in either the embedded payload or the three disk
''' addresses and the checksum words. PrepareRead, ReadFallback and TryReadValidated choose a copy
''' through IsAddressReadable and ReadCopy. Verify checks a block that has been read, first with
''' TryReadFromCache and then with TryRepairFromMirror. Good and Bad outcomes are recorded in
''' BlockMetadataStore, and reads of extra copies are serialized on one shared lock.
''' </summary>
<System.Runtime.InteropServices.StructLayout(System.Runtime.InteropServices.LayoutKind.Sequential, Pack:=1)>
Friend NotInheritable Class BlockPointer

   ''' <summary>
   ''' Shared instance that Decode returns for every record whose digest matches the digest of 128
   ''' zero bytes. All such callers share one object, so nobody may change its fields.
   ''' </summary>
   Friend Shared ReadOnly Empty As New BlockPointer

   ''' <summary>
   ''' The three copies, read from record bytes 0, 16 and 32. When Security is not Plain, only the
   ''' first two are used.
   ''' </summary>
   Private Address0, Address1, Address2 As Catalog.DiskAddress
   Friend BirthTxg As UInt64 = 0
   ''' <summary>
   ''' 128-bit digest of the whole 128-byte record. Equals and GetHashCode use it as the pointer's
   ''' identity, but it is only set when Populate is called with computeChecksum True or by Decode.
   ''' </summary>
   Friend Checksum As Wide128
   Friend ChecksumWord1 As UInt64
   Friend StoredSizeUnits, DecompressedSizeUnits As Int64
   Friend CompressionMethod As Catalog.CompressionType
   Friend ChecksumMethod As ChildWriter.CompressionKind
   Friend ObjectType As Catalog.ObjectType
   Friend Level As Integer
   Friend IsDeduplicated As Boolean
   Friend IsEncryptedFlag As Boolean
   Friend Security As Catalog.DataSecurity
   Friend IsEmbedded As Boolean
   Friend IsHoleWritten As Boolean
   Friend EmbeddedData() As Byte = Nothing
   Friend SavedBirth As UInt64
   Friend SavedChecksumWord As UInt32
   Friend Birth As UInt64
   Friend MacWord0 As UInt64
   Friend MacWord1 As UInt64
   Friend MaskedPropertiesWord As UInt64
   ''' <summary>
   ''' The four checksum words of the block's data (0x60 to 0x7F; word 1 is ChecksumWord1's), which
   ''' Catalog.Dnode.Validate compares.
   ''' </summary>
   Friend DataChecksum() As UInt64

   ''' <summary>
   ''' Payload word indexes in copy order. Words 6 and 10 are skipped because they sit at 0x30 and
   ''' 0x50, where the properties word and BirthTxg live. The 14 remaining words hold at most 112
   ''' bytes.
   ''' </summary>
   Private Shared ReadOnly EmbeddedWordOrder() As Integer =
      New Integer() {0, 1, 2, 3, 4, 5, 7, 8, 9, 11, 12, 13, 14, 15}

   ''' <summary>
   ''' One lock shared by all instances. It serializes the copy reads in TryRepairFromMirror,
   ''' TryReadValidated and ReadFallback.
   ''' </summary>
   Private Shared ReadOnly ReadLock As New LockHandle

   Shared Sub New()
      Dim emptyBuffer(127) As Byte

      ' readEmbedded is False here, so Empty keeps its raw size fields and no EmbeddedData.
      ' computeChecksum is True, which gives Decode the reference digest it compares against.
      Empty.Populate(emptyBuffer, 0, False, True)

   End Sub

   Public Sub New()
      ' Must be blank.
   End Sub

   ''' <summary>
   ''' Maps indexes 0 to 2 onto the three address fields. Any other index throws, including 2 when
   ''' GetAddressCount would report only two copies, because this method does not check Security.
   ''' </summary>
   Friend Function GetAddress(index As Integer) As Catalog.DiskAddress
      Const FirstCopy As Integer = 0
      Const SecondCopy As Integer = 1
      Const ThirdCopy As Integer = 2

      Select Case index
         Case FirstCopy
            Return Address0
         Case SecondCopy
            Return Address1
         Case ThirdCopy
            Return Address2
         Case Else
            Throw New System.IndexOutOfRangeException(String.Format(StringTable.Lookup(2078619959), index))
      End Select
   End Function

   Public Overrides Function GetHashCode() As Integer
      Return Checksum.GetHashCode
   End Function

   ''' <summary>
   ''' Two distinct pointers are equal when their record digests match, even if other fields were
   ''' changed after decoding.
   ''' </summary>
   Public Overrides Function Equals(obj As Object) As Boolean
      If Not TypeOf obj Is BlockPointer Then Return False
      Dim other As BlockPointer = CType(obj, BlockPointer)
      If Object.ReferenceEquals(Me, other) Then Return True
      Return Checksum = other.Checksum
   End Function

   ''' <summary>
   ''' Non-embedded sizes are counts of 512-byte sectors, while embedded sizes are already in bytes.
   ''' For example, 8 units gives 4096 bytes, but an embedded 8 stays 8.
   ''' </summary>
   Public Function GetStoredSize() As Int64
      If IsEmbedded Then
         Return StoredSizeUnits
      Else
         Return StoredSizeUnits * 512
      End If
   End Function

   Public Function GetDecompressedSize() As Int64
      If IsEmbedded Then
         Return DecompressedSizeUnits
      Else
         Return DecompressedSizeUnits * 512
      End If
   End Function

   ''' <summary>
   ''' Decodes count consecutive records in parallel. Record i starts at byte i*128 and goes into
   ''' results(i). Each task writes only its own slot, so the tasks share no state beyond the
   ''' arrays.
   ''' </summary>
   Friend Shared Sub DecodeAll(data() As Byte, results() As BlockPointer, count As Integer)
      Dim decoder As New BatchDecoder

      decoder.Source = data
      decoder.Results = results
      ' Uses count * 128L so that the product is a Long and a large count cannot overflow Integer.
      Trace.Assert(decoder.Source.Length >= count * 128L, StringTable.Lookup(2078619909))
      Trace.Assert(decoder.Results.Length >= count, StringTable.Lookup(2078620030))

      ' The records are independent and each result slot is written once, so completion order does
      ' not matter.
      Threading.Tasks.Parallel.For(0, CInt(count), AddressOf decoder.DecodeInto)

   End Sub

   ''' <summary>
   ''' Computes the record digest first. A record matching the Empty digest reuses Empty instead of
   ''' allocating. For any other record, Populate runs with readEmbedded True and computeChecksum
   ''' False, and the digest just computed is stored, so it is not calculated twice.
   ''' </summary>
   Friend Shared Function Decode(data() As Byte, offset As Int64, flag As Boolean) _
      As BlockPointer

      Dim low As UInt64
      Dim high As UInt64
      Dim result As BlockPointer

      NativeMethods.MD5Calc(data, CInt(offset), 128, low, high)
      If low = Empty.Checksum.Low And high = Empty.Checksum.High Then
         result = Empty
      Else
         result = New BlockPointer
         result.Populate(data, offset, True, False)
         result.Checksum.Low = low
         result.Checksum.High = high
      End If

      Return result

   End Function

   ''' <summary>
   ''' Assembles eight bytes little-endian, with the byte at index as the lowest. For example, bytes
   ''' 01 02 00 00 00 00 00 00 give &amp;H201.
   ''' </summary>
   Private Shared Function ReadUInt64LE(data() As Byte, index As Integer) As UInt64
      Return data(index) Or CULng(data(index + 1)) << 8 Or CULng(data(index + 2)) << 16 Or _
         CULng(data(index + 3)) << 24 Or CULng(data(index + 4)) << 32 Or _
         CULng(data(index + 5)) << 40 Or CULng(data(index + 6)) << 48 Or _
         CULng(data(index + 7)) << 56
   End Function

   ''' <summary>
   ''' Splits the record at offset into fields. The caller must supply at least 128 bytes from
   ''' offset. readEmbedded controls whether embedded sizes and payload are decoded, and
   ''' computeChecksum controls whether Checksum is filled.
   ''' </summary>
   Friend Sub Populate(data() As Byte, offset As Int64, readEmbedded As Boolean, _
      computeChecksum As Boolean)

      Dim word As UInt64
      Dim levelBits As Integer

      ' Properties word layout: bits 0-15 decompressed size, 16-31 stored size, 32-39 CompressionMethod,
      ' 40-47 ChecksumMethod, 48-55 ObjectType, and 56-63 the level byte with its flag bits.
      word = ReadUInt64LE(data, CInt(offset + &H30))
      DecompressedSizeUnits = CLng(word And &HFFFFUL)
      StoredSizeUnits = CLng((word >> &H10) And &HFFFFUL)
      CompressionMethod = CType((word >> &H20) And &HFFUL, Catalog.CompressionType)
      ChecksumMethod = CType((word >> &H28) And &HFFUL, ChildWriter.CompressionKind)
      ObjectType = CType((word >> &H30) And &HFFUL, Catalog.ObjectType)
      Level = CInt((word >> &H38) And &HFFUL)

      ' In the level byte, bits 0-4 are the indirection level, &H80 marks dedup, &H40 sets
      ' IsEncryptedFlag and &H20 turns on Security.
      levelBits = Level And &H1F
      IsDeduplicated = CBool(Level And &H80)
      IsEncryptedFlag = CBool(Level And &H40)
      Security = Catalog.DataSecurity.Plain
      ' With &H20 set, levels above 0 are Authenticated. At level 0, only the listed object types
      ' are Encrypted. For example, a level byte of &H21 gives Authenticated, and &H20 on a
      ' DMU_OT_DNODE gives Encrypted.
      If (Level And &H20) <> 0 Then
         If levelBits > 0 Then
            Security = Catalog.DataSecurity.Authenticated
         Else
            Select Case ObjectType
               Case Catalog.ObjectType.DMU_OT_DNODE, _
                  Catalog.ObjectType.DMU_OT_PLAIN_FILE_CONTENTS, _
                  Catalog.ObjectType.DMU_OT_DIRECTORY_CONTENTS, _
                  Catalog.ObjectType.DMU_OT_SA To Catalog.ObjectType.DMU_OT_SA_ATTR_LAYOUTS
                  Security = Catalog.DataSecurity.Encrypted
               Case Else
                  Security = Catalog.DataSecurity.Authenticated
            End Select
         End If
      End If
      ' The embedded flag is a bit of the compression byte. It is cleared from CompressionMethod
      ' on both paths below, so later checks see only the method itself.
      IsEmbedded = (CompressionMethod And Catalog.CompressionType.DMU_OT_NEWTYPE) <> 0

      BirthTxg = ReadUInt64LE(data, CInt(offset + &H50))

      If computeChecksum Then NativeMethods.MD5Calc(data, CInt(offset), 128, Checksum.Low, Checksum.High)

      If IsEmbedded Then

         IsHoleWritten = False

         If readEmbedded Then
            ' Embedded sizes are in bytes, not sectors. The low 25 bits hold the decompressed size
            ' minus one, and bits 25 to 31 hold the payload length minus one, capped at the 112
            ' bytes the record can carry.
            DecompressedSizeUnits = CLng(word And &H1FFFFFFUL) + 1
            ' The 7-bit field plus one ranges from 1 to 128, and the cap keeps it within 112. For
            ' example, a field value of 19 gives a 20-byte payload.
            StoredSizeUnits = Math.Min((word >> 25 And 127) + 1, 112)
            CompressionMethod = CType(CompressionMethod And (Not Catalog.CompressionType.DMU_OT_NEWTYPE), Catalog.CompressionType)

            Dim remaining As Int64 = Math.Min(StoredSizeUnits, 112L)
            ReDim EmbeddedData(CInt(remaining - 1))

            Dim wordIndex As Integer = 0
            ' Copies 8 bytes per word, with a shorter last chunk. For example, 20 bytes come from
            ' words 0, 1 and 2 in chunks of 8, 8 and 4.
            Do While remaining > 0
               Dim chunk As Int64 = Math.Min(8, remaining)
               Array.Copy(data, offset + EmbeddedWordOrder(wordIndex) * 8, EmbeddedData, CLng(wordIndex * 8), chunk)
               remaining -= chunk
               wordIndex += 1
            Loop

         End If

      Else

         EmbeddedData = Nothing

         Address0.Read(data, offset + 0)
         Address1.Read(data, offset + 16)
         Address2.Read(data, offset + 32)

         CompressionMethod = CType(CompressionMethod And (Not Catalog.CompressionType.DMU_OT_NEWTYPE), Catalog.CompressionType)

         ' Only non-embedded pointers lose the flag bits from Level; embedded ones keep the raw
         ' level byte.
         Level = levelBits
         ' Stored sizes are counts of 512-byte sectors minus one. A stored 7 becomes 8, which
         ' GetStoredSize turns into 4096 bytes.
         StoredSizeUnits += 1
         DecompressedSizeUnits += 1

         ChecksumWord1 = ReadUInt64LE(data, CInt(offset + &H68))
         ' A hole is a pointer whose checksum word 1 is zero and whose first copy has no allocated
         ' size.
         IsHoleWritten = (ChecksumWord1 = 0 AndAlso Address0.AllocatedSize = 0)
         DataChecksum = New UInt64() {ReadUInt64LE(data, CInt(offset + &H60)), ChecksumWord1, _
            ReadUInt64LE(data, CInt(offset + &H70)), ReadUInt64LE(data, CInt(offset + &H78))}

         ' Protected pointers reuse the third address slot (0x20-0x2F) for Birth and SavedBirth,
         ' which is why GetAddressCount then reports two copies. The MAC words overlap
         ' DataChecksum words 2 and 3.
         If Security <> Catalog.DataSecurity.Plain Then

            SavedBirth = ReadUInt64LE(data, CInt(offset + &H28))
            ' Reads the upper four bytes of the word at 0x58.
            SavedChecksumWord = BitConverter.ToUInt32(data, CInt(offset + &H58 + 4))
            Birth = ReadUInt64LE(data, CInt(offset + &H20))
            MacWord0 = ReadUInt64LE(data, CInt(offset + &H70))
            MacWord1 = ReadUInt64LE(data, CInt(offset + &H78))

            ' The mask clears bits 40 to 47 (the ChecksumMethod byte) and bit 62 (the 0x40 flag
            ' of the level byte), and keeps the rest of the properties word.
            MaskedPropertiesWord = word And &HBFFF00FFFFFFFFFFUL

            ' This runs after the mask was taken from the original word, so MaskedPropertiesWord
            ' does not depend on this change.
            ChecksumMethod = CType(ChecksumMethod Or ChildWriter.CompressionKind.ZIO_CHECKSUM_FOLDED, ChildWriter.CompressionKind)

         End If

      End If

   End Sub

   Public Overrides Function ToString() As String
      Dim text As New System.Text.StringBuilder
      Dim index As Integer

      ' Prints raw unit counts, not the byte sizes from GetStoredSize and GetDecompressedSize.
      text.AppendFormat(StringTable.Lookup(2078620023), DecompressedSizeUnits, StoredSizeUnits, CompressionMethod, ChecksumMethod, ObjectType, Level, ChecksumWord1, Checksum)
      text.AppendFormat(StringTable.Lookup(2078620315), Security, IsEncryptedFlag, EmbeddedData, IsDeduplicated)

      ' Lists all three addresses whatever Security says, so for protected pointers the third
      ' entry shows the reused slot bytes.
      For index = 0 To 2
         text.Append(StringTable.Lookup(2078620415) & CStr(index) & StringTable.Lookup(2078620398) & GetAddress(index).ToString)
      Next index

      Return text.ToString

   End Function

   Friend Function GetAddressCount() As Integer
      If Security <> Catalog.DataSecurity.Plain Then Return 2 Else Return 3
   End Function

   ''' <summary>
   ''' Embedded data is in the record and holes have no data, so neither needs a device read.
   ''' </summary>
   Friend Function NeedsNoDiskRead() As Boolean
      Return IsEmbedded OrElse IsHoleWritten
   End Function

   Friend Function IsHole() As Boolean
      Return Not IsEmbedded AndAlso IsHoleWritten
   End Function

   ''' <summary>
   ''' Sizes above 67108864 bytes, and pointers already marked Bad, get a block with no pointer.
   ''' Embedded pointers and unsupported compression get a block for Me without any read. Otherwise
   ''' only the first readable copy is read, and it is not validated here.
   ''' </summary>
   Friend Function PrepareRead() As Catalog.BlockChecksum
      If GetDecompressedSize() > 67108864 Then Return Catalog.NewBlock(Nothing)
      If GetStoredSize() > 67108864 Then Return Catalog.NewBlock(Nothing)
      ' Or evaluates both sides, so IsEmbedded is tested even when the compression check already
      ' decides the result.
      If Not Catalog.SupportedCompression(CInt(CompressionMethod)) Or IsEmbedded Then Return Catalog.NewBlock(Me)
      If BlockMetadataStore.GetStatus(Me) = Catalog.BlockStatus.Bad Then Return Catalog.NewBlock(Nothing)

      Dim index As Integer
      For index = 0 To GetAddressCount() - 1
         If IsAddressReadable(index) Then Return ReadCopy(index)
      Next index

      Return Catalog.NewBlock(Nothing)

   End Function

   ''' <summary>
   ''' A copy is readable when it has allocated space, its byte offset does not come out negative,
   ''' and its device is registered.
   ''' </summary>
   Private Function IsAddressReadable(index As Integer) As Boolean
      Dim address As Catalog.DiskAddress

      address = GetAddress(index)

      If address.AllocatedSize = 0 Then Return False
      If address.Offset * 512 < 0 Then Return False
      If Not Catalog.Devices.ContainsKey(address.DeviceId) Then Return False
      Return True

   End Function

   ''' <summary>
   ''' Must be preceded by IsAddressReadable for the same index, because the asserts below expect
   ''' exactly those conditions.
   ''' </summary>
   Private Function ReadCopy(index As Integer) As Catalog.BlockChecksum
      Dim block As Catalog.BlockChecksum = Nothing
      Dim address As Catalog.DiskAddress
      Dim device As Catalog.Dnode

      address = GetAddress(index)

      Trace.Assert(address.AllocatedSize <> 0)
      Trace.Assert(address.Offset * 512 >= 0)
      Trace.Assert(Catalog.Devices.ContainsKey(address.DeviceId))

      device = Catalog.Devices(address.DeviceId)

      If address.IsGang Then

         ' For a gang copy, only the 512-byte header at the offset is read. ReadGang then sets
         ' GangValid, and TryReadFromCache returns that value directly.
         block = device.ReadBlock(address.Offset * 512, Me, 512)
         block.IsGang = True

         WorkerPool.RunCycle()

         block.GangValid = device.ReadGang(block)

      Else

         block = device.ReadBlock(address.Offset * 512, Me, GetStoredSize())

      End If

      ' Attaches this pointer so that TryReadFromCache, TryRepairFromMirror and Verify can recover
      ' sizes, compression and addresses from the block.
      block.Pointer = Me

      Return block

   End Function

   ''' <summary>
   ''' Checks an already-read block without reading any further copy. Blocks without a pointer, or
   ''' with unsupported compression, fail.
   ''' </summary>
   Friend Shared Function TryReadFromCache(block As Catalog.BlockChecksum, mode As Integer) As Boolean
      Dim pointer As BlockPointer

      If block.IsGang Then Return block.GangValid
      If block.Pointer Is Nothing Then Return False

      pointer = block.Pointer

      Trace.Assert(block.Data.Length >= pointer.GetDecompressedSize, StringTable.Lookup(2078620391))

      ' Is the type known?
      If Not Catalog.SupportedCompression(CInt(pointer.CompressionMethod)) Then Return False

      ' An embedded pointer is checked only by decompressing its stored payload. It passes only if
      ' the output is exactly the decompressed size.
      If pointer.IsEmbedded Then

         Return Decompressor.Decompress(pointer.CompressionMethod, pointer.EmbeddedData, block.Data, CInt(pointer.GetDecompressedSize)) = _
            pointer.GetDecompressedSize

      Else

         If block.Length = 0 Then Return False

         ' Attempt authentication using the live copy of the data
         ' referenced by the block pointer.

         For index As Integer = 0 To pointer.GetAddressCount - 1 Step 1

            Dim address As Catalog.DiskAddress = pointer.GetAddress(index)
            Dim device As Catalog.Dnode = Nothing

            If address.AllocatedSize = 0 Then Continue For

            If Not Catalog.Devices.TryGetValue(address.DeviceId, device) Then Continue For

            If Not device.Validate(block, mode) Then Exit For

            BlockMetadataStore.SetStatus(pointer, Catalog.BlockStatus.Good)
            Return Decompressor.Decompress(pointer.CompressionMethod, block.RawData, block.Data, _
               CInt(pointer.GetDecompressedSize)) = _
               pointer.GetDecompressedSize

         Next index

      End If

      Return False

   End Function

   ''' <summary>
   ''' Reads the remaining copies under ReadLock and decompresses the first one that validates into
   ''' block.Data, marking the pointer Good. If no copy passes, the pointer is marked Bad.
   ''' </summary>
   Friend Shared Function TryRepairFromMirror(block As Catalog.BlockChecksum, mode As Integer) As Boolean
      Dim pointer As BlockPointer
      Dim index As Integer

      If block.Pointer Is Nothing Then Return False

      pointer = block.Pointer

      Trace.Assert(block.Data.Length >= pointer.GetDecompressedSize, StringTable.Lookup(2078620391))

      ' Is the type known?
      If Not Catalog.SupportedCompression(CInt(pointer.CompressionMethod)) Then Return False

      If pointer.IsEmbedded Then
         Return False
      Else
         If block.Length = 0 Then Return False

         ' Find the first copy that can be found on disk.
         For index = 0 To pointer.GetAddressCount - 1 Step 1

            pointer.GetAddress(index)

            If pointer.IsAddressReadable(index) Then Exit For

         Next index

         ' There are no live copies to verify against.  Running aggregate
         ' checks is considered here to be an all-or-nothing process.
         ' Therefore, there is no point to trying to reconstruct one
         ' copy.

         SyncLock ReadLock

            Dim copy As Catalog.BlockChecksum

            ' Starts after the copy found above, so that copy is not read again here.
            For index = index + 1 To pointer.GetAddressCount - 1 Step 1

               Dim address As Catalog.DiskAddress = pointer.GetAddress(index)

               If pointer.IsAddressReadable(index) Then

                  copy = pointer.ReadCopy(index)
                  Dim device As Catalog.Dnode = Catalog.Devices(address.DeviceId)

                  Try

                     WorkerPool.RunCycle()

                     ' Yes there are situations where a blkptr can
                     ' reference two different objects on disk!

                     ' Verify all live copies of the block.
                     If device.Validate(copy, mode) AndAlso _
                        Decompressor.Decompress(pointer.CompressionMethod, copy.RawData, block.Data, _
                           CInt(pointer.GetDecompressedSize)) = pointer.GetDecompressedSize Then

                        BlockMetadataStore.SetStatus(pointer, Catalog.BlockStatus.Good)
                        Return True

                     End If

                  Finally
                     ' Runs on every exit from the Try, including Return True, so each extra copy
                     ' read is released.
                     Catalog.ReleaseResidual(copy)
                  End Try

               End If

            Next index

         End SyncLock

         BlockMetadataStore.SetStatus(pointer, Catalog.BlockStatus.Bad)
         Return False

      End If

   End Function

   ''' <summary>
   ''' Reads the data into buffer, which must be at least the decompressed size. It returns True
   ''' only when a copy validates and decompresses exactly. A pointer already marked Bad returns
   ''' False at once without filling buffer.
   ''' </summary>
   Friend Function TryReadValidated(buffer() As Byte) As Boolean
      Dim index As Integer

      ' Rejected pointers fill the first min(buffer length, decompressed size) bytes before returning
      ' False.
      If Not Catalog.SupportedCompression(CInt(CompressionMethod)) Then
         NativeMethods.FillBytes(buffer, 0, CInt(Math.Min(CLng(buffer.Length), GetDecompressedSize())))
         Return False
      End If

      If Not Catalog.SupportedKinds(CInt(ChecksumMethod)) Then
         NativeMethods.FillBytes(buffer, 0, CInt(Math.Min(CLng(buffer.Length), GetDecompressedSize())))
         Return False
      End If

      ' A buffer shorter than the decompressed size is filled over its whole length, and the read
      ' fails.
      If buffer.Length < GetDecompressedSize() Then
         NativeMethods.FillBytes(buffer, 0, buffer.Length)
         Return False
      End If

      ' Embedded data needs no device: it is only decompressed and its length checked.
      If IsEmbedded Then Return Decompressor.Decompress(CompressionMethod, EmbeddedData, buffer, CInt(GetDecompressedSize())) = _
         GetDecompressedSize()
      If BlockMetadataStore.GetStatus(Me) = Catalog.BlockStatus.Bad Then Return False

      SyncLock ReadLock
         ' Unlike PrepareRead, each readable copy is tried in turn until one validates with mode 0
         ' and decompresses to exactly the decompressed size.
         For index = 0 To GetAddressCount() - 1
            Dim address As Catalog.DiskAddress = GetAddress(index)
            If IsAddressReadable(index) Then
               Dim device As Catalog.Dnode = Catalog.Devices(address.DeviceId)
               Dim copy As Catalog.BlockChecksum = ReadCopy(index)
               Try
                  WorkerPool.RunCycle()
                  If device.Validate(copy, 0) AndAlso _
                     Decompressor.Decompress(CompressionMethod, copy.RawData, buffer, CInt(GetDecompressedSize())) = GetDecompressedSize() Then
                     ' Records Good so that later PrepareRead and ReadFallback calls see the
                     ' result.
                     BlockMetadataStore.SetStatus(Me, Catalog.BlockStatus.Good)
                     Return True
                  End If
               Finally
                  Catalog.ReleaseResidual(copy)
               End Try
            End If
         Next index
      End SyncLock

      ' Reached when no copy passed. Recording Bad makes later calls skip all reads.
      BlockMetadataStore.SetStatus(Me, Catalog.BlockStatus.Bad)
      NativeMethods.FillBytes(buffer, 0, CInt(Math.Min(CLng(buffer.Length), GetDecompressedSize())))
      Return False

   End Function

   ''' <summary>
   ''' Do not allow aggregate recovery when dealing with opportunistic
   ''' data.  Instead, simply use the data for what it is worth.
   ''' </summary>
   Friend Function ReadFallback(ByRef result As Catalog.BlockStatus) As Catalog.BlockChecksum

      ' Result tells the caller how to read the return value. Nothing with Good means use the
      ' embedded data or a block already known good. Nothing with Bad means no usable data. A
      ' block with Unknown is an unvalidated first readable copy.
      result = Catalog.BlockStatus.Unknown

      If Not Catalog.SupportedCompression(CInt(CompressionMethod)) Then
         result = Catalog.BlockStatus.Bad
         Return Nothing
      End If

      If IsEmbedded Then
         result = Catalog.BlockStatus.Good
         Return Nothing
      End If

      If Not Catalog.SupportedKinds(CInt(ChecksumMethod)) Then
         result = Catalog.BlockStatus.Bad
         Return Nothing
      End If

      ' A status already stored in BlockMetadataStore is returned as is, without any read.
      result = BlockMetadataStore.GetStatus(Me)

      Select Case result
         Case Catalog.BlockStatus.Good
            Return Nothing
         Case Catalog.BlockStatus.Bad
            Return Nothing
      End Select

      SyncLock ReadLock

         ' Returns the first readable copy as it stands, with no validation and no try at the
         ' other copies.
         For index As Integer = 0 To GetAddressCount() - 1
            GetAddress(index)
            If IsAddressReadable(index) Then Return ReadCopy(index)
         Next index

         BlockMetadataStore.SetStatus(Me, Catalog.BlockStatus.Bad)
         result = Catalog.BlockStatus.Bad

         Return Nothing

      End SyncLock

   End Function

   ''' <summary>
   ''' Tries the cached block first and falls back to the mirrors. OrElse skips the repair once the
   ''' cache check passes. The pointer's final status is written here as well, even though the
   ''' helpers may already have set it.
   ''' </summary>
   Friend Shared Function Verify(block As Catalog.BlockChecksum, mode As Integer) As Catalog.BlockStatus

      Trace.Assert(block IsNot Nothing)

      If TryReadFromCache(block, mode) OrElse TryRepairFromMirror(block, mode) Then
         BlockMetadataStore.SetStatus(block.Pointer, Catalog.BlockStatus.Good)
         Return Catalog.BlockStatus.Good
      Else
         BlockMetadataStore.SetStatus(block.Pointer, Catalog.BlockStatus.Bad)
         Return Catalog.BlockStatus.Bad
      End If

   End Function

   ''' <summary>
   ''' Returns the first copy's offset in 512-byte units, not bytes. Embedded pointers give 0, so
   ''' they sort first among non-negative offsets.
   ''' </summary>
   Friend Function GetOffset() As Int64
      If IsEmbedded Then Return 0
      Return GetAddress(0).Offset
   End Function

   ''' <summary>
   ''' Orders pointers by first-copy offset, with Nothing after every pointer. For example, offsets
   ''' 8 and 3 compare as 1, and (Nothing, p) gives 1.
   ''' </summary>
   Friend Shared Function CompareByOffset(first As BlockPointer, second As BlockPointer) As Integer
      If first Is Nothing AndAlso second Is Nothing Then Return 0
      If first Is Nothing Then Return 1
      If second Is Nothing Then Return -1
      Return first.GetOffset.CompareTo(second.GetOffset)
   End Function

   ''' <summary>
   ''' Holds the shared arrays for DecodeAll, so that Parallel.For can call an instance method with
   ''' only the index.
   ''' </summary>
   Friend NotInheritable Class BatchDecoder
      Public Results() As BlockPointer, Source() As Byte
      Friend Sub DecodeInto(index As Integer)
         ' index * 128 is Integer arithmetic and is widened to the Int64 offset only afterwards.
         Results(index) = Decode(Source, index * 128, True)
      End Sub
   End Class

End Class
