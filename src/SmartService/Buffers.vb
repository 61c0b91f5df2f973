' Holds fixed 512-byte blocks of sector data, with one module-wide instance in SharedBuffer. Each
' DataBuffer owns its own array, which starts empty, copied from an offset in a larger sector
' buffer, or copied from another DataBuffer. Slices go to BinaryHelpers.ReadStructure or come back
' as new arrays.
Option Strict On
Option Explicit On

Imports System.Runtime.InteropServices

' sector data
Friend Module Buffers
    Friend SharedBuffer As New DataBuffer()

    Friend NotInheritable Class DataBuffer
        Friend Bytes As Byte()

        'Methods
        Public Sub New()
            Bytes = New Byte(511) {}
        End Sub

        Public Sub New(ByVal SectorBuffer As Byte(), ByVal Offset As Integer)
            Me.Bytes = New Byte(511) {}
            ' Array.Copy throws unless at least 512 bytes remain from Offset, so Offset 1024 needs
            ' a source of at least 1536 bytes.
            Array.Copy(SectorBuffer, Offset, Me.Bytes, 0, 512)
        End Sub

        Public Sub New(ByVal sd_params As DataBuffer)
            Me.Bytes = New Byte(511) {}
            sd_params.Bytes.CopyTo(Me.Bytes, 0)
        End Sub

        Friend Function GetByte(ByVal Index As Integer) As Byte
            Return Bytes(Index)
        End Function

        Friend Sub CopyFromStructure(ByVal obj As Object)
            Trace.Assert(Marshal.SizeOf(obj) <= Bytes.Length)
            BinaryHelpers.ReadStructure(Bytes, 0UI, CUInt(Marshal.SizeOf(obj)), obj)
        End Sub

        Friend Sub WriteAt(ByVal SectorBufferIndex As Integer, ByVal count As Integer, ByVal obj As Object)
            Trace.Assert(count > 0)
            Trace.Assert(count <= 512)
            ' Only count is checked; SectorBufferIndex plus count has to stay within the 512
            ' bytes.
            BinaryHelpers.ReadStructure(Bytes, CUInt(SectorBufferIndex), CUInt(count), obj)
        End Sub

        Friend Function ReadBytes(ByVal iIndex As Integer, ByVal count As Integer) As Byte()
            Trace.Assert(count > 0)
            Trace.Assert(count <= 512)
            Dim Result As Byte() = New Byte(count - 1) {}
            Array.Copy(Bytes, iIndex, Result, 0, count)
            Return Result
        End Function

    End Class

End Module
