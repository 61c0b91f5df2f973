' Converts SMART attribute records to and from one delimited text line, and picks which single
' byte to report for an attribute.
Imports System.Management

Module Smart
    Friend NotInheritable Class SmartAttribute
        Public Sub New()

        End Sub
        Public Sub New(ByVal parameter As String)
            ' Fields are read in the order current, worst, raw, threshold, pre-failure flag; fewer
            ' than five parts or non-numeric text makes this constructor throw.
            Dim arrayAttribute() As String = Split(parameter, ResourceStrings.LookupString(-1790319358))
            CurrentValue = CInt(arrayAttribute(0))
            WorstValue = CInt(arrayAttribute(1))
            RawValue = CULng(arrayAttribute(2))
            Threshold = CInt(arrayAttribute(3))
            ' Any nonzero number counts as pre-failure.
            IsPreFailure = CDbl(arrayAttribute(4)) <> 0
        End Sub
        Friend CurrentValue As Integer, WorstValue As Integer, RawValue As ULong, Threshold As Integer, IsPreFailure As Boolean    'IsPreFailure: attribute flagged as pre-failure
        Public Overrides Function ToString() As String
            ' Writes the fields in the same order the constructor reads them.
            Return CurrentValue & ResourceStrings.LookupString(-1790319358) & WorstValue & ResourceStrings.LookupString(-1790319358) & RawValue & ResourceStrings.LookupString(-1790319358) & Threshold & ResourceStrings.LookupString(-1790319358) & IIf(IsPreFailure, ResourceStrings.LookupString(-1790314659), ResourceStrings.LookupString(-1790314831)).ToString
        End Function
    End Class

    Friend Function GetAttributeValue(ByVal attributeId As Byte, ByVal attribute As SmartAttribute, ByRef isRaw As Boolean) As Byte ' Lottiamo con le temperature che potrebbero essere in raw
        Select Case attributeId
            Case 190, 194, 231
                ' For these IDs a zero threshold means the low byte of the raw value is used, so
                ' raw 300 gives 300 And 255 = 44.
                If attribute.Threshold = 0 Then
                    isRaw = True
                    Return attribute.RawValue And 255
                End If
        End Select
        isRaw = False
        ' Every other case reports the low byte of the current value.
        Return (attribute.CurrentValue And 255)
    End Function
End Module
