Imports System.Drawing
Imports Prinovan.WindowsApi.ApiDefinitions

''' <summary>
''' Reads icons out of executables, DLLs and icon files through ExtractIconEx.
''' </summary>
Public Class NativeIcon

    ''' <summary>
    ''' Will retrieve an icon at a specific index.
    ''' </summary>
    ''' <param name="FilePath">The path to the file to retrieve an icon from, typically a executable or dll</param>
    ''' <param name="Index">The index to retrieve the icon from.</param>
    ''' <param name="GetSmallIcon">True to retrieve the small icon at specified index; false for the large icon.</param>
    ''' <returns>Returns an icon at the specified index</returns>
    Public Shared Function GetIconAtIndex(ByVal FilePath As String, ByVal Index As Integer, ByVal GetSmallIcon As Boolean) As Icon
        Dim Count As UInt32 = 0
        ' Index -1 with no output handles makes ExtractIconEx return the number of icons in
        ' the file instead of extracting any.
        Count = ExtractIconEx(FilePath, -1, Nothing, Nothing, 0)

        If Count = 0 Then
            Throw New ApplicationException("The specified file could not be found or does not contain any icons")
        End If

        ' Valid indexes run from 0 to Count - 1. For example, Count 3 accepts 0, 1 and 2 and
        ' rejects 3.
        If Count < Index + 1 Then
            Throw New ArgumentOutOfRangeException("Index", "The icon index " & Index & " is not valid as the specified file does not contain this many icons")
        End If

        Dim hSmall As New IntPtr
        Dim hLarge As New IntPtr

        ' One call extracts both the large and the small icon at Index. The one not returned is
        ' destroyed.
        ApiDefinitions.ExtractIconEx(FilePath, Index, hLarge, hSmall, 1)

        If GetSmallIcon Then
            DestroyIcon(hLarge)
            Return ToOwnedIcon(hSmall)
        Else
            DestroyIcon(hSmall)
            Return ToOwnedIcon(hLarge)
        End If
    End Function

    ''' <summary>
    ''' Will retrieve an icon handle at the specified index.
    ''' </summary>
    ''' <param name="FilePath">The path to the file to retrieve the icon handle from, typically a executable or dll</param>
    ''' <param name="Index">The index to retrieve the icon handle from.</param>
    ''' <param name="GetSmallIcon">True to retrieve the small icon at specified index; false for the large icon handle.</param>
    ''' <returns>Returns the icon handle at the specified index.</returns>
    Public Shared Function GetIconHandleAtIndex(ByVal FilePath As String, ByVal Index As Integer, ByVal GetSmallIcon As Boolean) As IntPtr
        Dim Count As UInt32 = 0
        Count = ExtractIconEx(FilePath, -1, Nothing, Nothing, 0)

        If Count = 0 Then
            Throw New ApplicationException("The specified file could not be found or does not contain any icons")
        End If

        If Count < Index + 1 Then
            Throw New ArgumentOutOfRangeException("Index", "The icon index " & Index & " is not valid as the specified file does not contain this many icons")
        End If

        Dim hSmall As New IntPtr
        Dim hLarge As New IntPtr

        ApiDefinitions.ExtractIconEx(FilePath, Index, hLarge, hSmall, 1)

        If GetSmallIcon Then
            ' The caller owns the returned handle. The other size extracted alongside it is
            ' destroyed.
            DestroyIcon(hLarge)
            Return hSmall
        Else
            DestroyIcon(hSmall)
            Return hLarge
        End If
    End Function

    ''' <summary>
    ''' Will retrieve all icons in a file.
    ''' </summary>
    ''' <param name="FilePath">The path to the file to retrieve all icons from, typically a executable or dll</param>
    ''' <param name="GetSmallIcons">True to retrieve the small icons for each icon; false for the large icons.</param>
    ''' <returns>Returns a list of the icons that are available.</returns>
    Public Shared Function GetAllIcons(ByVal FilePath As String, ByVal GetSmallIcons As Boolean) As List(Of Icon)
        Dim Count As UInt32 = 0
        Count = ExtractIconEx(FilePath, -1, Nothing, Nothing, 0)

        If Count = 0 Then
            Throw New ApplicationException("The specified file could not be found or does not contain any icons")
        End If

        Dim Icons As New List(Of Icon)(Count)
        Dim hSmall As IntPtr
        Dim hLarge As IntPtr

        For i As Integer = 0 To Count - 1
            ' The handles are reset before each call so that an extraction that writes nothing
            ' yields a zero handle, not the previous icon.
            hSmall = Nothing
            hLarge = Nothing
            ApiDefinitions.ExtractIconEx(FilePath, i, hLarge, hSmall, 1)

            If GetSmallIcons = True Then
                DestroyIcon(hLarge)
                Icons.Add(ToOwnedIcon(hSmall))
            Else
                DestroyIcon(hSmall)
                Icons.Add(ToOwnedIcon(hLarge))
            End If
        Next

        Return Icons
    End Function

    ''' <summary>
    ''' Icon.FromHandle wraps a handle without owning it, so the icon is copied into one that owns
    ''' its own handle, which disposing frees, and the extracted handle is destroyed.
    ''' </summary>
    Private Shared Function ToOwnedIcon(ByVal IconHandle As IntPtr) As Icon
        Dim OwnedIcon As Icon = CType(Icon.FromHandle(IconHandle).Clone(), Icon)
        DestroyIcon(IconHandle)
        Return OwnedIcon
    End Function

End Class
