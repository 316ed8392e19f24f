' Stand-in for the mail server's transport API: the server and the mail item that the host hands to an agent.
Imports Microsoft.Exchange.Data.Mime

Namespace Microsoft.Exchange.Data.Transport

    Public Class SmtpServer
    End Class

    Public Class QueuedMessageEventArgs
        Inherits EventArgs

        Public Sub New(ByVal mailItem As MailItem)
            Me.MailItem = mailItem
        End Sub

        Public ReadOnly Property MailItem As MailItem
    End Class

    ''' <summary>
    ''' A message read from a file; its recipients start as the addresses of its To header.
    ''' </summary>
    Public Class MailItem
        Public Sub New(ByVal path As String)
            Using stream As IO.Stream = IO.File.OpenRead(path)
                Message = New EmailMessage(New MimeDocument(stream))
            End Using
            For Each address In MimeKit.InternetAddressList.Parse(Message.MimeDocument.Entity.Headers(MimeKit.HeaderId.To)).Mailboxes
                Recipients.Add(New RoutingAddress(address.Address))
            Next
        End Sub

        Public ReadOnly Property Message As EmailMessage
        Public ReadOnly Property Recipients As New List(Of RoutingAddress)
    End Class

    Public Class RoutingAddress
        Private ReadOnly address As String

        Public Sub New(ByVal address As String)
            Me.address = address
        End Sub

        Public Overrides Function ToString() As String
            Return address
        End Function
    End Class

    ''' <summary>
    ''' The message class comes from the report that the message is; the host generated every report.
    ''' </summary>
    Public Class EmailMessage
        Friend Sub New(ByVal document As MimeDocument)
            MimeDocument = document
            MapiMessageClass = ReportClass(document.Entity)
            IsSystemMessage = MapiMessageClass <> "IPM.Note"
        End Sub

        Public ReadOnly Property MimeDocument As MimeDocument
        Public ReadOnly Property IsSystemMessage As Boolean
        Public ReadOnly Property MapiMessageClass As String

        Private Shared Function ReportClass(ByVal entity As MimeKit.MimeEntity) As String
            Dim report As MimeKit.MultipartReport = TryCast(entity, MimeKit.MultipartReport)
            If report Is Nothing Then Return "IPM.Note"
            If LCase(report.ReportType) = "disposition-notification" Then Return "Report.IPM.Note.IPNRN"
            If LCase(report.ReportType) <> "delivery-status" Then Return "IPM.Note"
            ' The first group holds the per-message fields, the others one recipient each.
            For Each status In report.OfType(Of MimeKit.MessageDeliveryStatus)()
                For Each fields In status.StatusGroups.Skip(1)
                    Select Case LCase(Trim(fields("Action")))
                        Case "failed"
                            Return "Report.IPM.Note.NDR"
                        Case "delivered"
                            Return "Report.IPM.Note.DR"
                        Case "relayed", "expanded"
                            Return "Report.IPM.Note.Relayed.DR"
                    End Select
                Next
            Next
            Return "IPM.Note"
        End Function
    End Class

End Namespace
