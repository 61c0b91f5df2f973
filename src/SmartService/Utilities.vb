' Collects general helpers: human-readable age strings built from resource text, a throttled
' message pump, URL launching, a cached custom cursor, fade effects for forms, file name character
' replacement, a sorted unique-key list and a wall-clock timer. The fade helpers share mShowForms,
' which records the forms already wired so their handlers are attached once and the form is
' dropped on close. SanitizeFileName relies on InvalidChars, which stays empty until
' InitInvalidNameChars fills it, so before that call only control characters are replaced.
Option Strict On
Option Explicit On

Imports System.Runtime.InteropServices
Imports System.Threading
Imports System.Text
Imports System.IO

Friend Module Utilities

    <DllImport("user32.dll", EntryPoint:="LoadCursorFromFile")>
    Private Function LoadCursorFromFile(ByVal fileName As String) As IntPtr
    End Function

#Region "Multithread"
    Friend LockObject As Object = New [Object]()
#End Region

#Region "Dates and Times"
    '========================================================================
    ' DATES AND TIMES
    '========================================================================
    '------------------------------------------------------------------------
    ' Create a safe string-version of a Date value
    Private mBaseDate As Date = Now()
    Private mTime As TimeSpan = New TimeSpan()
    Friend TraceEnabled As Boolean = False

    Friend Function FormatDate(ByVal DateToWrite As Date) As String
        Return DateToWrite.ToString(ResourceStringReader.GetResourceString(-2003448013))
    End Function
    '------------------------------------------------------------------------
    ' Create a safe string-version of a TimeSpan value
    Friend Function FormatElapsed(ByVal TimeSpanToWrite As TimeSpan) As String
        ' The first threshold passed, from largest unit down, picks the unit: 1200.6 days gives
        ' CLng 1201, then 1201 \ 365 = 3 years; 75 days gives Floor(75 / 30) = 2 months; 25 days
        ' gives 3 weeks; 2.5 days gives 2, using the suffix for one to three days inclusive. Below
        ' a day, hours or minutes are printed with a resource format string, and negative spans
        ' fall to the minutes branch.
        Dim mTotalDays As Double = TimeSpanToWrite.TotalDays
        If mTotalDays > 365 * 3 Then
            Return CStr(CLng(TimeSpanToWrite.TotalDays) \ 365) + ResourceStringReader.GetResourceString(-2003448040)
        ElseIf mTotalDays > 60 Then
            Return (Math.Floor(TimeSpanToWrite.TotalDays / 30)).ToString() + ResourceStringReader.GetResourceString(-2003448051)
        ElseIf mTotalDays > 20 Then
            Return (Math.Floor(TimeSpanToWrite.TotalDays / 7)).ToString() + ResourceStringReader.GetResourceString(-2003448057)
        ElseIf mTotalDays > 3.0 Then
            Return (Math.Floor(TimeSpanToWrite.TotalDays)).ToString() + ResourceStringReader.GetResourceString(-2003447815)
        ElseIf mTotalDays >= 1.0 Then
            Return (Math.Floor(TimeSpanToWrite.TotalDays)).ToString() + ResourceStringReader.GetResourceString(-2003447827)
        ElseIf TimeSpanToWrite.TotalHours > 1.0 Then
            Return TimeSpanToWrite.TotalHours.ToString(ResourceStringReader.GetResourceString(-2003451101)) + ResourceStringReader.GetResourceString(-2003447834)
        Else
            Return TimeSpanToWrite.TotalMinutes.ToString(ResourceStringReader.GetResourceString(-2003451101)) + ResourceStringReader.GetResourceString(-2003447845)
        End If
    End Function

    ''' <summary>
    ''' A coarser variant: anything over 365 days and anything up to 3 days map to fixed texts
    ''' without a number, while the middle ranges use the same month, week and day arithmetic as
    ''' FormatElapsed, so 45 days reads as 6 weeks.
    ''' </summary>
    Friend Function FormatShortAge(ByVal TimeSpanToWrite As TimeSpan) As String
        Dim mTotalDays As Double = TimeSpanToWrite.TotalDays
        If mTotalDays > 365 Then
            Return ResourceStringReader.GetResourceString(-2003447860)
        ElseIf mTotalDays > 60 Then
            Return (Math.Floor(TimeSpanToWrite.TotalDays / 30)).ToString() + ResourceStringReader.GetResourceString(-2003447873)
        ElseIf mTotalDays > 20 Then
            Return (Math.Floor(TimeSpanToWrite.TotalDays / 7)).ToString() + ResourceStringReader.GetResourceString(-2003447891)
        ElseIf mTotalDays > 3.0 Then
            Return (Math.Floor(TimeSpanToWrite.TotalDays)).ToString() + ResourceStringReader.GetResourceString(-2003447815)
        Else
            Return ResourceStringReader.GetResourceString(-2003447904)
        End If

    End Function
#End Region

#Region "Output"
    '========================================================================
    ' OUTPUT
    '========================================================================
    '------------------------------------------------------------------------
    ' Launch an URL
    Friend Sub OpenUrl(ByVal Caller As Control, ByVal url As String)
        ' Process.Start hands the URL to the system; any exception is caught and reported in a
        ' warning box owned by Caller whose text ends with the URL.
        Try
            System.Diagnostics.Process.Start(url)
        Catch
            Dim MessageText As String = ResourceStringReader.GetResourceString(-2003447919) + url
            MessageBox.Show(Caller, MessageText, ResourceStringReader.GetResourceString(-2003451089), MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End Try
    End Sub

#End Region

#Region "String procedures"
    '========================================================================
    ' STRING procedures
    '========================================================================
    '------------------------------------------------------------------------
    ' Function IsAsciiLetter() checks to see if the passed character is a
    ' lower or uppercase letter.
    '------------------------------------------------------------------------
    Friend Function IsAsciiLetter(ByVal c As Byte) As Boolean

        ' Bytes outside 65..122 are rejected first; setting bit 0x20 then maps A..Z onto a..z, so
        ' 'Q' (81) becomes 113 and passes, while '[' (91) becomes 123 and '`' (96) stays 96, both
        ' rejected. Only the local copy of c changes.
        If c < 65 Then
            Return False
        ElseIf c > 122 Then
            Return False
        Else
            c = CByte(c Or &H20)        ' lower case both upper and lowercase characters
            If c < 97 Then ' 'a'
                Return False
            ElseIf c > 122 Then ' 'z'
                Return False
            End If
            Return True
        End If

    End Function

    '------------------------------------------------------------------------
    ' Process GUI events if elapsed time from last event proccess is more
    ' than 100 milliseconds.
    '------------------------------------------------------------------------
    Friend Sub PumpEvents()
        ' Calls within 100 ms of the last pump return after only a clock read, so long loops can
        ' call this every iteration.
        mTime = Now().Subtract(mBaseDate)
        If mTime.TotalMilliseconds < 100 Then Exit Sub
        Application.DoEvents()
        mBaseDate = Now()
    End Sub
#End Region

#Region "File names"
    '========================================================================
    ' FILE NAMES
    '========================================================================

    Friend Function StartsWithKnownPrefix(ByVal FileName As String) As Boolean
        Dim FirstName As String
        ' Left takes at most 17 characters, so shorter names are compared whole; when they differ
        ' from the resource text the function ends without Return and yields False.
        FirstName = Left(FileName, 17).ToLower()
        If FirstName = ResourceStringReader.GetResourceString(-2003448588) Then
            Return True
        End If
    End Function
#End Region

#Region "Main Program"
    '========================================================================
    ' MAIN PROGRAM
    '========================================================================
    Private WorkingCursor As Cursor = Nothing
    Friend Function LoadAppCursor() As System.Windows.Forms.Cursor

        ' The first result is cached, including the default cursor used after a failure, so the
        ' file is loaded and any failure logged at most once.
        If WorkingCursor IsNot Nothing Then Return WorkingCursor

        ' Try to GET CURSOR
        Dim hc As System.Windows.Forms.Cursor = Nothing
        Try
            ' A zero handle is turned into an exception so that a failed load and any thrown error
            ' both reach the same catch, which logs it and falls back to Cursors.Default.
            Dim h As IntPtr = LoadCursorFromFile(CStr(GetExecutableDirectory() + ResourceStringReader.GetResourceString(-2003448612))) ' get cursor handle
            Dim p As IntPtr = IntPtr.Zero
            If Not (p.Equals(h)) Then ' if not null cursor handle
                hc = New System.Windows.Forms.Cursor(h)
            Else
                Throw New ApplicationException(ResourceStringReader.GetResourceString(-2003448632))
            End If
        Catch ex As Exception
            Logger.LogException(ex)
            hc = Cursors.Default ' get default cursor in case of exception
        End Try
        WorkingCursor = hc
        Return hc

    End Function

    Friend Function GetExecutableDirectory() As String
        ' DirectoryName has no trailing separator, so text appended to it, as in LoadAppCursor,
        ' has to supply its own.
        Dim File As New FileInfo(Application.ExecutablePath)
        Return File.DirectoryName
    End Function

    '========================================================================
    ' FORMS
    '========================================================================
    Friend Sub OnFormClosedFade(ByVal sender As Object, ByVal e As FormClosedEventArgs)
        FadeOut(sender, Nothing)
        mShowForms.RemoveItem(CType(sender, Form))
    End Sub

    Friend Sub FadeOut(ByVal sender As Object, ByVal e As EventArgs)
        Dim form As Form = CType(sender, Form)

        form.Opacity = 0.99
        ' Seventeen steps from 0.90 down to 0.10, each with a repaint and a 20 ms sleep, block the
        ' calling thread for about 340 ms; opacity is left at 0.10.
        For I As Integer = 90 To 10 Step -5
            form.Opacity = I / 100
            form.Refresh()
            Thread.Sleep(20)
        Next
    End Sub

    Friend Sub FadeIn(ByVal sender As Object, ByVal e As EventArgs)
        Dim form As Form = CType(sender, Form)

        ' Runs from Shown: seventeen 20 ms steps from 0.10 to 0.90, then full opacity, since the
        ' loop stops short of 1.
        For I As Integer = 10 To 90 Step 5
            form.Opacity = I / 100
            form.Refresh()
            Thread.Sleep(20)
        Next
        form.Opacity = 1
    End Sub

    Private mShowForms As New BinaryHelpers.UniqueItemSet(Of Form)
    Friend Sub AttachFadeEffects(ByVal form As Form)
        ' The membership check stops a second call from attaching the FormClosed and Shown
        ' handlers twice to the same form.
        If mShowForms.ContainsItem(form) Then Exit Sub
        AddHandler form.FormClosed, AddressOf OnFormClosedFade
        AddHandler form.Shown, AddressOf FadeIn
        ' A hidden form starts nearly transparent until FadeIn raises it; a form already visible
        ' keeps its opacity, as Shown has already fired for it.
        If Not form.Visible Then form.Opacity = 0.1
        mShowForms.TryAddItem(form)
    End Sub

    '========================================================================
    ' FILE NAMES
    '========================================================================

    Private InvalidChars As New BinaryHelpers.UniqueItemSet(Of Char)

    Friend Sub InitInvalidNameChars()
        ' InvalidChars receives every invalid file name character and then any invalid path
        ' character not yet present; it must be filled before SanitizeFileName replaces anything
        ' but control characters.
        Dim invalid As Char() = Path.GetInvalidFileNameChars
        ' Characters from the set below are replaced in generated
        ' file names by an underscore
        Dim ch As Char
        For Each ch In invalid
            InvalidChars.TryAddItem(ch)
        Next

        ' check supplementary invalid characters for paths
        Dim invalidPath = Path.GetInvalidPathChars()
        For Each c As Char In invalidPath
            If Not InvalidChars.ContainsItem(c) Then
                InvalidChars.TryAddItem(c)
            End If
        Next

        ' Tests:
        Trace.Assert(InvalidChars.ContainsItem("\"c))
        Trace.Assert(InvalidChars.ContainsItem("*"c))
        Trace.Assert(InvalidChars.ContainsItem("?"c))
        Trace.Assert(InvalidChars.ContainsItem(":"c))
        Trace.Assert(InvalidChars.ContainsItem("/"c))
        Trace.Assert(InvalidChars.ContainsItem("<"c))
        Trace.Assert(InvalidChars.ContainsItem(">"c))
        Trace.Assert(InvalidChars.ContainsItem("|"c))

        ' Valid letters
        Trace.Assert(Not IsAsciiLetter(64))
        Trace.Assert(IsAsciiLetter(65))
        Trace.Assert(IsAsciiLetter(90))
        Trace.Assert(Not IsAsciiLetter(91))
        Trace.Assert(Not IsAsciiLetter(96))
        Trace.Assert(IsAsciiLetter(97))
        Trace.Assert(IsAsciiLetter(122))
        Trace.Assert(Not IsAsciiLetter(123))

    End Sub

    Friend Function SanitizeFileName(ByVal name As String) As String
        ' Remove invalid characters
        Dim sb As New StringBuilder(name.Length + 10)

        ' Each character maps to exactly one output character, so the result has the same length
        ' as name; for example a:b?.txt becomes a_b_.txt. A Nothing name throws at name.Length.
        For i As Integer = 0 To name.Length - 1
            Dim c As Char = name(i)
            ' always hide control characters by an underscore
            If c < " "c Then
                sb.Append("_"c)
                Continue For
            End If

            ' Do not allow invalids based in the InvalidChars table
            If InvalidChars.ContainsItem(c) Then
                sb.Append("_"c)
                Continue For
            End If

            sb.Append(c)
        Next
        Dim result As String = sb.ToString()

        Return result
    End Function

    Friend Function Log2Rounded(ByVal Number As Long) As Long
        ' CLng rounds the base-2 logarithm to the nearest whole number, halves to even: 5 gives
        ' 2.32 and so 2, 6 gives 2.58 and so 3, 1 gives 0. Zero or a negative number yields a
        ' non-finite logarithm that CLng rejects with an OverflowException.
        Return CLng(Math.Log(Number, 2))
    End Function
#End Region

#Region "Sorted Lists"
    ''' <summary>
    ''' Used as a sorted set: elements are the keys of a SortedList whose values are always 0, so
    ''' each element appears once and indexes follow sort order.
    ''' </summary>
    Friend NotInheritable Class SortedKeyList(Of T0)
        Public Sub New()
        End Sub

        ' Add element if not exists
        Friend Sub AddKey(ByVal Element As T0)
            If mList.ContainsKey(Element) Then Exit Sub
            ' When full, capacity grows by the larger of 20 percent and mLinearCapacity: from 0 it
            ' becomes 64, then 128, 192, 256, 320 and 384, and only above 320 does the 20 percent
            ' step win, so 384 grows to 461.
            If mList.Count = mList.Capacity Then
                mList.Capacity = CInt(mList.Capacity + Math.Max(mList.Capacity * 0.2, mLinearCapacity))
            End If
            mList.Add(Element, 0)
        End Sub

        ' allow config linear capacity increase
        Friend Sub SetDefaultCapacity(ByVal LinearCapacity As Integer)
            If LinearCapacity = 0 Then LinearCapacity = 64
            mLinearCapacity = LinearCapacity
        End Sub

        ' Check element exists
        Friend Function ContainsKey(ByVal Element As T0) As Boolean
            Return mList.ContainsKey(Element)
        End Function

        ' count elements
        Friend Function GetCount() As Integer
            Return mList.Count
        End Function

        ' find element
        Friend Function IndexOfKey(ByVal Element As T0) As Integer
            Return mList.IndexOfKey(Element)
        End Function

        ' get element by index
        Friend Function GetKeyAt(ByVal Index As Integer) As T0
            Return mList.Keys.Item(Index)
        End Function

        ' set element by index
        Friend Sub SetKeyAt(ByVal Index As Integer, ByVal NewElementValue As T0)
            ' The keys stay sorted, so the new element takes its own place in the order.
            RemoveKeyAt(Index)
            ' If NewElementValue is already present, AddKey skips it, so the call only removes the
            ' element at Index and the count drops by one.
            AddKey(NewElementValue)
        End Sub

        ' remove element by value
        Friend Sub RemoveKey(ByVal Element As T0)
            mList.Remove(Element)
        End Sub

        ' remove element by index
        Friend Sub RemoveKeyAt(ByVal Index As Integer)
            mList.RemoveAt(Index)
        End Sub

        ' remove all elements
        Friend Sub ClearKeys()
            mList.Clear()
        End Sub
        Private mList As New System.Collections.Generic.SortedList(Of T0, Integer)
        Private mLinearCapacity As Integer = &H40
    End Class
#End Region

#Region "class ElapsedTimer"
    Friend NotInheritable Class ElapsedTimer
        Private mStartMs As Date

        Public Sub New()
            mStartMs = Now()
        End Sub

        Friend Function GetElapsedMilliseconds() As Double
            Dim TimeDiff As TimeSpan = New TimeSpan()
            TimeDiff = Now().Subtract(mStartMs)
            Return TimeDiff.TotalMilliseconds
        End Function
    End Class
#End Region

End Module
