' Attaches dataset names and creation times to chunk positions, then copies them into the archive
' cache entries. UpdateEntries first builds locationIndex, which maps every chunk link to that
' chunk's position, and then hands each pending chunk's root container to ProcessContainer.
' ProcessContainer resolves the container's blocks and scans their sectors for dataset child maps.
' It collects object names through CollectObjectNames, follows each named dataset to its head
' object, and turns the head object's block pointer into per-disk references. A reference that
' matches a key in locationIndex stores a LocationEntry in Catalog.DatasetLabels. The module-level
' buffers and lists are reused on every call and are not reset between UpdateEntries calls except
' where the code clears them, so locationIndex must be built before ProcessContainer runs.
Imports System.Runtime.InteropServices
Imports System.Text

Friend Module LabelCache

    ''' <summary>
    ''' Shared bonus record, overwritten from sectorBuffer for every dataset object read, so its
    ''' fields describe only the most recent read.
    ''' </summary>
    Private dirBonus As New DataBlock()
    ''' <summary>
    ''' Filled from a head object's bonus area. It supplies the addresses, stored size and
    ''' compression method that become ChildRef entries.
    ''' </summary>
    Private headPointer As New BlockPointer()
    ''' <summary>
    ''' One 512-byte sector. Every read of bonus data with ReadStructOffset or headPointer.Populate
    ''' follows a FindObjectAt call that was passed this buffer, so those reads depend on the buffer
    ''' still holding that call's sector.
    ''' </summary>
    Private sectorBuffer As Byte() = New Byte(511) {}
    ''' <summary>
    ''' Filled by TreeSolver.SolveRoot for one container at a time and emptied in ProcessContainer's
    ''' Finally block, so it starts empty for each container.
    ''' </summary>
    Private blockList As New List(Of BlockRecord)()
    ''' <summary>
    ''' Object number to name, filled through CollectObjectNames. When an object number repeats, the
    ''' name seen last is kept.
    ''' </summary>
    Private objectNames As New Dictionary(Of Long, String)()
    ''' <summary>
    ''' Built in full by UpdateEntries before any container is processed, and only read in
    ''' ProcessContainer.
    ''' </summary>
    Private locationIndex As New PartitionedDictionary(Of Wide128, Integer)()
    ''' <summary>
    ''' Scratch lists for the attributes of a directory or props object. They are cleared before
    ''' each ReadObjectAttributes call, so they hold only the latest object's attributes.
    ''' </summary>
    Private attrNames As New List(Of String)()
    Private attrValues As New List(Of ULong)()
    Private attrBytes As New List(Of Byte())()
    ''' <summary>
    ''' Scratch lists for a ZAP metadata child of the root, cleared before each read.
    ''' </summary>
    Private childNames As New List(Of String)()
    Private childValues As New List(Of ULong)()
    Private childBytes As New List(Of Byte())()
    ''' <summary>
    ''' Only added to and never cleared here, so each attribute-name signature is logged at most
    ''' once for the life of the module.
    ''' </summary>
    Private loggedSignatures As New HashSet(Of String)()

    ''' <summary>
    ''' Rebuilds dataset names for all pending chunks, then copies each located name and creation
    ''' time into the cache entries. Catalog.NamingDone is False while this runs and is set True only on a
    ''' full pass.
    ''' </summary>
    Friend Sub UpdateEntries()
        Catalog.NamingDone = False

        ' The list is filled only while it is empty. Later calls keep its length and any labels
        ' set by earlier runs, and those labels take part in the copy below.
        If Catalog.DatasetLabels.Count = 0 Then
            For i = 0 To DependencyIndex.Chunks.Count - 1
                Catalog.DatasetLabels.Add(Nothing)
            Next
        End If

        ' Maps each link of each chunk to that chunk's position, the same position used for
        ' Catalog.DatasetLabels.
        locationIndex.Clear()
        ' Example: if chunk 3 has two links, both keys map to 3, and a later hit on either link
        ' writes Catalog.DatasetLabels(3).
        For chunk = 0 To DependencyIndex.Chunks.Count - 1
            Dim chunkId As ULong = DependencyIndex.ChunkIds(chunk)
            Dim links As List(Of Wide128) = Nothing
            ' A chunk with no entry in ChunkLinks adds no keys, so no label can ever be placed at
            ' its position.
            If DependencyIndex.ChunkLinks.TryGetValue(chunkId, links) Then
                For link = 0 To links.Count - 1
                    locationIndex.Add(links(link), chunk)
                Next
            End If
        Next

        Dim tracker As New ProgressHelper.ProgressTracker(StringTable.bea(2078650514), Catalog.PoolDisks)
        ' The total is the whole pending count, even on a resumed run, so progress picks up where
        ' the previous run stopped rather than starting again at zero.
        Progress.NamingChunkTotal = DependencyIndex.PendingChunks.Count

        ' The loop counter is the shared field Catalog.NamedChunkCount and starts from its current value, not
        ' zero. A run left through Exit Sub or Exit For resumes at the same pending chunk on the
        ' next call.
        For Catalog.NamedChunkCount = Catalog.NamedChunkCount To DependencyIndex.PendingChunks.Count - 1
            ' Leaving here skips tracker.Complete, the name pass and the final assignment, so
            ' Catalog.NamingDone stays False. Leaving through Catalog.StopNaming still runs both of those.
            If Utilities.StopRequested Then
                Exit Sub
            End If
            If Catalog.StopNaming Then
                Exit For
            End If
            ' ProcessContainer has no Catch of its own around the scan. An exception from it
            ' leaves UpdateEntries with Catalog.NamingDone False and Catalog.NamedChunkCount still
            ' pointing at this chunk, so the next call retries the same chunk.
            ProcessContainer(Catalog.Container.ReadRoot(DependencyIndex.PendingChunks(Catalog.NamedChunkCount)))
            ' The index of the chunk just finished is reported, so after chunk 0 the tracker shows
            ' 0 of the total.
            tracker.Report(CLng(Catalog.NamedChunkCount), Progress.NamingChunkTotal, String.Empty)
        Next

        tracker.Complete()

        ' Empty archive slots are skipped, and an entry whose label position was never matched
        ' keeps its current Prefix and Timestamp.
        For index = 0 To Catalog.Archives.Count - 1
            If Catalog.Archives(index) IsNot Nothing Then
                Dim entry As CacheEntry = Catalog.Archives(index)
                Dim labelIndex As Integer = entry.ParseIndex()
                ' labelIndex must lie within the chunk count used to size Catalog.DatasetLabels.
                If Catalog.DatasetLabels(labelIndex) IsNot Nothing Then
                    Dim location As LocationEntry = Catalog.DatasetLabels(labelIndex)
                    DiagnosticLogger.LogMessage(StringTable.bea(2078650617), location.NameTableId, labelIndex, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

                    Dim name As String
                    ' A NameTableId of -1 and a packed value of 0 both mean no name, and both give
                    ' an empty prefix.
                    If location.NameTableId = -1 Then
                        name = String.Empty
                    Else
                        ' The packed value holds the byte offset in bits 0-31, the page in bits
                        ' 32-47 and the length in bits 48-59. For example, &H0005000200000010
                        ' decodes to offset 16, page 2 and length 5, which gives 5 UTF-8 bytes
                        ' from page 2 starting at byte 16.
                        Dim packed As ULong = NameTable.Entries(location.NameTableId)
                        If packed = 0 Then
                            name = String.Empty
                        Else
                            Dim offset As ULong = packed And &HFFFFFFFFUL
                            Dim page As ULong = (packed >> 32) And &HFFFFUL
                            Dim length As ULong = (packed >> 48) And &HFFFUL
                            name = Encoding.UTF8.GetString(NameTable.Pages(CInt(page)), CInt(offset), CInt(length))
                        End If
                    End If

                    ' Prefix is always replaced, even by an empty name. Timestamp is filled only
                    ' when it is 0, so a time that is already set wins over the label's time.
                    entry.Prefix = name
                    If entry.Timestamp = 0 Then
                        entry.Timestamp = location.TimeTicks
                    End If
                End If
            End If
        Next

        Catalog.NamingDone = True
    End Sub

    ''' <summary>
    ''' Works on one root container. It resolves the block list and gives up on any failed, empty or
    ''' oversized result. It logs the root's attributes, then scans every sector of each usable
    ''' block and queues the dataset child maps it finds. It gathers object names from those maps,
    ''' and for each remaining name reads the dataset's creation time, props and head object. It
    ''' then maps the head object's addresses to disk offsets and stores the name as a label
    ''' wherever such an offset is a known chunk link.
    ''' </summary>
    Private Sub ProcessContainer(container As Catalog.Container)
        DiagnosticLogger.LogMessage(StringTable.bea(2078650581), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

        Try
            ' When SolveRoot fails or yields no blocks, nothing is scanned. The Finally block
            ' still runs and empties blockList.
            If Not TreeSolver.SolveRoot(container, blockList, True) Then
                Return
            End If
            If blockList.Count = 0 Then
                Return
            End If
            For i = 0 To blockList.Count - 1
                ' A single block longer than 1048576 bytes abandons the whole container, not just
                ' that block. A length of 1048577 returns, while exactly 1048576 passes.
                If blockList(i).Length > 1048576L Then
                    Return
                End If
            Next

            ' The names are cleared only after the checks above pass, so an early return leaves
            ' the previous container's names in place. Those names are not read again before the
            ' next clear.
            objectNames.Clear()

            ' Object number 1 is looked up without a buffer, so sectorBuffer keeps whatever it
            ' already held.
            Dim root As Catalog.Container = ObjectScanner.FindObjectAt(1, 512, blockList, Nothing)
            If root Is Nothing Then
                Return
            End If

            Dim names As New List(Of String)()
            Dim values As New List(Of ULong)()
            Dim raw As New List(Of Byte())()
            ObjectScanner.ReadObjectAttributes(root, names, values, raw)

            For attr = 0 To names.Count - 1
                Dim attrName As String = names(attr)
                DiagnosticLogger.LogMessage(StringTable.bea(2078650549), attrName, values(attr), BitConverter.ToString(raw(attr)), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

                If attrName = StringTable.bea(2078650423) Then
                    ' If more than one attribute carries this name, the raw bytes of the last one
                    ' are what ChildWriter keeps.
                    ChildWriter.SetRootValue(raw(attr))
                End If

                If attrName = StringTable.bea(2078650391) OrElse attrName = StringTable.bea(2078650495) Then
                    ' The attribute's value is taken as an object number. CInt throws
                    ' OverflowException for a value above Integer.MaxValue, and that exception
                    ' leaves ProcessContainer.
                    Dim child As Catalog.Container = ObjectScanner.FindObjectAt(CInt(values(attr)), 512, blockList, Nothing)
                    ' Only children of type DMU_OTN_ZAP_METADATA have their attributes dumped.
                    If child IsNot Nothing AndAlso child.Kind = Catalog.ObjectType.DMU_OTN_ZAP_METADATA Then
                        childNames.Clear()
                        childValues.Clear()
                        childBytes.Clear()
                        ObjectScanner.ReadObjectAttributes(child, childNames, childValues, childBytes)

                        Dim details As String = attrName
                        ' The signature joins only the attribute names, so two children with the
                        ' same names but different values count as already logged after the first
                        ' one.
                        Dim signature As String = String.Empty
                        For k = 0 To childNames.Count - 1
                            details = details & StringTable.bea(2078620814) & String.Format(StringTable.bea(2078650456), childNames(k), childValues(k), BitConverter.ToString(childBytes(k)))
                            signature = signature & childNames(k) & StringTable.bea(2078611283)
                        Next

                        If Not loggedSignatures.Contains(signature) Then
                            DiagnosticLogger.LogMessage(StringTable.bea(2078650438), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                            DiagnosticLogger.LogMessage(StringTable.bea(2078615996), details, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                            DiagnosticLogger.LogMessage(StringTable.bea(2078650779), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                            loggedSignatures.Add(signature)
                        End If
                    End If
                End If
            Next

            ' The queues are cleared before the sector scan so that only child maps from this
            ' container's blocks are dispatched below.
            ObjectScanner.DirectoryObjects.Clear()
            ObjectScanner.DirectoryIds.Clear()

            ' A fresh record per container, overwritten by each DSL_OBJSET found. Its contents are
            ' only logged.
            Dim currentDataset As New DatasetBlock()

            For b = 0 To blockList.Count - 1
                Dim block As BlockRecord = blockList(b)
                ' Blocks with no pointer or with Bad status contribute no sectors.
                If block.Pointer IsNot Nothing AndAlso block.Status <> Catalog.BlockStatus.Bad Then
                    ' Example: Offset 4096 and Length 1536 scan sectors 8, 9 and 10. Integer
                    ' division drops a partial sector, so Length 1000 scans only one sector.
                    Dim sectorCount As Integer = CInt(block.Length \ 512L)
                    Dim firstSector As Integer = CInt(block.Offset \ 512L)
                    For sector = firstSector To firstSector + sectorCount - 1
                        Dim obj As Catalog.Container = ObjectScanner.FindObjectAt(sector, 512, blockList, sectorBuffer)
                        If obj IsNot Nothing Then
                            DiagnosticLogger.LogMessage(StringTable.bea(2078650878), sector, obj.Kind, obj.BonusKind, Formatter.FormatSize(obj.GetEndOffset()), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

                            Select Case obj.Kind
                                ' Snapshot maps are recognised here, but nothing is done with
                                ' them.
                                Case Catalog.ObjectType.DMU_OT_OBJSET_SNAP_MAP

                                Case Catalog.ObjectType.DMU_OT_OBJECT_DIRECTORY
                                    If DiagnosticLogger.IsFileLogging Then
                                        Dim dumpNames As New List(Of String)()
                                        Dim dumpValues As New List(Of ULong)()
                                        Dim dumpBytes As New List(Of Byte())()
                                        ObjectScanner.ReadObjectAttributes(obj, dumpNames, dumpValues, dumpBytes)
                                        For d = 0 To dumpNames.Count - 1
                                            DiagnosticLogger.LogMessage(StringTable.bea(2078650549), dumpNames(d), dumpValues(d), BitConverter.ToString(dumpBytes(d)), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                                        Next
                                    End If

                                Case Catalog.ObjectType.DMU_OT_DSL_DATASET_CHILD_MAP
                                    If DiagnosticLogger.IsFileLogging Then
                                        Dim dumpNames As New List(Of String)()
                                        Dim dumpValues As New List(Of ULong)()
                                        Dim dumpBytes As New List(Of Byte())()
                                        ObjectScanner.ReadObjectAttributes(obj, dumpNames, dumpValues, dumpBytes)
                                        For d = 0 To dumpNames.Count - 1
                                            DiagnosticLogger.LogMessage(StringTable.bea(2078650549), dumpNames(d), dumpValues(d), BitConverter.ToString(dumpBytes(d)), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                                        Next
                                    End If
                                    ' The sector number is queued as the object's id. The two
                                    ' lists are added to together, so an index in one matches the
                                    ' same index in the other.
                                    ObjectScanner.DirectoryObjects.Add(obj)
                                    ObjectScanner.DirectoryIds.Add(sector)

                                Case Catalog.ObjectType.DMU_OT_DSL_DATASET
                                    ' This read is only logged. dirBonus is read again for every
                                    ' named object further down.
                                    Utilities.ReadStructOffset(sectorBuffer, obj.BonusOffset, dirBonus)
                                    DiagnosticLogger.LogMessage(StringTable.bea(2078650680), dirBonus, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

                                Case Catalog.ObjectType.DMU_OT_DSL_OBJSET
                                    Utilities.ReadStructOffset(sectorBuffer, obj.BonusOffset, currentDataset)
                                    DiagnosticLogger.LogMessage(StringTable.bea(2078650680), currentDataset, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

                                Case Catalog.ObjectType.DMU_OT_DSL_PROPS
                                    If DiagnosticLogger.IsFileLogging Then
                                        Dim dumpNames As New List(Of String)()
                                        Dim dumpValues As New List(Of ULong)()
                                        Dim dumpBytes As New List(Of Byte())()
                                        ObjectScanner.ReadObjectAttributes(obj, dumpNames, dumpValues, dumpBytes)
                                        For d = 0 To dumpNames.Count - 1
                                            DiagnosticLogger.LogMessage(StringTable.bea(2078650549), dumpNames(d), dumpValues(d), BitConverter.ToString(dumpBytes(d)), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                                        Next
                                    End If
                            End Select
                        End If
                    Next
                End If
            Next

            ' CollectObjectNames is the callback that fills objectNames from the queued child
            ' maps. The queues are cleared afterwards so they do not carry over to the next
            ' container.
            ObjectScanner.DispatchObjects(ObjectScanner.DirectoryIds, ObjectScanner.DirectoryObjects, AddressOf CollectObjectNames)
            ObjectScanner.DirectoryObjects.Clear()
            ObjectScanner.DirectoryIds.Clear()

            For Each pair As KeyValuePair(Of Long, String) In objectNames
                Dim objectName As String = pair.Value
                Dim objectId As Long = pair.Key

                ' Negative object numbers and three reserved names are skipped.
                If objectId >= 0L AndAlso objectName <> StringTable.bea(2078650676) AndAlso objectName <> StringTable.bea(2078650671) AndAlso objectName <> StringTable.bea(2078650653) Then
                    Dim createdTicks As ULong = 0UL
                    DiagnosticLogger.LogMessage(StringTable.bea(2078650633), objectName, objectId, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

                    ' Catalog.NamingDone is held True only for this one lookup and set back to False
                    ' right after.
                    Catalog.NamingDone = True
                    ' The name's object number is used directly as the lookup position, and CInt
                    ' throws OverflowException above Integer.MaxValue.
                    Dim dirObj As Catalog.Container = ObjectScanner.FindObjectAt(CInt(objectId), 512, blockList, sectorBuffer)
                    Catalog.NamingDone = False

                    If dirObj Is Nothing Then
                        ' The dump shows whatever sectorBuffer holds after the failed lookup.
                        DiagnosticLogger.LogMessage(StringTable.bea(2078650734), DiagnosticLogger.FormatHexDump(sectorBuffer), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                    Else
                        DiagnosticLogger.LogMessage(StringTable.bea(2078650703), objectId, dirObj.Kind, dirObj.BonusKind, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

                        Dim propsId As Long = -1L
                        Dim kind As Catalog.ObjectType = dirObj.Kind
                        ' Only DSL_DATASET and DMU_OTN_ZAP_METADATA objects go on. The latter also
                        ' supplies the props object number from one of its attributes, and every
                        ' other kind is skipped.
                        If kind <> Catalog.ObjectType.DMU_OT_DSL_DATASET Then
                            If kind = Catalog.ObjectType.DMU_OTN_ZAP_METADATA Then
                                DiagnosticLogger.LogMessage(StringTable.bea(2078651031), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

                                If DiagnosticLogger.IsFileLogging Then
                                    Dim dumpNames As New List(Of String)()
                                    Dim dumpValues As New List(Of ULong)()
                                    Dim dumpBytes As New List(Of Byte())()
                                    ObjectScanner.ReadObjectAttributes(dirObj, dumpNames, dumpValues, dumpBytes)
                                    For d = 0 To dumpNames.Count - 1
                                        DiagnosticLogger.LogMessage(StringTable.bea(2078650549), dumpNames(d), dumpValues(d), BitConverter.ToString(dumpBytes(d)), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                                    Next
                                End If

                                attrNames.Clear()
                                attrValues.Clear()
                                attrBytes.Clear()
                                ObjectScanner.ReadObjectAttributes(dirObj, attrNames, attrValues, attrBytes)
                                For a = 0 To attrNames.Count - 1
                                    If attrNames(a) = StringTable.bea(2078651128) Then
                                        propsId = CLng(attrValues(a))
                                    End If
                                Next
                            Else
                                DiagnosticLogger.LogMessage(StringTable.bea(2078651111), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                                Continue For
                            End If
                        End If

                        ' For both accepted kinds, dirBonus is read at the object's bonus offset
                        ' within the sector just loaded.
                        Utilities.ReadStructOffset(sectorBuffer, dirObj.BonusOffset, dirBonus)

                        Try
                            ' CreationSeconds is taken as seconds after Catalog.UnixEpoch. For example, 86400
                            ' gives one day later. A value outside the DateTime range throws,
                            ' which leaves createdTicks at 0.
                            createdTicks = CULng(Catalog.UnixEpoch.AddSeconds(CDbl(dirBonus.CreationSeconds)).Ticks)
                        Catch ex As Exception
                        End Try

                        Dim match As Matcher.PropertyMatch = Nothing
                        ' propsId stays -1 for a DSL_DATASET object, and a value of 0 from the
                        ' attribute is skipped as well. Only a positive number is looked up.
                        If propsId > 0L Then
                            Dim propsObj As Catalog.Container = ObjectScanner.FindObjectAt(CInt(propsId), 512, blockList, sectorBuffer)
                            Dim properties As New SortedDictionary(Of String, Byte())()
                            If propsObj Is Nothing Then
                                DiagnosticLogger.LogMessage(StringTable.bea(2078650937), objectName, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                            Else
                                attrNames.Clear()
                                attrValues.Clear()
                                attrBytes.Clear()
                                ObjectScanner.ReadObjectAttributes(propsObj, attrNames, attrValues, attrBytes)
                                For p = 0 To attrNames.Count - 1
                                    ' SortedDictionary.Add throws ArgumentException if two
                                    ' attributes share a name, and that exception leaves
                                    ' ProcessContainer.
                                    properties.Add(attrNames(p), attrBytes(p))
                                Next
                                ' The match result is only logged here and is not used further in
                                ' this method.
                                If Matcher.MatchDatasetProperties(properties, match) Then
                                    DiagnosticLogger.LogMessage(StringTable.bea(2078651007), objectName, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                                End If
                            End If
                        End If

                        ' The HeadObjectId field of the dataset block holds the object number of the
                        ' dataset's head object. Its bits are taken as they are, so a damaged value
                        ' above the signed maximum reads as negative.
                        Dim headId As Long = BitConverter.ToInt64(BitConverter.GetBytes(dirBonus.HeadObjectId), 0)
                        If headId < 0L Then
                            DiagnosticLogger.LogMessage(StringTable.bea(2078650952), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                        Else
                            Dim headObj As Catalog.Container = ObjectScanner.FindObjectAt(CInt(headId), 512, blockList, sectorBuffer)
                            If headObj Is Nothing Then
                                DiagnosticLogger.LogMessage(StringTable.bea(2078651316), headId, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                            Else
                                Select Case headObj.Kind
                                    Case Catalog.ObjectType.DMU_OT_DSL_OBJSET, Catalog.ObjectType.DMU_OTN_ZAP_METADATA
                                        ' The block pointer is read 128 bytes past the head
                                        ' object's bonus offset in sectorBuffer, so sectorBuffer
                                        ' must still hold the head object's sector.
                                        headPointer.Populate(sectorBuffer, headObj.BonusOffset + 128, False, True)

                                        Dim location As New LocationEntry()
                                        ' One LocationEntry is built per named object, and the
                                        ' same instance is stored at every chunk position it
                                        ' matches.
                                        location.NameTableId = NameTable.Intern(objectName)
                                        location.TimeTicks = createdTicks

                                        Dim children As New List(Of ChildRef)()
                                        For addressIndex = 0 To headPointer.GetAddressCount() - 1
                                            Dim address As Catalog.DiskAddress = headPointer.GetAddress(addressIndex)
                                            ' Addresses with a zero allocated size or zero offset
                                            ' are skipped, as are addresses whose device id is not
                                            ' in Catalog.Devices.
                                            If address.AllocatedSize <> 0 AndAlso address.Offset <> 0L Then
                                                Dim device As Catalog.Dnode = Nothing
                                                If Catalog.Devices.TryGetValue(address.DeviceId, device) Then
                                                    ' The address offset is multiplied by 512 before the
                                                    ' device layout maps it to per-child slots.
                                                    Dim slots As List(Of Catalog.ObjectSlot) = Catalog.MapColumns(address.Offset * 512L, headPointer.GetStoredSize(), device.ChildCount, device.ParityCount, device.GetSectorShift())

                                                    ' A slot whose ParityFlag is 0 counts as primary. With
                                                    ' exactly one primary, every slot is used and slots
                                                    ' with a negative target are skipped. Otherwise only
                                                    ' primary slots are looked at, and the first one
                                                    ' decides: a negative target adds nothing, and a
                                                    ' valid target adds its references and stops. With
                                                    ' no primary slot, nothing is added.
                                                    Dim primaryCount As Integer = 0
                                                    For s = 0 To slots.Count - 1
                                                        If CInt(slots(s).ParityFlag) = 0 Then
                                                            primaryCount += 1
                                                        End If
                                                    Next

                                                    ' Example: parity flags [1, 0, 0] give a
                                                    ' primaryCount of 2. Slot 0 is passed over as
                                                    ' non-primary. Slot 1 is the first primary: a target
                                                    ' of 0 or more adds its references and exits, while
                                                    ' a negative target exits with nothing added. Slot 2
                                                    ' is never reached.
                                                    For s = 0 To slots.Count - 1
                                                        Dim slot As Catalog.ObjectSlot = slots(s)
                                                        If primaryCount = 1 OrElse CInt(slots(s).ParityFlag) = 0 Then
                                                            ' The slot's ChildIndex selects an entry of
                                                            ' device.ChildDisks, which gives the target disk
                                                            ' number.
                                                            Dim target As Integer = CInt(device.ChildDisks(CInt(slot.ChildIndex)))
                                                            If target < 0 Then
                                                                If primaryCount = 1 OrElse CInt(slot.ParityFlag) <> 0 Then
                                                                    Continue For
                                                                End If
                                                                Exit For
                                                            End If

                                                            Dim first As New ChildRef()
                                                            first.CompressionCode = headPointer.CompressionMethod
                                                            first.DiskNumber = target
                                                            ' The key offset is the slot's ChildOffset plus the
                                                            ' per-target base in Catalog.DiskDataOffsets. It must come out
                                                            ' the same as the Wide128 links that filled
                                                            ' locationIndex, or no lookup will hit.
                                                            first.DiskOffset = slot.ChildOffset + Catalog.DiskDataOffsets(target)
                                                            children.Add(first)

                                                            ' Entries of Catalog.DiskMirrors(target) from index 1 on
                                                            ' each get their own reference, offset by their own
                                                            ' Catalog.DiskDataOffsets base. Index 0 is not added here.
                                                            For mirror = 1 To Catalog.DiskMirrors(target).Count - 1
                                                                Dim copy As New ChildRef()
                                                                copy.CompressionCode = headPointer.CompressionMethod
                                                                copy.DiskNumber = Catalog.DiskMirrors(target)(mirror)
                                                                copy.DiskOffset = slot.ChildOffset + Catalog.DiskDataOffsets(Catalog.DiskMirrors(target)(mirror))
                                                                children.Add(copy)
                                                            Next

                                                            If primaryCount <> 1 Then
                                                                Exit For
                                                            End If
                                                        End If
                                                    Next
                                                End If
                                            End If
                                        Next

                                        For c = 0 To children.Count - 1
                                            Dim ChildRef As ChildRef = children(c)
                                            ' The key is built from the disk number and the disk
                                            ' offset in that order. A hit overwrites any label
                                            ' already at that chunk position, so the last named
                                            ' object that maps to a chunk wins.
                                            Dim key As New Wide128(CULng(ChildRef.DiskNumber), CULng(ChildRef.DiskOffset))
                                            Dim labelIndex As Integer
                                            If locationIndex.TryGetValue(key, labelIndex) Then
                                                Catalog.DatasetLabels(labelIndex) = location

                                                Dim labelName As String
                                                ' The name is decoded the same way as in
                                                ' UpdateEntries, and here it is used only for the
                                                ' log line.
                                                If location.NameTableId = -1 Then
                                                    labelName = String.Empty
                                                Else
                                                    Dim packed As ULong = NameTable.Entries(location.NameTableId)
                                                    If packed = 0 Then
                                                        labelName = String.Empty
                                                    Else
                                                        Dim offset As ULong = packed And &HFFFFFFFFUL
                                                        Dim page As ULong = (packed >> 32) And &HFFFFUL
                                                        Dim length As ULong = (packed >> 48) And &HFFFUL
                                                        labelName = Encoding.UTF8.GetString(NameTable.Pages(CInt(page)), CInt(offset), CInt(length))
                                                    End If
                                                End If

                                                DiagnosticLogger.LogMessage(StringTable.bea(2078651367), labelIndex, key.High, key.Low, labelName, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                                            End If
                                        Next

                                    Case Else
                                        ' Head objects of any other kind are logged and produce no
                                        ' labels.
                                        DiagnosticLogger.LogMessage(StringTable.bea(2078651266), headObj.Kind, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                                End Select
                            End If
                        End If
                    End If
                End If
            Next
        Finally
            ' Runs on every exit path. It returns records to the shared pool only until pool.CachedCount()
            ' reaches pool.MaxCount(), then clears blockList so the next container starts empty.
            Dim pool As ObjectPool(Of BlockRecord) = BlockRecord.Pool
            Dim records As List(Of BlockRecord) = blockList
            If records IsNot Nothing Then
                ' The lock is held across the whole loop, so each cap check sees the pool as this
                ' loop left it. Records left after the cap is reached are not released, but they
                ' are still removed from blockList below.
                SyncLock pool.SyncRoot
                    For r = 0 To records.Count - 1
                        pool.Release(records(r))
                        If pool.CachedCount() >= pool.MaxCount() Then
                            Exit For
                        End If
                    Next
                End SyncLock
                records.Clear()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Each attribute's value is taken as an object number and its name as that object's name. The
    ''' net effect is that the last name seen for a number is kept. CLng throws OverflowException
    ''' for a value above Long.MaxValue.
    ''' </summary>
    Private Sub CollectObjectNames(objectId As Long, container As Catalog.Container, names As List(Of String), values As List(Of ULong), bytes As List(Of Byte()))
        For i = 0 To names.Count - 1
            Dim id As ULong = values(i)
            Dim name As String = names(i)
            If objectNames.ContainsKey(CLng(id)) Then
                If objectNames(CLng(id)) <> name Then
                    objectNames(CLng(id)) = name
                End If
            Else
                objectNames(CLng(id)) = name
            End If
        Next
    End Sub

    ''' <summary>
    ''' Thirteen ULongs, 104 bytes, read directly from sector bytes, so the field offsets must match
    ''' the on-disk layout. CreationSeconds supplies the creation time and HeadObjectId the head object number.
    ''' </summary>
    <StructLayout(LayoutKind.Explicit, Pack:=1)>
    Private NotInheritable Class DataBlock
        <FieldOffset(0)> Friend CreationSeconds As ULong
        <FieldOffset(8)> Friend HeadObjectId As ULong
        <FieldOffset(16)> Friend Length As ULong
        <FieldOffset(24)> Friend Flags As ULong
        <FieldOffset(32)> Friend Offset As ULong
        <FieldOffset(40)> Friend Reserved1 As ULong
        <FieldOffset(48)> Friend Reserved2 As ULong
        <FieldOffset(56)> Friend Reserved3 As ULong
        <FieldOffset(64)> Friend Reserved4 As ULong
        <FieldOffset(72)> Friend Reserved5 As ULong
        <FieldOffset(80)> Friend Generation As ULong
        <FieldOffset(88)> Friend Reserved6 As ULong
        <FieldOffset(96)> Friend Reserved7 As ULong

        ''' <summary>
        ''' Formats four of the fields for diagnostic logging.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return String.Format(StringTable.bea(2078652286), HeadObjectId, Length, Offset, Generation)
        End Function
    End Class

    ''' <summary>
    ''' Two entries are equal when their NameTableId matches; TimeTicks does not take part.
    ''' </summary>
    Friend NotInheritable Class LocationEntry
        ''' <summary>
        ''' A value of -1 means no name. Otherwise it is the index into NameTable.Entries returned
        ''' by NameTable.Intern.
        ''' </summary>
        Friend NameTableId As Integer
        ''' <summary>
        ''' DateTime ticks of the dataset's creation time, or 0 when the conversion failed.
        ''' </summary>
        Friend TimeTicks As ULong

        Public Overrides Function Equals(obj As Object) As Boolean
            ' CType throws InvalidCastException when obj is not a LocationEntry.
            Dim other As LocationEntry = CType(obj, LocationEntry)
            If NameTableId <> other.NameTableId Then
                Return False
            Else
                Return True
            End If
        End Function
    End Class

    <StructLayout(LayoutKind.Explicit, Pack:=1)>
    Private NotInheritable Class DatasetBlock
        <FieldOffset(0)> Friend Slot0 As ULong
        <FieldOffset(8)> Friend Slot1 As ULong
        <FieldOffset(16)> Friend Slot2 As ULong
        <FieldOffset(24)> Friend Slot3 As ULong
        <FieldOffset(32)> Friend Slot4 As ULong
        <FieldOffset(40)> Friend Slot5 As ULong
        <FieldOffset(48)> Friend Slot6 As ULong
        <FieldOffset(56)> Friend Slot7 As ULong
        <FieldOffset(64)> Friend Slot8 As ULong
        <FieldOffset(72)> Friend Slot9 As ULong
        <FieldOffset(80)> Friend Slot10 As ULong
        <FieldOffset(88)> Friend Slot11 As ULong
        <FieldOffset(96)> Friend Slot12 As ULong
        <FieldOffset(104)> Friend Slot13 As ULong
        <FieldOffset(112)> Friend Slot14 As ULong
        <FieldOffset(120)> Friend Slot15 As ULong

        Public Overrides Function ToString() As String
            Return String.Format(StringTable.bea(2078652210), Slot0, Slot5, Slot15)
        End Function
    End Class

    <StructLayout(LayoutKind.Explicit, Pack:=1)>
    Private NotInheritable Class RawNode
        <FieldOffset(0)> Friend LowWord As UInteger
        <FieldOffset(4)> Friend HighWord As UInteger
        <FieldOffset(0)> Friend AsObjectType As Catalog.ObjectType
        <FieldOffset(0)> Friend AsObjectTypeAlt As Catalog.ObjectType
        <FieldOffset(0)> Friend AsUInt64 As ULong
        <FieldOffset(0)> Friend AsByte0 As Byte
        <FieldOffset(0)> Friend AsByte1 As Byte
        <FieldOffset(0)> Friend AsByte2 As Byte
        <FieldOffset(0)> Friend AsByte3 As Byte
        <FieldOffset(0)> Private Packed As UInteger
        <FieldOffset(0)> Friend AsULong1 As ULong
        <FieldOffset(0)> Friend AsULong2 As ULong
        <FieldOffset(0)> Friend AsULong3 As ULong
        <FieldOffset(0)> Friend AsULong4 As ULong

        Public Overrides Function ToString() As String
            ' Formats the overlaid views for diagnostic logging.
            Return String.Format(StringTable.bea(2078652313), LowWord, HighWord, AsObjectType, AsObjectTypeAlt, AsByte0, AsByte3)
        End Function
    End Class

End Module
