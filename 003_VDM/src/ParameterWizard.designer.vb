<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class ParameterWizard
    Inherits DevExpress.XtraEditors.XtraForm

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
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
    <System.Diagnostics.DebuggerStepThrough()>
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
        Me.WizardControl1.ImageOptions.ImageWidth = 308
        Me.WizardControl1.Margin = New System.Windows.Forms.Padding(5, 5, 5, 5)
        Me.WizardControl1.MinimumSize = New System.Drawing.Size(167, 177)
        Me.WizardControl1.Name = "WizardControl1"
        Me.WizardControl1.Pages.AddRange(New DevExpress.XtraWizard.BaseWizardPage() {Me.WelcomeWizardPage1, Me.CompletionWizardPage1})
        Me.WizardControl1.Size = New System.Drawing.Size(1252, 890)
        Me.WizardControl1.UseAcceptButton = False
        '
        'WelcomeWizardPage1
        '
        Me.WelcomeWizardPage1.IntroductionText = "No parameters available.  Please confirm you have at least one parameter on every " &
    "page."
        Me.WelcomeWizardPage1.Margin = New System.Windows.Forms.Padding(5, 5, 5, 5)
        Me.WelcomeWizardPage1.Name = "WelcomeWizardPage1"
        Me.WelcomeWizardPage1.Size = New System.Drawing.Size(888, 659)
        '
        'CompletionWizardPage1
        '
        Me.CompletionWizardPage1.FinishText = ""
        Me.CompletionWizardPage1.Margin = New System.Windows.Forms.Padding(5, 5, 5, 5)
        Me.CompletionWizardPage1.Name = "CompletionWizardPage1"
        Me.CompletionWizardPage1.Size = New System.Drawing.Size(888, 659)
        '
        'SVGParametersImageCollection
        '
        Me.SVGParametersImageCollection.Add("ArrowRight", CType(resources.GetObject("SVGParametersImageCollection.ArrowRight"), DevExpress.Utils.Svg.SvgImage))
        Me.SVGParametersImageCollection.Add("ArrowDoubleRight", CType(resources.GetObject("SVGParametersImageCollection.ArrowDoubleRight"), DevExpress.Utils.Svg.SvgImage))
        Me.SVGParametersImageCollection.Add("ArrowLeft", CType(resources.GetObject("SVGParametersImageCollection.ArrowLeft"), DevExpress.Utils.Svg.SvgImage))
        Me.SVGParametersImageCollection.Add("ArrowDoubleLeft", CType(resources.GetObject("SVGParametersImageCollection.ArrowDoubleLeft"), DevExpress.Utils.Svg.SvgImage))
        Me.SVGParametersImageCollection.Add("ArrowPlus", CType(resources.GetObject("SVGParametersImageCollection.ArrowPlus"), DevExpress.Utils.Svg.SvgImage))
        Me.SVGParametersImageCollection.Add("Actions_Add", CType(resources.GetObject("SVGParametersImageCollection.Actions_Add"), DevExpress.Utils.Svg.SvgImage))
        '
        'ParameterWizard
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(168.0!, 168.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.ClientSize = New System.Drawing.Size(1252, 890)
        Me.Controls.Add(Me.WizardControl1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.IconOptions.Icon = CType(resources.GetObject("ParameterWizard.IconOptions.Icon"), System.Drawing.Icon)
        Me.IconOptions.ShowIcon = False
        Me.KeyPreview = True
        Me.Margin = New System.Windows.Forms.Padding(5, 5, 5, 5)
        Me.Name = "ParameterWizard"
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Parameters"
        CType(Me.WizardControl1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.WizardControl1.ResumeLayout(False)
        CType(Me.SVGParametersImageCollection, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents WizardControl1 As DevExpress.XtraWizard.WizardControl
    Friend WithEvents WelcomeWizardPage1 As DevExpress.XtraWizard.WelcomeWizardPage
    Friend WithEvents CompletionWizardPage1 As DevExpress.XtraWizard.CompletionWizardPage
    Friend WithEvents SVGParametersImageCollection As DevExpress.Utils.SvgImageCollection
End Class
