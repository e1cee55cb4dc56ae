' Holds which comparison a filter condition applies, such as Is or Begins with, and turns it into
' a user-facing label. Only Type is written to XML, because DisplayText is derived from it.
' Instances sort by that label rather than by the numeric enum value.
Imports System.Xml.Serialization

<Serializable>
Public Class FilterPropertyOperator
    Implements IComparable(Of FilterPropertyOperator)

#Region " Enums "
    ''' <summary>
    ''' Members start at 1, so an instance made with the parameterless constructor holds 0, which
    ''' matches no member and shows the unrecognised text until Type is set.
    ''' </summary>
    Public Enum PropertyOperatorType
        IsOperator = 1
        IsNotOperator = 2
        Contains = 3
        DoesNotContain = 4
        BeginsWith = 5
        EndsWith = 6
        DoesNotBeginWith = 7
        DoesNotEndWith = 8
    End Enum
#End Region

#Region " Member Variables "
    Private _Type As PropertyOperatorType
#End Region

#Region " Public Properties "
    Public Property Type As PropertyOperatorType
        Get
            Return _Type
        End Get
        Set(value As PropertyOperatorType)
            _Type = value
        End Set
    End Property

    <XmlIgnore>
    Public ReadOnly Property DisplayText As String
        Get
            Select Case Type
                Case PropertyOperatorType.BeginsWith
                    Return "Begins with"

                Case PropertyOperatorType.Contains
                    Return "Contains"

                Case PropertyOperatorType.DoesNotContain
                    Return "Does not contain"

                Case PropertyOperatorType.EndsWith
                    Return "Ends with"

                Case PropertyOperatorType.IsNotOperator
                    Return "Is not"

                Case PropertyOperatorType.IsOperator
                    Return "Is"

                Case PropertyOperatorType.DoesNotBeginWith
                    Return "Does not begin with"

                Case PropertyOperatorType.DoesNotEndWith
                    Return "Does not end with"

                Case Else
                    Return "Unrecognised property operator type"
            End Select
        End Get
    End Property
#End Region

    ''' <summary>
    ''' XmlSerializer needs a parameterless constructor; it fills Type afterwards from the saved
    ''' element.
    ''' </summary>
    Public Sub New()

    End Sub

    Public Sub New(PropertyType As PropertyOperatorType)
        Me.Type = PropertyType
    End Sub

#Region " Functions "
    ''' <summary>
    ''' Orders operators alphabetically by label using a culture-sensitive comparison, so Begins
    ''' with sorts before Contains, which sorts before Is, whatever their numeric values.
    ''' </summary>
    Public Function CompareTo(other As FilterPropertyOperator) As Integer Implements IComparable(Of FilterPropertyOperator).CompareTo
        If String.IsNullOrEmpty(Me.DisplayText) AndAlso String.IsNullOrEmpty(other.DisplayText) Then
            Return 0
        Else
            Return String.Compare(Me.DisplayText, other.DisplayText)
        End If
    End Function
#End Region

End Class
