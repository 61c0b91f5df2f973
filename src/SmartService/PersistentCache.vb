' Keeps two case-insensitive key/value tables, one per CacheScope, that persist between runs as
' scrambled BinaryFormatter files under the per-user and the machine-wide application data
' folders. Initialize must run first: it creates both tables and loads each file if present, and
' only then are SetValue and GetValue let through, which before that log a message and do nothing.
' SaveAll, and Flush, which only forwards to it, write both tables back under mLock, the same lock
' that guards every read and write. Reading goes through CacheBinder, which limits the types a
' file may contain.
Imports System.IO
Imports System.Runtime.Serialization
Imports System.Runtime.Serialization.Formatters.Binary

Friend Module PersistentCache

    Friend Enum CacheScope
        User = 0
        Machine = 1
    End Enum

    Private mInitialized As Boolean
    Private mLock As Object = New Object()
    Private mCache As New SortedDictionary(Of CacheScope, SortedList)

    ' store a value in the cache of the given scope
    Friend Sub SetValue(ByVal key As String, ByVal scope As CacheScope, ByVal value As Object)
        If Not mInitialized Then
            Logger.Message(ResourceStringReader.GetResourceString(-2003451777))
            Return
        End If
        ' Keys are lowercased in both SetValue and GetValue, so "Width" and "WIDTH" address the
        ' same entry; a Nothing key throws NullReferenceException here.
        key = key.ToLower()
        SyncLock mLock
            mCache(scope)(key) = value
        End SyncLock
    End Sub

    ' read a value from the cache of the given scope
    Friend Function GetValue(ByVal key As String, ByVal scope As CacheScope) As Object
        If Not mInitialized Then
            Logger.Message(ResourceStringReader.GetResourceString(-2003451820))
            Return Nothing
        End If
        key = key.ToLower()
        SyncLock mLock
            If Not mCache(scope).ContainsKey(key) Then
                Return Nothing
            End If
            Return mCache(scope)(key)
        End SyncLock
    End Function

    ' scramble or unscramble the stored bytes
    Private Sub Scramble(ByRef data As Byte())
        Dim key As Byte = 171
        ' The key starts at 171 and steps by one per byte, wrapping from 255 to 0, so byte 84 is
        ' XORed with 255 and byte 85 with 0. Because the sequence depends only on position,
        ' running it twice restores the original bytes, which is why LoadScope and SaveScope both
        ' call it.
        For i As Integer = LBound(data) To UBound(data)
            data(i) = data(i) Xor key
            key = CByte((key + 1) Mod 256)
        Next
    End Sub

    Private Sub LoadScope(ByVal scope As CacheScope, ByVal fileName As String)
        Try
            Dim formatter As New BinaryFormatter()
            formatter.Binder = New CacheBinder()
            Using file As New FileStream(fileName, FileMode.Open)
                Using memory As New MemoryStream()
                    ' The whole file is read into memory and unscrambled before deserializing; any
                    ' failure, including a missing file or a type rejected by CacheBinder, is
                    ' swallowed and leaves the empty table from Initialize in place.
                    Dim data As Byte() = New Byte(CInt(file.Length - 1)) {}
                    file.Read(data, 0, CInt(file.Length))
                    file.Close()
                    Scramble(data)
                    memory.Write(data, 0, data.Length)
                    memory.Seek(0, SeekOrigin.Begin)
                    mCache(scope) = CType(formatter.Deserialize(memory), SortedList)
                    memory.Close()
                End Using
            End Using
        Catch
        End Try
    End Sub

    Friend Sub Initialize()
        ' Add throws on a duplicate key, so Initialize can succeed only once per process.
        mCache.Add(CacheScope.Machine, New SortedList())
        mCache.Add(CacheScope.User, New SortedList())
        LoadScope(CacheScope.User, Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) + ResourceStringReader.GetResourceString(-2003451859))
        LoadScope(CacheScope.Machine, Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) + ResourceStringReader.GetResourceString(-2003451859))
        mInitialized = True
    End Sub

    Private Sub SaveScope(ByVal scope As CacheScope, ByVal fileName As String)
        Try
            Dim formatter As New BinaryFormatter()
            ' The old file is overwritten only once the new data is serialized.
            Using file As New FileStream(fileName, FileMode.OpenOrCreate)
                Using memory As New MemoryStream()
                    formatter.Serialize(memory, mCache(scope))
                    Dim data As Byte() = New Byte(CInt(memory.Length - 1)) {}
                    memory.Seek(0, SeekOrigin.Begin)
                    memory.Read(data, 0, CInt(memory.Length))
                    Scramble(data)
                    file.Write(data, 0, data.Length)
                    ' SetLength cuts off the tail left over when the previous file was longer than
                    ' the new data.
                    file.SetLength(data.Length)
                    file.Close()
                    memory.Close()
                End Using
            End Using
        Catch
        End Try
    End Sub

    Friend Sub SaveAll()
        ' Holding mLock across both saves keeps SetValue from changing a table while it is being
        ' serialized.
        SyncLock mLock
            SaveScope(CacheScope.User, Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) + ResourceStringReader.GetResourceString(-2003451859))
            SaveScope(CacheScope.Machine, Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) + ResourceStringReader.GetResourceString(-2003451859))
        End SyncLock
    End Sub

    Friend Sub Flush()
        SaveAll()
    End Sub

    ' only lets plain data types be read back from the cache files
    Private NotInheritable Class CacheBinder
        Inherits SerializationBinder

        ''' <summary>
        ''' A type that cannot be resolved or is refused throws SerializationException, which aborts
        ''' the whole deserialization in LoadScope.
        ''' </summary>
        Public Overrides Function BindToType(ByVal assemblyName As String, ByVal typeName As String) As Type
            Dim found As Type = Type.GetType(typeName + ", " + assemblyName, False)
            If found Is Nothing OrElse Not IsAllowed(found) Then
                Throw New SerializationException(typeName)
            End If
            Return found
        End Function

        Private Shared Function IsAllowed(ByVal candidate As Type) As Boolean
            ' Arrays are judged by their element type and generic types also by every type
            ' argument, so List(Of Action) fails on the delegate while Dictionary(Of String,
            ' Integer()) passes, as String and Integer are allowed and the dictionary lives with
            ' Object under System.Collections.Generic. Types from this program's own assembly pass
            ' outright; any other assembly is refused.
            While candidate.IsArray
                candidate = candidate.GetElementType()
            End While
            If GetType([Delegate]).IsAssignableFrom(candidate) Then Return False
            If candidate.IsGenericType Then
                For Each argument As Type In candidate.GetGenericArguments()
                    If Not IsAllowed(argument) Then Return False
                Next
            End If
            If candidate.Assembly Is GetType(CacheBinder).Assembly Then Return True
            If candidate.Assembly IsNot GetType(Object).Assembly Then Return False
            If candidate.IsPrimitive OrElse candidate.IsEnum Then Return True
            If candidate Is GetType(String) OrElse candidate Is GetType(Decimal) OrElse candidate Is GetType(Date) OrElse candidate Is GetType(TimeSpan) OrElse candidate Is GetType(Guid) Then Return True
            Return candidate.Namespace = "System.Collections" OrElse candidate.Namespace = "System.Collections.Generic" OrElse candidate.Namespace = "System.Globalization"
        End Function
    End Class

End Module
