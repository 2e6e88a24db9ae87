' Stand-in for the Gmail v1 client package (Google.Apis.Gmail.v1), which no registry here serves.
' It holds only what the program calls. Its requests go through Google.Apis's own request classes,
' so the credential's bearer token travels with them. The base address is Initializer.BaseUri
' when set, else the GMAIL_BASE_URI environment variable (this machine's stand-in server), else
' Google's own address.
Imports Google.Apis.Gmail.v1.Data
Imports Google.Apis.Requests
Imports Google.Apis.Services
Imports Google.Apis.Util

Namespace Google.Apis.Gmail.v1

    Public Class GmailService
        Inherits BaseClientService

        Public Class Scope
            Public Const GmailReadonly As String = "https://www.googleapis.com/auth/gmail.readonly"
        End Class

        Public Sub New(initializer As Initializer)
            MyBase.New(initializer)
            Users = New UsersResource(Me)
        End Sub

        Public ReadOnly Property Users As UsersResource

        Public Overrides ReadOnly Property Name As String = "gmail"

        Public Overrides ReadOnly Property BaseUri As String
            Get
                Return If(BaseUriOverride, If(Environment.GetEnvironmentVariable("GMAIL_BASE_URI"), "https://gmail.googleapis.com/"))
            End Get
        End Property

        Public Overrides ReadOnly Property BasePath As String = ""

        Public Overrides ReadOnly Property BatchUri As String
            Get
                Return BaseUri & "batch"
            End Get
        End Property

        Public Overrides ReadOnly Property BatchPath As String = "batch"

        Public Overrides ReadOnly Property Features As IList(Of String) = New String() {}
    End Class

    ''' <summary>A GET request whose path holds the user id.</summary>
    Public MustInherit Class GmailRequest(Of TResponse)
        Inherits ClientServiceRequest(Of TResponse)

        Private ReadOnly path As String

        Protected Sub New(service As IClientService, userId As String, path As String)
            MyBase.New(service)
            Me.UserId = userId
            Me.path = path
            InitParameters()
        End Sub

        <RequestParameter("userId", RequestParameterType.Path)>
        Public Property UserId As String

        Public Overrides ReadOnly Property MethodName As String
            Get
                Return path
            End Get
        End Property

        Public Overrides ReadOnly Property RestPath As String
            Get
                Return "gmail/v1/users/{userId}/" & path
            End Get
        End Property

        Public Overrides ReadOnly Property HttpMethod As String = "GET"

        Protected Sub AddParameter(name As String, type As String)
            RequestParameters.Add(name, New Discovery.Parameter() With {.Name = name, .IsRequired = type = "path", .ParameterType = type})
        End Sub

        Protected Overrides Sub InitParameters()
            MyBase.InitParameters()
            AddParameter("userId", "path")
        End Sub
    End Class

    Public Class UsersResource
        Private ReadOnly service As IClientService

        Public Sub New(service As IClientService)
            Me.service = service
            Messages = New MessagesResource(service)
        End Sub

        Public ReadOnly Property Messages As MessagesResource

        Public Function GetProfile(userId As String) As GetProfileRequest
            Return New GetProfileRequest(service, userId)
        End Function

        Public Class GetProfileRequest
            Inherits GmailRequest(Of Profile)

            Public Sub New(service As IClientService, userId As String)
                MyBase.New(service, userId, "profile")
            End Sub
        End Class

        Public Class MessagesResource
            Private ReadOnly service As IClientService

            Public Sub New(service As IClientService)
                Me.service = service
            End Sub

            Public Function List(userId As String) As ListRequest
                Return New ListRequest(service, userId)
            End Function

            Public Function [Get](userId As String, id As String) As GetRequest
                Return New GetRequest(service, userId, id)
            End Function

            Public Class ListRequest
                Inherits GmailRequest(Of ListMessagesResponse)

                Public Sub New(service As IClientService, userId As String)
                    MyBase.New(service, userId, "messages")
                End Sub

                <RequestParameter("q", RequestParameterType.Query)>
                Public Property Q As String

                <RequestParameter("maxResults", RequestParameterType.Query)>
                Public Property MaxResults As Long?

                Protected Overrides Sub InitParameters()
                    MyBase.InitParameters()
                    AddParameter("q", "query")
                    AddParameter("maxResults", "query")
                End Sub
            End Class

            Public Class GetRequest
                Inherits GmailRequest(Of Message)

                Public Sub New(service As IClientService, userId As String, id As String)
                    MyBase.New(service, userId, "messages/{id}")
                    Me.Id = id
                End Sub

                <RequestParameter("id", RequestParameterType.Path)>
                Public Property Id As String

                <RequestParameter("format", RequestParameterType.Query)>
                Public Property Format As FormatEnum?

                Public Enum FormatEnum
                    <StringValue("metadata")>
                    Metadata
                End Enum

                Protected Overrides Sub InitParameters()
                    MyBase.InitParameters()
                    AddParameter("id", "path")
                    AddParameter("format", "query")
                End Sub
            End Class
        End Class
    End Class

End Namespace
