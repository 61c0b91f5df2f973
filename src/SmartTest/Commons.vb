' Shared helpers used across the program. The first module formats dates, elapsed spans and sizes,
' launches files, pumps window messages at a limited rate, caches a wait cursor, fades forms in
' and out, and replaces characters that are invalid in file names. The second module copies bytes
' into marshalled structures through one pinned buffer, turns byte ranges into strings, and offers
' key sets, epoch dates and trailing-separator handling. Module fields hold the shared state: the
' throttle time, the cursor cache, the set of faded forms and the invalid-character table.
' InitializeCharTables must run before SanitizeFileName, or only control characters get replaced.
Imports System.IO
Imports System.Text


'========================================================================================================================
' Generic support classes and functions
'========================================================================================================================

Friend Module AppHelpers

    Friend SyncRoot As Object = New Object
    ''' <summary>
    ''' Set when the module is initialised and after each pump, so PumpMessages counts its 100 ms
    ''' from the last DoEvents.
    ''' </summary>
    Private LastUpdated As System.DateTime = Now()
    Private SleepTime As System.TimeSpan = New System.TimeSpan()
    Friend IsEnabled As Boolean = False
    ''' <summary>
    ''' The native call returns a zero handle on failure; GetAppCursor checks for that instead of
    ''' relying on an exception.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("user32.dll", EntryPoint:="LoadCursorFromFile")>
    Private Function LoadCursorFromFile(ByVal lpFileName As String) As IntPtr
    End Function

    ''' <summary>
    ''' Holds the result of the first GetAppCursor call, even the default-cursor fallback, so
    ''' loading is never retried.
    ''' </summary>
    Private _CustomCursor As System.Windows.Forms.Cursor = Nothing


    'InternalFunctions
    '------------------------------------------------------------------------------------------------------------------------
    Friend Function FormatDate(ByVal as_Time As System.DateTime) As String
        ' Year comes first and hours use 24-hour time, so the strings sort in time order; ":" is
        ' the culture's time separator.
        Return as_Time.ToString("yyyy.MM.dd HH:mm:ss")
    End Function

    Friend Function FormatElapsed(ByVal as_TimeSpan As System.TimeSpan) As String

        ' Above three years, whole years come from rounding the days and integer-dividing by 365:
        ' 1200 days gives 1200\365 = 3, so "3y+".
        If as_TimeSpan.TotalDays > 365 * 3 Then
            Return CStr(CLng(as_TimeSpan.TotalDays) \ 365) & "y+"
        ElseIf as_TimeSpan.TotalDays > 60 Then
            ' Thirty-day months, floored: 90 days gives "3m+".
            Dim Months As Integer = Math.Floor(as_TimeSpan.TotalDays / 30)
            Return Months.ToString & "m+"
        ElseIf as_TimeSpan.TotalDays > 20 Then
            ' Seven-day units, floored: 30 days gives 4, so "4w+".
            Dim Months As Integer = Math.Floor(as_TimeSpan.TotalDays / 7)
            Return Months.ToString & "w+"
        ElseIf as_TimeSpan.TotalDays > 3 Then
            ' Floored days: 5.5 days gives "5d+"; the next branch formats 1 to 3 days the same
            ' way.
            Dim Days As Integer = Math.Floor(as_TimeSpan.TotalDays)
            Return Days.ToString & "d+"
        ElseIf as_TimeSpan.TotalDays >= 1 Then
            Dim Days As Integer = Math.Floor(as_TimeSpan.TotalDays)
            Return Days.ToString & "d+"
        ElseIf as_TimeSpan.TotalHours > 1 Then
            ' Hours are rounded by the "##0" format, so 2.6 hours gives "3h".
            Return as_TimeSpan.TotalHours.ToString("##0") & "h"
        Else
            ' Exactly one hour gives "60m"; a zero span gives "0m", and negative spans also land
            ' here, e.g. "-5m".
            Return as_TimeSpan.TotalMinutes.ToString("##0") & "m"
        End If

    End Function

    ''' <summary>
    ''' A coarser form than FormatElapsed: any span of three days or less, including negative ones,
    ''' gives "&lt; 3d".
    ''' </summary>
    Friend Function FormatShortElapsed(ByVal as_TimeSpan As System.TimeSpan) As String

        Dim Ret As String = String.Empty

        ' 400 days gives "> 1y".
        If as_TimeSpan.TotalDays > 365 Then
            Return "> 1y"
        ElseIf as_TimeSpan.TotalDays > 60 Then
            ' Spans from just over 60 days up to 365 days use 30-day months: 200 days gives "6m".
            Dim Months As Integer = Math.Floor(as_TimeSpan.TotalDays / 30)
            Return Months.ToString & "m"
        ElseIf as_TimeSpan.TotalDays > 20 Then
            ' Spans from just over 20 days up to 60 days use weeks: 60 days gives 8, so "8w".
            Dim Months As Integer = Math.Floor(as_TimeSpan.TotalDays / 7)
            Return Months.ToString & "w"
        ElseIf as_TimeSpan.TotalDays > 3 Then
            Dim Days As Integer = Math.Floor(as_TimeSpan.TotalDays)
            Return Days.ToString & "d+"
        Else
            Return "< 3d"
        End If

    End Function

    ''' <summary>
    ''' Any exception from Process.Start becomes a warning box owned by as_Control, so the caller
    ''' never sees an exception.
    ''' </summary>
    Friend Sub StartProcessSafely(ByVal as_Control As System.Windows.Forms.Control, ByVal as_Path As String)
        Try
            Process.Start(as_Path)
        Catch
            Dim ls_Text As String = "Failed to open the program (probably because of a missing program association):" & as_Path
            MessageBox.Show(as_Control, ls_Text, "Failed to run", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ' Determines if a byte is a latin character
    Friend Function IsAsciiLetter(ByVal ab_A As Byte) As Boolean
        ' The first two tests keep bytes 65 to 122; the rest of that range still includes the six
        ' symbols between "Z" and "a".
        If ab_A < Convert.ToByte("A"c) Then Return False
        If ab_A > Convert.ToByte("z"c) Then Return False
        ' Setting bit 32 folds upper case onto lower case: 65 becomes 97. Bytes 91 to 95 become
        ' 123 to 127 and fail the next upper test, while 96 stays 96 and fails the lower test.
        ab_A = ab_A Or Convert.ToByte(32)
        If ab_A < Convert.ToByte("a"c) Then Return False
        If ab_A > Convert.ToByte("z"c) Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Meant for long loops on the UI thread. DoEvents runs at most once per 100 ms, and calls
    ''' inside that window return at once. DoEvents can run other event handlers before this
    ''' returns.
    ''' </summary>
    Friend Sub PumpMessages()
        SleepTime = Now.Subtract(LastUpdated)
        If SleepTime.TotalMilliseconds < 100 Then
            Exit Sub
        End If
        System.Windows.Forms.Application.DoEvents()
        LastUpdated = Now()
    End Sub

    ' Determines if a string is a proper advanced path
    Friend Function HasKnownPrefix(ByVal as_Text As String) As Boolean
        Const LongPathFolderHeader As String = "\\?\UnicodeUNC"
        ' Case-insensitive match of the first 14 characters; when they differ the function falls
        ' through and returns the default False.
        If Left(as_Text, LongPathFolderHeader.Length).ToLower = LongPathFolderHeader.ToLower Then Return True
    End Function

    ' Graphical hourglass
    Friend Function GetAppCursor() As System.Windows.Forms.Cursor
        If Not _CustomCursor Is Nothing Then Return _CustomCursor
        Dim lc_Cursor As System.Windows.Forms.Cursor = Nothing
        Try
            ' The animated cursor file is looked up next to the executable.
            Dim lh_Cursor As IntPtr = LoadCursorFromFile(GetExecutableDirectory() & "\wait.ani")
            If Not System.IntPtr.Zero.Equals(lh_Cursor) Then
                lc_Cursor = New System.Windows.Forms.Cursor(lh_Cursor)
            Else
                ' Sends a zero handle into the same fallback path as an exception.
                Throw New ApplicationException("LoadCursorFromFile Error")
            End If
        Catch ex As Exception
            DebugLog.LogException(ex)
            ' The default cursor is stored in the cache below, so a failed load is not retried.
            lc_Cursor = System.Windows.Forms.Cursors.Default
        End Try
        _CustomCursor = lc_Cursor
        Return lc_Cursor
    End Function

    ' Application base directory
    Friend Function GetExecutableDirectory() As String
        Dim FI As System.IO.FileInfo = New FileInfo(Application.ExecutablePath)
        Return FI.DirectoryName
    End Function

    ''' <summary>
    ''' Fades the closing form, then drops it from the set, so a later AttachFadeEffects on it would
    ''' attach again.
    ''' </summary>
    Friend Sub OnFormClosedFade(ByVal Sender As Object, ByVal e As FormClosedEventArgs)
        FadeOut(Sender, Nothing)
        _FadedForms.RemoveItem(Sender)
    End Sub

    Friend Sub FadeOut(ByVal Sender As Object, ByVal e As EventArgs)
        Dim ln_Index As Integer
        ' Starts just below 1, then steps from 0.90 to 0.10 in 17 steps of 20 ms. The calling
        ' thread stays blocked for about a third of a second.
        CType(Sender, Form).Opacity = 0.99
        For ln_Index = 90 To 10 Step -5
            CType(Sender, Form).Opacity = ln_Index / 100
            CType(Sender, Form).Refresh()
            System.Threading.Thread.Sleep(20)
        Next
    End Sub

    Friend Sub FadeIn(ByVal Sender As Object, ByVal e As EventArgs)
        Dim ln_Index As Integer
        ' The same 17 steps upward, blocking the thread; the form is then set fully opaque.
        For ln_Index = 10 To 90 Step 5
            CType(Sender, Form).Opacity = ln_Index / 100
            CType(Sender, Form).Refresh()
            System.Threading.Thread.Sleep(20)
        Next
        CType(Sender, Form).Opacity = 1.0
    End Sub

    ''' <summary>
    ''' Forms that already have the fade handlers, used to keep handlers from being attached twice.
    ''' </summary>
    Private _FadedForms As New BinaryHelpers.UniqueItemSet(Of Form)

    ''' <summary>
    ''' Does nothing for a form already in the set, so repeat calls add no duplicate handlers.
    ''' </summary>
    Friend Sub AttachFadeEffects(ByVal ac_Form As Form)
        If _FadedForms.ContainsItem(ac_Form) Then Exit Sub
        AddHandler ac_Form.FormClosed, AddressOf OnFormClosedFade
        AddHandler ac_Form.Shown, AddressOf FadeIn
        ' A hidden form starts almost transparent so it does not flash fully opaque before FadeIn
        ' runs on Shown. A form that is already visible keeps its opacity, since its Shown event
        ' has passed.
        If Not ac_Form.Visible Then ac_Form.Opacity = 0.1
        _FadedForms.TryAddItem(ac_Form)
    End Sub

    ' The invalid filename characters
    Private Array_InvalidFilenameChars As New BinaryHelpers.UniqueItemSet(Of Char)

    ''' <summary>
    ''' Merges the invalid file-name and invalid path characters into one table, then checks with
    ''' Trace.Assert, which also runs in release builds.
    ''' </summary>
    Friend Sub InitializeCharTables()
        Dim la_Chars() As Char
        la_Chars = Path.GetInvalidFileNameChars
        For Each lc_Char As Char In la_Chars
            Array_InvalidFilenameChars.TryAddItem(lc_Char)
        Next
        la_Chars = Path.GetInvalidPathChars
        For Each lc_Char As Char In la_Chars
            If Array_InvalidFilenameChars.ContainsItem(lc_Char) Then Continue For
            Array_InvalidFilenameChars.TryAddItem(lc_Char)
        Next
        Trace.Assert(Array_InvalidFilenameChars.ContainsItem("\"c))
        Trace.Assert(Array_InvalidFilenameChars.ContainsItem("*"c))
        Trace.Assert(Array_InvalidFilenameChars.ContainsItem("?"c))
        Trace.Assert(Array_InvalidFilenameChars.ContainsItem(":"c))
        Trace.Assert(Array_InvalidFilenameChars.ContainsItem("/"c))
        Trace.Assert(Array_InvalidFilenameChars.ContainsItem("<"c))
        Trace.Assert(Array_InvalidFilenameChars.ContainsItem(">"c))
        Trace.Assert(Array_InvalidFilenameChars.ContainsItem("|"c))
        ' Values 91 and 96 test both sides of the bit-32 fold in IsAsciiLetter.
        Trace.Assert(Not IsAsciiLetter(64)) 'key error check
        Trace.Assert(IsAsciiLetter(65)) 'A
        Trace.Assert(IsAsciiLetter(90)) 'Z
        Trace.Assert(Not IsAsciiLetter(91)) 'key error check
        Trace.Assert(Not IsAsciiLetter(96)) 'key error check
        Trace.Assert(IsAsciiLetter(97)) 'a
        Trace.Assert(IsAsciiLetter(122)) 'z
        Trace.Assert(Not IsAsciiLetter(123)) 'key error check
    End Sub

    ''' <summary>
    ''' Replaces each character with exactly one character, so the length is kept: "a:b?.txt" gives
    ''' "a_b_.txt". A Nothing argument fails at .Length.
    ''' </summary>
    Friend Function SanitizeFileName(ByVal as_Text As String) As String
        Dim lb_String As New System.Text.StringBuilder(as_Text.Length + 10)
        For ln_Index As Integer = 0 To as_Text.Length - 1
            Dim lc_Char As Char = as_Text.Chars(ln_Index)
            ' Control characters below space are replaced even when the table has not been filled.
            If lc_Char < " "c Then
                lb_String.Append("_"c)
            ElseIf Array_InvalidFilenameChars.ContainsItem(lc_Char) Then
                lb_String.Append("_"c)
            Else
                lb_String.Append(lc_Char)
            End If
        Next
        Return lb_String.ToString
    End Function

    Friend Function Log2(ByVal an_Value As Long) As Long
        ' CLng rounds to the nearest whole number, so Log2(8) = 3 and Log2(1000) = 10, not 9. Zero
        ' gives negative infinity, and CLng then throws OverflowException.
        Return CLng(Math.Log(an_Value, 2.0R))
    End Function

    Friend NotInheritable Class ElapsedTimer
        ''' <summary>
        ''' Measured from object creation with the wall clock, so changes to the system clock affect
        ''' the result.
        ''' </summary>
        Private Start As System.DateTime = Now()
        Friend Function GetElapsedMilliseconds() As Double
            Dim Times As TimeSpan = New TimeSpan
            Times = Now.Subtract(Start)
            Return Times.TotalMilliseconds
        End Function
    End Class

    'MemoryManager
    '------------------------------------------------------------------------------------------------------------------------
    ' Memory treatments
    Friend NotInheritable Class GrowableSortedList(Of t_Key)
        ''' <summary>
        ''' Only the keys matter; each value is 0. Keys stay unique and sorted by the default
        ''' comparer.
        ''' </summary>
        Private Array_Items As SortedList(Of t_Key, Integer) = New SortedList(Of t_Key, Integer)
        Private ArrayGrow As Integer = 64
        Friend Sub AddKey(ByVal At_Key As t_Key)
            If Array_Items.ContainsKey(At_Key) Then Exit Sub
            ' When the list is full, capacity grows by the larger of 20 % or ArrayGrow. With 100
            ' and 64 it grows to 164; with 640 it grows by 128 to 768.
            If Array_Items.Count = Array_Items.Capacity Then
                Array_Items.Capacity += Math.Max((Array_Items.Capacity * 0.2), ArrayGrow)
            End If
            Array_Items.Add(At_Key, 0)
        End Sub
        Friend Sub SetDefaultCapacity(ByVal ai_Range As Integer)
            ' Zero falls back to the default step of 64.
            If ai_Range = 0 Then ai_Range = 64
            ArrayGrow = ai_Range
        End Sub
        Friend Function HasKey(ByVal at_Key As t_Key) As Boolean
            Return Array_Items.ContainsKey(at_Key)
        End Function
        Friend Function GetCount() As Integer
            Return Array_Items.Count
        End Function
        Friend Function IndexOfKey(ByVal at_Key As t_Key) As Integer
            Return Array_Items.IndexOfKey(at_Key)
        End Function
        Friend Function GetKeyAt(ByVal an_Index As Integer) As t_Key
            Return Array_Items.Keys(an_Index)
        End Function
        Friend Sub SetKeyAt(ByVal an_Index As Integer, ByVal ao_Key As t_Key)
            ' The keys stay sorted, so the new key takes its own place in the order.
            RemoveKeyAt(an_Index)
            ' If the new key is already present, AddKey ignores it, so the list ends up one key
            ' shorter.
            AddKey(ao_Key)
        End Sub
        Friend Sub RemoveKey(ByVal at_Key As t_Key)
            Array_Items.Remove(at_Key)
        End Sub
        Friend Sub RemoveKeyAt(ByVal an_Index As Integer)
            ' An index outside 0 to GetCount() - 1 throws ArgumentOutOfRangeException.
            Array_Items.RemoveAt(an_Index)
        End Sub
        Friend Sub ClearKeys()
            Array_Items.Clear()
        End Sub
    End Class


End Module


'========================================================================================================================

Friend Module BinaryHelpers

#Region "Memory allocation"
    ' Memory treatments
    Dim BufferSize As Integer
    ''' <summary>
    ''' One pinned buffer shared by all ReadStructure calls, so calls must not overlap across
    ''' threads.
    ''' </summary>
    Dim BufferData() As Byte
    Dim BufferHandle As System.Runtime.InteropServices.GCHandle
    ''' <summary>
    ''' Unix epoch with Unspecified kind, used by ToDateTimeFromSeconds.
    ''' </summary>
    Dim DateValue1970 As DateTime = #1/1/1970#
    Friend Sub ReadStructure(ByVal Data() As Byte, ByVal Offset As UInt32, ByVal Length As UInt32, ByVal Dest As Object)
        Trace.Assert(Length > 0)
        ' The buffer is replaced only when it is too small, and the old pin is freed first. A
        ' first call with 40 bytes makes 80; a later call with 60 reuses it; 100 makes 200.
        If Length > BufferSize Then
            If BufferHandle.IsAllocated Then BufferHandle.Free()
            BufferSize = CInt(2 * Length)
            ReDim BufferData(BufferSize - 1)
            BufferHandle = Runtime.InteropServices.GCHandle.Alloc(BufferData, Runtime.InteropServices.GCHandleType.Pinned)
        End If
        ' Throws if Data has fewer than Offset + Length bytes.
        System.Array.Copy(Data, Offset, BufferData, 0, Length)
        ' This overload fills an existing object in place, so Dest must be an instance of a class
        ' with a marshalled layout.
        Runtime.InteropServices.Marshal.PtrToStructure(BufferHandle.AddrOfPinnedObject, Dest)
    End Sub

#End Region

#Region "Byte treatment"
    'Misc functions
    ''' <summary>
    ''' Format a size in current units for displaying purpose
    ''' </summary>
    ''' <param name="an_FileSize">Size</param>
    ''' <returns>Displayable string</returns>
    Friend Function FormatByteSize(ByVal an_FileSize As Double) As String
        ' Each unit switches at ten of the next unit, so up to 10 KB shows in bytes: 5000 gives
        ' "5000 bytes" and 20480 gives "20.0 KB".
        If an_FileSize < 10240 Then Return an_FileSize.ToString("##0") & " bytes"
        If an_FileSize < 10240 * 1024 Then Return (an_FileSize / 1024).ToString("#,##0.0") & " KB"
        If an_FileSize < CDbl(10240L * 1024 * 1024) Then Return (an_FileSize / 1024 / 1024).ToString("#,##0.0") & " MB"
        Return (an_FileSize / 1024 / 1024 / 1024).ToString("#,##0.0") & " GB"
    End Function

    ''' <summary>
    ''' A size in bytes as gigabytes (1024 ^ 3 bytes), with one decimal: 1610612736 gives "1.5".
    ''' </summary>
    Friend Function FormatGigabytes(ByVal an_Size As Long) As String
        Return (an_Size / 1024 / 1024 / 1024).ToString("#,##0.0")
    End Function

    ' Get the string by char
    Friend Function BytesToStringFrom(ByVal ab_Array() As Byte, ByVal ai_Offset As Integer) As String
        Dim ls_Buffer As String = String.Empty
        Try
            Do
                ' The loop stops only when indexing past the array end throws, so every remaining
                ' byte is taken, zeros included. Chr maps bytes above 127 through the system ANSI
                ' code page.
                ls_Buffer &= Chr(ab_Array(ai_Offset))
                ai_Offset += 1
            Loop While True
        Catch
        End Try
        Return ls_Buffer
    End Function
    ' Get the string
    Friend Function BytesToString(ByVal ab_Array() As Byte, ByVal ai_Offset As Integer, ByVal ai_Length As Integer) As String
        Dim ls_Buffer As String = String.Empty
        Try
            ' A range running past the array end is cut off silently at the end; a length of 0
            ' returns an empty string.
            For ln_Index As Integer = ai_Offset To ai_Offset + ai_Length - 1
                ls_Buffer &= Chr(ab_Array(ln_Index))
            Next
        Catch
        End Try
        Return ls_Buffer
    End Function
    ' Get the string
    Friend Function Utf16BytesToString(ByVal ab_Array() As Byte, ByVal ai_Offset As Integer, ByVal ai_Length As Integer) As String
        Dim ls_Buffer As String = String.Empty
        Try
            For ln_Index As Integer = 0 To ai_Length - 1
                ' ai_Length counts characters, so 2 × ai_Length bytes are read in the machine's
                ' byte order; an incomplete final pair ends the string silently.
                ls_Buffer &= ChrW(System.BitConverter.ToUInt16(ab_Array, ai_Offset + ln_Index * 2))
            Next
        Catch
        End Try
        Return ls_Buffer
    End Function
    Friend Function Utf16BytesToMappedString(ByVal ab_Array() As Byte, ByVal ai_Offset As Integer, ByVal ai_Length As Integer) As String
        Dim ls_Buffer As String = String.Empty
        Try
            For ln_Index As Integer = 0 To ai_Length - 1
                ' Same as Utf16BytesToString, except each code unit first goes through
                ' EndianConverter.SwapUInt16Bytes.
                ls_Buffer &= ChrW(EndianConverter.SwapUInt16Bytes(System.BitConverter.ToUInt16(ab_Array, ai_Offset + ln_Index * 2)))
            Next
        Catch
        End Try
        Return ls_Buffer
    End Function


    Friend Function ReadStructureFromStream(ByVal as_Stream As System.IO.Stream, ByVal a_Struc As Object) As Boolean
        ' Buffer size is the marshalled size of the object passed in, and a single Read fills it.
        Dim ll_Size As Integer = System.Runtime.InteropServices.Marshal.SizeOf(a_Struc)
        Dim lb_Buff(ll_Size - 1) As Byte
        Dim ll_Read As Integer = as_Stream.Read(lb_Buff, 0, ll_Size)
        ' Runs even after a short read, so the unread tail of the structure comes from zero bytes.
        ReadStructure(lb_Buff, 0, ll_Size, a_Struc)
        ' False tells the caller of a short read.
        Return ll_Read = ll_Size
    End Function

    ''' <summary>
    ''' Checks UniqueItemSet add, duplicate, count and remove behaviour and the separator helpers
    ''' with Trace.Assert.
    ''' </summary>
    Friend Sub RunSelfTest()
        Dim lo_Set As New UniqueItemSet(Of Integer)
        lo_Set.TryAddItem(1)
        Trace.Assert(lo_Set.ContainsItem(1))
        Trace.Assert(lo_Set.ContainsItem(1))
        Trace.Assert(lo_Set.GetItemCount = 1)
        lo_Set.TryAddItem(2)
        Trace.Assert(lo_Set.GetItemCount = 2)
        Trace.Assert(lo_Set.ContainsItem(2))
        lo_Set.RemoveItem(1)
        Trace.Assert(lo_Set.GetItemCount = 1)
        Trace.Assert(lo_Set.ContainsItem(2))
        Trace.Assert(Not lo_Set.ContainsItem(1))
        Trace.Assert(AddTrailingSeparator("C:\Temp") = "C:\Temp" & PathSep)
        Trace.Assert(RemoveTrailingSeparator("C:\Temp") = "C:\Temp")
        Trace.Assert(RemoveTrailingSeparator("C:\Temp" & PathSep) = "C:\Temp")
    End Sub

    Friend Function DecodeBytes(ByRef ab_Array() As Byte, ByVal ai_Offset As Integer, ByVal ai_Length As Integer, ByVal ao_Encoding As System.Text.Encoding) As String
        Dim ls_Result As String
        Try
            Dim lb_Source(ai_Length - 1) As Byte
            System.Array.Copy(ab_Array, ai_Offset, lb_Source, 0, ai_Length)
            ' The slice becomes little-endian UTF-16, then chars are read two bytes at a time.
            Dim lb_Unicode() As Byte = System.Text.Encoding.Convert(ao_Encoding, System.Text.Encoding.Unicode, lb_Source)
            Dim lb_String As New System.Text.StringBuilder(15)
            ' Six bytes give UBound 5 and 5\2 = 2, so three chars. For an empty slice, UBound is
            ' -1 and -1\2 = 0; the read at index 0 throws, and the catch returns "".
            For ln_Index As Integer = 0 To UBound(lb_Unicode, 1) \ 2
                lb_String.Append(System.BitConverter.ToChar(lb_Unicode, ln_Index * 2))
            Next
            ls_Result = lb_String.ToString
        Catch
            ls_Result = String.Empty
        End Try
        Return ls_Result
    End Function

#End Region

#Region "Other structures"

    '=====================================================================================================================
    ' Hashtable functions
    '---------------------------------------------------------------------------------------------------------------------
    Friend NotInheritable Class OrderedSet(Of t_Key)
        ''' <summary>
        ''' Keys are kept sorted, so CopyKeysTo writes them in comparer order; Dest must have room
        ''' for ItemCount() entries from DestIndex.
        ''' </summary>
        Private Array_Items As SortedDictionary(Of t_Key, Integer) = New SortedDictionary(Of t_Key, Integer)
        Public Function TryAdd(ByVal at_Key As t_Key) As Boolean
            If Array_Items.ContainsKey(at_Key) Then Return False
            Array_Items(at_Key) = 0
            Return True
        End Function
        Public Function ContainsItem(ByVal at_Key As t_Key) As Boolean
            Return Array_Items.ContainsKey(at_Key)
        End Function
        Public Function ItemCount() As Integer
            Return Array_Items.Count
        End Function
        Friend Sub ClearItems()
            Array_Items.Clear()
        End Sub
        Friend Function RemoveItem(ByVal at_Key As t_Key) As Boolean
            Return Array_Items.Remove(at_Key)
        End Function
        Friend Sub CopyKeysTo(ByVal Dest() As t_Key, ByVal DestIndex As Integer)
            Array_Items.Keys.CopyTo(Dest, DestIndex)
        End Sub
    End Class
    Friend NotInheritable Class MemoryAwareSet(Of t_Key)
        Private Array_Items As Dictionary(Of t_Key, Integer)
        Private Array_Items2 As SortedList(Of t_Key, Integer)
        Sub New()
            Array_Items = Nothing
            Array_Items2 = Nothing
            ' One store is chosen for the object's lifetime: a hash dictionary above about 4000 MB
            ' of virtual memory, otherwise a sorted list. Exactly one field is non-Nothing.
            If My.Computer.Info.TotalVirtualMemory > 4000L * 1024 * 1024 Then
                Array_Items = New Dictionary(Of t_Key, Integer)
            Else
                Array_Items2 = New SortedList(Of t_Key, Integer)
            End If
        End Sub
        Friend Function ContainsEntry(ByVal at_Key As t_Key) As Boolean
            If Array_Items IsNot Nothing Then Return Array_Items.ContainsKey(at_Key)
            Return Array_Items2.ContainsKey(at_Key)
        End Function
        Friend Sub AddEntry(ByVal at_Key As t_Key)
            Try
                If Array_Items IsNot Nothing Then
                    Array_Items.Add(at_Key, 0) : Exit Sub
                End If
                Array_Items2.Add(at_Key, 0)
            Catch mex As System.OutOfMemoryException
                GC.Collect() : GC.WaitForPendingFinalizers() : GC.Collect()
                If Array_Items IsNot Nothing Then
                    Array_Items.Add(at_Key, 0)
                Else
                    Array_Items2.Add(at_Key, 0)
                End If
            End Try
        End Sub
        Friend Sub ClearEntries()
            If Array_Items IsNot Nothing Then
                Array_Items.Clear()
            Else
                Array_Items2.Clear()
            End If
        End Sub
    End Class
    Friend NotInheritable Class UniqueItemSet(Of t_Key)
        ''' <summary>
        ''' Hash-based, so CopyItemsTo writes the keys in dictionary order, not sorted order;
        ''' duplicates make TryAddItem return False.
        ''' </summary>
        Private Array_Items As Dictionary(Of t_Key, Integer) = New Dictionary(Of t_Key, Integer)
        Public Function TryAddItem(ByVal at_Key As t_Key) As Boolean
            If Array_Items.ContainsKey(at_Key) Then Return False
            Array_Items(at_Key) = 0
            Return True
        End Function
        Public Function ContainsItem(ByVal at_Key As t_Key) As Boolean
            Return Array_Items.ContainsKey(at_Key)
        End Function
        Public Function GetItemCount() As Integer
            Return Array_Items.Count
        End Function
        Friend Sub ClearItems()
            Array_Items.Clear()
        End Sub
        Friend Function RemoveItem(ByVal at_Key As t_Key) As Boolean
            Return Array_Items.Remove(at_Key)
        End Function
        Friend Sub CopyItemsTo(ByVal Dest() As t_Key, ByVal DestIndex As Integer)
            Array_Items.Keys.CopyTo(Dest, DestIndex)
        End Sub
    End Class


#End Region

#Region "Dates treatment"
    Friend Function ToDateTimeFromSeconds(ByVal an_Date As Integer) As DateTime
        ' Negative values give times before 1970; the result keeps Unspecified kind and is not
        ' converted to local time.
        Return DateValue1970.AddSeconds(an_Date)
    End Function

    Friend Function NormalizeFileTime(ByVal ao_Date As DateTime) As DateTime
        ' ToFileTimeUtc treats a non-local value as UTC, and FromFileTime returns the matching
        ' local time. Dates before 1601 throw ArgumentOutOfRangeException.
        Return DateTime.FromFileTime(ao_Date.ToFileTimeUtc)
    End Function
#End Region

#Region "Pathnames treatment"
    Friend ReadOnly PathSep As String = IO.Path.DirectorySeparatorChar
    Friend Function AddTrailingSeparator(ByVal as_Path As String) As String
        ' Empty input, and Nothing, which VB compares as equal to "", returns the separator alone.
        If as_Path = String.Empty Then Return PathSep
        If Right(as_Path, 1) = PathSep Then Return as_Path
        Return as_Path & PathSep
    End Function

    Friend Function RemoveTrailingSeparator(ByVal as_Path As String) As String
        If as_Path = String.Empty Then Return String.Empty
        ' Only one separator is removed: "C:\Temp\\" gives "C:\Temp\", and "C:\" gives "C:".
        If Right(as_Path, 1) = PathSep Then Return Left(as_Path, as_Path.Length - 1)
        Return as_Path
    End Function
#End Region

End Module


Partial Friend NotInheritable Class MyApplication
    Inherits Global.Microsoft.VisualBasic.ApplicationServices.ApplicationBase

    ''' <summary>
    ''' Parameterless constructor that adds nothing beyond the ApplicationBase constructor.
    ''' </summary>
    Public Sub New()
    End Sub
End Class
