' Converts disk descriptions to and from flat text separated by two control characters, and
' manages a named mutex shared across processes that guards disk data. DiskDescriptionList writes
' a tick count and RS, then each disk's text followed by LS. DiskDescription writes four string
' fields, then four counted key/value sections, with RS after every item. Each string constructor
' reads fields back in exactly the order ToString writes them, so the two must change together.
' CreateMutex must run before AcquireLock or ReleaseLock, because diskMutex starts as Nothing.
Imports System.Threading
Imports System.Security.AccessControl
Imports System.Security.Principal


Partial Module DiskIpcModule


  Friend ReadOnly Disks As New List(Of DiskDescription)

  ' Control characters that no field holds: RS ends each field, LS ends each disk.
  Friend ReadOnly RS As String = ChrW(30)
  Friend ReadOnly LS As String = ChrW(31)

  <Serializable()> _
  Friend NotInheritable Class DiskDescriptionList
    Friend Disks As New List(Of DiskDescription)
    Friend Timestamp As DateTime
    Public Sub New()

    End Sub
    ''' <summary>
    ''' Reads back what ToString writes: the timestamp's ticks and RS, then each disk's text and LS.
    ''' </summary>
    Public Sub New(ByVal s As String)
      ' The ticks come before the first RS. If the text has no RS, IndexOf returns -1 and
      ' Substring throws.
      Dim p As Integer = s.IndexOf(RS)
      Timestamp = New DateTime(CLng(s.Substring(0, p)))
      ' Each disk ends with LS, so the last split piece is empty and is skipped. For example, "d1
      ' LS d2 LS" gives "d1", "d2" and "".
      For Each d As String In Split(s.Substring(p + 1), LS)
        If d <> String.Empty Then Disks.Add(New DiskDescription(d))
      Next
    End Sub
    Public Overrides Function ToString() As String
      Dim sb As String
      sb = Timestamp.Ticks.ToString + RS
      For Each disk As DiskDescription In Disks
        sb &= disk.ToString + LS
      Next
      Return sb
    End Function
  End Class

  <Serializable()> _
  Friend NotInheritable Class DiskDescription
    Friend DisplayName As String = "/"
    Friend Model As String = String.Empty
    Friend Revision As String = String.Empty
    Friend Serial As String = String.Empty
    Friend Attributes As SortedList(Of Byte, Smart.SmartAttribute) = New SortedList(Of Byte, Smart.SmartAttribute)
    Friend Prediction As New SortedList(Of Byte, TimeSpan)
    Friend ChartsA As New SortedList(Of Byte, Connection.ChartA)
    Friend ChartsB As New SortedList(Of Byte, Connection.ChartB)
    Public Sub New()

    End Sub
    Public Sub New(ByVal s As String)
      ' A disk's text uses only RS, because LS is kept for the outer list. A field that itself
      ' contained RS would shift every later index.
      Dim d As String() = Split(s, RS)
      DisplayName = d(0)
      Model = d(1)
      Revision = d(2)
      Serial = d(3)
      ' The index i walks through the pieces. Each section is a count followed by that many
      ' key/value pairs. For example, the pieces "2", "5", a, "9", b add keys 5 and 9 and leave i
      ' on the next count.
      Dim i As Integer = 4
      Dim upper As Integer = CInt(d(i))
      i += 1
      For q As Integer = 0 To (upper - 1)
        Dim key As Byte = CByte(d(i))
        i += 1
        Dim val As New Smart.SmartAttribute(d(i))
        i += 1
        Attributes.Add(key, val)
      Next
      upper = CInt(d(i))
      i += 1
      For q As Integer = 0 To (upper - 1)
        Dim key As Byte = CByte(d(i))
        i += 1
        Dim val As New TimeSpan(CLng(d(i)))
        i += 1
        Prediction.Add(key, val)
      Next
      upper = CInt(d(i))
      i += 1
      For q As Integer = 0 To (upper - 1)
        Dim key As Byte = CByte(d(i))
        i += 1
        Dim val As New Connection.ChartA(d(i))
        i += 1
        ChartsA.Add(key, val)
      Next
      upper = CInt(d(i))
      i += 1
      For q As Integer = 0 To (upper - 1)
        Dim key As Byte = CByte(d(i))
        i += 1
        Dim val As New Connection.ChartB(d(i))
        i += 1
        ChartsB.Add(key, val)
      Next
    End Sub

    Public Overrides Function ToString() As String

      ' The field and section order here must match the string constructor.
      Dim sb As String = DisplayName + RS + Model + RS + Revision + RS + Serial + RS
      ' A collection that is Nothing is written as count 0, so the reader still finds the next
      ' section's count where it expects it.
      If Attributes Is Nothing Then
        sb &= "0" & RS
      Else
        sb &= Attributes.Count & RS
        For Each kv As KeyValuePair(Of Byte, Smart.SmartAttribute) In Attributes
          sb &= kv.Key.ToString + RS
          sb &= kv.Value.ToString + RS
        Next
      End If


      If Prediction Is Nothing Then
        sb &= "0" & RS
      Else
        sb &= Prediction.Count & RS
        For Each kv As KeyValuePair(Of Byte, TimeSpan) In Prediction
          sb &= kv.Key.ToString + RS
          ' A TimeSpan is stored as ticks, which the constructor reads back with New
          ' TimeSpan(CLng(...)).
          sb &= kv.Value.Ticks.ToString + RS
        Next
      End If

      If ChartsA Is Nothing Then
        sb &= "0" & RS
      Else
        sb &= ChartsA.Count & RS
        For Each kv As KeyValuePair(Of Byte, Connection.ChartA) In ChartsA
          sb &= kv.Key.ToString + RS
          sb &= kv.Value.ToString + RS
        Next
      End If


      If ChartsB Is Nothing Then
        sb &= "0" & RS
      Else
        sb &= ChartsB.Count & RS
        For Each kv As KeyValuePair(Of Byte, Connection.ChartB) In ChartsB
          sb &= kv.Key.ToString + RS
          sb &= kv.Value.ToString + RS
        Next
      End If

      Return sb

    End Function

  End Class


  ''' <summary>
  ''' The name of the disk mutex. SmartTest and SmartService both open the mutex by this name.
  ''' </summary>
  Friend Const DiskMutexName As String = "Global\SmartTestDiskMutex"

  Private diskMutex As Mutex = Nothing

  Friend Sub AcquireLock()
    ' A timeout of -1 waits without limit. The mutex is owned per thread, so ReleaseLock must be
    ' called on the thread that acquired it.
    diskMutex.WaitOne(-1, False)
  End Sub

  Friend Sub ReleaseLock()
    diskMutex.ReleaseMutex()
  End Sub

  Friend Sub CreateMutex()
    Dim m As New MutexSecurity()
    ' Granting full control to the World SID lets processes running under other accounts open the
    ' same named mutex.
    m.AddAccessRule(New MutexAccessRule(New SecurityIdentifier(WellKnownSidType.WorldSid, Nothing), MutexRights.FullControl, AccessControlType.Allow))

    Dim created As Boolean
    ' The mutex starts unowned. If a mutex with this name already exists, it is opened instead of
    ' created.
    diskMutex = New Mutex(False, DiskMutexName, created, m)

    ' Writes the applied security descriptor to the debug log in SDDL form.
    DebugLog.LogMessage(m.GetSecurityDescriptorSddlForm(AccessControlSections.All))

  End Sub

End Module
