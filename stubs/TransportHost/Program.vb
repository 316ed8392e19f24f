' Stand-in for the mail server's transport service: loads a routing agent factory from an assembly
' and submits message files to the agents it creates.
' Arguments: the agent assembly's path, the factory's type name, then one or more message files.
Imports Microsoft.Exchange.Data.Transport
Imports Microsoft.Exchange.Data.Transport.Routing

Module Program

    Sub Main(ByVal args As String())
        Dim factoryType As Type = Reflection.Assembly.LoadFrom(args(0)).GetType(args(1), True)
        Dim factory As RoutingAgentFactory = CType(Activator.CreateInstance(factoryType), RoutingAgentFactory)
        For Each path In args.Skip(2)
            Dim agent As RoutingAgent = factory.CreateAgent(New SmtpServer())
            Dim item As New MailItem(path)
            agent.RaiseSubmittedMessage(New SubmittedMessageEventSource(), New QueuedMessageEventArgs(item))
            Console.WriteLine("Message class: " & item.Message.MapiMessageClass)
            Console.WriteLine("Recipients: " & String.Join(", ", item.Recipients))
            Console.Out.Flush()
            item.Message.MimeDocument.WriteTo(Console.OpenStandardOutput())
            Console.WriteLine()
        Next
    End Sub

End Module
