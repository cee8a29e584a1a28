' Holds the settings for one scheduled job run, laid out for a property grid. Attributes group
' each public property under a category and give it a label, hide internal fields with
' Browsable(False), and attach converters or editors for profile names, nested export options and
' the parameter list. The constructor stamps the running assembly's version and creates every
' nested export-option object, the attachment list and the parameter list. Clone relies on those
' objects existing. It starts from a memberwise copy and then swaps in copies of the export
' options and parameters, so editing those on the copy leaves the original untouched.
Imports System.ComponentModel

Partial Public Class SchedulerExecution

    Private m_FREmail As System.Net.Mail.MailMessage

    <DisplayName("Analysis")>
    <Category("Email")>
    Public Property AnalysisBridgitSettings As BridgeitSettings

    <Category("Data Warehouse")>
    <DisplayName("Export to Data Storage")>
    Public Property DataStorage As Boolean = False

    <Category("Data Warehouse")>
    <DisplayName("Append Summary")>
    Public Property DataWarehouseSummaryAppend As Boolean = False

    <Category("Data Warehouse")>
    <DisplayName("Append Details")>
    Public Property DataWarehouseDetailsAppend As Boolean = False

    ''' <summary>
    ''' Stores a profile name as plain text, and the grid edits it through the
    ''' GlobalVars.SQLConProfiles converter. The Summary Connection below works the same way.
    ''' </summary>
    <Category("Data Warehouse")>
    <DisplayName("Details Connection")>
    <TypeConverter(GetType(GlobalVars.SQLConProfiles))>
    Public Property DataWarehouseDetailsConnection As String = ""

    <Category("Data Warehouse")>
    <DisplayName("Summary Connection")>
    <TypeConverter(GetType(GlobalVars.SQLConProfiles))>
    Public Property DataWarehouseSummaryConnection As String = ""

    <Category("Data Warehouse")>
    <DisplayName("Summary Table")>
    Public Property DataWarehouseSummaryTable As String = ""

    <Category("Data Warehouse")>
    <DisplayName("Details Table")>
    Public Property DataWarehouseDetailsTable As String = ""

    <Category("Data Warehouse")>
    <DisplayName("Summary")>
    Public Property DataWarehouseSummary As Boolean = False

    <Category("Data Warehouse")>
    <DisplayName("Details")>
    Public Property DataWarehouseDetails As Boolean = False

    <Category("PowerShell")>
    <DisplayName("Enable Post Process")>
    Public Property EnablePowerShellPostProcess As Boolean


    ''' <summary>
    ''' Uses the same label as the PowerShell flag above, so in the grid the two can only be told
    ''' apart by their category group.
    ''' </summary>
    <Category("Command Line")>
    <DisplayName("Enable Post Process")>
    Public Property EnableCommandPostProcess As Boolean

    <Category("PowerShell")>
    <DisplayName("Text")>
    Public Property PowerShellText As String = ""

    <Category("Command Line")>
    <DisplayName("Text")>
    Public Property CommandText As String = ""

    <Category("Email")>
    <DisplayName("Attach File")>
    Public Property AttachFile As Boolean = True

    <Category("Email")>
    <DisplayName("Include AI Analysis")>
    Public Property AIAnalysis As Boolean

    ''' <summary>
    ''' EmailCC and EmailTo have no initializer and so start as Nothing, unlike MailBody and
    ''' MailSubject, which start as empty strings. Readers of these two must allow for Nothing.
    ''' </summary>
    <Category("Email")>
    <DisplayName("CC")>
    Public Property EmailCC As String
    <Category("Email")>
    <DisplayName("To")>
    Public Property EmailTo As String

    <Category("Email")>
    <DisplayName("Body")>
    Public Property MailBody As String = ""
    <Category("Email")>
    <DisplayName("Subject")>
    Public Property MailSubject As String = ""

    <Browsable(False)>
    Public Property AttachmentsEmail As EmailProfile

#Region "FR Properties"
    ''' <summary>
    ''' Unlike Attachments, this list is not created by the constructor, so it stays Nothing until
    ''' something assigns it.
    ''' </summary>
    Private FRAttachments As List(Of String)

    <Category("Email")>
    <DisplayName("Include in Job Email")>
    Public Property IncludeInJobEmail As Boolean


    <Category("Email")>
    <DisplayName("Enable Email")>
    Public Property EmailAttachments As Boolean

    <Category("Email")>
    <DisplayName("Email Profile")>
    <TypeConverter(GetType(GlobalVars.EmailProfiles))>
    Public Property EmailAttachmentsProfile As String

    <Category("Email")>
    <DisplayName("Embed Finished Report")>
    Public Property EmbedFR As Boolean

    <Category("Alerts")>
    Public Property EmailOnFailure As Boolean

    <Category("Alerts")>
    <TypeConverter(GetType(GlobalVars.EmailProfiles))>
    Public Property FailureEmailProfile As String

    <Category("Alerts")>
    Public Property EmailOnSuccess As Boolean

    <Category("Alerts")>
    <TypeConverter(GetType(GlobalVars.EmailProfiles))>
    Public Property SuccessEmailProfile As String

    <Category("Connection")>
    <TypeConverter(GetType(GlobalVars.ConProfiles))>
    Public Property ConnectionProfileName As String
#End Region

    Public Function Clone() As SchedulerExecution
        ' MemberwiseClone copies every field as is. Reference fields not replaced below (for
        ' example Attachments, Connection, SuccessEmail, FailureEmail, AttachmentsEmail and
        ' AnalysisBridgitSettings) still point at the same objects in both the original and the
        ' copy.
        Dim DeepCopy As SchedulerExecution = DirectCast(Me.MemberwiseClone(), SchedulerExecution)
        ' Each of these Clone calls needs its property to be non-Nothing. The constructor sets all
        ' seven, and a property later set to Nothing raises a NullReferenceException here.
        DeepCopy.CombinedExport = DeepCopy.CombinedExport.Clone
        DeepCopy.Details = DeepCopy.Details.Clone
        DeepCopy.Summary = DeepCopy.Summary.Clone
        DeepCopy.Pivot = DeepCopy.Pivot.Clone
        DeepCopy.Chart = DeepCopy.Chart.Clone
        DeepCopy.Gauge = DeepCopy.Gauge.Clone
        DeepCopy.FinishedReport = DeepCopy.FinishedReport.Clone

        ' After the memberwise copy, Parameters is still the original's list. The first loop
        ' copies each parameter, then a fresh list replaces the shared one and is filled with
        ' copies of those copies. For example, with two parameters, the copy gets a new list of
        ' two separate objects, and adding a third to the copy leaves the original's count at two.
        Dim TempList As New List(Of ViewParameter)
        For x = 0 To DeepCopy.Parameters.Count - 1
            TempList.Add(DeepCopy.Parameters(x).Clone)
        Next
        DeepCopy.Parameters = New List(Of ViewParameter)
        For Each param In TempList
            DeepCopy.Parameters.Add(param.Clone)
        Next

        Return DeepCopy
    End Function

#Region "Properties"

    <Category("View Information")>
    <Browsable(False)>
    Public Property View As String

    <Category("Options")>
    Public Property JobName As String

    <Category("Options")>
    Public Property SeparateSession As Boolean

    <Category("Options")>
    Public Property NoDataNoExport As Boolean

#Region "Export Options"

    ''' <summary>
    ''' ExpandableObjectConverter makes the grid show the nested object's own properties as child
    ''' rows that can be expanded. The same applies to the other export options below.
    ''' </summary>
    <Category("Export Options")>
    <DisplayName("Combined Export")>
    <TypeConverter(GetType(ExpandableObjectConverter))>
    <EditorBrowsable(EditorBrowsableState.Always)>
    Public Property CombinedExport As ASCombined

    <Category("Export Options")>
    <TypeConverter(GetType(ExpandableObjectConverter))>
    <EditorBrowsable(EditorBrowsableState.Always)>
    Public Property Details As ASDetails

    <Category("Export Options")>
    <TypeConverter(GetType(ExpandableObjectConverter))>
    <EditorBrowsable(EditorBrowsableState.Always)>
    Public Property Summary As ASSummary

    <Category("Export Options")>
    <TypeConverter(GetType(ExpandableObjectConverter))>
    <EditorBrowsable(EditorBrowsableState.Always)>
    Public Property Pivot As ASPivot

    <Category("Export Options")>
    <TypeConverter(GetType(ExpandableObjectConverter))>
    <EditorBrowsable(EditorBrowsableState.Always)>
    Public Property Chart As ASChart

    <Category("Export Options")>
    <TypeConverter(GetType(ExpandableObjectConverter))>
    <EditorBrowsable(EditorBrowsableState.Always)>
    Public Property Gauge As ASGauge

    <Category("Export Options")>
    <TypeConverter(GetType(ExpandableObjectConverter))>
    <EditorBrowsable(EditorBrowsableState.Always)>
    <DisplayName("Finished Report")>
    Public Property FinishedReport As ASFinishedReport

#End Region

    ''' <summary>
    ''' Shown in the grid but not editable there. The constructor fills it from the assembly
    ''' version.
    ''' </summary>
    <[ReadOnly](True)>
    Public Property Version As Version

    <Browsable(False)>
    Public Property WRExportLocation As String

    <Browsable(False)>
    Public Property SuccessEmail As EmailProfile

    <Browsable(False)>
    Public Property FailureEmail As EmailProfile

    <Browsable(False)>
    Public Property WRExportType As String

    <Browsable(False)>
    Public Property WRSessionID As String

    <Browsable(False)>
    Public Property WRUser As String

    <Browsable(False)>
    Public Property WRType As String

    <Browsable(False)>
    Public Property Connection As ConnectionProfile

    <Browsable(False)>
    Public Property HadErrorOnExport As Boolean

    <Browsable(False)>
    Public Property Attachments As List(Of String)

#Region "Parameters"
    ''' <summary>
    ''' Editing this list in the grid opens ViewParameterListBoxPropertyEditor instead of the
    ''' default collection editor.
    ''' </summary>
    <Editor(GetType(ViewParameterListBoxPropertyEditor), GetType(System.Drawing.Design.UITypeEditor))>
    Public Property Parameters As List(Of ViewParameter)

#End Region
#End Region


#Region "Insights"

    <Category("Insights")>
    <DisplayName("Data Location")>
    <Description("Location where the insights data will be saved.")>
    Public Property InsightsDataLocation As String = GlobalVars.VDMSettings.InsightsDirectoryRaw

    <Category("Insights")>
    <DisplayName("Data Duration")>
    <Description("Duration (in days) to keep Insights data files.")>
    Public Property InsightsDataDuration As Integer = 0

    <Category("Insights")>
    <DisplayName("Date Label")>
    <Description("Name of the label inside of a Finished Report to apply the runtime date, while the Finished Report is loaded in Insights.")>
    Public Property InsightsDateLabel As String

    <Category("Insights")>
    <DisplayName("Export Insights")>
    Public Property Insights As Boolean

    <Browsable(False)>
    Public Property ScheduleName As String

    <Browsable(False)>
    Public Property SSJobName As String

    ''' <summary>
    ''' New executions start enabled, and the flag is hidden from the grid.
    ''' </summary>
    <Browsable(False)>
    Public Property Enabled As Boolean = True
#End Region

    Public Sub New()
        ' GetExecutingAssembly returns the assembly that contains this class, so Version records
        ' that assembly's version rather than the version of whatever process loaded it.
        Dim Executing_Assembly As System.Reflection.Assembly = System.Reflection.Assembly.GetExecutingAssembly()
        Dim AssemblyName As System.Reflection.AssemblyName = Executing_Assembly.GetName()
        Dim VersionNum As Version = AssemblyName.Version
        Version = VersionNum

        ' Creating every nested object here lets Clone call Clone on each of them without checking
        ' for Nothing, provided nothing sets one back to Nothing afterwards.
        FinishedReport = New ASFinishedReport
        Attachments = New List(Of String)
        CombinedExport = New ASCombined
        Details = New ASDetails
        Summary = New ASSummary
        Pivot = New ASPivot
        Gauge = New ASGauge
        Chart = New ASChart
        Parameters = New List(Of ViewParameter)

        AnalysisBridgitSettings = New BridgeitSettings(BridgitChatType.Analysis)
    End Sub

End Class
