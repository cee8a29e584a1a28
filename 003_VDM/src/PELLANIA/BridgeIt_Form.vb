' Declares the designer-side half of a ribbon chat form: its controls, the conversation and
' chat-state fields, the chat-completions endpoint and HTTP clients, plus construction and
' disposal. The constructor builds the controls through InitializeComponent, and Dispose releases
' the designer's component container before the base form.
Imports System.ComponentModel
Imports System.Net.Http
Imports DevExpress.XtraBars.Navigation

Namespace PELLANIA
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class BridgeIt_Form
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' WithEvents lets Handles clauses bind to these controls, and assigning a new instance moves
    ''' those handlers to it.
    ''' </summary>
    Friend WithEvents RibbonControl As DevExpress.XtraBars.Ribbon.RibbonControl
    Friend WithEvents RibbonStatusBar As DevExpress.XtraBars.Ribbon.RibbonStatusBar
    Friend WithEvents BarButtonItem1 As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BarStaticItemTokens As DevExpress.XtraBars.BarStaticItem
    Friend WithEvents SvgImageCollection1 As DevExpress.Utils.SvgImageCollection
    Friend WithEvents PanelControl2 As DevExpress.XtraEditors.PanelControl
    Friend WithEvents AccordionChatHistory As DevExpress.XtraBars.Navigation.AccordionControl
    Friend WithEvents AccordionControlElement1 As DevExpress.XtraBars.Navigation.AccordionControlElement
    Friend WithEvents BtnNewChat As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents CmbDisposition As DevExpress.XtraEditors.ComboBoxEdit
    Friend WithEvents SplitContainerControl1 As DevExpress.XtraEditors.SplitContainerControl
    Friend WithEvents PanelChat As FlowLayoutPanel
    Friend WithEvents PanelTextAndSend As DevExpress.XtraEditors.PanelControl
    Friend WithEvents BtnSendInput As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents TxtUserInput As DevExpress.XtraEditors.MemoEdit
    Friend WithEvents BtnListen As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents BtnStopListening As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents BtnRegenerateResponse As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents LoadingPanel As DevExpress.XtraEditors.PanelControl

    ''' <summary>
    ''' BindingList raises ListChanged on each add or remove, so any control bound to it can refresh
    ''' itself.
    ''' </summary>
    Dim BridgeIt_Chat As BindingList(Of BriItm) = New BindingList(Of BriItm)
    Private CategoryAndFunctionTableNames As DataTable

    ''' <summary>
    ''' The setting is read once when the form is constructed, so a later change to it does not
    ''' reach an open form.
    ''' </summary>
    Dim MyApiKey As String = My.Settings.Bridgit_APIKey

    ''' <summary>
    ''' Shared, so it is built once per type from the base URL; the base must end in a slash,
    ''' because "api/" gives "api/v1/chat/completions" while "api" gives "apiv1/chat/completions".
    ''' </summary>
    Private Shared ReadOnly ENDPOINT As String = GlobalVars.VDMSettings.Bridgit_ApiBaseUrl & "v1/chat/completions"
    Private NewItem As AccordionControlElement
    Private EnableLiveListening As Boolean
    Private CurrentChatHistoryFromTblBridgit As List(Of Dictionary(Of String, String)) = New List(Of Dictionary(Of String, String))
    Private LatestCustomChatTitle As String
    Private FollowUpNeeded As Boolean = False
    Private ChatTitleYet As Boolean = False
    Private CurrentAIDiposition As BridgitDisposition
    Private IsPlaying As Boolean


    Private IsListening As Boolean
    Private LatestConversationText As String = Nothing

    Dim OurHttpClient As HttpClient
    Private ReadOnly _httpClient As New HttpClient()

    Public Sub New()
        InitializeComponent()
    End Sub

    <DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Only on an explicit Dispose call (disposing True) are the designer-owned components
        ' released.
        If disposing AndAlso components IsNot Nothing Then components.Dispose()
        MyBase.Dispose(disposing)
    End Sub

End Class
End Namespace
