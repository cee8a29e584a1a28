' Holds the settings for one scheduled execution and lays them out for a property-grid style
' editor. The ComponentModel attributes group the properties (Category, DisplayName), pick custom
' editors and converters, and hide runtime-only values (Browsable(False)). Almost every property
' is a plain get/set over a private field, with no validation and no side effects, so any value,
' including Nothing, is stored as given. Clone is the only method with logic: it shallow-copies
' the whole object, then gives the copy its own export option objects and its own parameter list.
Imports System.ComponentModel

Namespace PELLANIA
Partial Public Class SchedulerExecution

#Region "Public Properties"
    ''' <summary>
    ''' Set when each instance is constructed, from the running application's product version
    ''' string. The Version(String) constructor throws if that string is not a dotted numeric
    ''' version. MemberwiseClone in Clone shares this reference, which is harmless because
    ''' System.Version is immutable.
    ''' </summary>
    Private _version As System.Version = New System.Version(Application.ProductVersion)
    Private _connection As PELLANIA.ConnectionProfile
    Private _jobName As String
    Private _separateSession As Boolean
    Private _noDataNoExport As Boolean
    ''' <summary>
    ''' The six export option objects here, plus CombinedExport, start as fresh instances, so they
    ''' are non-null by default. Clone calls .Clone on each of them, so assigning Nothing through a
    ''' setter makes Clone throw.
    ''' </summary>
    Private _finishedReport As New PELLANIA.ASFinishedReport
    Private _details As New PELLANIA.ASDetails
    Private _summary As New PELLANIA.ASSummary
    Private _pivot As New PELLANIA.ASPivot
    Private _gauge As New PELLANIA.ASGauge
    Private _chart As New PELLANIA.ASChart
    Private _embedFinishedReports As Boolean
    Private _enabledEmailAttachments As Boolean
    Private _emailAttachmentsProfile As String
    Private _failureEmailProfile As String
    Private _successEmailProfile As String
    Private _enableEmailFailure As Boolean
    Private _enableEmailSuccess As Boolean
    ''' <summary>
    ''' Starts empty. Clone does not replace this list, so an execution and its clone share one
    ''' list, and items added through either one show up in both.
    ''' </summary>
    Private _attachments As Generic.List(Of String) = New Generic.List(Of String)
    Private _hadErrorOnExport As Boolean
    Private _connectionProfile As String
    Private _wrType As String
    Private _wrSessionID As String
    Private _wrUser As String
    Private _wrExportType As String
    ''' <summary>
    ''' These EmailProfile objects sit beside the string profile names (FailureEmailProfile,
    ''' SuccessEmailProfile, EmailAttachmentsProfile), and nothing in this class keeps the two in
    ''' step.
    ''' </summary>
    Private _FailureEmail As EmailProfile
    Private _SuccessEmail As EmailProfile
    Private _wrExportLocation As String
    Private _attachmentsEmail As EmailProfile
    Private _view As String
    ''' <summary>
    ''' Enabled defaults to True, so a newly constructed execution counts as enabled until something
    ''' clears it.
    ''' </summary>
    Private _enabled As Boolean = True
    Private _scheduleName As String
    Private _ssJobName As String
    ''' <summary>
    ''' Created non-null. Clone reads Parameters.Count, so replacing this list with Nothing makes
    ''' Clone throw.
    ''' </summary>
    Private _parameters As New Generic.List(Of ViewParameter)
    Private _includeInJobEmail As Boolean
    Private _dateLabel As String
    Private _exportInsights As Boolean
    ''' <summary>
    ''' Measured in days according to InsightsDataDuration's description. It defaults to 0 and is
    ''' not range-checked, so negative values are stored as given.
    ''' </summary>
    Private _insightsDuration As Integer = 0
    ''' <summary>
    ''' The command and PowerShell texts default to empty strings rather than Nothing, so callers
    ''' can test their length without a null check.
    ''' </summary>
    Private _commandText As String = ""
    Private _powershellText As String = ""
    Private _enableCommandPostProcess As Boolean
    Private _enablePowerShellPostProcess As Boolean
    ''' <summary>
    ''' The default is read from Insights.InsightsDirectoryRaw at the moment the instance is
    ''' constructed, so a later change to that value does not reach existing instances.
    ''' </summary>
    Private _insightsDataLocation As String = PELLANIA.Insights.InsightsDirectoryRaw
    ''' <summary>
    ''' Defaults to True, unlike the other Email flags, which start False.
    ''' </summary>
    Private _attachFile As Boolean = True
    Private _emailTo As String
    Private _emailCC As String
    Private _mailAttachment As Net.Mail.MailMessage
    Private _dwDetails As Boolean = False
    Private _dwSummary As Boolean = False
    Private _dwDetailsTable As String = ""
    Private _dwSummaryTable As String = ""
    Private _dwSummaryConnection As String = ""
    Private _dwDetailsConnection As String = ""
    Private _dwDetailsAppend As Boolean = False
    Private _dwSummaryAppend As Boolean = False
    ''' <summary>
    ''' The data warehouse fields start as False or empty strings, so a new execution begins with
    ''' every Data Warehouse option off and no table or connection named.
    ''' </summary>
    Private _dataStorage As Boolean = False

    <Category("Data Warehouse"),
     DisplayName("Export to Data Storage")>
    Public Property DataStorage As Boolean
        Get
            Return _dataStorage
        End Get
        Set(value As Boolean)
            _dataStorage = value
        End Set
    End Property

    <Category("Data Warehouse"),
     DisplayName("Append Summary")>
    Public Property DataWarehouseSummaryAppend As Boolean
        Get
            Return _dwSummaryAppend
        End Get
        Set(value As Boolean)
            _dwSummaryAppend = value
        End Set
    End Property

    <Category("Data Warehouse"),
     DisplayName("Append Details")>
    Public Property DataWarehouseDetailsAppend As Boolean
        Get
            Return _dwDetailsAppend
        End Get
        Set(value As Boolean)
            _dwDetailsAppend = value
        End Set
    End Property

    ''' <summary>
    ''' Stores only a profile name string. The SQLConProfiles converter governs how the grid edits
    ''' the value; nothing here checks that the name exists.
    ''' </summary>
    <Category("Data Warehouse"),
    DisplayName("Details Connection"),
    TypeConverter(GetType(PELLANIA.SQLConProfiles))>
    Public Property DataWarehouseDetailsConnection As String
        Get
            Return _dwDetailsConnection
        End Get
        Set(value As String)
            _dwDetailsConnection = value
        End Set
    End Property

    <Category("Data Warehouse"),
      DisplayName("Summary Connection"),
      TypeConverter(GetType(PELLANIA.SQLConProfiles))>
    Public Property DataWarehouseSummaryConnection As String
        Get
            Return _dwSummaryConnection
        End Get
        Set(value As String)
            _dwSummaryConnection = value
        End Set
    End Property

    <Category("Data Warehouse"),
     DisplayName("Summary Table")>
    Public Property DataWarehouseSummaryTable As String
        Get
            Return _dwSummaryTable
        End Get
        Set(value As String)
            _dwSummaryTable = value
        End Set
    End Property

    <Category("Data Warehouse"),
     DisplayName("Details Table")>
    Public Property DataWarehouseDetailsTable As String
        Get
            Return _dwDetailsTable
        End Get
        Set(value As String)
            _dwDetailsTable = value
        End Set
    End Property

    <Category("Data Warehouse"),
     DisplayName("Summary")>
    Public Property DataWarehouseSummary As Boolean
        Get
            Return _dwSummary
        End Get
        Set(value As Boolean)
            _dwSummary = value
        End Set
    End Property

    <Category("Data Warehouse"),
     DisplayName("Details")>
    Public Property DataWarehouseDetails As Boolean
        Get
            Return _dwDetails
        End Get
        Set(value As Boolean)
            _dwDetails = value
        End Set
    End Property

    ''' <summary>
    ''' Both post-process sections use the DisplayName "Enable Post Process" and "Text". Their
    ''' separate Categories ("PowerShell" and "Command Line") are what tell them apart in the grid.
    ''' </summary>
    <Category("PowerShell"),
     DisplayName("Enable Post Process")>
    Public Property EnablePowerShellPostProcess As Boolean
        Get
            Return _enablePowerShellPostProcess
        End Get
        Set(value As Boolean)
            _enablePowerShellPostProcess = value
        End Set
    End Property

    <Category("Command Line"),
     DisplayName("Enable Post Process")>
    Public Property EnableCommandPostProcess As Boolean
        Get
            Return _enableCommandPostProcess
        End Get
        Set(value As Boolean)
            _enableCommandPostProcess = value
        End Set
    End Property

    <Category("PowerShell"),
     DisplayName("Text")>
    Public Property PowerShellText As String
        Get
            Return _powershellText
        End Get
        Set(value As String)
            _powershellText = value
        End Set
    End Property

    <Category("Command Line"),
     DisplayName("Text")>
    Public Property CommandText As String
        Get
            Return _commandText
        End Get
        Set(value As String)
            _commandText = value
        End Set
    End Property

    <Category("Email"),
     DisplayName("Attach File")>
    Public Property AttachFile As Boolean
        Get
            Return _attachFile
        End Get
        Set(value As Boolean)
            _attachFile = value
        End Set
    End Property

    <Category("Email"),
      DisplayName("CC")>
    Public Property EmailCC As String
        Get
            Return _emailCC
        End Get
        Set(value As String)
            _emailCC = value
        End Set
    End Property

    <Category("Email"),
      DisplayName("To")>
    Public Property EmailTo As String
        Get
            Return _emailTo
        End Get
        Set(value As String)
            _emailTo = value
        End Set
    End Property

    ''' <summary>
    ''' MailBody and MailSubject are auto-properties initialised to "". MemberwiseClone copies their
    ''' hidden backing fields along with the rest.
    ''' </summary>
    <Category("Email"),
      DisplayName("Body")>
    Public Property MailBody As String = ""

    <Category("Email"),
      DisplayName("Subject")>
    Public Property MailSubject As String = ""

    <Browsable(False)>
    Public Property AttachmentsEmail As EmailProfile
        Get
            Return _attachmentsEmail
        End Get
        Set(value As EmailProfile)
            _attachmentsEmail = value
        End Set
    End Property

    <Browsable(False)>
    Public Property Enabled As Boolean
        Get
            Return _enabled
        End Get
        Set(value As Boolean)
            _enabled = value
        End Set
    End Property

    <Category("Insights"),
     Description("Location where the insights data will be saved."),
     DisplayName("Data Location")>
    Public Property InsightsDataLocation As String
        Get
            Return _insightsDataLocation
        End Get
        Set(value As String)
            _insightsDataLocation = value
        End Set
    End Property

    ''' <summary>
    ''' Takes any integer. The grid shows the description text, but the setter enforces no range.
    ''' </summary>
    <Category("Insights"),
     DisplayName("Data Duration"),
     Description("Duration (in days) to keep Insights data files.")>
    Public Property InsightsDataDuration As Integer
        Get
            Return _insightsDuration
        End Get
        Set(value As Integer)
            _insightsDuration = value
        End Set
    End Property

    <Category("Insights"),
     Description("Name of the label inside of a Finished Report to apply the runtime date, while the Finished Report is loaded in Insights."),
     DisplayName("Date Label")>
    Public Property InsightsDateLabel As String
        Get
            Return _dateLabel
        End Get
        Set(value As String)
            _dateLabel = value
        End Set
    End Property

    <Category("Insights"),
     DisplayName("Export Insights")>
    Public Property Insights As Boolean
        Get
            Return _exportInsights
        End Get
        Set(value As Boolean)
            _exportInsights = value
        End Set
    End Property

    <Browsable(False)>
    Public Property ScheduleName As String
        Get
            Return _scheduleName
        End Get
        Set(value As String)
            _scheduleName = value
        End Set
    End Property

    <Browsable(False)>
    Public Property SSJobName As String
        Get
            Return _ssJobName
        End Get
        Set(value As String)
            _ssJobName = value
        End Set
    End Property

    ''' <summary>
    ''' The Editor attribute swaps the grid's default list editing for
    ''' ViewParameterListBoxPropertyEditor. The setter replaces the list reference as a whole and
    ''' does not copy the items.
    ''' </summary>
    <Editor(GetType(PELLANIA.ViewParameterListBoxPropertyEditor), GetType(System.Drawing.Design.UITypeEditor))>
    Public Property Parameters As Generic.List(Of ViewParameter)
        Get
            Return _parameters
        End Get
        Set(value As Generic.List(Of ViewParameter))
            _parameters = value
        End Set
    End Property

    ''' <summary>
    ''' Returns a copy that owns its export option objects and its parameters. Every other reference
    ''' (Attachments, Connection, the EmailProfile objects, _mailAttachment) is still shared with
    ''' the original.
    ''' </summary>
    Public Function Clone() As PELLANIA.SchedulerExecution

        ' MemberwiseClone copies every field, including the backing field of CombinedExport, by
        ' value or by reference. Its result is Object, so this assignment depends on an implicit
        ' narrowing conversion.
        Dim newExecution As PELLANIA.SchedulerExecution = Me.MemberwiseClone

        ' Without these reassignments the clone and the original would point at the same option
        ' objects, and editing Details on one would change the other. Each call needs the source
        ' object to be non-null.
        newExecution.CombinedExport = Me.CombinedExport.Clone
        newExecution.Details = Me.Details.Clone
        newExecution.Summary = Me.Summary.Clone
        newExecution.Pivot = Me.Pivot.Clone
        newExecution.Chart = Me.Chart.Clone
        newExecution.Gauge = Me.Gauge.Clone
        newExecution.FinishedReport = Me.FinishedReport.Clone

        ' Each parameter is cloned twice: once into this temporary list, then again into the new
        ' list. For three parameters that means six ViewParameter.Clone calls, and the clone ends
        ' up holding three objects that the original does not share. The temporary copies are then
        ' thrown away.
        Dim tempSessionList As New Generic.List(Of ViewParameter)

        ' With an empty Parameters list the range is 0 To -1, so the loop body never runs and the
        ' clone gets an empty list.
        For ix = 0 To Me.Parameters.Count - 1
            tempSessionList.Add(Me.Parameters.Item(ix).Clone)
        Next

        ' A new list is needed because MemberwiseClone left the clone pointing at the original's
        ' list. Adding to that shared list would have appended duplicates to the original as well.
        newExecution.Parameters = New Generic.List(Of ViewParameter)

        For Each parameter In tempSessionList
            newExecution.Parameters.Add(parameter.Clone)
        Next

        Return newExecution

    End Function

    ''' <summary>
    ''' A plain profile name string. The ConnectionProfile object in Connection is stored
    ''' separately, and nothing in this class derives one from the other.
    ''' </summary>
    <Category("Connection"),
     TypeConverter(GetType(PELLANIA.ConProfiles))>
    Public Property ConnectionProfileName() As String
        Get
            Return _connectionProfile
        End Get
        Set(ByVal value As String)
            _connectionProfile = value
        End Set
    End Property

    ''' <summary>
    ''' Whether a failure alert is enabled (EmailOnFailure) is a separate flag from which profile it
    ''' names (FailureEmailProfile). Either can be set without the other, and the same holds for the
    ''' success pair.
    ''' </summary>
    <Category("Alerts")>
    Public Property EmailOnFailure() As Boolean
        Get
            Return _enableEmailFailure
        End Get
        Set(ByVal value As Boolean)
            _enableEmailFailure = value
        End Set
    End Property

    <Category("Alerts"),
   TypeConverter(GetType(PELLANIA.EmailProfiles))>
    Public Property FailureEmailProfile() As String
        Get
            Return _failureEmailProfile
        End Get
        Set(ByVal value As String)
            _failureEmailProfile = value
        End Set
    End Property

    <Category("Alerts")>
    Public Property EmailOnSuccess() As Boolean
        Get
            Return _enableEmailSuccess
        End Get
        Set(ByVal value As Boolean)
            _enableEmailSuccess = value
        End Set
    End Property

    <Category("Alerts"),
  TypeConverter(GetType(PELLANIA.EmailProfiles))>
    Public Property SuccessEmailProfile() As String
        Get
            Return _successEmailProfile
        End Get
        Set(ByVal value As String)
            _successEmailProfile = value
        End Set
    End Property

    <Category("Email"),
     DisplayName("Include in Job Email")>
    Public Property IncludeInJobEmail() As Boolean
        Get
            Return _includeInJobEmail
        End Get
        Set(value As Boolean)
            _includeInJobEmail = value
        End Set
    End Property

    ''' <summary>
    ''' Shown as "Enable Email". Like the other Email flags, it only records the choice; no sending
    ''' logic is in this class.
    ''' </summary>
    <Category("Email"),
     DisplayName("Enable Email")>
    Public Property EmailAttachments() As Boolean
        Get
            Return _enabledEmailAttachments
        End Get
        Set(ByVal value As Boolean)
            _enabledEmailAttachments = value
        End Set
    End Property

    <Category("Email"),
     TypeConverter(GetType(PELLANIA.EmailProfiles)),
     DisplayName("Email Profile")>
    Public Property EmailAttachmentsProfile() As String
        Get
            Return _emailAttachmentsProfile
        End Get
        Set(ByVal value As String)
            _emailAttachmentsProfile = value
        End Set
    End Property

    ''' <summary>
    ''' A stored flag only. Whatever effect it has comes from code that reads EmbedFR.
    ''' </summary>
    <Category("Email"),
     DisplayName("Embed Finished Report")>
    Public Property EmbedFR() As Boolean
        Get
            Return _embedFinishedReports
        End Get
        Set(ByVal value As Boolean)
            _embedFinishedReports = value
        End Set
    End Property

    <Category("Options")>
    Public Property JobName() As String
        Get
            Return _jobName
        End Get
        Set(ByVal value As String)
            _jobName = value
        End Set
    End Property

    <Category("Options")>
    Public Property SeparateSession() As Boolean
        Get
            Return _separateSession
        End Get
        Set(ByVal value As Boolean)
            _separateSession = value
        End Set
    End Property

    ''' <summary>
    ''' Stored as given, with no link to any other property in this class.
    ''' </summary>
    <Category("Options")>
    Public Property NoDataNoExport() As Boolean
        Get
            Return _noDataNoExport
        End Get
        Set(ByVal value As Boolean)
            _noDataNoExport = value
        End Set
    End Property

    ''' <summary>
    ''' Because Browsable(False) hides View from the grid, its Category attribute has no visible
    ''' effect there.
    ''' </summary>
    <Browsable(False),
  Category("View Information")>
    Public Property View As String
        Get
            Return _view
        End Get
        Set(value As String)
            _view = value
        End Set
    End Property

#End Region

#Region "Hidden Properties"

    ''' <summary>
    ''' Browsable(False) keeps these properties out of the grid, but they stay public, so code can
    ''' still read and write them. Clone copies their current values along with everything else.
    ''' </summary>
    <Browsable(False)>
    Public Property WRExportLocation() As String
        Get
            Return _wrExportLocation
        End Get
        Set(ByVal value As String)
            _wrExportLocation = value
        End Set
    End Property

    <Browsable(False)>
    Public Property SuccessEmail As EmailProfile
        Get
            Return _SuccessEmail
        End Get
        Set(value As EmailProfile)
            _SuccessEmail = value
        End Set
    End Property

    <Browsable(False)>
    Public Property FailureEmail As EmailProfile
        Get
            Return _FailureEmail
        End Get
        Set(value As EmailProfile)
            _FailureEmail = value
        End Set
    End Property

    <Browsable(False)>
    Public Property WRExportType() As String
        Get
            Return _wrExportType
        End Get
        Set(ByVal value As String)
            _wrExportType = value
        End Set
    End Property

    <Browsable(False)>
    Public Property WRSessionID() As String
        Get
            Return _wrSessionID
        End Get
        Set(ByVal value As String)
            _wrSessionID = value
        End Set
    End Property

    <Browsable(False)>
    Public Property WRUser() As String
        Get
            Return _wrUser
        End Get
        Set(ByVal value As String)
            _wrUser = value
        End Set
    End Property

    <Browsable(False)>
    Public Property WRType() As String
        Get
            Return _wrType
        End Get
        Set(ByVal value As String)
            _wrType = value
        End Set
    End Property

    <Browsable(False)>
    Public Property Connection As ConnectionProfile
        Get
            Return _connection
        End Get
        Set(ByVal value As ConnectionProfile)
            _connection = value
        End Set
    End Property

    ''' <summary>
    ''' Clone copies the current value of this flag, so a clone made after a failed export starts
    ''' out with the flag already True.
    ''' </summary>
    <Browsable(False)>
    Public Property HadErrorOnExport As Boolean
        Get
            Return _hadErrorOnExport
        End Get
        Set(ByVal value As Boolean)
            _hadErrorOnExport = value
        End Set
    End Property

    ''' <summary>
    ''' This setter can replace the list that Clone otherwise leaves shared between the copies,
    ''' which would break that sharing for this instance.
    ''' </summary>
    <Browsable(False)>
    Public Property Attachments() As Generic.List(Of String)
        Get
            Return _attachments
        End Get
        Set(ByVal value As Generic.List(Of String))
            _attachments = value
        End Set
    End Property

#End Region

#Region "Export Options"

    ''' <summary>
    ''' ExpandableObjectConverter lets the grid expand the nested ASDetails object and edit its own
    ''' properties in place. EditorBrowsable(Always) affects only code-editor member listing, not
    ''' the grid.
    ''' </summary>
    <Category("Export Options"),
  TypeConverter(GetType(ExpandableObjectConverter)),
  EditorBrowsable(ComponentModel.EditorBrowsableState.Always)>
    Public Property Details() As PELLANIA.ASDetails
        Get
            Return _details
        End Get
        Set(ByVal value As PELLANIA.ASDetails)
            _details = value
        End Set
    End Property

    <Category("Export Options"),
  TypeConverter(GetType(ExpandableObjectConverter)),
  EditorBrowsable(ComponentModel.EditorBrowsableState.Always)>
    Public Property Summary() As PELLANIA.ASSummary
        Get
            Return _summary
        End Get
        Set(ByVal value As PELLANIA.ASSummary)
            _summary = value
        End Set
    End Property

    <Category("Export Options"),
  TypeConverter(GetType(ExpandableObjectConverter)),
  EditorBrowsable(ComponentModel.EditorBrowsableState.Always)>
    Public Property Pivot() As PELLANIA.ASPivot
        Get
            Return _pivot
        End Get
        Set(ByVal value As PELLANIA.ASPivot)
            _pivot = value
        End Set
    End Property

    <Category("Export Options"),
  TypeConverter(GetType(ExpandableObjectConverter)),
  EditorBrowsable(ComponentModel.EditorBrowsableState.Always)>
    Public Property Chart() As PELLANIA.ASChart
        Get
            Return _chart
        End Get
        Set(ByVal value As PELLANIA.ASChart)
            _chart = value
        End Set
    End Property

    <Category("Export Options"),
  TypeConverter(GetType(ExpandableObjectConverter)),
  EditorBrowsable(ComponentModel.EditorBrowsableState.Always)>
    Public Property Gauge() As PELLANIA.ASGauge
        Get
            Return _gauge
        End Get
        Set(ByVal value As PELLANIA.ASGauge)
            _gauge = value
        End Set
    End Property

    <Category("Export Options"),
  DisplayName("Finished Report"),
  TypeConverter(GetType(ExpandableObjectConverter)),
  EditorBrowsable(ComponentModel.EditorBrowsableState.Always)>
    Public Property FinishedReport() As PELLANIA.ASFinishedReport
        Get
            Return _finishedReport
        End Get
        Set(ByVal value As PELLANIA.ASFinishedReport)
            _finishedReport = value
        End Set
    End Property

    ''' <summary>
    ''' ReadOnly(True) only stops the grid from editing Version. The public setter still accepts any
    ''' value from code, including Nothing.
    ''' </summary>
    <[ReadOnly](True)>
    Public Property Version() As System.Version
        Get
            Return _version
        End Get
        Set(value As System.Version)
            _version = value
        End Set
    End Property

    ''' <summary>
    ''' An auto-property initialised with a new ASCombined for each instance, which satisfies the
    ''' non-null requirement of Clone's first reassignment.
    ''' </summary>
    <Category("Export Options"),
     DisplayName("Combined Export"),
     TypeConverter(GetType(ExpandableObjectConverter)),
     EditorBrowsable(ComponentModel.EditorBrowsableState.Always)>
    Public Property CombinedExport() As ASCombined = New ASCombined

#End Region

End Class
End Namespace
