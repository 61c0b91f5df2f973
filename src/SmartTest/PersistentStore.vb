Imports System.IO
Partial Friend Module PersistentStore

    ''' <summary>
    ''' Guards sistemastates for SetValue, GetValue and SaveAll.
    ''' </summary>
    Private sincros As New Object
    ''' <summary>
    ''' Holds one SortedList per scope; Initialize adds only User and Machine, so any other scope
    ''' raises KeyNotFoundException.
    ''' </summary>
    Private sistemastates As New SortedDictionary(Of StorageScope, SortedList)
    ''' <summary>
    ''' Stays False until Initialize finishes; before that SetValue drops the value and GetValue
    ''' returns Nothing, each logging a message.
    ''' </summary>
    Private canstoreinstates As Boolean

    Friend Sub SetValue(ByVal key As String, ByVal sys As StorageScope, ByVal value As Object)
        If Not canstoreinstates Then
            DebugLog.LogMessage(ResourceStrings.LookupString(-1790318945))
            Return
        End If
        ' Keys are lowercased, so lookups ignore case and keys differing only in case overwrite
        ' each other.
        key = key.ToLower
        SyncLock sincros
            ' The indexer adds a missing key or overwrites an existing one.
            sistemastates(sys)(key) = value
        End SyncLock
    End Sub

    Friend Function GetValue(ByVal key As String, ByVal sys As StorageScope) As Object
        If Not canstoreinstates Then
            DebugLog.LogMessage(ResourceStrings.LookupString(-1790318908))
            Return Nothing
        End If
        key = key.ToLower
        SyncLock sincros
            If Not sistemastates.Item(sys).ContainsKey(key) Then
                Return Nothing
            Else
                Return sistemastates.Item(sys).Item(key)
            End If
        End SyncLock
    End Function


    ''' <summary>
    ''' XORs each byte with a key that starts at 171 and rises by one per byte, wrapping from 255 to
    ''' 0: byte 0 uses 171, byte 84 uses 255 and byte 85 uses 0. Applying it twice restores the
    ''' input, so Load and Save share it.
    ''' </summary>
    Private Sub Cypher(ByRef bytes() As Byte)


        Dim key As Byte = 171


        For bytpos As Int32 = LBound(bytes) To UBound(bytes)

            bytes(bytpos) = bytes(bytpos) Xor key
            key = ((key + 1) Mod 256)

        Next
    End Sub

    ''' <summary>
    ''' Reads the whole file, reverses Cypher and deserializes a SortedList that replaces the
    ''' scope's list; any failure, such as a missing or empty file, is swallowed and the empty list
    ''' from Initialize stays.
    ''' </summary>
    Private Sub Load(ByVal sys As StorageScope, ByVal filename As String)
        Try
            Dim objformatter As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter

            Using fs As New FileStream(filename, FileMode.Open)
                Using ms As New System.IO.MemoryStream
                    Dim bytes(CInt(fs.Length - 1)) As Byte
                    fs.Read(bytes, 0, CInt(fs.Length))
                    fs.Close()
                    Cypher(bytes)
                    ms.Write(bytes, 0, bytes.Length)
                    ms.Seek(0, SeekOrigin.Begin)
                    sistemastates(sys) = CType(objformatter.Deserialize(ms), SortedList)
                    ms.Close()
                End Using
            End Using


        Catch
        End Try

    End Sub

    ''' <summary>
    ''' Calling this twice throws, because Add rejects scopes that are already present.
    ''' </summary>
    Friend Sub Initialize()
        sistemastates.Add(StorageScope.User, New SortedList)
        sistemastates.Add(StorageScope.Machine, New SortedList)

        ' Each scope uses the same file name under its own folder; Save pairs scopes and folders
        ' the same way, so data written by Save is read back into the same scope.
        Load(StorageScope.Machine, _
           Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) &
           ResourceStrings.LookupString(-1790319315))
        Load(StorageScope.User, _
           Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) &
           ResourceStrings.LookupString(-1790319315))
        canstoreinstates = True
    End Sub

    ''' <summary>
    ''' Serializes into memory, applies Cypher, then overwrites the file; errors are swallowed.
    ''' </summary>
    Private Sub Save(ByVal sys As StorageScope, ByVal filename As String)
        Try
            Dim objformatter As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter

            Using fs As New FileStream(filename, FileMode.Create)
                Using ms As New System.IO.MemoryStream
                    objformatter.Serialize(ms, sistemastates(sys))
                    Dim bytes(CInt(ms.Length - 1)) As Byte
                    ms.Seek(0, SeekOrigin.Begin)
                    ms.Read(bytes, 0, CInt(ms.Length))
                    Cypher(bytes)
                    fs.Write(bytes, 0, bytes.Length)
                    fs.Close()
                    ms.Close()
                End Using
            End Using


        Catch
        End Try

    End Sub
    Friend Sub SaveAll()
        ' Holding the lock keeps SetValue from changing the lists in the middle of a save.
        SyncLock sincros
            Save(StorageScope.Machine, _
            Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) &
            ResourceStrings.LookupString(-1790319315))
            Save(StorageScope.User, _
                Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) &
                ResourceStrings.LookupString(-1790319315))
        End SyncLock

    End Sub


    Friend Sub Shutdown()
        SaveAll()
    End Sub


End Module
