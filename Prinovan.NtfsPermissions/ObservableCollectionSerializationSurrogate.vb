' Lets a serializer store an ObservableCollection(Of T) as a plain T array under one key and
' rebuild a new collection from that array. GetObjectData and SetObjectData must agree on both the
' key and the array type.
Imports System.Collections.ObjectModel
Imports System.Runtime.Serialization

''' <summary>
''' Used to serialize ObservableCollection instances.
''' </summary>
Public Class ObservableCollectionSerializationSurrogate(Of T)
    Implements ISerializationSurrogate

    Private Const _itemskey As String = "items"

    Public Sub GetObjectData(obj As Object, info As SerializationInfo, context As StreamingContext) Implements ISerializationSurrogate.GetObjectData

        ' For an empty collection Count - 1 is -1, so the bounds 0 To -1 give a zero-length array
        ' and CopyTo copies nothing.
        Dim Items(0 To DirectCast(obj, ObservableCollection(Of T)).Count - 1) As T

        DirectCast(obj, ObservableCollection(Of T)).CopyTo(Items, 0)
        info.AddValue(_itemskey, Items)
    End Sub

    Public Function SetObjectData(obj As Object, _
                           info As SerializationInfo, _
                           context As StreamingContext, _
                           selector As ISurrogateSelector) As Object Implements ISerializationSurrogate.SetObjectData

        Return New ObservableCollection(Of T)(DirectCast(info.GetValue(_itemskey, GetType(T())), T()))

    End Function
End Class
