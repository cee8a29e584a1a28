' Builds the borderless containers that lay out the knowledge editor's panels, and prepares its
' grids. Two shared factories return fill-docked split containers that differ only in panel
' orientation, and a third returns a layout control whose root group shows no borders.
' ConfigureEditors runs the same grid setup over eight grid and view pairs, then sizes buttons.
Imports System.ComponentModel
Imports System.Text.Json
Imports Bratarex.Core
Imports DevExpress.AIIntegration
Imports DevExpress.AIIntegration.Blazor.Chat
Imports DevExpress.AIIntegration.WinForms.Chat
Imports DevExpress.Utils.Layout
Imports DevExpress.XtraBars
Imports DevExpress.XtraBars.Ribbon
Imports DevExpress.XtraCharts
Imports DevExpress.XtraEditors
Imports DevExpress.XtraEditors.TableLayout
Imports DevExpress.XtraGrid
Imports DevExpress.XtraGrid.Views.Grid
Imports DevExpress.XtraLayout
Imports DevExpress.XtraTabbedMdi
Imports DevExpress.XtraTab
Imports DevExpress.XtraTreeList
Imports Bratarex.Core.Ai
Imports Bratarex.Core.Ai.Drillthrough
Imports Bratarex.Core.DropCheck


Partial Public Class KnowledgeEditorForm
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    ''' <summary>
    ''' Returns a split whose Horizontal is False, so Panel1 sits above Panel2; splitterPosition is
    ''' passed through unchanged.
    ''' </summary>
    Private Shared Function CreateContentSplit(splitterPosition As Integer) As SplitContainerControl
        Dim containerControl As New SplitContainerControl() With {
            .Dock = DockStyle.Fill,
            .Margin = Padding.Empty,
            .Padding = New Padding(0, 8, 0, 0),
            .Horizontal = False,
            .SplitterPosition = splitterPosition
        }

        ' Both panels drop their borders so nested content shows no extra frame.
        containerControl.Panel1.BorderStyle = DevExpress.XtraEditors.Controls.BorderStyles.NoBorder
        containerControl.Panel2.BorderStyle = DevExpress.XtraEditors.Controls.BorderStyles.NoBorder
        Return containerControl
    End Function

    ''' <summary>
    ''' Identical to CreateContentSplit except Horizontal is True, which places Panel1 and Panel2
    ''' side by side.
    ''' </summary>
    Private Shared Function CreateVerticalContentSplit(splitterPosition As Integer) As SplitContainerControl
        Dim containerControl As New SplitContainerControl() With {
            .Dock = DockStyle.Fill,
            .Margin = Padding.Empty,
            .Padding = New Padding(0, 8, 0, 0),
            .Horizontal = True,
            .SplitterPosition = splitterPosition
        }

        containerControl.Panel1.BorderStyle = DevExpress.XtraEditors.Controls.BorderStyles.NoBorder
        containerControl.Panel2.BorderStyle = DevExpress.XtraEditors.Controls.BorderStyles.NoBorder
        Return containerControl
    End Function

    Private Shared Function CreateEditorLayout() As LayoutControl
        Dim layoutControl As New LayoutControl() With {
            .Dock = DockStyle.Fill,
            .Margin = Padding.Empty
        }

        ' The root group hides its borders, while EnableIndentsWithoutBorders keeps item indents
        ' so items stay spaced without a visible frame.
        layoutControl.Root = New LayoutControlGroup() With {
            .EnableIndentsWithoutBorders = DevExpress.Utils.DefaultBoolean.True,
            .GroupBordersVisible = False
        }

        Return layoutControl
    End Function

    Private Sub ConfigureEditors()
        ' Each grid is passed with its own view, and ApplyButtonSizing runs only after all eight.
        ConfigureGrid(_joinRulesGrid, _joinRulesView)
        ConfigureGrid(_exampleReportsGrid, _exampleReportsView)
        ConfigureGrid(_successfulQueriesGrid, _successfulQueriesView)
        ConfigureGrid(_repairLessonsGrid, _repairLessonsView)
        ConfigureGrid(_learningCandidatesGrid, _learningCandidatesView)
        ConfigureGrid(_learningHistoryGrid, _learningHistoryView)
        ConfigureGrid(_memoriesGrid, _memoriesView)
        ConfigureGrid(_schemaVocabularyGrid, _schemaVocabularyView)
        ApplyButtonSizing()
    End Sub

End Class
