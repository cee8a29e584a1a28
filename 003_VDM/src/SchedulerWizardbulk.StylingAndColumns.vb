' Applies scaled fonts to the wizard's navigation buttons and page text, and lists SourceTable's
' column names as a collection.
Imports DevExpress.Utils
Imports DevExpress.XtraEditors
Imports DevExpress.XtraEditors.Repository
Imports DevExpress.XtraWizard

Partial Public Class SchedulerWizardbulk
    Inherits DevExpress.XtraEditors.XtraForm

    Private Sub ApplyWizardNavigationButtonStyling()
        Dim navFont As Font = GetScaledParameterFont(False)

        ' Only direct children of the wizard are scanned, so buttons nested inside pages or panels
        ' keep their fonts.
        For Each ctrl As Control In WizardControl1.Controls
            If TypeOf ctrl Is SimpleButton Then
                Dim navButton As SimpleButton = DirectCast(ctrl, SimpleButton)
                ' Without UseFont set, DevExpress ignores the assigned font and keeps the default
                ' appearance.
                navButton.Appearance.Options.UseFont = True
                navButton.Appearance.Font = navFont
            End If
        Next
    End Sub

    Private Sub ApplyPromptFontScaling()
        Dim promptFontDelta As Integer = GlobalVars.GetFontSizeDelta(GlobalVars.heightscale, True)

        ' Title and page body get the same delta, derived from GlobalVars.heightscale, so prompt
        ' text scales uniformly.
        WizardControl1.Appearance.PageTitle.FontSizeDelta = promptFontDelta
        WizardControl1.Appearance.PageTitle.Options.UseFont = True
        WizardControl1.Appearance.Page.FontSizeDelta = promptFontDelta
        WizardControl1.Appearance.Page.Options.UseFont = True
    End Sub


    Private Function ReturnColumns() As ICollection
        Dim Sourcelist As New List(Of String)

        ' Names follow the table's column order, and a table with no columns yields an empty list.
        For Each SourceColumn As DataColumn In SourceTable.Columns
            Sourcelist.Add(SourceColumn.ColumnName)

        Next
        Return Sourcelist
    End Function

End Class
