' Stand-in for the data classes of the Gmail v1 client package: only the fields the program reads.
Namespace Google.Apis.Gmail.v1.Data

    Public Class Profile
        Public Property EmailAddress As String
    End Class

    Public Class ListMessagesResponse
        Public Property Messages As IList(Of Message)
    End Class

    Public Class Message
        Public Property Id As String
        Public Property Payload As MessagePart
    End Class

    Public Class MessagePart
        Public Property Headers As IList(Of MessagePartHeader)
    End Class

    Public Class MessagePartHeader
        Public Property Name As String
        Public Property Value As String
    End Class

End Namespace
