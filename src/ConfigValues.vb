Module ConfigValues
    Friend Function GetIntValue() As Integer
        ' Settings return Object, so CInt converts; non-numeric stored text throws.
        Return CInt(My.Settings.Item("NumberOfEnclosures"))
    End Function

    Friend Function GetFirstStringValue() As String
        Return CStr(My.Settings.Item("MfgDefOverride"))
    End Function

    Friend Function GetSecondStringValue() As String
        Return CStr(My.Settings.Item("FwDefOverride"))
    End Function

End Module
