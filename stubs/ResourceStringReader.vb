' Stand-in for SmartService's hidden-string table, which is not part of these files and is not
' rebuilt. It decodes nothing: every look-up returns the id itself as decimal text.
Friend Module ResourceStringReader
    Friend Function GetResourceString(ByVal id As Integer) As String
        Return CStr(id)
    End Function
End Module
