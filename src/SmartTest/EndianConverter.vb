Option Explicit On

#Region " Extending Convert class (Uint32, Uint64, string to byte, etc) "
''' ************************************************************
''' <summary>
'''  This module defines conversion methods for little-endian/big-endian.
''' </summary>
''' ************************************************************
Partial Friend Module EndianConverter

    ''' ************************************************************
    ''' <summary>
    ''' convert 32 bit value to different endianness
    ''' </summary>
    ''' ************************************************************
    Friend Function SwapInt32Bytes(ByVal ch_val As Integer) As Integer
        ' GetBytes follows host byte order, and reversing the array flips it either way. Example:
        ' SwapInt32Bytes(1) returns 16777216, and the sign can change.
        Dim bytIn() As Byte = BitConverter.GetBytes(ch_val)
        Dim bytOut(3) As Byte
        bytOut(0) = bytIn(3)
        bytOut(1) = bytIn(2)
        bytOut(2) = bytIn(1)
        bytOut(3) = bytIn(0)
        Return BitConverter.ToInt32(bytOut, 0)
    End Function
    ''' ************************************************************
    ''' <summary>
    ''' convert unsigned 64 bit value to different endianness
    ''' </summary>
    ''' ************************************************************
    Friend Function SwapUInt64Bytes(ByVal ch_val As UInt64) As UInt64
        ' This is a bit-for-bit reinterpretation of eight reversed bytes, so no value can
        ' overflow.
        Dim bytIn() As Byte = BitConverter.GetBytes(ch_val)
        Dim bytOut(7) As Byte
        bytOut(0) = bytIn(7)
        bytOut(1) = bytIn(6)
        bytOut(2) = bytIn(5)
        bytOut(3) = bytIn(4)
        bytOut(4) = bytIn(3)
        bytOut(5) = bytIn(2)
        bytOut(6) = bytIn(1)
        bytOut(7) = bytIn(0)
        Return BitConverter.ToUInt64(bytOut, 0)
    End Function
    ''' ************************************************************
    ''' <summary>
    ''' convert 64 bit value to different endianness
    ''' </summary>
    ''' ************************************************************
    Friend Function SwapInt64Bytes(ByVal ch_val As Int64) As Int64
        ' Same reversal as the unsigned version; &H80 in the lowest byte becomes the sign byte,
        ' giving a negative result.
        Dim bytIn() As Byte = BitConverter.GetBytes(ch_val)
        Dim bytOut(7) As Byte
        bytOut(0) = bytIn(7)
        bytOut(1) = bytIn(6)
        bytOut(2) = bytIn(5)
        bytOut(3) = bytIn(4)
        bytOut(4) = bytIn(3)
        bytOut(5) = bytIn(2)
        bytOut(6) = bytIn(1)
        bytOut(7) = bytIn(0)
        Return BitConverter.ToInt64(bytOut, 0)
    End Function
    ''' ************************************************************
    ''' <summary>
    ''' convert unsigned 32 bit value to different endianness
    ''' </summary>
    ''' ************************************************************
    Friend Function SwapUInt32Bytes(ByVal ch_uVal As UInt32) As UInt32
        ' Bytes are extracted arithmetically instead of through BitConverter, so this path does
        ' not depend on host byte order.
        Dim b0 As Byte = CByte((ch_uVal \ &H1) Mod &H100)
        Dim b1 As Byte = CByte((ch_uVal \ &H100) Mod &H100)
        Dim b2 As Byte = CByte((ch_uVal \ &H10000) Mod &H100)
        Dim b3 As Byte = CByte((ch_uVal \ &H1000000) Mod &H100)
        ' The ^ operator computes in Double; the largest possible sum, 4294967295, still fits
        ' UInteger. Example: &H12345678 becomes &H78563412.
        Return CUInt(b0 * 2 ^ 24 + b1 * 2 ^ 16 + b2 * 2 ^ 8 + b3 * 2 ^ 0)
    End Function
    ''' ************************************************************
    ''' <summary>
    ''' convert unsigned 16 bit value to different endianness
    ''' </summary>
    ''' ************************************************************
    Friend Function SwapUInt16Bytes(ByVal ch_val As UInt16) As UInt16
        Dim bytIn() As Byte = BitConverter.GetBytes(ch_val)
        Dim bytOut(1) As Byte
        bytOut(0) = bytIn(1)
        bytOut(1) = bytIn(0)
        Return BitConverter.ToUInt16(bytOut, 0)
    End Function
    ''' ************************************************************
    ''' <summary>
    ''' convert 16 bit value to different endianness
    ''' </summary>
    ''' ************************************************************
    Friend Function SwapInt16Bytes(ByVal ch_val As Int16) As Int16
        ' Example: 128 (&H0080) becomes &H8000, which reads as -32768.
        Dim bytIn() As Byte = BitConverter.GetBytes(ch_val)
        Dim bytOut(1) As Byte
        bytOut(0) = bytIn(1)
        bytOut(1) = bytIn(0)
        Return BitConverter.ToInt16(bytOut, 0)
    End Function

    ''' <summary>
    ''' this class converts the specified numeric value to big endian or leaves it as it is,
    ''' depending on the byte order given to the constructor
    ''' </summary>
    ''' <remarks></remarks>
    Friend NotInheritable Class EndianSwapper

        ''' <summary>
        ''' This is set once in the constructor; every Convert method checks it on each call.
        ''' </summary>
        Private penmOrder As ByteOrder

        Sub New(ByVal as_bigEndian As ByteOrder)
            penmOrder = as_bigEndian
        End Sub

        ''' ************************************************************
        ''' <summary>
        ''' convert 32 bit value to different endianness
        ''' </summary>
        ''' ************************************************************
        Friend Function ConvertInt32(ByVal as_val32 As Integer) As Integer
            ' Only BigEndian triggers a swap; any other ByteOrder value returns the input
            ' unchanged. The swap always reverses, so the output is big-endian only on a
            ' little-endian host.
            If penmOrder = ByteOrder.BigEndian Then
                Return SwapInt32Bytes(as_val32)
            Else
                Return as_val32
            End If
        End Function
        ''' ************************************************************
        ''' <summary>
        ''' convert 64 bit value to different endianness
        ''' </summary>
        ''' ************************************************************
        Friend Function ConvertInt64(ByVal as_val64 As Int64) As Int64
            If penmOrder = ByteOrder.BigEndian Then
                Return SwapInt64Bytes(as_val64)
            Else
                Return as_val64
            End If
        End Function
        ''' ************************************************************
        ''' <summary>
        ''' convert 16 bit value to different endianness
        ''' </summary>
        ''' ************************************************************
        Friend Function ConvertUInt16(ByVal as_val16 As UInt16) As UInt16
            If penmOrder = ByteOrder.BigEndian Then
                Return SwapUInt16Bytes(as_val16)
            Else
                Return as_val16
            End If
        End Function
        ''' ************************************************************
        ''' <summary>
        ''' convert 32 bit value to different endianness
        ''' </summary>
        ''' ************************************************************
        Friend Function ConvertUInt32(ByVal as_val32 As UInt32) As UInt32
            ' This delegates to the arithmetic swap, but the result is the same byte reversal as
            ' the other Convert methods.
            If penmOrder = ByteOrder.BigEndian Then
                Return SwapUInt32Bytes(as_val32)
            Else
                Return as_val32
            End If
        End Function
        ''' ************************************************************
        ''' <summary>
        ''' convert 64 bit value to different endianness
        ''' </summary>
        ''' ************************************************************
        Friend Function ConvertUInt64(ByVal as_val64 As UInt64) As UInt64
            If penmOrder = ByteOrder.BigEndian Then
                Return SwapUInt64Bytes(as_val64)
            Else
                Return as_val64
            End If
        End Function
    End Class

End Module
#End Region
