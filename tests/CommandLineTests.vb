Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading.Tasks
Imports NtfsPermissionsReporterWpf
Imports NtfsStandardLibrary
Imports Prinovan.NtfsPermissions
Imports Xunit

''' <summary>
''' The command line run and the e-mail that it, and EditSmtpSettingsDialog's test e-mail, send
''' through Core. Core's state is shared, hence the collection.
''' </summary>
<Collection("Core")>
Public Class CommandLineTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance for every test, so each test gets its own temp folder; the GUID
    ''' in "N" format (no hyphens) keeps the name unique across runs.
    ''' </summary>
    Private ReadOnly _Folder As String = Path.Combine(Path.GetTempPath(), "CommandLineTests-" & Guid.NewGuid.ToString("N"))

    Public Sub New()
        Directory.CreateDirectory(_Folder)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' RunCommandLine leaves Core.Silent set, as the first test asserts. Core's state is shared
        ' by the "Core" collection, so the flag is put back before the next test runs.
        Core.Silent = False
        ' The delete is recursive, so it removes the config file and any export the run wrote.
        Directory.Delete(_Folder, True)
    End Sub

    ''' <summary>
    ''' The config file is written as EditCmdConfigWindow writes one, with the directories and the
    ''' export file left to the command line. The free edition refuses the run before any report.
    ''' </summary>
    <Fact>
    Public Sub TheFreeEditionRefusesASilentRun()
        Dim ConfigPath = Path.Combine(_Folder, "Job.xml")
        Dim ExportPath = Path.Combine(_Folder, "Report.csv")
        ' The config asks for a report with default ReportSettings and CSV export. The target
        ' folder and export path are left to the arguments below.
        Dim Config As New CommandLineConfigFile With {.RequiredCmdVersionString = "2.3.1.0", .RunReport = True, .RunReportSettings = New ReportSettings,
            .ExportOptions = New ExportSettings With {.SelectedFormat = ExportSettings.ExportFormat.Csv}}
        Config.SaveToFile(ConfigPath)

        ' The arguments are the config path, the export path, then "/paths" followed by the folder
        ' to report on. The run returns the FreeEdition exit code instead of producing a report.
        Assert.Equal(Core.CommandLineExitCode.FreeEdition, Core.RunCommandLine({ConfigPath, ExportPath, "/paths", _Folder}))
        Assert.True(Core.Silent)
        ' No CSV exists, so the refusal came before any export was written.
        Assert.False(File.Exists(ExportPath))
    End Sub

    <Fact>
    Public Sub EmailReachesTheSmtpServerWithItsRecipientsSubjectAndAttachment()
        Dim AttachmentPath = Path.Combine(_Folder, "Report.csv")
        File.WriteAllText(AttachmentPath, "Path,Account")
        ' Port 0 lets the operating system pick a free port. The port it chose is read back from
        ' LocalEndpoint for the SMTP settings below.
        Dim Listener As New TcpListener(IPAddress.Loopback, 0)
        Listener.Start()
        ' The server runs on a pool thread because SendEmail blocks until the SMTP conversation is
        ' over. The task's result is the client's transcript.
        Dim Server = Task.Run(Function() ReceiveOneMessage(Listener))

        ' The recipient string holds two addresses split by semicolons and ends with a trailing
        ' separator. The assertions expect a RCPT TO for each of the two addresses.
        Core.EmailToSend = New SmtpSettings With {.Server = IPAddress.Loopback.ToString, .Port = CType(Listener.LocalEndpoint, IPEndPoint).Port,
            .Sender = "reports@example.com", .Recipient = "ann@example.com; bob@example.com;", .Subject = "Weekly permissions"}
        Core.EmailBody = "The report is attached."
        Core.EmailAttachmentPath = AttachmentPath
        Try
            Core.SendEmail()
        Finally
            ' Stopping in Finally also releases a server still blocked in AcceptTcpClient if
            ' SendEmail throws before connecting.
            Listener.Stop()
        End Try
        ' Result waits until the server loop ends, on QUIT or on a closed connection, and returns
        ' every line the client sent.
        Dim Received = Server.Result

        Assert.Contains("MAIL FROM:<reports@example.com>", Received)
        Assert.Contains("RCPT TO:<ann@example.com>", Received)
        Assert.Contains("RCPT TO:<bob@example.com>", Received)
        Assert.Contains("Subject: Weekly permissions", Received)
        Assert.Contains("The report is attached.", Received)
        Assert.Contains("Report.csv", Received)
        ' The attachment travels base64-encoded, so the test looks for the encoding of the exact
        ' text written to the file above.
        Assert.Contains(Convert.ToBase64String(Encoding.UTF8.GetBytes("Path,Account")), Received)
    End Sub

    ''' <summary>
    ''' A tiny SMTP server: it answers one client, accepts one message and returns the client's
    ''' side of the conversation.
    ''' </summary>
    Private Shared Function ReceiveOneMessage(Listener As TcpListener) As String
        ' This collects every client line, including the message content sent after DATA, so the
        ' test can search the whole exchange.
        Dim Conversation As New StringBuilder
        ' SMTP lines end in CR LF, hence the NewLine setting. AutoFlush pushes each reply out at
        ' once, otherwise the client would wait forever for a buffered response.
        Using Client = Listener.AcceptTcpClient(), Stream = Client.GetStream(),
              Reader As New StreamReader(Stream, Encoding.ASCII), Writer As New StreamWriter(Stream, Encoding.ASCII) With {.NewLine = vbCrLf, .AutoFlush = True}
            ' The greeting is sent first because the client waits for a 220 reply before sending
            ' its first command.
            Writer.WriteLine("220 localhost SMTP")
            ' While InData is set, lines are message content and are not read as commands.
            Dim InData = False
            Do
                Dim Line = Reader.ReadLine()
                ' Nothing means the client closed the connection, which ends the loop without a
                ' QUIT.
                If Line Is Nothing Then Exit Do
                Conversation.AppendLine(Line)
                If InData Then
                    ' A line holding only a dot ends the message. The 250 reply lets the client go
                    ' on to QUIT.
                    If Line = "." Then InData = False : Writer.WriteLine("250 Queued")
                ElseIf Line.StartsWith("DATA", StringComparison.OrdinalIgnoreCase) Then
                    ' DATA switches to content mode. The 354 reply invites the client to send the
                    ' message.
                    InData = True : Writer.WriteLine("354 End data with <CR><LF>.<CR><LF>")
                ElseIf Line.StartsWith("QUIT", StringComparison.OrdinalIgnoreCase) Then
                    ' After replying to QUIT the loop exits, so the Using block closes the
                    ' connection and the client's send completes.
                    Writer.WriteLine("221 Bye") : Exit Do
                Else
                    ' Every other command, such as EHLO, MAIL FROM and RCPT TO, is simply accepted
                    ' with 250.
                    Writer.WriteLine("250 OK")
                End If
            Loop
        End Using
        ' The lines are joined with the environment's newline, which is enough for the substring
        ' checks in the test.
        Return Conversation.ToString
    End Function

End Class
