''' <summary>
''' Abstract base for value nodes carrying a System.Type set by SetValueType. Subclasses supply
''' boxed get and set, an integer kind code, MergeFrom and Clone. IsReference returns False unless a
''' subclass overrides it.
''' </summary>
Friend MustInherit Class ValueNode
    Private valueType As System.Type
    Public Function GetValueType() As System.Type
        Return valueType
    End Function

    Protected Sub New()
    End Sub

    Public Overridable Function IsReference() As Boolean
        Return False
    End Function

    Public Sub SetValueType(ByVal value As System.Type)
        Me.valueType = value
    End Sub

    Public MustOverride Function GetValue() As Object

    Public MustOverride Sub SetValue(ByVal value As Object)

    Public MustOverride Function GetKind() As Integer

    Public MustOverride Function MergeFrom(ByVal other As ValueNode) As ValueNode

    Public MustOverride Function Clone() As ValueNode
End Class
