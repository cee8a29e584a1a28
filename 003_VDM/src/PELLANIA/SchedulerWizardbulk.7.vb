' Lets the user insert placeholder tokens into the message memo, and rebuilds a parameter page's
' editors when the wizard moves forward. Each token button splices a fixed token into txtMsg at
' the caret. On Next from the field-selection page or a parameter page, NextClick clears the
' target page's editor panel and resets its WizardPageInfo counter. It then adds an editor for
' each parameter assigned to that page whose enabling rule holds, and that rule is checked by
' DoCheck. Under Option Compare Text, the "=" and "<>" string tests below ignore case.
Option Compare Text
Imports System.Data.SqlClient
Imports DevExpress.XtraReports.Parameters
Imports DevExpress.XtraWizard
Imports Microsoft.VisualBasic.ApplicationServices


Namespace PELLANIA
Partial Public Class SchedulerWizardbulk
    Inherits DevExpress.XtraEditors.XtraForm

    ''' <summary>
    ''' Supplies the parameter set that NextClick lays out across the wizard pages.
    ''' </summary>
    Private _ViewInfo As ViewInfo
    ''' <summary>
    ''' Receives every placeholder token inserted by the toolbar buttons.
    ''' </summary>
    Private txtMsg As DevExpress.XtraEditors.MemoEdit




    Private Sub BtnFRXLSXFileName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnFRXLSXFileName.ItemClick
        Try
            ' Inserts at the caret; any failure is swallowed and the text stays as it was.
            Me.txtMsg.Text = Me.txtMsg.Text.Insert(Me.txtMsg.SelectionStart, "#ReportFileNameFRX#")
        Catch ex As Exception
        End Try
    End Sub
    Private Sub BtnFRXLSXFilePath_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnFRXLSXFilePath.ItemClick
        Try
            Me.txtMsg.Text = Me.txtMsg.Text.Insert(Me.txtMsg.SelectionStart, "#ReportFullPathFRX#")
        Catch ex As Exception
        End Try
    End Sub
    Private Sub BtnFRXLSXFullPath_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnFRXLSXFullPath.ItemClick
        Try
            Me.txtMsg.Text = Me.txtMsg.Text.Insert(Me.txtMsg.SelectionStart, "#ReportFolderPathFRX#")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub WizardControl1_NextClick(sender As Object, e As WizardCommandButtonClickEventArgs) Handles WizardControl1.NextClick
        If e.Page.Name.StartsWith("wizardPageParameter") Or (e.Page.Name = wzSelectFields.Name) Then
            ClearControlswizardPageParameter()
            ' Parameters go on page PromptPage + 9, so PromptPage 1 lands on page 10.
            Dim prameterlist As List(Of ViewParameter) = ListParameters(Me._ViewInfo.Parameters)
            Dim pagenumber As Integer = 10
            If e.Page.Name <> wzSelectFields.Name Then
                ' The target is the page after the current one: "wizardPageParameter12" gives 12 +
                ' 1 = 13.
                pagenumber = CInt(CDbl(e.Page.Name.Replace("wizardPageParameter", "")) + 1)
            End If

            Dim objpage As WizardPage = GetPage(pagenumber)
            Dim info As WizardPageInfo = GetInfo(objpage)

            ' Resets the counter before any editor is created for this page.
            info.ControlsAdded = 0

            ' Only the first child named "Controlswidth1000", scanning from the end, has its
            ' editors cleared; other children stay.
            For i As Integer = objpage.Controls.Count - 1 To 0 Step -1
                If objpage.Controls.Item(i).Name = "Controlswidth1000" Then
                    Dim cw As Control = objpage.Controls.Item(i)
                    cw.Controls.Clear()
                    Exit For
                End If
            Next


            For idx As Integer = 0 To prameterlist.Count - 1
                Dim Parametercontrol As ViewParameter = prameterlist(idx)
                If Parametercontrol Is Nothing Then
                    ' A missing entry becomes a blank parameter with PromptPage 10, which only
                    ' matches page 19.
                    Parametercontrol = New ViewParameter With {.Name = String.Empty, .PromptPage = 10}

                End If

                If CType(Parametercontrol.PromptPage + 9, Integer) = pagenumber Then
                    ' A dependent parameter is shown only when DoCheck finds its controlling
                    ' value, and its own Enabled flag is not consulted.
                    If Parametercontrol.EnabledByParameter <> "" Then
                        If DoCheck(prameterlist, Parametercontrol.EnabledByParameter, Parametercontrol.ParameterValue) Then
                            CreateSplitterEditor(Parametercontrol, objpage)
                        End If
                    Else
                        If Parametercontrol.Enabled Then
                            CreateSplitterEditor(Parametercontrol, objpage)
                        End If
                    End If

                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Pairs a wizard page with a count of controls added to it; NextClick zeroes the count before
    ''' rebuilding.
    ''' </summary>
    Public Class WizardPageInfo
        Private _ControlsAdded As Integer = 0
        Private _Page As WizardPage
        Public Property Page As WizardPage
            Get
                Return Me._Page
            End Get
            Set(value As WizardPage)
                Me._Page = value
            End Set
        End Property
        Public Property ControlsAdded As Integer
            Get
                Return Me._ControlsAdded
            End Get
            Set(value As Integer)
                Me._ControlsAdded = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Returns True on the first parameter matching both name and value, and False if none does or
    ''' the list is empty.
    ''' </summary>
    Private Function DoCheck(prameterlist As List(Of ViewParameter), EnabledByParameter As String, ParameterValue As String) As Boolean
        DoCheck = False
        For idx As Integer = 0 To prameterlist.Count - 1
            Dim Parametercontrol As ViewParameter = prameterlist(idx)
            ' Example: Name "Region-LOS-", ObjectIdentifier "ID:", Value "ID:North" matches
            ' EnabledByParameter "Region" with ParameterValue "North"; the whole Value is compared
            ' when ObjectIdentifier is empty.
            If Parametercontrol.Name.Replace("-LOS-", "") = EnabledByParameter And If(Parametercontrol.ObjectIdentifier = "", Parametercontrol.Value, Parametercontrol.Value.Replace(Parametercontrol.ObjectIdentifier, "")) = ParameterValue Then
                Return True
            End If
        Next

    End Function

    Private Sub BtnCombinedExportFullName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnCombinedExportFullName.ItemClick
        Try
            ' Same caret insertion as the other token buttons, with errors ignored.
            Me.txtMsg.Text = Me.txtMsg.Text.Insert(Me.txtMsg.SelectionStart, "#CombinedReportFullExportName#")
        Catch ex As Exception
        End Try
    End Sub
    Private Sub BtnCombinedExportFilePath_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnCombinedExportFilePath.ItemClick
        Try
            Me.txtMsg.Text = Me.txtMsg.Text.Insert(Me.txtMsg.SelectionStart, "#CombinedExportingPath#")
        Catch ex As Exception
        End Try
    End Sub
    Private Sub BtnCombinedExportFileName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnCombinedExportFileName.ItemClick
        Try
            Me.txtMsg.Text = Me.txtMsg.Text.Insert(Me.txtMsg.SelectionStart, "#CombinedReportExportName#")
        Catch ex As Exception
        End Try
    End Sub

End Class
End Namespace
