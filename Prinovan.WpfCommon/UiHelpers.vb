Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Media
Imports System.Text
Imports System.IO

''' <summary>
''' Collection of helper functions to do UI related stuff
''' </summary>
Public Class UiHelpers

    ''' <summary>
    ''' Simple enum to represent processing state
    ''' </summary>
    Public Enum ProcessingState
        ''' <summary>
        ''' Unknown comes first, so it is value 0, the default of an unset field.
        ''' </summary>
        Unknown
        Ready
        Pending
        Processing
        FinishedSuccessfully
        FinishedWithWarnings
        FinishedWithError
    End Enum

    ''' <summary>
    ''' Resize a GridView column to be exactly equal to the contents now in the column
    ''' </summary>
    ''' <param name="Column">Column view</param>
    Public Shared Sub ResizeColumn(ByVal Column As GridViewColumn)
        ' Setting NaN when the width is already NaN triggers no re-measure. The column is
        ' pinned to its current width first, so that the switch back to auto-size makes it fit
        ' the present contents.
        If Double.IsNaN(Column.Width) Then
            Column.Width = Column.ActualWidth
        End If

        Column.Width = Double.NaN
    End Sub

    ''' <summary>
    ''' Does an upwards search within the UI tree for a given type
    ''' </summary>
    ''' <typeparam name="T">Type to search for</typeparam>
    ''' <param name="Source">Original Source</param>
    ''' <returns>Found object or null if none was found</returns>
    Public Shared Function VisualUpwardSearch(Of T)(ByVal Source As DependencyObject) As DependencyObject
        ' The starting element is checked too. The match is on the exact type, so subclasses
        ' of T are passed over. Nothing is returned once the root is passed.
        While Source IsNot Nothing AndAlso Source.GetType() IsNot GetType(T)
            ' GetParent throws for elements that are not Visual or Visual3D, such as a Run
            ' inside text.
            Source = VisualTreeHelper.GetParent(Source)
        End While
        Return Source
    End Function

    ''' <summary>
    ''' Sort a listview given a property to sort it by
    ''' </summary>
    Public Shared Sub SortListView(ByVal PropertyToSortBy As String, ByVal Direction As ListSortDirection, ByVal SourceListView As ListView)
        ' The default view is shared by every control bound to the same source, so they all
        ' get this sort.
        Dim DefaultView As ICollectionView = CollectionViewSource.GetDefaultView(SourceListView.ItemsSource)
        ' Clearing first leaves exactly one sort key active rather than adding to earlier
        ' ones.
        DefaultView.SortDescriptions.Clear()

        Dim SortDescription As SortDescription = New SortDescription(PropertyToSortBy, Direction)

        DefaultView.SortDescriptions.Add(SortDescription)
        DefaultView.Refresh()
    End Sub

    ''' <summary>
    ''' Simple function to return a friendly string given the passed in processing state
    ''' </summary>
    Public Shared Function GetFriendlyProcessingStateString(ByVal State As ProcessingState) As String
        '' Flatten based on processing state
        Select Case State
            Case ProcessingState.FinishedSuccessfully
                Return "Success"
            Case ProcessingState.FinishedWithError
                Return "Failed"
            Case ProcessingState.FinishedWithWarnings
                Return "Warning"
            Case ProcessingState.Processing
                Return "Processing..."
            Case Else
                Return State.ToString
        End Select
    End Function

    ''' <summary>
    ''' Gets a safe filename from the provided string
    ''' </summary>
    ''' <remarks>Replaces all invalid filename characters with underscores</remarks>
    Public Shared Function GetSafeFileName(ByVal OriginalFileName As String) As String
        ' A blank or whitespace name gives an empty string, which is not a usable file name.
        If String.IsNullOrWhiteSpace(OriginalFileName) Then
            Return String.Empty
        End If

        Dim SafeName As New StringBuilder()
        Dim Ignore As Boolean

        ' Each invalid character becomes one underscore, so the length is kept. For example,
        ' "a/b:c" becomes "a_b_c".
        For i As Integer = 0 To OriginalFileName.Length - 1
            Ignore = False

            For Each c As Char In Path.GetInvalidFileNameChars()
                If OriginalFileName(i) = c Then
                    SafeName.Append("_")
                    Ignore = True
                    Exit For
                End If
            Next

            If Not Ignore Then
                SafeName.Append(OriginalFileName(i))
            End If
        Next

        Return SafeName.ToString()
    End Function

    ''' <summary>
    ''' Get a short almost unique path (for display purposes)
    ''' </summary>
    ''' <remarks>
    ''' 1) Trims if too long
    ''' 2) Contains ellipses
    ''' </remarks>
    Public Shared Function GetShortPathString(ByVal OriginalPath As String, ByVal MaxLength As Integer) As String
        If String.IsNullOrWhiteSpace(OriginalPath) Then
            Return String.Empty
        End If

        '' If we are not too long, or if the origianl path is itself just too small, do nothing
        If OriginalPath.Length <= MaxLength OrElse OriginalPath.Length < 4 Then
            Return OriginalPath
        End If

        ' For MaxLength 10 and a 20-character path, each half is 5 characters. The first half
        ' drops 3 for "...", giving 2+3+5 = 10. CInt rounds 3.5 up, so MaxLength 7 yields 8
        ' characters. MaxLength must be at least 6.
        Dim LeadingString As String = OriginalPath.Substring(0, CInt(MaxLength / 2))
        Dim EndingString As String = OriginalPath.Substring(OriginalPath.Length - CInt(MaxLength / 2))

        Return LeadingString.Remove(LeadingString.Length - 3) & "..." & EndingString
    End Function

End Class
