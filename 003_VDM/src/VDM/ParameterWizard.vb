' Collects parameter values for the view held in CurrentReport through a DevExpress wizard, then
' starts the view search. On Finish, CycleThroughControls walks the wizard pages. It passes text
' editors to GetControls and group boxes to GetControlFromGroupBox, which write each parameter's
' Value. SetToDefaultParameters then fills empty values from defaults and rewrites reserved words.
' ErrorParamRequired is cleared before each pass and set by the readers; if it ends true, the
' wizard stays open. Option Compare Text makes literal comparisons such as Type = "Data"
' case-insensitive.
Option Compare Text

Imports System.ComponentModel
Imports System.Linq.Expressions
Imports DevExpress.Export.ReportingExportToWord
Imports DevExpress.Utils.Extensions
Imports DevExpress.XtraEditors
Imports DevExpress.XtraWizard
Imports System.Linq
Imports System.Text.RegularExpressions


Namespace VDM
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class ParameterWizard
    Inherits DevExpress.XtraEditors.XtraForm

    Dim ParameterPageInfoList As New List(Of WizardPageInfo)
    Dim ControlList As New List(Of Control)
    ''' <summary>
    ''' Shared flag between the control readers and FinishClick; it must be reset to False before
    ''' every pass, or an earlier failure would block Finish.
    ''' </summary>
    Dim ErrorParamRequired As Boolean = False
    Dim AddType As Boolean = False
    Public CurrentReport As ViewInfo
    ''' <summary>
    ''' Set True by ApplyParameters only after a full pass finishes without an exception.
    ''' </summary>
    Public ClosedNoParameters As Boolean = False

    Public Sub New()
        InitializeComponent()
    End Sub

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ParameterWizard))
        Me.WizardControl1 = New DevExpress.XtraWizard.WizardControl()
        Me.WelcomeWizardPage1 = New DevExpress.XtraWizard.WelcomeWizardPage()
        Me.CompletionWizardPage1 = New DevExpress.XtraWizard.CompletionWizardPage()
        Me.SVGParametersImageCollection = New DevExpress.Utils.SvgImageCollection(Me.components)
        CType(Me.WizardControl1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.WizardControl1.SuspendLayout()
        CType(Me.SVGParametersImageCollection, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'WizardControl1
        '
        Me.WizardControl1.Controls.Add(Me.WelcomeWizardPage1)
        Me.WizardControl1.Controls.Add(Me.CompletionWizardPage1)
        Me.WizardControl1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.WizardControl1.Name = "WizardControl1"
        Me.WizardControl1.Pages.AddRange(New DevExpress.XtraWizard.BaseWizardPage() {Me.WelcomeWizardPage1, Me.CompletionWizardPage1})
        Me.WizardControl1.Size = New System.Drawing.Size(751, 503)
        Me.WizardControl1.UseAcceptButton = False
        '
        'WelcomeWizardPage1
        '
        Me.WelcomeWizardPage1.IntroductionText = "This wizard will guide you through selecting the parameters for the view."
        Me.WelcomeWizardPage1.Name = "WelcomeWizardPage1"
        Me.WelcomeWizardPage1.Size = New System.Drawing.Size(534, 371)
        '
        'CompletionWizardPage1
        '
        Me.CompletionWizardPage1.FinishText = ""
        Me.CompletionWizardPage1.Name = "CompletionWizardPage1"
        Me.CompletionWizardPage1.Size = New System.Drawing.Size(534, 371)
        '
        'SVGParametersImageCollection
        '
        Me.SVGParametersImageCollection.Add("Wizard", CType(resources.GetObject("SVGParametersImageCollection.Images"), DevExpress.Utils.Svg.SvgImage))
        Me.SVGParametersImageCollection.Add("WizardLarge", CType(resources.GetObject("SVGParametersImageCollection.Images1"), DevExpress.Utils.Svg.SvgImage))
        Me.SVGParametersImageCollection.Add("WizardHdr", CType(resources.GetObject("SVGParametersImageCollection.Images2"), DevExpress.Utils.Svg.SvgImage))
        Me.SVGParametersImageCollection.Add("WizardWat", CType(resources.GetObject("SVGParametersImageCollection.Images3"), DevExpress.Utils.Svg.SvgImage))
        Me.SVGParametersImageCollection.Add("ReportWizard3", CType(resources.GetObject("SVGParametersImageCollection.Images4"), DevExpress.Utils.Svg.SvgImage))
        Me.SVGParametersImageCollection.Add("WizardData2", CType(resources.GetObject("SVGParametersImageCollection.Images5"), DevExpress.Utils.Svg.SvgImage))
        '
        'ParameterWizard
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(751, 503)
        Me.Controls.Add(Me.WizardControl1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.IconOptions.Icon = CType(resources.GetObject("ParameterWizard.IconOptions.Icon"), System.Drawing.Icon)
        Me.IconOptions.ShowIcon = False
        Me.KeyPreview = True
        Me.Name = "ParameterWizard"
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Select Parameters"
        CType(Me.WizardControl1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.WizardControl1.ResumeLayout(False)
        CType(Me.SVGParametersImageCollection, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents WizardControl1 As DevExpress.XtraWizard.WizardControl
    Friend WithEvents WelcomeWizardPage1 As DevExpress.XtraWizard.WelcomeWizardPage
    Friend WithEvents CompletionWizardPage1 As DevExpress.XtraWizard.CompletionWizardPage
    Friend WithEvents SVGParametersImageCollection As DevExpress.Utils.SvgImageCollection


#Region "Wizard Events"
    ''' <summary>
    ''' The two branches clean up different state. After navigating to reports, cancelling marks the
    ''' selection cancelled and closes the main VDMMain form. Otherwise it only clears the MainForm
    ''' loading, thread and search flags plus ClickTrialBalance, then closes this wizard.
    ''' </summary>
    Private Sub ParameterWizard_CancelClick(ByVal sender As System.Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles WizardControl1.CancelClick
        If NavigatedToReports = True Then
            ViewSelectionCancelled = True
            My.Forms.VDMMain.Close()
        Else
            MainForm.MainLoading = False
            MainForm.InThread = False
            MainForm.SearchInProgress = False
            ClickTrialBalance = False
            Me.Close()
        End If
    End Sub

    ''' <summary>
    ''' Reads values back from every page of type WizardPage. Only direct children of each page's
    ''' content control are inspected, so an editor nested in anything other than a GroupControl is
    ''' not read here.
    ''' </summary>
    Private Sub CycleThroughControls()
        For PageIndex As Integer = 0 To WizardControl1.Pages.Count - 1
            If TypeOf WizardControl1.Pages(PageIndex) Is WizardPage Then
                Dim Page As WizardPage = CType(WizardControl1.Pages(PageIndex), WizardPage)
                For Each ctrl As System.Windows.Forms.Control In GetPageContentControl(Page).Controls
                    ' The Select has only Case Else, so every TextEdit or MemoEdit on a page is
                    ' handed to GetControls regardless of its name.
                    If (TypeOf ctrl Is TextEdit) Or (TypeOf ctrl Is MemoEdit) Then
                        Select Case ctrl.Name
                            Case Else
                                GetControls(ctrl)
                        End Select
                    End If
                    If TypeOf ctrl Is GroupControl Then
                        GetControlFromGroupBox(ctrl)
                    End If
                Next
            End If
        Next
    End Sub

    ''' <summary>
    ''' Runs the same read-and-default pass as Finish but never checks ErrorParamRequired. Any
    ''' exception is swallowed, which leaves ClosedNoParameters unchanged.
    ''' </summary>
    Private Sub ApplyParameters()
        Try
            ErrorParamRequired = False
            CycleThroughControls()
            SetToDefaultParameters()
            ClosedNoParameters = True

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Setting e.Cancel keeps the wizard open when a required parameter is empty. Otherwise the
    ''' form closes, a wait form is shown only when NavigatedToReports is set, and SearchVDMView
    ''' runs in both cases.
    ''' </summary>
    Private Sub ParameterWizard_FinishClick(ByVal sender As System.Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles WizardControl1.FinishClick
        Try
            ErrorParamRequired = False
            CycleThroughControls()
            SetToDefaultParameters()
            If ErrorParamRequired Then
                e.Cancel = True
                XtraMessageBox.Show("Please enter a value for every required parameter.", "Required Parameters")
            Else
                Me.Close()
                If NavigatedToReports Then
                    My.Forms.VDMMain.SplashScreenManager1.ShowWaitForm()
                    My.Forms.VDMMain.SplashScreenManager1.SetWaitFormCaption("Loading view...")
                    My.Forms.VDMMain.SplashScreenManager1.SetWaitFormDescription("")
                End If
                My.Forms.VDMMain.SearchVDMView()
            End If

        Catch ex As Exception
            ' Failures from reading controls or from SearchVDMView are reported here rather than
            ' propagated to the caller.
            XtraMessageBox.Show("The view could not be loaded: " & ex.Message, "Select Parameters")
        End Try

    End Sub

#End Region

#Region "Private Functions / Subs"

    Private Sub GetControlFromGroupBox(ByVal grp As Control)
        For p As Integer = 0 To CurrentReport.Parameters.Count - 1
            Dim TempPEI As ViewParameter = CurrentReport.Parameters.Item(p)
            If TempPEI.Name.Replace("@", "") = grp.Name Then
                Dim chklst As ListBoxControl = CType(grp.Controls.Item("MultiValueListBox"), ListBoxControl)
                Dim SeparatedItems As String = ""

                If TempPEI.Type = "Data" Then
                    SeparatedItems = ""
                End If

                ' A fresh list on every pass, so repeated Finish clicks do not accumulate items.
                TempPEI.INTempList = New List(Of String)

                For i As Integer = 0 To chklst.Items.Count - 1
                    Dim SelectedValue As String = ""
                    Dim SplitArray As String()
                    ' Only the text before the first " - " is kept; for example, item "100 -
                    ' Sales" yields "100".
                    SplitArray = Split(chklst.Items(i), " - ")
                    SelectedValue = SplitArray(0)
                    ' The raw code is stored before the doubling below, so INTempList holds
                    ' unescaped values.
                    TempPEI.INTempList.Add(SelectedValue)
                    ' For Special and Numeric, each ObjectIdentifier inside the value is doubled
                    ' before the value is wrapped in ObjectIdentifier. With identifier ' and items
                    ' A and B'C, the result is 'A', 'B''C'.
                    If TempPEI.DataType = "Special" Or TempPEI.DataType = "Numeric" Then SelectedValue = Replace(SelectedValue, TempPEI.ObjectIdentifier, TempPEI.ObjectIdentifier & TempPEI.ObjectIdentifier)
                    ' Data parameters get a plain ", "-separated list. Every other type gets the
                    ' same list with ")" appended after the last item, e.g. A, B), and no opening
                    ' parenthesis is added here.
                    If TempPEI.Type = "Data" Then
                        Select Case TempPEI.DataType
                            Case "String"
                                If i = chklst.Items.Count - 1 Then
                                    SeparatedItems = SeparatedItems & SelectedValue
                                Else
                                    SeparatedItems = SeparatedItems & SelectedValue & ", "

                                End If
                            Case "Special"
                                If i = chklst.Items.Count - 1 Then
                                    SeparatedItems = SeparatedItems & TempPEI.ObjectIdentifier & SelectedValue & TempPEI.ObjectIdentifier
                                Else
                                    SeparatedItems = SeparatedItems & TempPEI.ObjectIdentifier & SelectedValue & TempPEI.ObjectIdentifier & ", "
                                End If
                            Case "Numeric"
                                If i = chklst.Items.Count - 1 Then
                                    SeparatedItems = SeparatedItems & TempPEI.ObjectIdentifier & SelectedValue & TempPEI.ObjectIdentifier
                                Else
                                    SeparatedItems = SeparatedItems & TempPEI.ObjectIdentifier & SelectedValue & TempPEI.ObjectIdentifier & ", "
                                End If
                            Case Else
                                If i = chklst.Items.Count - 1 Then
                                    SeparatedItems = SeparatedItems & SelectedValue
                                Else
                                    SeparatedItems = SeparatedItems & SelectedValue & ", "

                                End If
                        End Select
                    Else
                        Select Case TempPEI.DataType
                            Case "String"
                                If i = chklst.Items.Count - 1 Then
                                    SeparatedItems = SeparatedItems & SelectedValue & ")"
                                Else
                                    SeparatedItems = SeparatedItems & SelectedValue & ", "

                                End If
                            Case "Special"
                                If i = chklst.Items.Count - 1 Then
                                    SeparatedItems = SeparatedItems & TempPEI.ObjectIdentifier & SelectedValue & TempPEI.ObjectIdentifier & ")"
                                Else
                                    SeparatedItems = SeparatedItems & TempPEI.ObjectIdentifier & SelectedValue & TempPEI.ObjectIdentifier & ", "
                                End If
                            Case "Numeric"
                                If i = chklst.Items.Count - 1 Then
                                    SeparatedItems = SeparatedItems & TempPEI.ObjectIdentifier & SelectedValue & TempPEI.ObjectIdentifier & ")"
                                Else
                                    SeparatedItems = SeparatedItems & TempPEI.ObjectIdentifier & SelectedValue & TempPEI.ObjectIdentifier & ", "
                                End If
                            Case Else
                                If i = chklst.Items.Count - 1 Then
                                    SeparatedItems = SeparatedItems & SelectedValue & ")"
                                Else
                                    SeparatedItems = SeparatedItems & SelectedValue & ", "

                                End If
                        End Select
                    End If
                Next

                ' An empty list box produces an empty string, and the parameter then falls back to
                ' DefaultQueryValue.
                If SeparatedItems = "" Or SeparatedItems = "" Then
                    TempPEI.Value = TempPEI.DefaultQueryValue
                Else
                    TempPEI.Value = SeparatedItems
                End If

                If TempPEI.Type = "Data" Then
                    ' A required parameter whose value is still empty after the fallback raises
                    ' ErrorParamRequired, which FinishClick uses to refuse closing.
                    If TempPEI.Required = True AndAlso (TempPEI.Value = "" Or TempPEI.Value = "") Then
                        ErrorParamRequired = True
                    End If
                Else
                    If TempPEI.Required = True AndAlso (TempPEI.Value = "" Or TempPEI.Value = "") Then
                        ErrorParamRequired = True
                    End If
                End If

                ' Stops at the first parameter whose name matches the group, so later duplicates
                ' are never filled.
                Exit For
            End If
        Next p

    End Sub

    ''' <summary>
    ''' Formats a date using the parameter's picker type. DateTimeWinForms joins DateFormat and
    ''' TimeFormat with a single space. An unrecognised type falls back to DateTime.ToString with
    ''' its default format.
    ''' </summary>
    Private Function ConvertAsCRYStaloadDate(ByVal ParamInfo As ViewParameter, ByVal DateBeingConverted As System.DateTime) As String
        Select Case ParamInfo.DateTimePickerType
            Case "DateTimePicker"
                Return DateBeingConverted.ToString(ParamInfo.DateFormat)
            Case "DateTimeWinForms"
                Return DateBeingConverted.ToString(ParamInfo.DateFormat & " " & ParamInfo.TimeFormat)
            Case "TimePicker"
                Return DateBeingConverted.ToString(ParamInfo.TimeFormat)
            Case Else
                Return CType(DateBeingConverted, System.DateTime).ToString
        End Select
    End Function


    ''' <summary>
    ''' Runs after the controls are read, so user-entered values win and DefaultValue is applied
    ''' only where Value is still empty.
    ''' </summary>
    Private Sub SetToDefaultParameters()
        For i = 0 To CurrentReport.Parameters.Count - 1
            Dim TempPEI As ViewParameter = CurrentReport.Parameters.Item(i)
            Dim rw As ReservedWords = New ReservedWords
            If TempPEI.Value = "" AndAlso TempPEI.DefaultValue <> "" Then
                TempPEI.Value = TempPEI.DefaultValue
            End If

            For r = 0 To rw.ReservedWords.Count - 1
                ' Each reserved word is used as a case-insensitive regex pattern. The loop exits
                ' only when the pattern no longer matches TempPEI.Value, so progress depends on
                ' ReplaceReservedWord changing that value.
                Do While (System.Text.RegularExpressions.Regex.Match(TempPEI.Value, rw.ReservedWords(r), RegexOptions.IgnoreCase)) IsNot System.Text.RegularExpressions.Match.Empty
                    Dim match As Match = System.Text.RegularExpressions.Regex.Match(TempPEI.Value, rw.ReservedWords(r), RegexOptions.IgnoreCase)
                    If match.Success Then
                        Dim RecentlyEnteredValues As String = ReplaceReservedWord(rw.ReservedWords(r), match.Value, TempPEI, TempPEI.DefaultValue, False).Replace("''", "")
                    End If
                Loop
            Next
        Next
    End Sub
#End Region
End Class
End Namespace
