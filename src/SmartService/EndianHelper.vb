' Reverses the byte order of 16-, 32- and 64-bit integers, and wraps those reversals in an adapter
' that applies them only when set to big-endian. Most Reverse functions take the value's bytes
' from BitConverter, copy them into a new array in opposite order, and rebuild the value from that
' array. ReverseUInt32 gets the same result by arithmetic instead. EndianAdapter stores one
' ByteOrder at construction, and each Convert method then either returns its input or the reversed
' form.
Partial Friend Module EndianHelper

	''' <summary>
	''' Worked example: &amp;H01020304 becomes &amp;H04030201, and applying the reversal twice gives
	''' back the original value.
	''' </summary>
	Friend Function ReverseInt32(ByVal value As Integer) As Integer
		Dim bytes As Byte() = BitConverter.GetBytes(value)
		Dim reversed As Byte() = New Byte(3) {}
		reversed(0) = bytes(3)
		reversed(1) = bytes(2)
		reversed(2) = bytes(1)
		reversed(3) = bytes(0)
		Return BitConverter.ToInt32(reversed, 0)
	End Function

	Friend Function ReverseUInt64(ByVal value As ULong) As ULong
		Dim bytes As Byte() = BitConverter.GetBytes(value)
		Dim reversed As Byte() = New Byte(7) {}
		reversed(0) = bytes(7)
		reversed(1) = bytes(6)
		reversed(2) = bytes(5)
		reversed(3) = bytes(4)
		reversed(4) = bytes(3)
		reversed(5) = bytes(2)
		reversed(6) = bytes(1)
		reversed(7) = bytes(0)
		Return BitConverter.ToUInt64(reversed, 0)
	End Function

	Friend Function ReverseInt64(ByVal value As Long) As Long
		Dim bytes As Byte() = BitConverter.GetBytes(value)
		Dim reversed As Byte() = New Byte(7) {}
		reversed(0) = bytes(7)
		reversed(1) = bytes(6)
		reversed(2) = bytes(5)
		reversed(3) = bytes(4)
		reversed(4) = bytes(3)
		reversed(5) = bytes(2)
		reversed(6) = bytes(1)
		reversed(7) = bytes(0)
		Return BitConverter.ToInt64(reversed, 0)
	End Function

	Friend Function ReverseUInt32(ByVal value As UInteger) As UInteger
		' Integer division and Mod peel bytes from least significant up: for &H0A0B0C0D, b1=&H0D,
		' b2=&H0C, b3=&H0B, b4=&H0A.
		Dim b1 As Byte = CByte((value \ 1) Mod 256)
		Dim b2 As Byte = CByte((value \ 256) Mod 256)
		Dim b3 As Byte = CByte((value \ 65536) Mod 256)
		Dim b4 As Byte = CByte((value \ 16777216) Mod 256)
		' Byte weights are swapped so b1 lands highest, giving &H0D0C0B0A; even with every byte at
		' 255 the Double sum is 4294967295, which still fits a UInteger.
		Return CUInt(b1 * 16777216.0 + b2 * 65536.0 + b3 * 256.0 + b4 * 1.0)
	End Function

	Friend Function ReverseUInt16(ByVal value As UShort) As UShort
		Dim bytes As Byte() = BitConverter.GetBytes(value)
		Dim reversed As Byte() = New Byte(1) {}
		reversed(0) = bytes(1)
		reversed(1) = bytes(0)
		Return BitConverter.ToUInt16(reversed, 0)
	End Function

	Friend Function ReverseInt16(ByVal value As Short) As Short
		Dim bytes As Byte() = BitConverter.GetBytes(value)
		Dim reversed As Byte() = New Byte(1) {}
		reversed(0) = bytes(1)
		reversed(1) = bytes(0)
		Return BitConverter.ToInt16(reversed, 0)
	End Function

	Friend NotInheritable Class EndianAdapter
		''' <summary>
		''' Fixed for the adapter's lifetime, so every Convert call on one instance treats values
		''' the same way.
		''' </summary>
		Private _byteOrder As ByteOrder

		Public Sub New(ByVal order As ByteOrder)
			_byteOrder = order
		End Sub

		Friend Function ConvertInt32(ByVal value As Integer) As Integer
			' Any order other than BigEndian falls through and returns the value unchanged.
			If _byteOrder = ByteOrder.BigEndian Then
				Return ReverseInt32(value)
			End If
			Return value
		End Function

		Friend Function ConvertInt64(ByVal value As Long) As Long
			If _byteOrder = ByteOrder.BigEndian Then
				Return ReverseInt64(value)
			End If
			Return value
		End Function

		Friend Function ConvertUInt16(ByVal value As UShort) As UShort
			If _byteOrder = ByteOrder.BigEndian Then
				Return ReverseUInt16(value)
			End If
			Return value
		End Function

		Friend Function ConvertUInt32(ByVal value As UInteger) As UInteger
			If _byteOrder = ByteOrder.BigEndian Then
				Return ReverseUInt32(value)
			End If
			Return value
		End Function

		Friend Function ConvertUInt64(ByVal value As ULong) As ULong
			If _byteOrder = ByteOrder.BigEndian Then
				Return ReverseUInt64(value)
			End If
			Return value
		End Function
	End Class

End Module
