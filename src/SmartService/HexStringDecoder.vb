''' <summary>
''' Turns a string of hex digit pairs into text, one character per byte, and stops early on a pair
''' that isn't valid hex or that gives a control byte below 32. A trailing odd digit is ignored.
''' </summary>
Module HexStringDecoder
    Friend Function HexToText(ByVal hex As String, ByVal swapBytes As Boolean) As String
        Logger.Trace("HexToText :{0}", hex)
        Dim result As String = String.Empty
        If hex.Length < 2 Then Return String.Empty

        Dim bytes(hex.Length \ 2 - 1) As Byte
        Dim hexPair As String
        For i As Integer = LBound(bytes) To UBound(bytes)
            hexPair = "&H" + Left(hex, 2)
            hex = hex.Remove(0, 2)
            Try
                bytes(i) = CByte(hexPair)
            Catch
                Return hex.Trim()
            End Try
            If bytes(i) < 32 Then Return hex.Trim()
        Next

        If swapBytes Then
            ' Swaps each pair of bytes, so "4241" gives "AB"; with an odd number of bytes the last
            ' one is dropped.
            For i As Integer = 1 To UBound(bytes) Step 2
                result += Chr(bytes(i))
                result += Chr(bytes(i - 1))
            Next
        Else
            For i As Integer = LBound(bytes) To UBound(bytes)
                result += Chr(bytes(i))
            Next
        End If
        Return result.Trim()
    End Function
End Module
