''' <summary>
''' A ValueNode that holds one Integer and reports kind code 4. GetValue returns the integer boxed,
''' and SetValue converts its argument with CInt. MergeFrom copies the value type and the integer
''' from another kind-4 node and returns itself. For any other kind it throws
''' ArgumentOutOfRangeException after the value type is already copied. Clone makes a new node
''' carrying both the integer and the value type.
''' </summary>
Friend NotInheritable Class IntValueNode
    Inherits ValueNode
    Private intValue As Integer

    Public Sub New()
    End Sub

    Public Function GetIntValue() As Integer
        Return Me.intValue
    End Function

    Public Sub SetIntValue(ByVal value As Integer)
        Me.intValue = value
    End Sub

    Public Overrides Function GetValue() As Object
        Return Me.intValue
    End Function

    Public Overrides Sub SetValue(ByVal value As Object)
        Me.intValue = CInt(value)
    End Sub

#Region "Expression"
    Public Overrides Function GetKind() As Integer
        Return 4
    End Function

    Public Overrides Function MergeFrom(ByVal other As ValueNode) As ValueNode
        SetValueType(other.GetValueType())
        Dim kind As Integer = other.GetKind()
        If kind = 4 Then
            Me.SetIntValue(DirectCast(other, IntValueNode).GetIntValue())
        Else
            Throw New ArgumentOutOfRangeException()
        End If
        Return Me
    End Function

    Public Overrides Function Clone() As ValueNode
        Dim copy As New IntValueNode()
        copy.SetIntValue(Me.intValue)
        copy.SetValueType(GetValueType())
        Return copy
    End Function
#End Region
End Class
