' Holds two members of the main form: an asynchronous heartbeat that probes one connection,
' reopens it when the probe reports it alive and logs the outcome, and a one-click routine that
' gets a native Visualize or Finished Report Designer ready for a chat request. Both work through
' shared state on GlobalVars.AppConnections: the heartbeat sets InThread while it runs, and the
' designer routine waits on SearchInProgress and the Search button. After each step that can yield
' or change the form, the designer routine checks the cancellation token and the caller's
' isSourceViewCurrent callback, so a stale request ends in OperationCanceledException rather than
' acting on a different view. Option Compare Text makes string comparisons here, such as matching
' connection names, case-insensitive.
Option Compare Text

Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Web.WebView2.WinForms
Imports DevExpress.AIIntegration
Imports DevExpress.Utils
Imports DevExpress.XtraEditors
Imports DevExpress.XtraGrid.Columns
Imports DevExpress.XtraGrid.Views.Base
Imports DevExpress.XtraGrid.Views.Grid
Imports DevExpress.XtraLayout
Imports DevExpress.XtraPivotGrid
Imports DevExpress.Web
Imports System.Drawing
Imports System.Drawing.Printing
Imports DevExpress.Printing
Imports DevExpress.XtraBars.Ribbon
Imports System.IO
Imports System.Text.Json
Imports System.Text.Json.Nodes
Imports System.ComponentModel
Imports TypeConverter = System.ComponentModel.TypeConverter
Imports System.Runtime.CompilerServices
Imports System.Runtime.InteropServices
Imports System.Threading
Imports System.Windows.Forms
Imports DevExpress.DashboardCommon
Imports Microsoft.Extensions.AI
Imports DevExpress.XtraReports.UI
Imports DevExpress.XtraBars
Imports DevExpress.XtraTreeList.Nodes
Imports DevExpress.Diagram.Core
Imports DevExpress.CodeParser
Imports DevExpress.DataProcessing
Imports DevExpress.Charts.Native
Imports DevExpress.Utils.Extensions
Imports Microsoft.Data.SqlClient
Imports Newtonsoft.Json
Imports Microsoft.VisualBasic.Devices


Partial Public Class VDMMain
    Inherits RibbonForm
    Implements IAdvancedQueryAutocompleteHost

    ''' <summary>
    ''' Async Sub, so callers cannot await it; they can observe its progress only through InThread
    ''' and ConnectionsInHeartbeat, and the Catch block clears both for this connection.
    ''' </summary>
    Private Async Sub HeartBeatCheck(_Con As ConnectionSchema)
        Try
            GlobalVars.AppConnections.InThread = True
            ' When SecondaryInUseCheck returns True, no probe runs and this method leaves the
            ' connection in ConnectionsInHeartbeat.
            If Me.SecondaryInUseCheck(_Con) = False Then
                'Run HeartBeat
                Dim _alive As Boolean
                _alive = Await GetHeartBeatAsync(_Con)
                ' A True result leads to a reopen; a False result only writes an optional log
                ' entry and removes the connection from the heartbeat set.
                If _alive Then
                    'Re-create the connection.
                    GlobalVars.AppConnections.ConnectionsInHeartbeat.Remove(_Con)
                    Dim _success As Boolean = Await ReopenConnectionAsync(_Con)
                    If _success Then
                        WriteLog(ProcessID, RunInfo.View.ViewName, "Heartbeat successfully re-opened the connection: " & _Con.ConnectionName, Type:="Warning", ID:=12598, Connection:=_Con)
                        ' Calling SetConnection with the already selected name makes the selection
                        ' pick up the connection state left by the reopen attempt, whether it
                        ' succeeded or failed.
                        If _Con.ConnectionName = GlobalVars.AppConnections.SelectedConnection Then
                            GlobalVars.AppConnections.SetConnection(GlobalVars.AppConnections.SelectedConnection)
                        End If
                    Else
                        WriteLog(ProcessID, RunInfo.View.ViewName, "Heartbeat failed to re-open the connection: " & _Con.ConnectionName, Type:="Warning", ID:=12599, Connection:=_Con)
                        If _Con.ConnectionName = GlobalVars.AppConnections.SelectedConnection Then
                            GlobalVars.AppConnections.SetConnection(GlobalVars.AppConnections.SelectedConnection)
                        End If

                        ' When the failed reopen leaves no connections, single-database mode
                        ' empties the three file and field trees, while multi-database mode leaves
                        ' them untouched.
                        If GlobalVars.AppConnections.Connections.Count = 0 Then
                            WriteLog(ProcessID, RunInfo.View.ViewName, "No active connections remaining.", Type:="Info", ID:=13654, Connection:=_Con)
                            If GlobalVars.VDMSettings.MultipleDatabase Then
                            Else
                                tvFiles.Nodes.Clear()
                                tvAdvQueryFiles.Nodes.Clear()
                                tvAdvQueryFields.Nodes.Clear()
                            End If
                        End If

                    End If
                Else
                    If GlobalVars.VDMSettings.WriteHeartBeat Then
                        WriteLog(ProcessID, RunInfo.View.ViewName, "Heartbeat Finished - Connection: " & _Con.ConnectionName, Type:="Info", ID:=3158, Connection:=_Con)
                    Else
                    End If

                    GlobalVars.AppConnections.ConnectionsInHeartbeat.Remove(_Con)
                End If
            End If
            ' Runs after every completed check, including skipped ones, but not after a caught
            ' exception, which clears InThread itself.
            ResetTVFilesImages()
            GlobalVars.AppConnections.InThread = False

        Catch ex As Exception
            ' Takes the connection out of the heartbeat set and clears InThread even when the
            ' probe or reopen throws; tree images are not reset on this path.
            GlobalVars.AppConnections.ConnectionsInHeartbeat.Remove(_Con)
            WriteLog(ProcessID, RunInfo.View.ViewName, "Error running Heartbeat. " & ex.Message, Type:="Error", ID:=3159, Connection:=_Con)
            GlobalVars.AppConnections.InThread = False
        End Try


    End Sub

#Region "Bridgit Designer One-Click Contract"

    ''' <summary>
    ''' On success the result carries the designer form as Owner and, if the view had to be saved
    ''' first, a notice; otherwise it carries only a message explaining why nothing opened.
    ''' Cancellation or a change of source view throws OperationCanceledException instead of
    ''' returning.
    ''' </summary>
    Private Async Function OpenDesignerAsync(kind As BridgitChatType,
                                             evidenceJson As String,
                                             cancellationToken As Threading.CancellationToken,
                                             isSourceViewCurrent As Func(Of Boolean)) As Task(Of BridgitWorkContextOpenResult)
        cancellationToken.ThrowIfCancellationRequested()

        ' Only the two designer kinds are accepted; any other chat type is rejected before any
        ' work starts.
        If kind <> BridgitChatType.FRDesigner AndAlso kind <> BridgitChatType.VizDesigner Then
            Throw New ArgumentOutOfRangeException(NameOf(kind))
        End If

        Dim designerName = If(kind = BridgitChatType.VizDesigner, "Visualize Designer", "Finished Report Designer")
        If Not isSourceViewCurrent() Then
            Throw New OperationCanceledException("The source view changed before the Designer was opened.", cancellationToken)
        End If

        ' A search already running returns at once with a message; the wait loop further down is
        ' used only for a search started by opening the designer.
        If GlobalVars.AppConnections.SearchInProgress OrElse Not (btnSearch.Enabled) Then
            Return New BridgitWorkContextOpenResult() With {.Message = $"VDM is still running the view. Let it finish, then ask me to continue in {designerName} again."}
        End If

        Dim savedViewFileName As String = Nothing
        ' Saves first when the view has no file on disk; a non-Nothing return from
        ' SaveBridgitViewBeforeDesigner is the error text. savedViewFileName stays Nothing for an
        ' already saved view, which leaves out the save notice in the final result.
        If String.IsNullOrWhiteSpace(GlobalVars.CQVFileName) OrElse Not IO.File.Exists(GlobalVars.CQVFileName) Then
            Dim saveError = SaveBridgitViewBeforeDesigner(evidenceJson)
            If saveError IsNot Nothing Then
                Return New BridgitWorkContextOpenResult() With {.Message = saveError}
            End If
            savedViewFileName = IO.Path.GetFileName(GlobalVars.CQVFileName)

            cancellationToken.ThrowIfCancellationRequested()
            If Not isSourceViewCurrent() Then
                Throw New OperationCanceledException("The source view changed while saving.", cancellationToken)
            End If
        End If

        ' Reuses a designer that is already ready; otherwise it opens the native one and looks
        ' again, because opening can start a search instead of producing a ready designer.
        Dim designer = FindReadyBridgitDesigner(kind)
        If designer Is Nothing Then
            OpenBridgitNativeDesigner(kind)
            cancellationToken.ThrowIfCancellationRequested()
            If Not isSourceViewCurrent() Then
                Throw New OperationCanceledException("The source view changed while opening the Designer.", cancellationToken)
            End If
            designer = FindReadyBridgitDesigner(kind)
            ' Polls every 100 ms for at most two minutes, which is about 1200 polls, and returns a
            ' message if the search is still running at the deadline. Task.Delay with the token
            ' throws a cancellation exception as soon as the token is cancelled.
            If designer Is Nothing AndAlso (GlobalVars.AppConnections.SearchInProgress OrElse Not (btnSearch.Enabled)) Then
                Dim deadline = Date.UtcNow.AddMinutes(2)
                Do While GlobalVars.AppConnections.SearchInProgress OrElse Not (btnSearch.Enabled)
                    cancellationToken.ThrowIfCancellationRequested()
                    If Not isSourceViewCurrent() Then
                        Throw New OperationCanceledException("The source view changed while preparing the Designer.", cancellationToken)
                    End If
                    If Date.UtcNow >= deadline Then
                        Return New BridgitWorkContextOpenResult() With {.Message = "VDM is still preparing the data. I have not started report design. When the view finishes, ask me to continue."}
                    End If
                    Await Threading.Tasks.Task.Delay(100, cancellationToken)
                Loop
                cancellationToken.ThrowIfCancellationRequested()
                If Not isSourceViewCurrent() Then
                    Throw New OperationCanceledException("The source view changed after preparing the data.", cancellationToken)
                End If
                designer = FindReadyBridgitDesigner(kind)
                ' A second open attempt happens only when HasBridgitDesignerData reports data for
                ' this kind once the search has ended.
                If designer Is Nothing AndAlso HasBridgitDesignerData(kind) Then
                    OpenBridgitNativeDesigner(kind)
                    designer = FindReadyBridgitDesigner(kind)
                End If
            End If
        End If

        cancellationToken.ThrowIfCancellationRequested()
        If Not isSourceViewCurrent() Then
            Throw New OperationCanceledException("The source view changed before report design.", cancellationToken)
        End If
        ' Reaching here with no designer means every open attempt failed, so the caller gets
        ' guidance and no Owner.
        If designer Is Nothing Then
            Return New BridgitWorkContextOpenResult() With {.Message = $"The native {designerName} was not opened. Complete VDM's data or save requirements, then ask me to continue. No report design was started."}
        End If

        designer.BringToFront()

        Return New BridgitWorkContextOpenResult() With {
            .Owner = designer,
            .Message = If(savedViewFileName Is Nothing, Nothing, $"Saved the view as {savedViewFileName} in your regular Views folder.")
        }
    End Function

#End Region

End Class
