''' <summary>
''' Keeps the disks known to the program, keyed by their id.
''' </summary>
''' <remarks></remarks>
Friend Module ListViewCache

  ''' <summary>
  ''' Contains all the known disks
  ''' </summary>
  ''' <remarks></remarks>
  Friend _cachedItems As SortedList(Of Integer, DiskAccess.DiskBase) = New SortedList(Of Integer, DiskAccess.DiskBase)

  ''' <summary>
  ''' Try to open the physical disks 0 to 255 and store each one that opens.
  ''' </summary>
  Friend Sub InitializeCache(ByVal showProgress As Boolean)

    If showProgress = True Then
      ProgressDialogHelpers.ShowProgressDialog(ResourceStringReader.GetResourceString(-2003450372), False, False)
    End If

    ' Disk numbers 0 to 255 are tried. A disk that fails to open is skipped by the empty Catch, so
    ' gaps in the keys are normal.
    For i As Integer = 0 To 255
      'the key is always unique because it is the disk number
      Dim diskName As String = i.ToString
      Try
        Utilities.PumpEvents()
        Dim disk As New SmartNative.PhysicalDisk(diskName)
        _cachedItems.Add(i, disk)
        Utilities.PumpEvents()
      Catch
      End Try
    Next
  End Sub

  ''' <summary>
  ''' Clear the cache and add again the file disks of the list.
  ''' All other items are disposed of and removed from the list.
  ''' </summary>
  ''' <param name="list"></param>
  ''' <remarks></remarks>
  Friend Sub CacheListViewItems(ByVal list As ListView)

    _cachedItems.Clear()

    ' Items to delete are queued first and removed after the loop, because removing from
    ' list.Items during the For Each would break the enumeration.
    Dim lstItems As New Queue(Of ListViewItem)
    ' File disks get keys counting down from -100 (-100, -101, ...), so they never clash with
    ' physical disk numbers 0 to 255.
    Dim newID As Integer = -100
    For Each Item As ListViewItem In list.Items
      If TypeOf Item.Tag Is FileDisk Then
        _cachedItems.Add(newID, DirectCast(Item.Tag, DiskAccess.DiskBase))
        newID -= 1
      Else
        ' mark this item for deletion
        lstItems.Enqueue(Item)
      End If
    Next
    'remove all items that are not file disks, disposing of their disk first
    While lstItems.Count > 0
      Dim Item As ListViewItem = lstItems.Dequeue
      DirectCast(Item.Tag, DiskAccess.DiskBase).Dispose()
      list.Items.Remove(Item)
    End While

  End Sub

End Module
