''' <summary>
''' Stores an integer mode and a Boolean flag through plain getter and setter pairs with no checks.
''' A new instance starts at 0 and False.
''' </summary>
Friend NotInheritable Class SessionState
    Private mode As Integer
    Private enabled As Boolean

    Public Sub New()
    End Sub

    Public Function GetMode() As Integer
        Return Me.mode
    End Function

    Public Sub SetMode(ByVal value As Integer)
        Me.mode = value
    End Sub

    Public Function GetEnabled() As Boolean
        Return Me.enabled
    End Function

    Public Sub SetEnabled(ByVal value As Boolean)
        Me.enabled = value
    End Sub

End Class
