''' <summary>
''' A folder left out of a report, either by its full path or by its name at any depth.
''' </summary>
<Serializable()>
Public Class ExcludedDirectory

    Public Enum ExcludedDirectoryType
        ''' <summary>Path is a full path, matched exactly.</summary>
        Path
        ''' <summary>Path is a folder name, matched against the last part of every path.</summary>
        DirectoryName
    End Enum

    Public Property Path As String
    Public Property Type As ExcludedDirectoryType

    Public Overrides Function Equals(obj As Object) As Boolean
        Dim Other = TryCast(obj, ExcludedDirectory)
        Return Other IsNot Nothing AndAlso Other.Type = Me.Type AndAlso String.Compare(Other.Path, Me.Path, True) = 0
    End Function

    Public Overrides Function GetHashCode() As Integer
        Return If(Me.Path, String.Empty).ToLowerInvariant.GetHashCode Xor Me.Type.GetHashCode
    End Function

    Public Overrides Function ToString() As String
        If Me.Type = ExcludedDirectoryType.DirectoryName Then
            Return "Any directory named " & Me.Path
        Else
            Return Me.Path
        End If
    End Function

End Class
