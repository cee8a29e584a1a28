' Prepares the scheduler wizard when its form loads and scales its fonts to the display height
' scale. For an existing job, Prep runs directly. For a new job, a SchedulerExecution is created
' with the selected view before Prep, and the report's data warehouse settings are copied onto it
' after Prep. Navigation buttons and wizard pages then get scaled fonts. Helpers strip a
' connection marker from dynamic parameter queries and caption the parameter grid columns.
Option Compare Text

Imports DevExpress.XtraEditors
Imports DevExpress.XtraGrid.Views.Grid

Partial Public Class SchedulerWizard
    Inherits DevExpress.XtraEditors.XtraForm

    ''' <summary>
    ''' Returns the connection named by the query's marker and writes the marker-free query back
    ''' through the ByRef argument. With no marker, or if resolving throws, it returns the default
    ''' connection and logs a warning.
    ''' </summary>
    Private Function ResolveDynamicQueryConnection(defaultConnection As ConnectionSchema, ByRef dynamicQuery As String) As ConnectionSchema
        Dim markerInfo = QueryConnectionMarkerResolver.Parse(dynamicQuery)
        dynamicQuery = markerInfo.Query

        If Not markerInfo.HasConnectionProfile Then Return defaultConnection

        Try
            Return QueryConnectionMarkerResolver.ResolveConnection(defaultConnection, markerInfo, "Dynamic Query")
        Catch ex As Exception
            ' Report may be Nothing here, so the log entry falls back to an empty view name.
            Dim reportName As String = If(Report IsNot Nothing, Report.ViewName, "")
            GlobalVars.WriteLog(GlobalVars.ProcessID, reportName, "Dynamic Query connection marker could not be resolved; using the current view connection. " & ex.Message, False, "ResolveDynamicQueryConnection", "Warning", 28894, defaultConnection, Nothing)
            Return defaultConnection
        End Try
    End Function

    Private Shared Sub ApplyDynamicParameterColumnCaptions(view As GridView, query As String, values As DataTable)
        If view Is Nothing OrElse values Is Nothing OrElse values.Columns.Count = 0 Then Return

        ' Columns are regenerated from the bound data first, so the captions below are set on the
        ' current columns.
        view.PopulateColumns()

        If view.Columns.Count > 0 Then
            view.Columns(0).Caption = DynamicParameterQueryMetadata.GetColumnCaption(query, values, 0, "Value")
        End If

        ' The second caption is set only when both the grid and the table have a second column;
        ' any further columns keep their default captions.
        If view.Columns.Count > 1 AndAlso values.Columns.Count > 1 Then
            view.Columns(1).Caption = DynamicParameterQueryMetadata.GetColumnCaption(query, values, 1, "Description")
        End If
    End Sub

    Private Sub SchedulerWizard_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        If EditJob = True Then
            Prep()
        Else
            ASJob = New SchedulerExecution
            ' The view is assigned before Prep runs, and the warehouse fields are copied only
            ' after it.
            ASJob.View = SchedulerVariables.SelectedASView.View
            Prep()
            ASJob.DataWarehouseDetails = Report.DataWarehouseDetails
            ASJob.DataWarehouseDetailsAppend = Report.DataWarehouseDetailsAppend
            ASJob.DataWarehouseDetailsConnection = Report.DataWarehouseDetailsConnection
            ASJob.DataWarehouseDetailsTable = Report.DataWarehouseDetailsTable
            ASJob.DataWarehouseSummary = Report.DataWarehouseSummary
            ASJob.DataWarehouseSummaryAppend = Report.DataWarehouseSummaryAppend
            ASJob.DataWarehouseSummaryConnection = Report.DataWarehouseSummaryConnection
            ASJob.DataWarehouseSummaryTable = Report.DataWarehouseSummaryTable
        End If

        ApplyWizardNavigationButtonStyling()
        ApplyPromptFontScaling()
    End Sub

    ''' <summary>
    ''' The delta is tiered by height scale. At 1.5 it is +0.5, or +1.0 when large; at 2.0 it is
    ''' +1.5, or +2.0. Below 1.25 the form's own Font object is returned.
    ''' </summary>
    Private Function GetScaledParameterFont(Optional large As Boolean = False) As Font
        Dim sizeDelta As Single

        If GlobalVars.heightscale >= 1.75 Then
            sizeDelta = If(large, 2.0F, 1.5F)
        ElseIf GlobalVars.heightscale >= 1.25 Then
            sizeDelta = If(large, 1.0F, 0.5F)
        Else
            sizeDelta = 0.0F
        End If

        If sizeDelta = 0.0F Then Return Me.Font
        Return New Font(Me.Font.FontFamily, Me.Font.Size + sizeDelta, Me.Font.Style)
    End Function

    Private Sub ApplyParameterEditorFont(editor As BaseEdit, Optional large As Boolean = False)
        Dim parameterFont As Font = GetScaledParameterFont(large)
        ' UseFont must be enabled, or DevExpress ignores the appearance font.
        editor.Properties.Appearance.Options.UseFont = True
        editor.Properties.Appearance.Font = parameterFont
    End Sub

    Private Sub ApplyWizardNavigationButtonStyling()
        Dim navigationFont As Font = GetScaledParameterFont()

        ' Only direct children of WizardControl1 are checked, and every matching button shares one
        ' Font instance.
        For Each control As Control In WizardControl1.Controls
            If TypeOf control Is DevExpress.XtraEditors.SimpleButton Then
                Dim navigationButton = DirectCast(control, DevExpress.XtraEditors.SimpleButton)
                navigationButton.Appearance.Options.UseFont = True
                navigationButton.Appearance.Font = navigationFont
            End If
        Next
    End Sub

    Private Sub ApplyPromptFontScaling()
        Dim pageFontSizeDelta As Integer = GlobalVars.GetFontSizeDelta(GlobalVars.heightscale, True)

        ' Page titles and page bodies receive the same size delta relative to their base font.
        WizardControl1.Appearance.PageTitle.FontSizeDelta = pageFontSizeDelta
        WizardControl1.Appearance.PageTitle.Options.UseFont = True
        WizardControl1.Appearance.Page.FontSizeDelta = pageFontSizeDelta
        WizardControl1.Appearance.Page.Options.UseFont = True
    End Sub

End Class
