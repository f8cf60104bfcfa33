''' <summary>
''' Work list for recording information about unrecovered Blocks.
''' </summary>
Friend Module TreeSolver

#Region "Private state"
  'Class level objects track the working memory for the routine.  
  'In this way, the routine can run again without allocating new memory.

  ''' Reusable tree nodes
  Private node_pool As New ShardedObjectPool(Of BlockTreeNode)(64)
  ''' Root node of each tree being solved
  Private TreeRoots As New List(Of BlockTreeNode)
  ''' Blocks pending decoding from physical storage
  Private ReadOnly blocks_pending_decode As New List(Of BlockTreeNode)
  ''' Single root passed on by SolveRoot
  Private single_roots As New List(Of Catalog.Container)
  ''' Single target list passed on by SolveRoot
  Private single_lists As New List(Of List(Of BlockRecord))
  ''' Leaf-level records whose status is still to be checked
  Private ReadOnly unknown_block_ptrs As New List(Of BlockRecord)

#End Region 'Private state

  ''' <summary>
  ''' Collects the unexpanded frontier of one tree. Expanded nodes are walked through, the first
  ''' unexpanded node on each path is queued, and recursion stops when this_level reaches the
  ''' object's level.
  ''' </summary>
  Private Sub Onto_queue(ByVal this_object As Catalog.Container, ByVal p As BlockTreeNode, ByVal this_level As Int32)
    'Enqueue the referenced Block
    If p IsNot Nothing AndAlso this_level <> this_object.level Then
      If p.Expanded Then
        For i As Int32 = 0 To p.GetChildCount() - 1
          'Recurse into child BLOCKs that are not leaves in the discovery tree
          Onto_queue(this_object, p._children(i), this_level + 1)
        Next
      Else
        'Block is a leaf so add to queue
        blocks_pending_decode.Add(p)
      End If
    End If

  End Sub

  ''' <summary>
  ''' Runs in parallel. Known_Blocks_Index is the worker slot: it is used both to rent the child and
  ''' as the child's _level, so Cleanup_Unwanted_Bw returns the node to the same slot.
  ''' </summary>
  Private Sub Get_Known_Block(ByVal K As Int32, ByVal Known_Blocks_Index As Int32)

    Dim next_level As BlockTreeNode
    Dim blockdata() As BlockPointer
    Dim bk As BlockTreeNode = blocks_pending_decode(K)
    Dim obj As Catalog.Container = bk._spec

    With bk
      For ptr_item As Int32 = 0 To .GetCount() - 1

        ' Empty and hole entries count as Good. Because of this, Ptr_Size_Pass_1 never calls
        ' PrepareRead on a Nothing pointer.
        If ._blocks(ptr_item) Is Nothing OrElse ._blocks(ptr_item).IsHole() Then
          ._results(ptr_item) = Nothing
          ._states(ptr_item) = Catalog.BlockStatus.Good

        Else

          blockdata = BlockMetadataStore.GetIndirectPointers(._blocks(ptr_item))

          ' A stored block is accepted only when it holds exactly PointersPerBlock pointers, for
          ' example 8 entries when PointersPerBlock is 8.
          If blockdata IsNot Nothing AndAlso blockdata.Length = obj.PointersPerBlock Then

            ._states(ptr_item) = Catalog.BlockStatus.Good
            next_level = node_pool.Rent(Known_Blocks_Index)
            next_level.Assign(obj, blockdata, CInt(obj.PointersPerBlock), Known_Blocks_Index)
            ._children(ptr_item) = next_level

          ElseIf blockdata IsNot Nothing AndAlso blockdata.Length <> obj.PointersPerBlock Then
            'Data is corrupt so overwrite now
            BlockMetadataStore.SetIndirectPointers(._blocks(ptr_item), Nothing)
            ' Unknown sends this entry through PrepareRead and the cache or mirror read later in
            ' the same discovery pass.
            ._states(ptr_item) = Catalog.BlockStatus.Unknown

          Else
            ._states(ptr_item) = Catalog.BlockStatus.Unknown
          End If
        End If
      Next ptr_item

    End With

  End Sub


  ''' <summary>
  ''' Runs sequentially after the parallel read. Only Unknown entries get a pending read in
  ''' _results, and Size_pass_2 consumes it.
  ''' </summary>
  Private Sub Ptr_Size_Pass_1(ByVal p As BlockTreeNode)

    For i As Int32 = 0 To p.GetCount() - 1
      Select Case p._states(i)
        Case Catalog.BlockStatus.Unknown
          p._results(i) = p._blocks(i).PrepareRead()
        Case Catalog.BlockStatus.Good
        Case Catalog.BlockStatus.Bad
      End Select
    Next i

  End Sub

  ''' <summary>
  ''' isbad is only ever set, never cleared, so once any block fails it stays True for the rest of
  ''' SolveTree.
  ''' </summary>
  Private Sub Size_pass_2(ByVal this_object As Catalog.Container, ByVal bw As BlockTreeNode, ByVal this_level As Int32, ByRef isbad As Boolean)

    Dim bytes() As BlockPointer, p2 As BlockTreeNode
    'Store data bytes into existing data structure
    If bw IsNot Nothing AndAlso this_level <> this_object.level Then

      Try

        If bw.Expanded Then
          For ptr_item As Int32 = 0 To bw.GetChildCount() - 1
            Size_pass_2(this_object, bw._children(ptr_item), this_level + 1, isbad)
          Next ptr_item
          Return
        End If

        For ptr_item As Int32 = 0 To bw.GetCount() - 1
          'Construct BLOCK at leaf level
          If bw._results(ptr_item) IsNot Nothing Then

            ' OrElse short-circuits: a wrong decompressed size skips both reads, and the mirror is
            ' tried only after the cache fails. The expected size is PointersPerBlock * 128, for
            ' example 8 * 128 = 1024.
            If (bw._results(ptr_item).pointer IsNot Nothing AndAlso
                  bw._results(ptr_item).pointer.GetDecompressedSize() <> this_object.PointersPerBlock * 128L) OrElse
                (Not BlockPointer.TryReadFromCache(bw._results(ptr_item), ptr_item) AndAlso Not BlockPointer.TryRepairFromMirror(bw._results(ptr_item), ptr_item)) Then

              bw._states(ptr_item) = Catalog.BlockStatus.Bad
              isbad = True

            Else

              bw._states(ptr_item) = Catalog.BlockStatus.Good

              ' The upper bound is count - 1, so the array holds exactly PointersPerBlock
              ' pointers, which is what Get_Known_Block accepts on a later run.
              bytes = New BlockPointer(CInt(this_object.PointersPerBlock - 1L)) {}

              BlockPointer.DecodeAll(bw._results(ptr_item).data, bytes, CInt(this_object.PointersPerBlock))

              ' Rented from slot 0 with _level 0, so cleanup returns it to slot 0.
              p2 = node_pool.Rent(0)
              p2.Assign(this_object, bytes, CInt(this_object.PointersPerBlock), 0)

              bw._children(ptr_item) = p2
              'Save corrected data back to device
              BlockMetadataStore.SetIndirectPointers(bw._blocks(ptr_item), bytes)
            End If

            'Clean up
            Catalog.ReleaseResidual(bw._results(ptr_item))
            ' Clearing the result stops a later pass over this node from reading or releasing it
            ' again.
            bw._results(ptr_item) = Nothing

          End If
        Next ptr_item

      Finally
        ' Set in Finally so the node counts as expanded even if a read throws. The next Onto_queue
        ' then walks into its children instead of queuing the node again.
        bw.Expanded = True
      End Try
    End If
  End Sub

  ''' <summary>
  ''' posn is the running byte offset shared across the recursion. Every path stops once posn
  ''' reaches map_size, so the last record may run past the end.
  ''' </summary>
  Private Sub Get_Decoded_Block(ByVal this_object As Catalog.Container, ByVal p As BlockTreeNode, ByVal list_ As List(Of BlockRecord), ByVal ptr__level As Int32, ByRef posn As Long, ByVal map_size As Long)

    Dim i As Int32, UB As BlockRecord

    If posn >= map_size Then Return

    If ptr__level < this_object.level Then
      For i = 0 To p.GetCount() - 1
        'Create an element
        If p._children(i) Is Nothing Then
          'No information on this location
          UB = BlockRecord.Pool.Rent()
          UB.pointer = Nothing
          UB.Offset = posn
          ' A missing child stands for its whole subtree. For example, DataBlockSize 4096 and
          ' PointersPerBlock 8, two levels up, gives 4096 * 8^2 = 262144 bytes. The ^ result is a
          ' Double, which CLng rounds.
          UB.length = CLng(this_object.DataBlockSize * this_object.PointersPerBlock ^ (this_object.level - ptr__level))
          UB.status = p._states(i)
          list_.Add(UB)
          'Advance position + bounds check
          posn += UB.length
          If posn >= map_size Then Return

        Else
          'Recurse to lower level of recursion
          Get_Decoded_Block(this_object, p._children(i), list_, ptr__level + 1, posn, map_size)

        End If
        If posn >= map_size Then Exit For
      Next i

    Else
      For K As Int32 = 0 To p.GetCount() - 1
        'Leaf node: enumerate actual data
        UB = BlockRecord.Pool.Rent()
        UB.Offset = posn
        UB.length = this_object.DataBlockSize
        UB.status = p._states(K)
        If p._blocks(K) Is Nothing OrElse p._blocks(K).IsHole() Then
          UB.pointer = Nothing
          UB.status = Catalog.BlockStatus.Good
        Else
          'Missing data
          UB.pointer = p._blocks(K)
          UB.status = Catalog.BlockStatus.Unknown
        End If

        list_.Add(UB)
        ' Every leaf record goes on the check list, holes included. Check_given_block skips
        ' records that have no pointer.
        unknown_block_ptrs.Add(UB)
        posn += UB.length

        If posn >= map_size Then Exit For
      Next K
    End If

  End Sub

  ''' <summary>
  ''' Children are released first because Clear wipes _children. _level survives Clear, so the node
  ''' goes back to the slot it was rented from.
  ''' </summary>
  Private Sub Cleanup_Unwanted_Bw(ByVal p As BlockTreeNode)
    For i As Int32 = 0 To p.GetChildCount() - 1
      If p._children(i) IsNot Nothing Then Cleanup_Unwanted_Bw(p._children(i))
    Next
    p.Clear()
    node_pool.Release(p, p._level)
  End Sub


  ''' <summary>
  ''' Returns False if fail-fast is enabled and a bad Block was found
  ''' </summary>
  Friend Function SolveTree(ByVal pending_getBlock As List(Of Catalog.Container), ByVal sublists As List(Of List(Of BlockRecord)), ByVal tree_depth As Int32, ByVal failFastOnError As Boolean) As Boolean

    Trace.Assert(pending_getBlock.Count >= tree_depth, StringTable.GetString(2078648063))
    Trace.Assert(sublists.Count >= tree_depth, StringTable.GetString(2078648042))
    ' TreeRoots must start empty so that TreeRoots(L) lines up with pending_getBlock(L).
    Trace.Assert(TreeRoots.Count = 0, StringTable.GetString(2078648037))

    Dim L As Int32, II As Int32, list_ As List(Of BlockRecord)
    Dim posn As Long, JJJ As Int32, KKK As Int32
    Dim bk As BlockTreeNode


    For L = 0 To tree_depth - 1
      Trace.Assert(sublists(L).Count = 0, StringTable.GetString(2078648016))
      Trace.Assert(pending_getBlock(L) IsNot Nothing, StringTable.GetString(2078648011))
    Next L

    If failFastOnError Then Trace.Assert(tree_depth = 1, "Fail-fast enabled with non-single tree_depth")

    'Init TreeRoots with starting point
    Dim highestLevel As Int32 = 0
    Dim Has_new_info As Boolean = False
    For L = 0 To tree_depth - 1

      bk = node_pool.Rent(0)
      bk.Initialize(pending_getBlock(L), 0)
      TreeRoots.Add(bk)

      highestLevel = Math.Max(CInt(pending_getBlock(L).level), highestLevel)
    Next L

#Region "Discovery"
    ' Build the tree

    KKK = highestLevel

    ' Each pass expands every tree by one level, so highestLevel passes are enough to reach the
    ' deepest object.
    For JJJ = 1 To KKK

      For kp As Int32 = 0 To tree_depth - 1
        Onto_queue(pending_getBlock(kp), TreeRoots(kp), 1)
      Next

      ' Order within a pass: stored reads, then pending reads are prepared, then the worker cycle,
      ' then the cache or mirror reads in Size_pass_2 that mark nodes expanded.
      ParallelLoop.RunRange("Getting BLOCKs", 0, blocks_pending_decode.Count, AddressOf Get_Known_Block, ParallelLoop.ExecutionMode.Default)


      For oo As Int32 = 0 To blocks_pending_decode.Count - 1
        Ptr_Size_Pass_1(blocks_pending_decode(oo))
      Next
      ' Cleared here because the next pass rebuilds the frontier from the newly expanded nodes.
      blocks_pending_decode.Clear()

      WorkerPool.RunCycle()

      For sz As Int32 = 0 To tree_depth - 1
        Size_pass_2(pending_getBlock(sz), TreeRoots(sz), 1, Has_new_info)
      Next sz
      'Leave immediately if there was a bad Block.
      If Has_new_info Then
        If failFastOnError Then Exit For
      End If

    Next
#End Region

    'Enumerate missing Blocks, if any
    If Not (Has_new_info And failFastOnError) Then
      'Have Missing Blocks
      Trace.Assert(unknown_block_ptrs.Count = 0)
      For II = 0 To tree_depth - 1
        list_ = sublists(II)
        ' Listing stops at the object's byte size.
        posn = pending_getBlock(II).LogicalLength
        Get_Decoded_Block(pending_getBlock(II), TreeRoots(II), list_, 1, 0L, posn)
      Next II
      ' Statuses still Unknown are resolved only after the whole tree has been listed.
      ParallelLoop.RunRange("Enumerating unknown BLOCK Pointers", 0, unknown_block_ptrs.Count, AddressOf Check_given_block, ParallelLoop.ExecutionMode.Default)
    End If

    ' All nodes return to the pool and the shared lists are emptied, so the next call's assertions
    ' hold.
    For II = 0 To tree_depth - 1
      Cleanup_Unwanted_Bw(TreeRoots(II))
    Next II
    TreeRoots.Clear()
    unknown_block_ptrs.Clear()

    'Always return an answer if allowed to always fix or only fix the data we have
    If failFastOnError Then
      ' Without fail-fast the result is True even when bad blocks were found.
      Return Not Has_new_info
    Else
      Return True
    End If

  End Function

  Private Sub Check_given_block(ByVal index As Int32, ByVal lID As Int32)

    Dim KN As BlockRecord

    ' Request information about the BLOCK if absent
    KN = unknown_block_ptrs(index)
    If KN.pointer IsNot Nothing AndAlso KN.status = Catalog.BlockStatus.Unknown Then
      ' Embedded pointers are counted Good without probing storage.
      If KN.pointer.IsEmbedded Then
        KN.status = Catalog.BlockStatus.Good

      Else
        'Try harder
        KN.status = BlockMetadataStore.ProbeBlock(KN.pointer)
      End If
    End If

  End Sub

  ''' <summary>
  ''' log_file is passed through as SolveTree's failFastOnError. The reused one-element lists must
  ''' be empty on entry.
  ''' </summary>
  Friend Function SolveRoot(ByVal p As Catalog.Container, ByVal list_ As List(Of BlockRecord), ByVal log_file As Boolean) As Boolean

    Trace.Assert(list_.Count = 0, StringTable.GetString(2078648063))
    Trace.Assert(single_roots.Count = 0)
    Trace.Assert(single_lists.Count = 0)

    single_roots.Add(p)
    single_lists.Add(list_)

    Dim result As Boolean = SolveTree(single_roots, single_lists, 1, log_file)
    single_roots.Clear()
    single_lists.Clear()
    Return result

  End Function

  ''' <summary>
  ''' One node of the Block tree: the pointers it holds, their status and the child nodes decoded from them
  ''' </summary>
  Private NotInheritable Class BlockTreeNode
    ''' <summary>
    ''' Arrays only grow in Assign and never shrink, so Length can exceed the count. Use GetCount
    ''' for bounds.
    ''' </summary>
    Friend _blocks As BlockPointer() = New BlockPointer(-1) {}
    Friend _spec As Catalog.Container
    Private _count As Int32
    Friend Expanded As Boolean
    Friend _results As Catalog.BlockChecksum() = New Catalog.BlockChecksum(-1) {}
    Friend _children As BlockTreeNode() = New BlockTreeNode(-1) {}
    Friend _states As Catalog.BlockStatus() = New Catalog.BlockStatus(-1) {}
    Friend _level As Int32

    Friend Function GetCount() As Int32
      Return _count
    End Function

    Friend Function GetChildCount() As Int32
      Return GetCount()
    End Function

    Friend Sub Initialize(ByVal spec As Catalog.Container, ByVal level As Int32)
      _spec = spec
      Assign(spec, spec.block_pointers, spec.block_pointers.Length, level)
    End Sub

    Friend Sub Assign(ByVal spec As Catalog.Container, ByVal blocks As BlockPointer(), ByVal count As Int32, ByVal level As Int32)
      _spec = spec
      _count = count
      _level = level
      If _blocks.Length < GetCount() Then
        _blocks = New BlockPointer(GetCount() - 1) {}
      End If
      If _results.Length < GetCount() Then
        _results = New Catalog.BlockChecksum(GetCount() - 1) {}
      End If
      If _states.Length < GetCount() Then
        _states = New Catalog.BlockStatus(GetCount() - 1) {}
      End If
      If _children.Length < GetChildCount() Then
        _children = New BlockTreeNode(GetChildCount() - 1) {}
      End If
      ' Copies references: the node owns its array but shares the BlockPointer objects.
      Array.Copy(blocks, _blocks, count)
    End Sub

    ''' <summary>
    ''' Only the used range is cleared. _level is kept so the node can still be released to its
    ''' slot.
    ''' </summary>
    Friend Sub Clear()
      Array.Clear(_blocks, 0, GetCount())
      Array.Clear(_results, 0, GetCount())
      Array.Clear(_states, 0, GetCount())
      Array.Clear(_children, 0, GetChildCount())
      Expanded = False
      _count = 0
      _spec = Nothing
    End Sub
  End Class

End Module
