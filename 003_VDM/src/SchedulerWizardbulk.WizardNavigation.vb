' Handles text insertion and page navigation in the bulk scheduler wizard. Each toolbar item
' inserts a fixed placeholder token at the caret of SelectedTXTEdit. NextClick works out the next
' page number, disposes the controls already in that page's ScrollControl and rebuilds them from
' Report.Parameters, using CheckForEnabled for parameters that depend on another parameter's
' value. Option Compare Text makes the = and <> string tests here ignore case, including the name
' and value match in CheckForEnabled.
Option Compare Text

Imports DevExpress.Utils.Frames
Imports DevExpress.XtraEditors.DXErrorProvider
Imports DevExpress.XtraVerticalGrid
Imports DevExpress.XtraWizard
Imports WizardControl = DevExpress.XtraWizard.WizardControl

Partial Public Class SchedulerWizardbulk
    Inherits DevExpress.XtraEditors.XtraForm

    Private Sub BtnFRPDFFullName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnFRPDFFullName.ItemClick
        Try
            ' Inserts at SelectionStart without replacing any selected text: with Text "Out_.pdf"
            ' and the caret at 4, the result is "Out_FR.PDF.FullName.pdf". If SelectedTXTEdit is
            ' Nothing, the exception is swallowed and the click does nothing; the same holds for
            ' every insert handler below.
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "FR.PDF.FullName")
        Catch ex As Exception

        End Try
    End Sub

    Private Sub BtnFRRTFFilePath_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnFRRTFFilePath.ItemClick
        Try
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "FR.RTF.FilePath")
        Catch ex As Exception

        End Try
    End Sub

    Private Sub BtnFRRTFFullName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnFRRTFFullName.ItemClick
        Try
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "FR.RTF.FullName")
        Catch ex As Exception

        End Try
    End Sub

    Private Sub BtnFRRTFFileName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnFRRTFFileName.ItemClick
        Try

            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "FR.RTF.FileName")
        Catch ex As Exception

        End Try
    End Sub

    Private Sub BtnFRTextFileName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnFRTextFileName.ItemClick
        Try
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "FR.Text.FileName")
        Catch ex As Exception

        End Try
    End Sub

    Private Sub BtnFRTextFilePath_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnFRTextFilePath.ItemClick
        Try
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "FR.Text.FilePath")
        Catch ex As Exception

        End Try
    End Sub

    Private Sub BtnFRTextFullName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnFRTextFullName.ItemClick
        Try
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "FR.Text.FullName")
        Catch ex As Exception

        End Try
    End Sub

    Private Sub BtnFRXLSFileName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnFRXLSFileName.ItemClick
        Try
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "FR.XLS.FileName")
        Catch ex As Exception

        End Try
    End Sub

    Private Sub BtnFRXLSFilePath_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnFRXLSFilePath.ItemClick
        Try
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "FR.XLS.FilePath")
        Catch ex As Exception

        End Try
    End Sub

    Private Sub BtnFRXLSFullName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnFRXLSFullName.ItemClick
        Try
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "FR.XLS.FullName")
        Catch ex As Exception

        End Try
    End Sub

    Private Sub BtnFRXLSXFileName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnFRXLSXFileName.ItemClick
        Try
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "FR.XLSX.FileName")
        Catch ex As Exception

        End Try
    End Sub

    Private Sub BtnFRXLSXFilePath_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnFRXLSXFilePath.ItemClick
        Try
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "FR.XLSX.FilePath")
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Despite the handler's name, this inserts the FullName token.
    ''' </summary>
    Private Sub BtnFRXLSXFullPath_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnFRXLSXFullPath.ItemClick
        Try
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "FR.XLSX.FullName")
        Catch ex As Exception

        End Try
    End Sub

    Private Sub WizardControl1_NextClick(sender As Object, e As WizardCommandButtonClickEventArgs) Handles WizardControl1.NextClick
        ' Only pages whose names start with Page lead to a parameter rebuild; clicks on other
        ' pages skip all of the work below.
        If e.Page.Name.StartsWith("Page") Or e.Page.Name = "PageEmailAndAlerts" Then
            UpdateParameterValues()
            Dim SortedParameters As List(Of ViewParameter) = SortParameters(Report.Parameters)
            ' PageEmailAndAlerts always leads to page 10; any other page uses the number in its
            ' name plus one, so Page12 gives NextPage 13. Replace strips every occurrence of Page,
            ' and a remainder that is not a number makes the conversion to Integer throw.
            Dim NextPage As Integer = 10
            If Not e.Page.Name = "PageEmailAndAlerts" Then
                NextPage = e.Page.Name.Replace("Page", "") + 1
            End If
            Dim wpg As DevExpress.XtraWizard.WizardPage = GetWizardPage(NextPage)
            ' Reset the page's count of added controls to 0 before any new parameter controls are
            ' created on it.
            GetWizardPageInfo(wpg).ControlsAdded = 0

            ' Disposing a child removes it from its parent's Controls collection, so both loops
            ' run backwards to keep the indexes valid; Clear then empties whatever is left. Only
            ' the first control named ScrollControl is cleared, and a page without one keeps its
            ' old controls.
            For i As Integer = wpg.Controls.Count - 1 To 0 Step -1
                If wpg.Controls(i).Name = "ScrollControl" Then
                    For d As Integer = wpg.Controls(i).Controls.Count - 1 To 0 Step -1
                        wpg.Controls(i).Controls(d).Dispose()
                    Next
                    wpg.Controls(i).Controls.Clear()
                    Exit For
                End If
            Next

            For iParameter As Integer = 0 To SortedParameters.Count - 1
                Dim parameter As ViewParameter = SortedParameters(iParameter)

                ' A Nothing entry becomes a placeholder with an empty name and PromptPage 10,
                ' which matches only when NextPage is 19.
                If parameter Is Nothing Then
                    parameter = New ViewParameter() With {.Name = String.Empty, .PromptPage = 10}
                End If
                ' PromptPage plus 9 gives the wizard page number. Leaving PageEmailAndAlerts
                ' (NextPage 10) builds the PromptPage 1 parameters, and leaving Page10 (NextPage
                ' 11) builds PromptPage 2.
                If parameter.PromptPage + 9 = NextPage Then
                    ' A parameter gated by another one is built only when CheckForEnabled finds
                    ' that parameter holding this one's ParameterValue; its own Enabled flag is
                    ' not consulted. A parameter with no gate is built only when Enabled is True.
                    If Not parameter.EnabledByParameter = "" Then
                        If CheckForEnabled(SortedParameters, parameter.EnabledByParameter, parameter.ParameterValue) Then
                            CreateParameter(parameter, wpg)
                        End If

                    ElseIf parameter.Enabled Then
                        CreateParameter(parameter, wpg)
                    End If

                End If

            Next

        End If
    End Sub

    ''' <summary>
    ''' Returns True on the first parameter whose name, with every ? removed, equals ParameterName
    ''' and whose Value equals ParameterValue; it returns False for an empty list or no match. When
    ''' DataType is not None and ObjectIdentifier is set, every occurrence of the identifier is
    ''' first stripped from Value: with identifier ' a Value of 'East' compares as East.
    ''' </summary>
    Private Function CheckForEnabled(SortedParameters As List(Of ViewParameter), ParameterName As String, ParameterValue As String) As Boolean
        Dim checkenabled As Boolean
        For iParameter As Integer = 0 To SortedParameters.Count - 1
            Dim parameter As ViewParameter = SortedParameters(iParameter)
            Dim tempparmvalue As String = parameter.Value
            If Not parameter.DataType = "None" AndAlso parameter.ObjectIdentifier <> "" Then
                tempparmvalue = tempparmvalue.Replace(parameter.ObjectIdentifier, "")
            End If

            If parameter.Name.Replace("?", "") = ParameterName And tempparmvalue = ParameterValue Then
                checkenabled = True
                Exit For
            End If


        Next
        Return checkenabled

    End Function

    Private Sub BtnCombinedExportFullName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnCombinedExportFullName.ItemClick
        Try
            ' The three CombinedExport items insert XLSX tokens only, in FullName, FilePath and
            ' FileName forms, by the same caret rule as the other insert handlers.
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "CombinedExport.XLSX.FullName")
        Catch ex As Exception

        End Try
    End Sub

    Private Sub BtnCombinedExportFilePath_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnCombinedExportFilePath.ItemClick
        Try
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "CombinedExport.XLSX.FilePath")
        Catch ex As Exception

        End Try
    End Sub

    Private Sub BtnCombinedExportFileName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnCombinedExportFileName.ItemClick
        Try

            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "CombinedExport.XLSX.FileName")
        Catch ex As Exception

        End Try
    End Sub


    ''' <summary>
    ''' Pairs a wizard page with a count of the controls added to it. NextClick resets the count to
    ''' 0 for the page it rebuilds, and nothing in this class changes it otherwise.
    ''' </summary>
    Public Class WizardPageInfo
        Private m_ControlsAdded As Integer = 0
        Public Property Page As DevExpress.XtraWizard.WizardPage
        Public Property ControlsAdded As Integer
            Get
                Return m_ControlsAdded
            End Get
            Set(value As Integer)
                m_ControlsAdded = value
            End Set
        End Property
    End Class
End Class
