' Declares the designer-built layout and the state fields of a ribbon form titled "Bridgit AI".
' The layout holds a ribbon with a Save button, a status bar showing a token count, and a left
' panel with a New Chat button above an accordion of chat history entries that carries edit,
' delete and confirm-delete buttons. The chat control is not created by InitializeComponent; it is
' held in aiChat, and both InitializeControlChatIdentity and ApplyBridgitStreamingSetting act on
' it, so they belong after it is assigned. InitializeControlChatIdentity attaches a single binding
' that resolves the chat id lazily from the registered work-context id.
' CanActivateStandaloneContext maps an owner form to a context key and leaves the decision to the
' key-based check.
Imports System.ComponentModel
Imports System.Net.Http
Imports System.Runtime.CompilerServices
Imports System.Threading
Imports DevExpress.AIIntegration.Blazor.Chat
Imports DevExpress.AIIntegration.WinForms.Chat
Imports DevExpress.Utils
Imports DevExpress.XtraBars
Imports DevExpress.XtraBars.Navigation
Imports DevExpress.XtraBars.Ribbon
Imports DevExpress.XtraEditors
Imports Markdig

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class BridgeIt_Form
    Inherits RibbonForm
    Implements IBridgitWorkContextHost, IBridgitViewParameterWorkflowHost

    ''' <summary>
    ''' Owned by this form: InitializeControlChatIdentity disposes the current binding before
    ''' replacing it, so repeated calls leave one binding attached.
    ''' </summary>
    Private _controlChatBinding As BridgitControlChatBinding
    ''' <summary>
    ''' Left Nothing by InitializeComponent. ApplyBridgitStreamingSetting guards against that, but
    ''' InitializeControlChatIdentity passes it to the binding unchecked.
    ''' </summary>
    Private aiChat As AIChatControl

    ''' <summary>
    ''' Reads match property names case-insensitively. Writes omit null properties and indent the
    ''' output.
    ''' </summary>
    Private Shared ReadOnly JsonOpts As New System.Text.Json.JsonSerializerOptions() With {.WriteIndented = True,
      .PropertyNameCaseInsensitive = True,
      .DefaultIgnoreCondition = System.Text.Json.Serialization.JsonIgnoreCondition.WhenWritingNull}
    ''' <summary>
    ''' The pipeline is built once and shared by all instances.
    ''' </summary>
    Private Shared ReadOnly MdPipeline As Markdig.MarkdownPipeline = New Markdig.MarkdownPipelineBuilder().UseAdvancedExtensions().Build()
    Private _designerNewChatStarting As Boolean
    ''' <summary>
    ''' The fallback chat id, used whenever no work-context chat id has been registered.
    ''' </summary>
    Private Const BridgitChatId As String = "Bridgit_Chat"
    Dim ChatHistoryTable As DataTable
    ''' <summary>
    ''' Both endpoint URLs are built by plain string concatenation, so the configured base URL must
    ''' end with a slash, or the path segment runs straight into the last part of the base. Being
    ''' Shared ReadOnly, they are computed once on first use of the class, and later changes to
    ''' Bridgit_ApiBaseUrl are not picked up.
    ''' </summary>
    Private Shared ReadOnly url As String = GlobalVars.VDMSettings.Bridgit_ApiBaseUrl & "v1/chat/completions"
    Private Shared ReadOnly OpenAiResponsesUrl As String = GlobalVars.VDMSettings.Bridgit_ApiBaseUrl & "v1/responses"
    Private Const MaxChatTitleSourceCharacters As Integer = 2400
    Private Const MaxChatHistoryNameLength As Integer = 64
    Dim RootGroup As AccordionControlElement
    Dim ShiftDown As Boolean
    Dim lastInput As String
    Private CurrentDisp As BridgitDisposition
    Private DeletePressed As Boolean
    Private EditPressed As Boolean
    Private lastResponseId As String
    Private _httpClient As HttpClient
    Private chatHistoryList As List(Of BlazorChatMessage)

    Private _pendingChatName As String
    Private _pendingPrompt As String
    Private _reportBuilderContextOwner As VDMMain
    Private _finishedReportContextOwner As FinishedReportingViewer
    Private _visualizeContextOwner As VisualizeViewer
    Private _finishedReportDesignerContextOwner As FinishedReporting
    Private _visualizeDesignerContextOwner As Visualize
    Private _standaloneAttachmentKey As String
    Private _standaloneAttachmentTask As Task
    Private _floatingHostParent As Control
    Private _currentDockHost As Control
    Private _currentDockOwner As Form
    Private _hostModePanel As PanelControl
    Private _hostModeLabel As LabelControl
    Private _hostModeButton As SimpleButton
    Private _hostModeBarButton As BarButtonItem
    Private _workContextGeneration As Long
    Private _workContextCapture As WorkContextCapture
    Private _pendingWorkContext As PendingWorkContext
    Private _workContextForward As Func(Of String, Task)
    Private _workContextTransition As String
    ''' <summary>
    ''' Read through Volatile.Read inside the binding's chat-id function, so a later write becomes
    ''' visible on the binding's next lookup without a rebuild.
    ''' </summary>
    Private _workContextRegisteredChatId As String
    ''' <summary>
    ''' This is a structure, so its default value can be disposed without effect.
    ''' </summary>
    Private _workContextCancellation As CancellationTokenRegistration
    Private _workContextHistoryName As String
    Private _selectingChatHistoryProgrammatically As Boolean
    Private _workContextSave As WorkContextSave
    Private _workContextOwnerLifetime As BridgitWorkContextOwnerLifetime

    ''' <summary>
    ''' Call this only after aiChat is assigned, because the binding receives it directly. Calling
    ''' it again rebuilds the binding, and for a control context it re-ensures the default chat's
    ''' settings while no work-context id is set.
    ''' </summary>
    Private Sub InitializeControlChatIdentity()
        ' The earlier binding is disposed first so that only one binding is attached to aiChat. On
        ' the first call there is none, and the null-conditional call skips it.
        _controlChatBinding?.Dispose()
        ' The default chat's settings are ensured only for a control context with no registered
        ' work-context chat. In that case the binding below falls back to BridgitChatId.
        If _standaloneContextType = BridgitChatType.Control AndAlso
           String.IsNullOrWhiteSpace(_workContextRegisteredChatId) Then
            EnsureBridgitChatSettings(BridgitChatId)
        End If
        ' The chat id is supplied as a function rather than a value, so the binding sees any later
        ' change to _workContextRegisteredChatId without being rebuilt.
        _controlChatBinding = New BridgitControlChatBinding(aiChat,
                                                            Function()
                                                                ' The field is read fresh on each call. When it is
                                                                ' Nothing, BridgitChatId is used. An empty string is
                                                                ' not Nothing, so it would be returned as is.
                                                                Return If(Volatile.Read(_workContextRegisteredChatId), BridgitChatId)
                                                            End Function)
    End Sub

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' components is only assigned in InitializeComponent, so it can still be Nothing here.
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        ' The base form is always disposed, including on the finalizer path where disposing is
        ' False.
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(BridgeIt_Form))
        Dim AccordionContextButton1 As DevExpress.XtraBars.Navigation.AccordionContextButton = New DevExpress.XtraBars.Navigation.AccordionContextButton()
        Dim AccordionContextButton2 As DevExpress.XtraBars.Navigation.AccordionContextButton = New DevExpress.XtraBars.Navigation.AccordionContextButton()
        Dim AccordionContextButton3 As DevExpress.XtraBars.Navigation.AccordionContextButton = New DevExpress.XtraBars.Navigation.AccordionContextButton()
        Me.RibbonControl = New DevExpress.XtraBars.Ribbon.RibbonControl()
        Me.BarButtonItem1 = New DevExpress.XtraBars.BarButtonItem()
        Me.BarStaticItemTokens = New DevExpress.XtraBars.BarStaticItem()
        Me.RibbonStatusBar = New DevExpress.XtraBars.Ribbon.RibbonStatusBar()
        Me.SvgImageCollection1 = New DevExpress.Utils.SvgImageCollection(Me.components)
        Me.PanelControl2 = New DevExpress.XtraEditors.PanelControl()
        Me.AccordionChatHistory = New DevExpress.XtraBars.Navigation.AccordionControl()
        Me.AccordionControlElement1 = New DevExpress.XtraBars.Navigation.AccordionControlElement()
        Me.BtnNewChat = New DevExpress.XtraEditors.SimpleButton()
        Me.LoadingPanel = New DevExpress.XtraEditors.PanelControl()
        CType(Me.RibbonControl, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.SvgImageCollection1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PanelControl2, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.PanelControl2.SuspendLayout()
        CType(Me.AccordionChatHistory, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.LoadingPanel, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.LoadingPanel.SuspendLayout()
        Me.SuspendLayout()
        '
        'RibbonControl
        '
        Me.RibbonControl.ExpandCollapseItem.Id = 0
        Me.RibbonControl.ItemPanelStyle = DevExpress.XtraBars.Ribbon.RibbonItemPanelStyle.Office2019
        Me.RibbonControl.Items.AddRange(New DevExpress.XtraBars.BarItem() {Me.RibbonControl.ExpandCollapseItem, Me.BarButtonItem1, Me.BarStaticItemTokens})
        Me.RibbonControl.Location = New System.Drawing.Point(0, 0)
        Me.RibbonControl.MaxItemId = 3
        Me.RibbonControl.Name = "RibbonControl"
        Me.RibbonControl.Size = New System.Drawing.Size(1665, 58)
        Me.RibbonControl.StatusBar = Me.RibbonStatusBar
        '
        'BarButtonItem1
        '
        Me.BarButtonItem1.Caption = "Save"
        Me.BarButtonItem1.Id = 1
        Me.BarButtonItem1.Name = "BarButtonItem1"
        '
        'BarStaticItemTokens
        '
        Me.BarStaticItemTokens.Caption = "Tokens: 0"
        Me.BarStaticItemTokens.Id = 2
        Me.BarStaticItemTokens.Name = "BarStaticItemTokens"
        '
        'RibbonStatusBar
        '
        Me.RibbonStatusBar.ItemLinks.Add(Me.BarStaticItemTokens)
        Me.RibbonStatusBar.Location = New System.Drawing.Point(0, 906)
        Me.RibbonStatusBar.Name = "RibbonStatusBar"
        Me.RibbonStatusBar.Ribbon = Me.RibbonControl
        Me.RibbonStatusBar.Size = New System.Drawing.Size(1665, 24)
        '
        'SvgImageCollection1
        '
        Me.SvgImageCollection1.Add("Electronics_Microphone", CType(resources.GetObject("SvgImageCollection1.Electronics_Microphone"), DevExpress.Utils.Svg.SvgImage))
        Me.SvgImageCollection1.Add("Electronics_Microphone_red", CType(resources.GetObject("SvgImageCollection1.Electronics_Microphone_red"), DevExpress.Utils.Svg.SvgImage))
        '
        'PanelControl2
        '
        Me.PanelControl2.Controls.Add(Me.AccordionChatHistory)
        Me.PanelControl2.Controls.Add(Me.BtnNewChat)
        Me.PanelControl2.Dock = System.Windows.Forms.DockStyle.Left
        Me.PanelControl2.Location = New System.Drawing.Point(2, 2)
        Me.PanelControl2.Name = "PanelControl2"
        Me.PanelControl2.Size = New System.Drawing.Size(316, 844)
        Me.PanelControl2.TabIndex = 19
        '
        'AccordionChatHistory
        '
        Me.AccordionChatHistory.AllowHtmlText = False
        Me.AccordionChatHistory.AllowItemSelection = True
        Me.AccordionChatHistory.Dock = System.Windows.Forms.DockStyle.Fill
        Me.AccordionChatHistory.Elements.AddRange(New DevExpress.XtraBars.Navigation.AccordionControlElement() {Me.AccordionControlElement1})
        Me.AccordionChatHistory.ExpandElementMode = DevExpress.XtraBars.Navigation.ExpandElementMode.Multiple
        AccordionContextButton1.AlignmentOptions.Panel = DevExpress.Utils.ContextItemPanel.Center
        AccordionContextButton1.AlignmentOptions.Position = DevExpress.Utils.ContextItemPosition.Far
        AccordionContextButton1.AnchorAlignment = DevExpress.Utils.AnchorAlignment.Far
        AccordionContextButton1.Id = New System.Guid("5f73885e-286f-42f8-a7a7-59420543cc66")
        AccordionContextButton1.ImageOptionsCollection.ItemNormal.SvgImage = CType(resources.GetObject("resource.SvgImage"), DevExpress.Utils.Svg.SvgImage)
        AccordionContextButton1.ImageOptionsCollection.ItemNormal.SvgImageSize = New System.Drawing.Size(20, 20)
        AccordionContextButton1.Name = "BtnAccordionEdit"
        AccordionContextButton1.Padding = New System.Windows.Forms.Padding(0, 0, 10, 0)
        AccordionContextButton2.AlignmentOptions.Panel = DevExpress.Utils.ContextItemPanel.Center
        AccordionContextButton2.AlignmentOptions.Position = DevExpress.Utils.ContextItemPosition.Far
        AccordionContextButton2.Id = New System.Guid("153690b9-0db8-48b1-88e0-e44cff0d24fd")
        AccordionContextButton2.ImageOptionsCollection.ItemNormal.SvgImage = CType(resources.GetObject("resource.SvgImage1"), DevExpress.Utils.Svg.SvgImage)
        AccordionContextButton2.ImageOptionsCollection.ItemNormal.SvgImageSize = New System.Drawing.Size(20, 20)
        AccordionContextButton2.Name = "BtnAccordionDelete"
        AccordionContextButton3.AlignmentOptions.Panel = DevExpress.Utils.ContextItemPanel.Center
        AccordionContextButton3.AlignmentOptions.Position = DevExpress.Utils.ContextItemPosition.Far
        AccordionContextButton3.Id = New System.Guid("b12e24ea-ede9-4990-8f6c-eae3e47fdf5f")
        AccordionContextButton3.ImageOptionsCollection.ItemNormal.SvgImage = CType(resources.GetObject("resource.SvgImage2"), DevExpress.Utils.Svg.SvgImage)
        AccordionContextButton3.ImageOptionsCollection.ItemNormal.SvgImageSize = New System.Drawing.Size(20, 20)
        AccordionContextButton3.Name = "BtnAccordionConfirmDelete"
        AccordionContextButton3.Padding = New System.Windows.Forms.Padding(10, 0, 0, 0)
        AccordionContextButton3.Visibility = DevExpress.Utils.ContextItemVisibility.Visible
        Me.AccordionChatHistory.GroupContextButtons.Add(AccordionContextButton1)
        Me.AccordionChatHistory.GroupContextButtons.Add(AccordionContextButton2)
        Me.AccordionChatHistory.GroupContextButtons.Add(AccordionContextButton3)
        Me.AccordionChatHistory.Location = New System.Drawing.Point(2, 50)
        Me.AccordionChatHistory.Name = "AccordionChatHistory"
        Me.AccordionChatHistory.OptionsFooter.ActiveGroupDisplayMode = DevExpress.XtraBars.Navigation.ActiveGroupDisplayMode.Never
        Me.AccordionChatHistory.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.AccordionChatHistory.ShowFilterControl = DevExpress.XtraBars.Navigation.ShowFilterControl.Never
        Me.AccordionChatHistory.Size = New System.Drawing.Size(312, 792)
        Me.AccordionChatHistory.TabIndex = 12
        '
        'AccordionControlElement1
        '
        Me.AccordionControlElement1.Expanded = True
        Me.AccordionControlElement1.HeaderVisible = False
        Me.AccordionControlElement1.Name = "AccordionControlElement1"
        Me.AccordionControlElement1.Text = "History"
        '
        'BtnNewChat
        '
        Me.BtnNewChat.Appearance.Options.UseTextOptions = True
        Me.BtnNewChat.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Near
        Me.BtnNewChat.Dock = System.Windows.Forms.DockStyle.Top
        Me.BtnNewChat.ImageOptions.Location = DevExpress.XtraEditors.ImageLocation.MiddleLeft
        Me.BtnNewChat.ImageOptions.SvgImage = CType(resources.GetObject("BtnNewChat.ImageOptions.SvgImage"), DevExpress.Utils.Svg.SvgImage)
        Me.BtnNewChat.ImageOptions.SvgImageSize = New System.Drawing.Size(25, 25)
        Me.BtnNewChat.Location = New System.Drawing.Point(2, 2)
        Me.BtnNewChat.Name = "BtnNewChat"
        Me.BtnNewChat.Size = New System.Drawing.Size(312, 48)
        Me.BtnNewChat.TabIndex = 20
        Me.BtnNewChat.Text = "     New Chat"
        '
        'LoadingPanel
        '
        Me.LoadingPanel.Controls.Add(Me.PanelControl2)
        Me.LoadingPanel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.LoadingPanel.Location = New System.Drawing.Point(0, 58)
        Me.LoadingPanel.Name = "LoadingPanel"
        Me.LoadingPanel.Size = New System.Drawing.Size(1665, 848)
        Me.LoadingPanel.TabIndex = 16
        '
        'BridgeIt_Form
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1665, 930)
        Me.Controls.Add(Me.LoadingPanel)
        Me.Controls.Add(Me.RibbonControl)
        Me.Controls.Add(Me.RibbonStatusBar)
        Me.Name = "BridgeIt_Form"
        Me.Ribbon = Me.RibbonControl
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.StatusBar = Me.RibbonStatusBar
        Me.Text = "Bridgit AI"
        CType(Me.RibbonControl, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.SvgImageCollection1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PanelControl2, System.ComponentModel.ISupportInitialize).EndInit()
        Me.PanelControl2.ResumeLayout(False)
        CType(Me.AccordionChatHistory, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.LoadingPanel, System.ComponentModel.ISupportInitialize).EndInit()
        Me.LoadingPanel.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    ''' <summary>
    ''' Declared WithEvents so that Handles clauses can attach to these controls; each one is
    ''' assigned in InitializeComponent.
    ''' </summary>
    Friend WithEvents RibbonControl As DevExpress.XtraBars.Ribbon.RibbonControl
    Friend WithEvents RibbonStatusBar As DevExpress.XtraBars.Ribbon.RibbonStatusBar
    ''' <summary>
    ''' Captioned "Save" on the ribbon.
    ''' </summary>
    Friend WithEvents BarButtonItem1 As DevExpress.XtraBars.BarButtonItem
    ''' <summary>
    ''' Linked into RibbonStatusBar, starting with the caption "Tokens: 0".
    ''' </summary>
    Friend WithEvents BarStaticItemTokens As DevExpress.XtraBars.BarStaticItem
    Friend WithEvents SvgImageCollection1 As DevExpress.Utils.SvgImageCollection
    Friend WithEvents PanelControl2 As DevExpress.XtraEditors.PanelControl
    ''' <summary>
    ''' Item selection is enabled, and the filter box and footer group display are turned off. The
    ''' edit, delete and confirm-delete context buttons are attached as group context buttons rather
    ''' than item buttons.
    ''' </summary>
    Friend WithEvents AccordionChatHistory As DevExpress.XtraBars.Navigation.AccordionControl
    ''' <summary>
    ''' The single group is expanded with its header hidden, so its items appear as a flat list
    ''' under the New Chat button.
    ''' </summary>
    Friend WithEvents AccordionControlElement1 As DevExpress.XtraBars.Navigation.AccordionControlElement
    Friend WithEvents BtnNewChat As DevExpress.XtraEditors.SimpleButton
    ''' <summary>
    ''' Fills the client area below the ribbon, and PanelControl2 is docked left inside it.
    ''' </summary>
    Friend WithEvents LoadingPanel As DevExpress.XtraEditors.PanelControl

    ''' <summary>
    ''' The optional arguments pass through unchanged. showBusyMessage defaults to True, so callers
    ''' get the key check's message unless they pass False.
    ''' </summary>
    Friend Function CanActivateStandaloneContext(contextType As BridgitChatType,
                                                 owner As Form,
                                                 Optional showBusyMessage As Boolean = True,
                                                 Optional routingSourceChatId As String = Nothing,
                                                 Optional routingRequestText As String = Nothing) As Boolean
        ' Only the owner matching one of these five types yields a value. The others, or all five
        ' when owner is Nothing, are passed as Nothing.
        Dim nextContextKey As String = BuildStandaloneContextKey(contextType,
                                                                 TryCast(owner, VDMMain),
                                                                 TryCast(owner, FinishedReportingViewer),
                                                                 TryCast(owner, VisualizeViewer),
                                                                 TryCast(owner, FinishedReporting),
                                                                 TryCast(owner, Visualize))
        ' The decision and any busy message come from the key-based check. This overload only maps
        ' the owner form to a key.
        Return CanActivateStandaloneContextKey(nextContextKey, showBusyMessage, routingSourceChatId, routingRequestText)
    End Function

    ''' <summary>
    ''' Reads Bridgit_Streaming at call time, so calling this again after that setting changes
    ''' updates a chat control that already exists.
    ''' </summary>
    Public Sub ApplyBridgitStreamingSetting()
        ' Nothing happens before aiChat exists, so this must run again once the chat control is
        ' created.
        If aiChat IsNot Nothing Then
            ' The setting is mapped explicitly so that False becomes DefaultBoolean.False instead
            ' of Default.
            aiChat.UseStreaming = If(GlobalVars.VDMSettings.Bridgit_Streaming, DefaultBoolean.True, DefaultBoolean.False)
        End If
    End Sub

End Class
