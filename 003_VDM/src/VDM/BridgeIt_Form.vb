' Sets up a chat window. On load it picks the form icon from the product name and adds one
' accordion item per saved .txt transcript. It then fills the disposition combo with a fixed agent
' entry followed by the names of files in the RedoneChatHistory subfolder, creating that folder if
' it is missing. Two helpers show a DevExpress overlay over the form and close it, passing the
' handle from one to the other. GetChatID reads the ID of the last ChatHistoryTable row and
' returns 0 when that fails.
Option Compare Text

Imports DevExpress.XtraBars.Navigation
Imports DevExpress.XtraSplashScreen
Imports System.IO

Namespace VDM
Partial Public Class BridgeIt_Form
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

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
    ''' Holds the chat rows that GetChatID reads; it needs an Integer column named "ID".
    ''' </summary>
    Private ChatHistoryTable As DataTable
    Private GroupsHolder As AccordionControlElement

    Private Sub BridgeIt_Form_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        '------ACTIVATE THE ICON-----
        If Application.ProductName = "VDM7" Then
            Me.Icon = My.Resources.zaldatro_blue_white_Y37_icon
        ElseIf Application.ProductName = "BetaVDM7" Then
            Me.Icon = My.Resources.zaldatro_blue_white_Y37_icon
        Else
            Me.Icon = My.Resources.VDMv7
        End If
        ' The base directory must already exist, because GetFiles on a missing folder throws. Only
        ' the RedoneChatHistory subfolder is created below.
        Dim chatHistoryDirectory As New DirectoryInfo(Global_Variables.BridgitChatHistoryDirectory)
        Dim chatHistoryFiles As FileInfo() = chatHistoryDirectory.GetFiles("*.txt")
        ' Newest first by full write time, so the most recently saved chat lands at the top of the
        ' group.
        Dim sortedchatHistoryFiles As List(Of FileInfo) = chatHistoryFiles.OrderByDescending(Function(f) f.LastWriteTime).ToList()

        GroupsHolder = AccordionChatHistory.Elements(0)
        If sortedchatHistoryFiles.Count > 0 Then
            For Each fileInfo As FileInfo In sortedchatHistoryFiles

                Dim splitter1 As New AccordionControlElement()
                GroupsHolder.Elements.Add(splitter1)
                splitter1.Style = ElementStyle.Item
                ' The group's context buttons are added in reverse index order, 2, 1, then 0.
                splitter1.ContextButtons.Add(AccordionChatHistory.GroupContextButtons(2))
                splitter1.ContextButtons.Add(AccordionChatHistory.GroupContextButtons(1))
                splitter1.ContextButtons.Add(AccordionChatHistory.GroupContextButtons(0))
                splitter1.Text = System.IO.Path.GetFileNameWithoutExtension(fileInfo.Name)

            Next
        End If
        CmbDisposition.Properties.Items.AddRange({"Code Inspector Agent (Janitor)"})
        CmbDisposition.EditValue = "Code Inspector Agent (Janitor)"

        AddHandler CmbDisposition.Properties.ContextButtons(0).Click, AddressOf Me.OnContextButtonClick1
        AddHandler CmbDisposition.Properties.ContextButtons(1).Click, AddressOf Me.OnContextButtonClick2

        ' The folder is created before GetFiles runs, so the first launch yields an empty list
        ' instead of an exception.
        If Not Directory.Exists(Global_Variables.BridgitChatHistoryDirectory + "\RedoneChatHistory") Then
            Dim dirs As DirectoryInfo = Directory.CreateDirectory(Global_Variables.BridgitChatHistoryDirectory + "\RedoneChatHistory")
        End If
        Dim chatHistoryDirectory2 As New DirectoryInfo(Global_Variables.BridgitChatHistoryDirectory + "\RedoneChatHistory")
        Dim RedoneChatHistoryFiles As FileInfo() = chatHistoryDirectory2.GetFiles("*.txt")

        ' Sorts by calendar day only, so files written on the same day keep the order GetFiles
        ' returned, because LINQ ordering is stable.
        Dim RedoneChatHistoryFiles2 As List(Of FileInfo) = RedoneChatHistoryFiles.OrderByDescending(Function(f) f.LastWriteTime.Date).ToList()

        GroupsHolder = AccordionChatHistory.Elements(0)
        If RedoneChatHistoryFiles2.Count > 0 Then
            For Each fileInfo As FileInfo In RedoneChatHistoryFiles2
                CmbDisposition.Properties.Items.Add(Path.GetFileNameWithoutExtension(fileInfo.Name))
            Next
        End If

        ' The result is converted to Integer with banker's rounding. A panel 333 pixels high gives
        ' 266.4, so the splitter goes to 266.
        SplitContainerControl1.SplitterPosition = LoadingPanel.Height * 0.8
    End Sub
    Private Function LoadingPanelOverlay() As IOverlaySplashScreenHandle
        Dim overlayHandle As IOverlaySplashScreenHandle

        ' The returned handle must reach CloseLoadingPanelOverlay, or the overlay stays over the
        ' form.
        overlayHandle = SplashScreenManager.ShowOverlayForm(Me)

        Return overlayHandle
    End Function
    Private Sub CloseLoadingPanelOverlay(ByVal overlayHandle As IOverlaySplashScreenHandle)
        If overlayHandle IsNot Nothing Then SplashScreenManager.CloseOverlayForm(overlayHandle)
    End Sub

    Private Function GetChatID() As Integer
        Try
            Return ChatHistoryTable.AsEnumerable.Last.Field(Of Integer)("ID")
        Catch ex As Exception
            ' Nothing in an Integer function yields 0, so a null or empty table reads the same as
            ' a real ID of 0.
            Return Nothing
        End Try
    End Function

End Class
End Namespace
