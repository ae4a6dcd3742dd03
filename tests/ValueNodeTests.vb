''' <summary>
''' IntValueNode.MergeFrom and Clone carry the value type along with the integer.
''' </summary>
Public Class ValueNodeTests
    ''' <summary>
    ''' Sets both the integer and the value type, the two things that MergeFrom and Clone have to
    ''' carry.
    ''' </summary>
    Private Shared Function NewNode(value As Integer, valueType As Type) As IntValueNode
        Dim node As New IntValueNode()
        node.SetIntValue(value)
        node.SetValueType(valueType)
        Return node
    End Function

    <Fact>
    Public Sub MergeFromTakesValueAndTypeOfAnIntNode()
        Dim target As IntValueNode = NewNode(1, GetType(String))
        ' MergeFrom returns the target itself after overwriting both its integer and its type.
        Assert.Same(target, target.MergeFrom(NewNode(42, GetType(Long))))
        Assert.Equal(42, target.GetIntValue())
        Assert.Equal(GetType(Long), target.GetValueType())
    End Sub

    <Fact>
    Public Sub MergeFromAnotherKindThrowsAfterTakingItsType()
        Dim target As IntValueNode = NewNode(1, GetType(String))
        Dim other As New OtherNode()
        other.SetValueType(GetType(Double))
        ' A node of another kind still passes its type on before MergeFrom throws, while the
        ' integer stays 1.
        Assert.Throws(Of ArgumentOutOfRangeException)(Function() target.MergeFrom(other))
        Assert.Equal(1, target.GetIntValue())
        Assert.Equal(GetType(Double), target.GetValueType())
    End Sub

    <Fact>
    Public Sub CloneIsASeparateNodeWithValueAndType()
        Dim original As IntValueNode = NewNode(7, GetType(Short))
        ' Clone returns a ValueNode, so the result is cast back; changing the copy must leave the
        ' original at 7.
        Dim copy As IntValueNode = DirectCast(original.Clone(), IntValueNode)
        Assert.NotSame(original, copy)
        Assert.Equal(7, copy.GetIntValue())
        Assert.Equal(GetType(Short), copy.GetValueType())
        copy.SetIntValue(8)
        Assert.Equal(7, original.GetIntValue())
    End Sub

    ''' <summary>
    ''' A minimal node whose GetKind differs from the integer node's and whose other members do
    ''' nothing.
    ''' </summary>
    Private NotInheritable Class OtherNode
        Inherits ValueNode

        Public Overrides Function GetValue() As Object
            Return Nothing
        End Function

        Public Overrides Sub SetValue(value As Object)
        End Sub

        Public Overrides Function GetKind() As Integer
            Return 5
        End Function

        Public Overrides Function MergeFrom(other As ValueNode) As ValueNode
            Return Me
        End Function

        Public Overrides Function Clone() As ValueNode
            Return Me
        End Function
    End Class
End Class
