' Stand-in for the hidden-string table, which is not part of these files and is not rebuilt.
' It decodes nothing: every look-up returns the id itself as decimal text.
Friend Module ResourceStrings
    Friend Function LookupString(ByVal id As Integer) As String
        Return CStr(id)
    End Function
End Module
