' Supplies the data items and icon lookup for a WPF tree of directory objects. AdTreeNode holds
' one object's names, type, expansion and selection state, plus an observable list of child nodes,
' so bound tree views update when children are added or removed. The converter turns a node's
' object type into the image shown beside it.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Data
Imports System.Windows.Media.Imaging

Friend Class AdTreeNode
    Implements IComparable(Of AdTreeNode)
    Implements INotifyPropertyChanged

    Public Property DisplayName As String
    Public Property DistinguishedName As String
    Public Property RawDistinguishedName As String
    Public Property Children As New ObservableCollection(Of AdTreeNode)
    Public Property Type As DomainInfo.AdObjectType
    Public Property Loaded As Boolean
    Public Property CheckBoxVisibility As Visibility = Windows.Visibility.Collapsed
    Public Property IsExpanded As Boolean
    Public Property IsSelected As Boolean

    ''' <summary>
    ''' Only IsChecked raises PropertyChanged, and it does so on every set, even when the value is
    ''' unchanged. Changes to the other properties are not announced to bindings.
    ''' </summary>
    Private _IsChecked As Boolean = False
    Public Property IsChecked As Boolean
        Get
            Return _IsChecked
        End Get
        Set(value As Boolean)
            _IsChecked = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("IsChecked"))
        End Set
    End Property

    ''' <summary>
    ''' Orders siblings by DisplayName with culture-sensitive String.Compare; a Nothing name sorts
    ''' before any text.
    ''' </summary>
    Public Function CompareTo(ByVal other As AdTreeNode) As Integer Implements IComparable(Of AdTreeNode).CompareTo
        Return String.Compare(Me.DisplayName, other.DisplayName)
    End Function

    ''' <summary>
    ''' The checkbox stays collapsed unless ShowCheckbox is True.
    ''' </summary>
    Public Sub New(ShowCheckbox As Boolean)
        If ShowCheckbox Then Me.CheckBoxVisibility = Windows.Visibility.Visible
    End Sub

    Public Event PropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged
End Class

<ValueConversion(GetType(DomainInfo.AdObjectType), GetType(BitmapFrame))>
Public Class AdObjectTypeToIconConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert

        ' Value must be a boxed AdObjectType. The managed service account, group policy and
        ' well-known types match no case and fall through to Nothing, so they show no icon.
        Select Case DirectCast(value, DomainInfo.AdObjectType)

            Case DomainInfo.AdObjectType.Container
                Return ContainerImage

            Case DomainInfo.AdObjectType.Domain
                Return DomainImage

            Case DomainInfo.AdObjectType.OrgUnit
                Return OrgImage

            Case DomainInfo.AdObjectType.Computer
                Return ComputerImage

            Case DomainInfo.AdObjectType.User
                Return UserImage

            Case DomainInfo.AdObjectType.Group
                Return GroupImage

            Case DomainInfo.AdObjectType.Contact
                Return ContactImage

            Case DomainInfo.AdObjectType.Unknown, DomainInfo.AdObjectType.Other
                ' Unknown and Other load a fallback image from this assembly's resources, creating
                ' a new bitmap on each call.
                Return New BitmapImage(New Uri("/Prinovan.ActiveDirectory;Component/Images/help_16.png", UriKind.Relative))
        End Select

        Return Nothing
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return Nothing
    End Function
End Class
