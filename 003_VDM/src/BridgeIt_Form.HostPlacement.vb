' Adds to the form a private enum of host placements, in which Standalone is a second name for
' Floating.
Imports DevExpress.AIIntegration.Blazor.Chat
Imports Microsoft.AspNetCore.Components.Forms
Imports Newtonsoft.Json
Imports System.Windows

Partial Public Class BridgeIt_Form
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm
    Implements IBridgitWorkContextHost
    Implements IBridgitViewParameterWorkflowHost

    Private Enum BridgitHostPlacement
        Floating
        Pinned
        ''' <summary>
        ''' Standalone takes Floating's value 0, so the two compare equal and cannot be told apart.
        ''' </summary>
        Standalone = Floating
    End Enum

End Class
