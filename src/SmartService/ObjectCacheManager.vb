''' <summary>
''' Caches data buffers per disk and trims the cache when free memory runs low.
''' </summary>
''' <remarks></remarks>
Friend Module ObjectCacheManager

  ''' <summary>
  ''' Pairs a disk with an entry key so that History can find the entry to remove. The owner must
  ''' not be Nothing, because TrimHistory indexes Entries by it.
  ''' </summary>
  Private Class CacheKey
    Friend Owner As DiskAccess.DiskBase
    Friend Key As Long
    Public Sub New(ByVal ownerDisk As DiskAccess.DiskBase, ByVal entryKey As Long)
      System.Diagnostics.Trace.Assert(ownerDisk IsNot Nothing)
      Me.Owner = ownerDisk
      Me.Key = entryKey
    End Sub
  End Class

  ''' <summary>
  ''' Maps a disk and a key (int64) to its data
  ''' </summary>
  ''' <remarks></remarks>
  Private Entries As New Dictionary(Of DiskAccess.DiskBase, Dictionary(Of Long, Buffers.DataBuffer))

  ''' <summary>
  ''' Keeps track of when entries were added in order to remove them when there is a memory shortage.
  ''' Older items are at the start of the queue and new items are enqueued to the end of this collection
  ''' </summary>
  ''' <remarks></remarks>
  Private History As New Queue(Of CacheKey)
  Private [SyncLock] As New Object()  'Synchronizes access to cache and history queue (History is effectively part of the cache)

  Private NoCacheMode As Boolean = False  'This mode disables caching
  Private CacheSize As Integer = 128 * 1024  'Number of history items above which the cache is trimmed when adding
  Private MonitorThread As New Threading.Thread(AddressOf MonitorMemory)

  Friend Sub DisableCache()
    NoCacheMode = True
  End Sub

  Friend Sub EnableCache()
    NoCacheMode = False
  End Sub

  ''' <summary>
  ''' Remove every entry from the cache
  ''' </summary>
  ''' <remarks></remarks>
  Friend Sub ClearCache()
    SyncLock [SyncLock]
      History.Clear()
      Entries.Clear()
    End SyncLock
  End Sub

  ''' <summary>
  ''' please check for existance with contains.
  ''' </summary>
  ''' <param name="disk"></param>
  ''' <param name="key"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Friend Function TryGetEntry(ByVal disk As DiskAccess.DiskBase, ByVal key As Long, ByRef outputArgument As Buffers.DataBuffer) As Boolean

    'when nothing is found the shared buffer is returned
    outputArgument = Buffers.SharedBuffer

    'in no cache mode the cache stores nothing
    If NoCacheMode Then Return False

    SyncLock [SyncLock]

      If Entries.ContainsKey(disk) = False Then Return False
      If Entries(disk).ContainsKey(key) = False Then Return False

      outputArgument = Entries(disk)(key)
      Return True
    End SyncLock

  End Function

  Friend Function ContainsEntry(ByVal disk As DiskAccess.DiskBase, ByVal key As Long) As Boolean
    'in no cache mode the cache stores nothing
    If NoCacheMode Then Return False

    SyncLock [SyncLock]
      If Entries.ContainsKey(disk) = False Then Return False
      If Entries(disk).ContainsKey(key) = False Then Return False

      'the disk has an entry for this key
      Return True
    End SyncLock
  End Function

  ''' <summary>
  ''' pushing the new data of some disk to the cache
  ''' please check for existance with contains.
  ''' </summary>
  ''' <param name="disk"></param>
  ''' <param name="key"></param>
  ''' <param name="data"></param>
  ''' <remarks></remarks>
  Friend Sub AddEntry(ByVal disk As DiskAccess.DiskBase, ByVal key As Long, ByVal data As Buffers.DataBuffer)

    'When no cache mode is on the cache stores nothing
    If NoCacheMode Then Exit Sub

    System.Diagnostics.Trace.Assert(disk IsNot Nothing, ResourceStringReader.GetResourceString(-2003450941))

    SyncLock [SyncLock]

      ' Trimming starts only once History holds more than CacheSize (131072) items. TrimHistory
      ' itself does nothing below 32768 items.
      If History.Count > CacheSize Then TrimHistory(20480)
      If Entries.ContainsKey(disk) = False Then
        ' Each disk's dictionary is presized to CInt(131072 * 1.1) = 144179 entries. If that
        ' allocation fails, caching is switched off and all entries are dropped.
        Try
          Entries.Add(disk, New System.Collections.Generic.Dictionary(Of Long, Buffers.DataBuffer)(CInt(CacheSize * 1.1)))
        Catch ex As Exception
          'probably an attempt to allocate more memory than the OS can provide

          NoCacheMode = True

          Entries.Clear()
          History.Clear()
          Exit Sub
        End Try
      End If

      ' An existing key keeps its first data, and no second History item is added.
      If Entries(disk).ContainsKey(key) Then
        Exit Sub
      End If

      Entries(disk).Add(key, data)

      System.Diagnostics.Trace.Assert(disk IsNot Nothing, ResourceStringReader.GetResourceString(-2003450955))
      History.Enqueue(New CacheKey(disk, key))

    End SyncLock


  End Sub

  ''' <summary>
  ''' Throws out items from the cache, and their content
  ''' </summary>
  ''' <param name="amountInBytes"></param>
  ''' <remarks></remarks>
  Private Sub TrimHistory(ByVal amountInBytes As Long)
    'Optimization
    If History.Count < 32 * 1024 Then Exit Sub

    SyncLock [SyncLock]
      'Limit this to something reasonable per function-call
      For i As Long = 0 To amountInBytes \ (128 * 4)

        'Check if we have enough items
        If History.Count < 32 * 1024 Then
          Exit Sub
        End If

        Dim Item As CacheKey = History.Dequeue
        System.Diagnostics.Trace.Assert(Item IsNot Nothing, ResourceStringReader.GetResourceString(-2003450961))
        System.Diagnostics.Trace.Assert(Item.Owner IsNot Nothing, ResourceStringReader.GetResourceString(-2003450970))
        Entries(Item.Owner)(Item.Key) = Nothing
        Entries(Item.Owner).Remove(Item.Key)

        ' The disk's dictionary is dropped when it becomes empty, so lookups for that disk fail at
        ' the outer ContainsKey check.
        If Entries(Item.Owner).Count = 0 Then
          Entries.Remove(Item.Owner)
        End If
      Next
    End SyncLock

  End Sub

  ''' <summary>
  ''' gives you the current amount of free memory
  ''' </summary>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Private Function GetMemoryDebt() As Int64
    ' Returns the smaller of free physical and free virtual memory, in bytes.
    Return CLng(Math.Min(My.Computer.Info.AvailablePhysicalMemory, My.Computer.Info.AvailableVirtualMemory))
  End Function

  ''' <summary>
  ''' monitors the free memory of the computer and trims the cache when it runs low
  ''' </summary>
  ''' <remarks></remarks>
  Private Sub MonitorMemory()
    'amount of free ram space, in the current moment
    Dim PreviousMemLevel As Int64 = GetMemoryDebt()
    ' The threshold is 20% of the smaller total memory, but at least 104857600 bytes. For example,
    ' 8 GB gives about 1.6 GB.
    Dim PrimaryMemoryDebt As Int64 = CLng(Math.Max(Math.Min(My.Computer.Info.TotalPhysicalMemory, My.Computer.Info.TotalVirtualMemory) * 0.2, 1024 * 1024 * 100))
    While True
      ' Polls every 100 ms. The loop never exits, so the thread ends only through StopTrimThread.
      Threading.Thread.Sleep(100)
      Dim CurrentMem As Int64 = GetMemoryDebt()
      Dim Delta As Int64 = CurrentMem - PreviousMemLevel
      ' This is a linear guess. If free memory went from 300 MB to 250 MB, the estimate is 200 MB.
      Dim FutureMemoryEstimate As Int64 = CurrentMem + Delta 'Size prediction for right now
      If FutureMemoryEstimate < PrimaryMemoryDebt Then
        'Trim the cache by the missing amount
        TrimHistory(Math.Abs(FutureMemoryEstimate - PrimaryMemoryDebt))

        'update the current mem size
        PreviousMemLevel = GetMemoryDebt()
      Else
        PreviousMemLevel = CurrentMem
      End If
    End While

  End Sub

  ''' <summary>
  ''' Initialize the cache and start monitoring the memory
  ''' </summary>
  ''' <remarks></remarks>
  Friend Sub Initialize()

    Dim Args() As String = System.Environment.GetCommandLineArgs

    'process each command line argument
    For Each Arg As String In Args
      'to make sure the code is not sensitive toward the upper and lower cases of text
      Arg = Arg.ToLower

      ' Either of two command-line switches, compared in lower case, turns caching off.
      If Arg = ResourceStringReader.GetResourceString(-2003450983) Or Arg = ResourceStringReader.GetResourceString(-2003450994) Then
        NoCacheMode = True
        Exit For
      End If

    Next

    If IntPtr.Size = 8 Then CacheSize = 128 * 1024
    'Create the item history
    History = New System.Collections.Generic.Queue(Of CacheKey)(CInt(CacheSize * 1.1))
    ' Call this only once, because starting MonitorThread a second time throws a
    ' ThreadStateException.
    MonitorThread.Start()
  End Sub

  Friend Sub StopTrimThread()
    MonitorThread.Abort()
  End Sub

End Module
