' Represents a comparison operator for an attribute condition. It stores only the operator kind
' and derives the user-facing wording from it on demand. Type is the single data member, so
' serialization round-trips just the enum and DisplayText is recomputed afterwards. Equality goes
' by Type, while sorting goes by the wording, so neither follows enum order.
Imports System.Runtime.Serialization

<DataContract> Public Class AdAttributeOperator
    Implements IComparable(Of AdAttributeOperator)
    Implements IEquatable(Of AdAttributeOperator)

    ''' <summary>
    ''' Unknown is the zero value, so an operator made with the parameterless constructor, or
    ''' deserialized without Type, reads as Unknown.
    ''' </summary>
    Public Enum PropertyOperatorType
        Unknown
        [Is]
        [IsNot]
        Contains
        DoesNotContain
        BeginsWith
        EndsWith
        DoesNotBeginWith
        DoesNotEndWith
        InTheNext
        WithinTheLast
        IsNotInTheNext
        IsNotWithinTheLast
        HasNoValue
        HasAnyValue
        IsMemberOf
        IsNotMemberOf
        IsShorterThan
        IsLongerThan
        IsLargerThan
        IsLessThan
        IsMoreRecentThan
        IsBefore
    End Enum

    <DataMember> Public Property [Type] As PropertyOperatorType

    ''' <summary>
    ''' Maps each enum value to fixed wording; Unknown and any integer outside the enum fall to Case
    ''' Else. The membership operators return a whole phrase naming the account and group, where the
    ''' other operators give a fragment placed after an attribute name.
    ''' </summary>
    Public ReadOnly Property DisplayText As String
        Get
            Select Case Type
                Case PropertyOperatorType.BeginsWith
                    Return "begins with"
                Case PropertyOperatorType.Contains
                    Return "contains"
                Case PropertyOperatorType.DoesNotContain
                    Return "does not contain"
                Case PropertyOperatorType.EndsWith
                    Return "ends with"
                Case PropertyOperatorType.IsNot
                    Return "is not"
                Case PropertyOperatorType.Is
                    Return "is"
                Case PropertyOperatorType.DoesNotBeginWith
                    Return "does not begin with"
                Case PropertyOperatorType.DoesNotEndWith
                    Return "does not end with"
                Case PropertyOperatorType.InTheNext
                    Return "is in the next"
                Case PropertyOperatorType.WithinTheLast
                    Return "is within the last"
                Case PropertyOperatorType.HasAnyValue
                    Return "has any value"
                Case PropertyOperatorType.HasNoValue
                    Return "has no value"
                Case PropertyOperatorType.IsNotInTheNext
                    Return "is not in the next"
                Case PropertyOperatorType.IsNotWithinTheLast
                    Return "is not within the last"
                Case PropertyOperatorType.IsMemberOf
                    Return "Account is a member of the group"
                Case PropertyOperatorType.IsNotMemberOf
                    Return "Account is not a member of the group"
                Case PropertyOperatorType.IsShorterThan
                    Return "is shorter than"
                Case PropertyOperatorType.IsLongerThan
                    Return "is longer than"
                Case PropertyOperatorType.IsLargerThan
                    Return "is larger than"
                Case PropertyOperatorType.IsLessThan
                    Return "is less than"
                Case PropertyOperatorType.IsBefore
                    Return "is before"
                Case PropertyOperatorType.IsMoreRecentThan
                    Return "is more recent than"
                Case Else
                    Return "unrecognised property operator type"
            End Select
        End Get
    End Property
    
    ''' <summary>
    ''' Default constructor
    ''' </summary>
    Public Sub New()
        
    End Sub

    ''' <summary>
    ''' Lets callers pick the operator at creation; Type stays writable afterwards, so the operator
    ''' can still be changed.
    ''' </summary>
    Public Sub New(PropertyType As PropertyOperatorType)
        Me.Type = PropertyType
    End Sub
    
    ''' <summary>
    ''' Sorts alphabetically by wording with culture-sensitive String.Compare, not by enum value.
    ''' For example, BeginsWith (5) gives "begins with", which sorts ahead of Is (1), which gives
    ''' "is".
    ''' </summary>
    Public Function CompareTo(other As AdAttributeOperator) As Integer Implements IComparable(Of AdAttributeOperator).CompareTo
        If String.IsNullOrEmpty(Me.DisplayText) AndAlso String.IsNullOrEmpty(other.DisplayText) Then Return 0
        Return String.Compare(Me.DisplayText, other.DisplayText)
    End Function

    ''' <summary>
    ''' Two operators are equal when their Type matches; a Nothing argument returns False rather
    ''' than throwing.
    ''' </summary>
    Public Overloads Function Equals(other As AdAttributeOperator) As Boolean Implements IEquatable(Of AdAttributeOperator).Equals
        If other Is Nothing Then Return False
        Return Me.Type = other.Type
    End Function
End Class
