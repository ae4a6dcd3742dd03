''' <summary>
''' Stand-in for the program's hidden string table, which is not part of this source. Every number
''' gives an empty string; nothing is decoded.
''' </summary>
Friend Module Resources
    Friend Function GetString(ByVal id As Integer) As String
        Return String.Empty
    End Function

    Friend Function jt(ByVal id As Integer) As String
        Return String.Empty
    End Function
End Module
