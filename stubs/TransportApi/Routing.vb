' Stand-in for the mail server's transport API: the routing agent types that the transport service loads and raises.
Imports Microsoft.Exchange.Data.Transport

Namespace Microsoft.Exchange.Data.Transport.Routing

    Public MustInherit Class RoutingAgentFactory
        Public MustOverride Function CreateAgent(ByVal server As SmtpServer) As RoutingAgent
    End Class

    Public MustInherit Class RoutingAgent
        Public Event OnSubmittedMessage(ByVal source As SubmittedMessageEventSource, ByVal e As QueuedMessageEventArgs)

        ' Called by the host for each submitted message.
        Public Sub RaiseSubmittedMessage(ByVal source As SubmittedMessageEventSource, ByVal e As QueuedMessageEventArgs)
            RaiseEvent OnSubmittedMessage(source, e)
        End Sub
    End Class

    Public Class SubmittedMessageEventSource
    End Class

End Namespace
