''' <summary>
''' Outside design mode, message &amp;H1328 gets result 1 without base handling; other messages
''' reach TabControl.
''' </summary>
Public NotInheritable Class QuietTabControl
    Inherits TabControl

    Protected Overrides Sub WndProc(ByRef m As Message)
        If Not DesignMode AndAlso m.Msg = &H1328 Then
            m.Result = CType(1, IntPtr)
            Return
        End If
        MyBase.WndProc(m)
    End Sub
End Class
