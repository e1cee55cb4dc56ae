Imports System.ComponentModel

''' <summary>
''' ObservableObject base class
''' </summary>
''' <remarks>This should be inherited by all ViewModels</remarks>
Public MustInherit Class ObservableObject
    Implements INotifyPropertyChanged

    ' Event triggered when the property value changes
    Public Event PropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Default constructor
    ''' </summary>
    Protected Sub New()

    End Sub


    ''' <summary>
    ''' Call this to fire the PropertyChanged event
    ''' Double checks to make sure the property exists
    ''' </summary>
    ''' <param name="propertyName">Name of property that changed</param>
    <System.Diagnostics.DebuggerStepThrough()> _
    Protected Sub OnPropertyChanged(ByVal PropertyName As String)
        ' The check runs before raising, so a misspelled name throws here instead of leaving
        ' bindings silently stale.
        VerifyPropertyExists(PropertyName)

        ' A fresh event args object is created on every call, even for repeated names.
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(PropertyName))
    End Sub


    ''' <summary>
    ''' Warn the developer if this object does not have if given property
    ''' </summary>
    ''' <param name="PropertyName">Property in question</param>
    Private Sub VerifyPropertyExists(ByVal PropertyName As String)
        ' Always verify unless we are provided an empty string
        If String.IsNullOrEmpty(PropertyName) Then
            ' A null or empty name tells WPF that all properties changed, so it is passed
            ' through unchecked.
            Return
        End If

        ' Finally fire exception if we could not find out property
        If TypeDescriptor.GetProperties(Me)(PropertyName) Is Nothing Then
            ' TypeDescriptor checks the runtime type, so properties declared in derived view
            ' models are found. This throws in every build, not only debug builds.
            Throw New ArgumentException("Property " & PropertyName & " does not exist so cannot raise PropertyChanged event for it")
        End If
    End Sub

End Class
