' Stands in for DevExpress AIIntegration (WinForms.Chat, Blazor.Chat): a chat control that shows its messages and asks the program's own IChatClient for answers.
Imports System.Threading
Imports System.Threading.Tasks
Imports Microsoft.Extensions.AI
Imports Microsoft.Extensions.DependencyInjection

Namespace DevExpress.AIIntegration

    ''' <summary>A service provider over another one; the program's registered chat client is its IChatClient.</summary>
    Public Class AIExtensionsContainerDefault
        Implements IServiceProvider, IKeyedServiceProvider

        Private ReadOnly inner As IServiceProvider
        Friend ChatClient As IChatClient

        Public Sub New(Optional inner As IServiceProvider = Nothing)
            Me.inner = inner
        End Sub

        Public Function GetService(serviceType As Type) As Object Implements IServiceProvider.GetService
            Dim s = inner?.GetService(serviceType)
            If s Is Nothing AndAlso serviceType Is GetType(IChatClient) Then s = ChatClient
            Return s
        End Function

        Public Function GetKeyedService(serviceType As Type, serviceKey As Object) As Object Implements IKeyedServiceProvider.GetKeyedService
            Dim s = TryCast(inner, IKeyedServiceProvider)?.GetKeyedService(serviceType, serviceKey)
            Return If(s, If(serviceKey Is Nothing, GetService(serviceType), Nothing))
        End Function

        Public Function GetRequiredKeyedService(serviceType As Type, serviceKey As Object) As Object Implements IKeyedServiceProvider.GetRequiredKeyedService
            Dim s = GetKeyedService(serviceType, serviceKey)
            If s Is Nothing Then Throw New InvalidOperationException("No service for " & serviceType.Name & ".")
            Return s
        End Function
    End Class

    Public Class AIExtensionsContainerQueryEventArgs
        Inherits EventArgs
        Public Sub New(source As Object)
            Me.Source = source
        End Sub
        Public ReadOnly Property Source As Object
        Public Property Container As IServiceProvider
    End Class

    Public NotInheritable Class AIExtensionsContainerDesktop
        Private Sub New()
        End Sub

        Public Shared ReadOnly Property [Default] As New AIExtensionsContainerDefault()
        Public Shared Event QueryIAIExtensionsContainer As EventHandler(Of AIExtensionsContainerQueryEventArgs)

        Public Shared Sub RegisterChatClient(container As AIExtensionsContainerDefault, client As IChatClient)
            container.ChatClient = client
        End Sub

        Public Shared Sub UnregisterChatClient(container As AIExtensionsContainerDefault)
            container.ChatClient = Nothing
        End Sub

        ''' <summary>The container a control uses: the one a QueryIAIExtensionsContainer handler gives, else Default.</summary>
        Friend Shared Function Resolve(source As Object) As IServiceProvider
            Dim e As New AIExtensionsContainerQueryEventArgs(source)
            RaiseEvent QueryIAIExtensionsContainer(Nothing, e)
            Return If(e.Container, [Default])
        End Function
    End Class

End Namespace

Namespace DevExpress.AIIntegration.Blazor.Chat

    Public Enum ChatMessageRole
        User
        Assistant
        System
    End Enum

    Public Enum ResponseContentFormat
        Automatic
        Markdown
        PlainText
    End Enum

    Public Class AIChatUploadFileInfo
        Public Sub New(name As String, type As String, size As Long, data As Byte())
            Me.Name = name : Me.Type = type : Me.Size = size : Me.Data = data
        End Sub
        Public ReadOnly Property Name As String
        Public ReadOnly Property Type As String
        Public ReadOnly Property Size As Long
        Public ReadOnly Property Data As Byte()
    End Class

    Public Class BlazorChatMessage
        Public Sub New(role As ChatRole, content As String, Optional files As List(Of AIChatUploadFileInfo) = Nothing)
            Me.New(If(role = ChatRole.Assistant, ChatMessageRole.Assistant, If(role = ChatRole.System, ChatMessageRole.System, ChatMessageRole.User)), content, files)
        End Sub
        Public Sub New(role As ChatMessageRole, content As String, Optional files As List(Of AIChatUploadFileInfo) = Nothing)
            Me.Role = role
            Me.Content = content
            Me.Files = files
        End Sub
        ''' <summary>A custom renderer the program attaches to a message, if any.</summary>
        Public Property Renderer As Object
        Public ReadOnly Property Role As ChatMessageRole
        Public Property Content As String
        Public ReadOnly Property Files As List(Of AIChatUploadFileInfo)
        ''' <summary>True while the answer to this message is still awaited.</summary>
        Public Property Typing As Boolean
    End Class

    Public Class AIChatControlResponseReceivedEventArgs
        Inherits EventArgs
        Public Sub New(message As BlazorChatMessage)
            Me.Message = message
        End Sub
        Public ReadOnly Property Message As BlazorChatMessage
    End Class

End Namespace

Namespace DevExpress.AIIntegration.Blazor.Chat.WebView
    Public Class AIChatControlMarkdownConvertEventArgs
        Inherits EventArgs
        Public Sub New(markdownText As String)
            Me.MarkdownText = markdownText
        End Sub
        Public ReadOnly Property MarkdownText As String
        Public Property HtmlText As Object
    End Class
End Namespace

Namespace DevExpress.AIIntegration.WinForms.Chat

    Public Class ChatFileUploadOptions
        Public ReadOnly Property AllowedFileExtensions As New List(Of String)
        Public ReadOnly Property FileTypeFilter As New List(Of String)
    End Class

    Public Class ChatTextInput
        Inherits TextBox
        Public Sub ShowCaret()
            SelectionStart = TextLength
        End Sub
    End Class

    ''' <summary>Shows the conversation in a read-only text box; Enter in the input line sends a user message.</summary>
    Public Class AIChatControl
        Inherits UserControl
        Implements System.ComponentModel.ISupportInitialize
        Public Sub BeginInit() Implements System.ComponentModel.ISupportInitialize.BeginInit
        End Sub
        Public Sub EndInit() Implements System.ComponentModel.ISupportInitialize.EndInit
        End Sub

        Private ReadOnly list As New List(Of Blazor.Chat.BlazorChatMessage)
        Private ReadOnly view As New RichTextBox With {.ReadOnly = True, .Dock = DockStyle.Fill, .BackColor = Color.White}
        Private cancel As CancellationTokenSource

        Public Event MarkdownConvert As EventHandler(Of Blazor.Chat.WebView.AIChatControlMarkdownConvertEventArgs)
        Public Event ResponseReceived As EventHandler(Of Blazor.Chat.AIChatControlResponseReceivedEventArgs)

        Public Sub New()
            TextInputControl = New ChatTextInput With {.Dock = DockStyle.Bottom}
            AddHandler TextInputControl.KeyDown, AddressOf InputKeyDown
            Controls.Add(view)
            Controls.Add(TextInputControl)
        End Sub

        Public ReadOnly Property TextInputControl As ChatTextInput
        ''' <summary>
        ''' This stub never applies Appearance to the view or the input line, unlike the real
        ''' control, where it sets the chat's look.
        ''' </summary>
        Public ReadOnly Property Appearance As New DevExpress.Utils.AppearanceObject
        ''' <summary>
        ''' This stub stores these upload settings and FileUploadEnabled but never uses them,
        ''' because its input line only sends text. The real control lets the user attach files of
        ''' the allowed types when upload is enabled.
        ''' </summary>
        Public ReadOnly Property OptionsFileUpload As New ChatFileUploadOptions
        ''' <summary>
        ''' This stub never reads UseStreaming and always waits for the whole answer through
        ''' GetResponseAsync. The real control, with streaming on, shows the answer as it is being
        ''' generated.
        ''' </summary>
        Public Property UseStreaming As DevExpress.Utils.DefaultBoolean
        Public Property FileUploadEnabled As DevExpress.Utils.DefaultBoolean
        Public Property ContentFormat As Blazor.Chat.ResponseContentFormat
        Public Property AutoRun As Object
        Public Property ChatClientServiceKey As String
        Public ReadOnly Property Options As New Dictionary(Of String, Object)

        Public ReadOnly Property Messages As IReadOnlyList(Of Blazor.Chat.BlazorChatMessage)
            Get
                Return list.AsReadOnly()
            End Get
        End Property

        Public Function SaveMessages() As Blazor.Chat.BlazorChatMessage()
            Return list.ToArray()
        End Function

        Public Sub LoadMessages(messages As IEnumerable(Of Blazor.Chat.BlazorChatMessage))
            list.Clear()
            If messages IsNot Nothing Then list.AddRange(messages.Where(Function(m) m IsNot Nothing))
            Render()
        End Sub

        Public Function SetOptionsAsync(options As IDictionary(Of String, Object)) As Task
            For Each p In options
                Me.Options(p.Key) = p.Value
            Next
            Return Task.CompletedTask
        End Function

        Public Sub RefreshLayout()
            PerformLayout()
            Render()
        End Sub

        Public Function CancelRequestAsync() As Task
            cancel?.Cancel()
            Return Task.CompletedTask
        End Function

        ''' <summary>Adds the message; a user message is answered by the chat client the program registered.</summary>
        Public Async Function SendMessage(text As String, role As ChatRole, Optional files As IEnumerable(Of Blazor.Chat.AIChatUploadFileInfo) = Nothing) As Task
            list.Add(New Blazor.Chat.BlazorChatMessage(role, text, files?.ToList()))
            Render()
            If role <> ChatRole.User Then Return
            Dim client = ResolveClient()
            If client Is Nothing Then Return
            Dim answer As New Blazor.Chat.BlazorChatMessage(ChatRole.Assistant, "", Nothing) With {.Typing = True}
            list.Add(answer)
            Render()
            cancel = New CancellationTokenSource()
            Try
                Dim history = list.Where(Function(m) m IsNot answer).Select(AddressOf ToChatMessage).ToList()
                Dim response = Await client.GetResponseAsync(history, Nothing, cancel.Token)
                answer.Content = response.Text
            Catch ex As OperationCanceledException
                list.Remove(answer)
                Render()
                Return
            Catch ex As Exception
                answer.Content = ex.Message
            Finally
                answer.Typing = False
            End Try
            Render()
            RaiseEvent ResponseReceived(Me, New Blazor.Chat.AIChatControlResponseReceivedEventArgs(answer))
        End Function

        Private Function ResolveClient() As IChatClient
            Dim services = AIExtensionsContainerDesktop.Resolve(Me)
            If Not String.IsNullOrEmpty(ChatClientServiceKey) Then
                Dim keyed = TryCast(TryCast(services, IKeyedServiceProvider)?.GetKeyedService(GetType(IChatClient), ChatClientServiceKey), IChatClient)
                If keyed IsNot Nothing Then Return keyed
            End If
            Return TryCast(services.GetService(GetType(IChatClient)), IChatClient)
        End Function

        Private Shared Function ToChatMessage(m As Blazor.Chat.BlazorChatMessage) As ChatMessage
            Dim role = If(m.Role = Blazor.Chat.ChatMessageRole.Assistant, ChatRole.Assistant, If(m.Role = Blazor.Chat.ChatMessageRole.System, ChatRole.System, ChatRole.User))
            Dim msg As New ChatMessage(role, m.Content)
            If m.Files IsNot Nothing Then
                For Each f In m.Files
                    msg.Contents.Add(New DataContent(f.Data, f.Type))
                Next
            End If
            Return msg
        End Function

        Private Sub InputKeyDown(sender As Object, e As KeyEventArgs)
            If e.KeyCode <> Keys.Enter OrElse String.IsNullOrWhiteSpace(TextInputControl.Text) Then Return
            e.SuppressKeyPress = True
            Dim text = TextInputControl.Text
            TextInputControl.Clear()
            Dim ignored = SendMessage(text, ChatRole.User, Nothing)
        End Sub

        ''' <summary>System messages stay hidden; assistant text goes through MarkdownConvert and shows without tags.</summary>
        Private Sub Render()
            If IsDisposed Then Return
            If InvokeRequired Then
                BeginInvoke(New Action(AddressOf Render))
                Return
            End If
            Dim sb As New System.Text.StringBuilder
            For Each m In list
                If m.Role = Blazor.Chat.ChatMessageRole.System Then Continue For
                Dim body = If(m.Content, "")
                If m.Typing Then body = "..."
                If m.Role = Blazor.Chat.ChatMessageRole.Assistant AndAlso body.Length > 0 Then
                    Dim e As New Blazor.Chat.WebView.AIChatControlMarkdownConvertEventArgs(body)
                    RaiseEvent MarkdownConvert(Me, e)
                    ' Here the converted HTML is cut down to plain text for the text box, while
                    ' the real control shows that HTML formatted in its embedded web view.
                    If e.HtmlText IsNot Nothing Then body = Net.WebUtility.HtmlDecode(System.Text.RegularExpressions.Regex.Replace(e.HtmlText.ToString(), "<[^>]*>", ""))
                End If
                sb.AppendLine(If(m.Role = Blazor.Chat.ChatMessageRole.User, "You: ", "Assistant: ") & body).AppendLine()
            Next
            view.Text = sb.ToString()
            view.SelectionStart = view.TextLength
            view.ScrollToCaret()
        End Sub
    End Class

End Namespace
