' Lists the domains returned by DomainInfo.GetAllAvailableDomains and returns the chosen domain's
' name. A background thread started on load fetches the list and passes it to the UI thread, which
' binds it and enables OK, or else shows the error.
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls

Friend Class SelectDomainWindow

    Public Property SelectedDomainName As String
    Public Property IncludeLocalComputer As Boolean

    Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Finally makes GetDomainsFinished run on both paths; after an error Domains stays Nothing and
    ''' ErrorMessage holds the text.
    ''' </summary>
    Private Sub GetDomains()
        Dim Domains As List(Of DomainInfo) = Nothing
        Dim ErrorMessage As String = String.Empty
        Try
            Domains = DomainInfo.GetAllAvailableDomains()
        Catch ex As Exception
            ErrorMessage = ex.Message
        Finally
            GetDomainsFinished(Domains, ErrorMessage)
        End Try
    End Sub

    ''' <summary>
    ''' The method re-invokes itself through the dispatcher when called from the worker thread and
    ''' ignores the result if the window has closed. This is the only place OK is enabled, and only
    ''' after a successful fetch.
    ''' </summary>
    Private Sub GetDomainsFinished(ByVal Domains As List(Of DomainInfo), ByVal ErrorMessage As String)
        If Me.CheckAccess() Then
            If Me.IsLoaded Then
                If String.IsNullOrEmpty(ErrorMessage) Then
                    Me.DomainsBox.ItemsSource = Domains
                    Me.OKBtn.IsEnabled = True
                Else
                    MessageBox.Show("The following error was encountered whilst attempting to retrieve available domain names: " & ErrorMessage, "Error Encountered", MessageBoxButton.OK, MessageBoxImage.Error)
                End If
                Me.ProgBar.Visibility = Windows.Visibility.Collapsed
                Me.StatusLbl.Visibility = Windows.Visibility.Collapsed
            End If
        Else
            Me.Dispatcher.Invoke(New Action(Of List(Of DomainInfo), String)(AddressOf GetDomainsFinished), Domains, ErrorMessage)
        End If
    End Sub

    Private Sub CancelBtn_Click(sender As Object, e As Windows.RoutedEventArgs) Handles CancelBtn.Click
        Me.DialogResult = False
    End Sub

    Private Sub OKBtn_Click(sender As Object, e As Windows.RoutedEventArgs) Handles OKBtn.Click
        If Me.DomainsBox.SelectedItem Is Nothing Then
            MessageBox.Show("Please select a domain before proceeding", "No Domain Selected", MessageBoxButton.OK, MessageBoxImage.Exclamation)
        Else
            Me.SelectedDomainName = CType(Me.DomainsBox.SelectedItem, DomainInfo).Name
            Me.DialogResult = True
        End If
    End Sub

    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded
        Dim t = New Thread(AddressOf GetDomains)
        t.IsBackground = True
        t.Start()
    End Sub

End Class
