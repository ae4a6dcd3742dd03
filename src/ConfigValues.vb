''' <summary>
''' Reads the NumberOfEnclosures count and the MfgDefOverride and FwDefOverride strings from
''' My.Settings, returning each value unchanged on every call.
''' </summary>
Module ConfigValues
    Friend Function GetNumberOfEnclosures() As Integer
        Return My.Settings.NumberOfEnclosures
    End Function

    Friend Function GetMfgDefOverride() As String
        Return My.Settings.MfgDefOverride
    End Function

    Friend Function GetFwDefOverride() As String
        Return My.Settings.FwDefOverride
    End Function

End Module
