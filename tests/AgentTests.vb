Imports System.IO
Imports Microsoft.Exchange.Data.Transport
Imports Microsoft.Exchange.Data.Transport.Routing
Imports Xunit

''' <summary>
''' Tests drive the yesndr factory the way the stub host does: each test writes a pipe-separated
''' settings file beside the assembly, turns message text into a MailItem, and submits it through a
''' fresh agent. Each test then checks the root Content-Type and the recipient list. yesndr keeps
''' its state in shared fields, so the constructor resets firsttime and messagesProcessed and
''' deletes the license file. Within a test, firsttime is set to True again before each new settings
''' file is written.
''' </summary>
Public Class AgentTests
    ''' <summary>
    ''' The settings and license files go in the directory of the assembly that holds yesndr.
    ''' </summary>
    Private ReadOnly folder As String = Path.GetDirectoryName(GetType(yesndr).Assembly.Location)
    Private ReadOnly settingsFile As String = Path.Combine(folder, "yesndrparams.bod")
    Private ReadOnly licenseFile As String = Path.Combine(folder, "yesndrlicense.lic")

    ''' <summary>
    ''' xUnit builds a new instance for every test, so this runs before each test and keeps results
    ''' independent of test order.
    ''' </summary>
    Public Sub New()
        yesndr.firsttime = True
        yesndr.messagesProcessed = 1
        File.Delete(licenseFile)
    End Sub

    Private Shared Function Report(ByVal reportType As String, ByVal part As String) As String
        Return "From: postmaster@example.com" & vbCrLf & "To: user@example.com" & vbCrLf & "MIME-Version: 1.0" & vbCrLf &
            "Content-Type: multipart/report; report-type=" & reportType & "; boundary=""b""" & vbCrLf & vbCrLf &
            "--b" & vbCrLf & "Content-Type: text/plain" & vbCrLf & vbCrLf & "report" & vbCrLf &
            "--b" & vbCrLf & part & vbCrLf & "--b--" & vbCrLf
    End Function

    ''' <summary>
    ''' The first status group holds per-message fields and the second holds one recipient. The stub
    ''' reads Action only from groups after the first, so "failed", "delivered" and "relayed" give
    ''' the NDR, DR and Relayed.DR message classes.
    ''' </summary>
    Private Shared Function Status(ByVal action As String) As String
        Return Report("delivery-status", "Content-Type: message/delivery-status" & vbCrLf & vbCrLf & "Reporting-MTA: dns; example.com" & vbCrLf & vbCrLf &
            "Final-Recipient: rfc822; other@example.org" & vbCrLf & "Action: " & action & vbCrLf & "Status: 5.1.1" & vbCrLf)
    End Function

    Private Shared ReadOnly Ndr As String = Status("failed")
    Private Shared ReadOnly ReadReceipt As String = Report("disposition-notification", "Content-Type: message/disposition-notification" & vbCrLf & vbCrLf &
        "Final-Recipient: rfc822; other@example.org" & vbCrLf & "Disposition: manual-action/MDN-sent-manually; displayed" & vbCrLf)

    ''' <summary>
    ''' Nothing deletes the file, which tests the case where no settings file exists.
    ''' </summary>
    Private Sub WriteSettings(ByVal settings As String)
        If settings Is Nothing Then File.Delete(settingsFile) Else File.WriteAllText(settingsFile, settings)
    End Sub

    ''' <summary>
    ''' MailItem only reads from a path, so the text goes through a temporary file. The file can be
    ''' deleted right away because the MailItem has already parsed it.
    ''' </summary>
    Private Shared Function Load(ByVal message As String) As MailItem
        Dim messageFile As String = Path.GetTempFileName()
        File.WriteAllText(messageFile, message)
        Dim item As New MailItem(messageFile)
        File.Delete(messageFile)
        Return item
    End Function

    ' Submits a message as the host does: a new agent from the factory, then the event.
    Private Shared Function Submit(ByVal item As MailItem) As MailItem
        Dim agent As RoutingAgent = New yesndr().CreateAgent(New SmtpServer())
        agent.RaiseSubmittedMessage(New SubmittedMessageEventSource(), New QueuedMessageEventArgs(item))
        Return item
    End Function

    Private Shared Function Submit(ByVal message As String) As MailItem
        Return Submit(Load(message))
    End Function

    Private Shared Function ContentType(ByVal item As MailItem) As String
        ' FindFirst gives Nothing when the header is absent, so this helper throws for a message
        ' without Content-Type.
        Return item.Message.MimeDocument.RootPart.Headers.FindFirst("Content-Type").Value
    End Function

    Private Shared Function Recipients(ByVal item As MailItem) As String
        ' RoutingAddress.ToString returns the bare address, so this gives a comma list in the
        ' order the addresses were added.
        Return String.Join(",", item.Recipients)
    End Function

    <Fact>
    Public Sub SettingsTurnOnlyOneOn()
        ' The fields are the admin address, then changeNDR, changeIPNRN, changeRelayedDR, changeDR
        ' and keepOriginal. Only "1" counts as on, so "yes" and "true" here both read as False.
        WriteSettings("admin@example.com|1|yes|0|true|1")
        Submit(Ndr)
        Assert.Equal("admin@example.com", yesndr.emailadmin)
        Assert.Equal({True, False, False, False, True}, {yesndr.changeNDR, yesndr.changeIPNRN, yesndr.changeRelayedDR, yesndr.changeDR, yesndr.keepOriginal})

        yesndr.firsttime = True
        WriteSettings(Nothing)
        Submit(Ndr)
        Assert.Equal({False, False, False, False, False}, {yesndr.changeNDR, yesndr.changeIPNRN, yesndr.changeRelayedDR, yesndr.changeDR, yesndr.keepOriginal})

        yesndr.firsttime = True
        ' An empty admin field leaves the recipients unchanged and stores "-1" as emailadmin.
        WriteSettings("|1|0|0|0|0")
        Assert.Equal("user@example.com", Recipients(Submit(Ndr)))
        Assert.Equal("-1", yesndr.emailadmin)
    End Sub

    <Fact>
    Public Sub NdrGetsAdministratorCopyAlsoWithNdrOff()
        ' With every option off, an NDR still gains the admin address after the original
        ' recipient, and its body stays multipart/report.
        WriteSettings("admin@example.com|0|0|0|0|0")
        Dim item As MailItem = Submit(Ndr)
        Assert.Equal("user@example.com,admin@example.com", Recipients(item))
        Assert.StartsWith("multipart/report", ContentType(item))
    End Sub

    ''' <summary>
    ''' The last field, keepOriginal, decides the result: 0 gives multipart/alternative and 1 gives
    ''' multipart/mixed.
    ''' </summary>
    <Theory>
    <InlineData("|1|0|0|0|0", "multipart/alternative")>
    <InlineData("|1|0|0|0|1", "multipart/mixed")>
    Public Sub NdrContentTypeChanges(ByVal settings As String, ByVal expected As String)
        WriteSettings(settings)
        Assert.Equal(expected, ContentType(Submit(Ndr)))
    End Sub

    ''' <summary>
    ''' ownOff turns on every option except the report's own, and the report stays unchanged. ownOn
    ''' turns on only its own option, and the report is rewritten.
    ''' </summary>
    <Theory>
    <InlineData("IPNRN", "|0|1|0|0|0", "|1|0|1|1|1")>
    <InlineData("relayed", "|0|0|1|0|0", "|1|1|0|1|1")>
    <InlineData("delivered", "|0|0|0|1|0", "|1|1|1|0|1")>
    Public Sub ReportChangesOnlyWithItsOwnOption(ByVal kind As String, ByVal ownOn As String, ByVal ownOff As String)
        Dim message As String = If(kind = "IPNRN", ReadReceipt, Status(kind))
        WriteSettings(ownOff)
        Assert.StartsWith("multipart/report", ContentType(Submit(message)))
        yesndr.firsttime = True
        WriteSettings(ownOn)
        Assert.Equal("multipart/alternative", ContentType(Submit(message)))
    End Sub

    ''' <summary>
    ''' With every option on, a message that is not a report keeps its Content-Type and gains no
    ''' admin copy.
    ''' </summary>
    <Fact>
    Public Sub OtherMessageIsLeftAsItWas()
        WriteSettings("admin@example.com|1|1|1|1|1")
        Dim item As MailItem = Submit("From: a@example.com" & vbCrLf & "To: user@example.com" & vbCrLf & "Content-Type: multipart/mixed; boundary=""b""" & vbCrLf & vbCrLf & "--b" & vbCrLf & vbCrLf & "hi" & vbCrLf & "--b--" & vbCrLf)
        Assert.Equal("user@example.com", Recipients(item))
        Assert.StartsWith("multipart/mixed", ContentType(item))
    End Sub

    ''' <summary>
    ''' For each license case, the first ten NDRs are rewritten. The eleventh stays a
    ''' multipart/report and gets no admin copy.
    ''' </summary>
    <Theory>
    <InlineData(Nothing)>
    <InlineData("0000000000000000")>
    Public Sub TrialHandlesTenReports(ByVal license As String)
        If license IsNot Nothing Then File.WriteAllText(licenseFile, license)
        WriteSettings("admin@example.com|1|0|0|0|0")
        For count As Integer = 1 To 10
            Assert.Equal("multipart/alternative", ContentType(Submit(Ndr)))
        Next
        Dim item As MailItem = Submit(Ndr)
        Assert.StartsWith("multipart/report", ContentType(item))
        Assert.Equal("user@example.com", Recipients(item))
        File.Delete(licenseFile)
    End Sub

    ''' <summary>
    ''' The log path is fixed and may already hold lines. The count is therefore taken after the
    ''' first call, and each call must add three lines that start with "NewLog: " and the message.
    ''' </summary>
    <Fact>
    Public Sub WriteToErrorLogAppendsThreeLines()
        Dim agent As MyAgent = CType(New yesndr().CreateAgent(New SmtpServer()), MyAgent)
        Dim logFile As String = "c:\agent\logs\errlog.txt"
        agent.WriteToErrorLog("first")
        Dim before As Integer = File.ReadAllLines(logFile).Length
        agent.WriteToErrorLog("second")
        Dim lines As String() = File.ReadAllLines(logFile)
        Assert.Equal(before + 3, lines.Length)
        Assert.Equal("NewLog: second", lines(before))
    End Sub

    <Fact>
    Public Sub ReportWithoutContentTypeStillGetsAdministratorCopy()
        WriteSettings("admin@example.com|1|0|0|0|0")
        Dim item As MailItem = Load(Ndr)
        ' RemoveAll drops every Content-Type header at the root before the message is submitted.
        item.Message.MimeDocument.RootPart.Headers.RemoveAll("Content-Type")
        Submit(item)
        Assert.Equal("user@example.com,admin@example.com", Recipients(item))
        ' FindFirst is called directly because the ContentType helper would throw here. The
        ' assertion shows the agent does not add the header back.
        Assert.Null(item.Message.MimeDocument.RootPart.Headers.FindFirst("Content-Type"))
    End Sub
End Class
