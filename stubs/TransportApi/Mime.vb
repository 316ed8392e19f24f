' Stand-in for the mail server's transport API: the MIME document of a message, parsed and written by MimeKit.
Namespace Microsoft.Exchange.Data.Mime

    Public Class MimeDocument
        Friend ReadOnly Entity As MimeKit.MimeEntity

        Public Sub New(ByVal stream As IO.Stream)
            Entity = MimeKit.MimeEntity.Load(stream)
        End Sub

        ' The message's top-level entity, whose headers are the message's own.
        Public ReadOnly Property RootPart As MimePart
            Get
                Return New MimePart(Entity)
            End Get
        End Property

        Public Sub WriteTo(ByVal stream As IO.Stream)
            Entity.WriteTo(stream)
        End Sub
    End Class

    Public Class MimePart
        Private ReadOnly entity As MimeKit.MimeEntity

        Friend Sub New(ByVal entity As MimeKit.MimeEntity)
            Me.entity = entity
        End Sub

        Public ReadOnly Property Headers As HeaderList
            Get
                Return New HeaderList(entity.Headers)
            End Get
        End Property
    End Class

    Public Class HeaderList
        Private ReadOnly list As MimeKit.HeaderList

        Friend Sub New(ByVal list As MimeKit.HeaderList)
            Me.list = list
        End Sub

        Public Function FindFirst(ByVal name As String) As Header
            For Each item In list
                If String.Equals(item.Field, name, StringComparison.OrdinalIgnoreCase) Then Return New Header(item)
            Next
            Return Nothing
        End Function

        Public Sub ReplaceChild(ByVal newChild As MimeNode, ByVal oldChild As MimeNode)
            Dim index As Integer = list.IndexOf(CType(oldChild, Header).Inner)
            If index < 0 Then Throw New ArgumentException("The old child is not in this list.")
            list(index) = CType(newChild, Header).Inner
        End Sub

        Public Sub RemoveAll(ByVal name As String)
            list.RemoveAll(name)
        End Sub
    End Class

    Public MustInherit Class MimeNode
    End Class

    Public Class Header
        Inherits MimeNode
        Friend ReadOnly Inner As MimeKit.Header

        Friend Sub New(ByVal inner As MimeKit.Header)
            Me.Inner = inner
        End Sub

        Public Property Value As String
            Get
                Return Inner.Value
            End Get
            Set(ByVal value As String)
                Inner.Value = value
            End Set
        End Property
    End Class

    Public Class ContentTypeHeader
        Inherits Header

        Public Sub New()
            MyBase.New(New MimeKit.Header(MimeKit.HeaderId.ContentType, "text/plain"))
        End Sub
    End Class

End Namespace
