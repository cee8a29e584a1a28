' Defines the data exchanged with a licensing web service. VDMUsage is an XML-serializable record
' of workstation details, two time stamps, a Decimal total and many Integer tallies. A set of
' AsyncCompletedEventArgs subclasses hands back the results of asynchronous service calls.
' VDMUsage holds state only: every property is a direct read or write of its private field, so
' whatever fills the object decides every value, and XmlSerializer turns each property into an
' element in the service's namespace. Each event-args class receives an object array, an
' exception, a cancel flag and a caller state object in its Friend constructor, and exposes the
' first array element through Result after checking for a stored error or cancellation.
Imports System.ComponentModel
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace VDM.VDMLicensingService
    
    ''' <summary>
    ''' Flat transfer object with five String fields, two Date fields, one Decimal and otherwise
    ''' Integer fields, each behind a public read/write property. XmlType puts the type in the
    ''' service's XML namespace so that element names line up with what the service expects.
    ''' Serializable also allows runtime serialization of instances, DesignerCategory keeps
    ''' designers from opening it as a component, and DebuggerStepThrough makes the debugger step
    ''' over its accessors.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9037.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://VDMLicensingService.com/")>  _
    Public Class VDMUsage
        
        ''' <summary>
        ''' Backing store for ActivityDate. Date is a value type, so this is never Nothing; a record
        ''' sent without assigning it still carries an element holding Date's default value rather
        ''' than leaving it out.
        ''' </summary>
        Private activityDateField As Date
        
        ''' <summary>
        ''' Backing store for Version. Like every String field here it starts as Nothing, and
        ''' XmlSerializer omits a Nothing string from the message instead of writing an empty
        ''' element, so the receiving side sees the value as absent rather than empty.
        ''' </summary>
        Private versionField As String
        
        ''' <summary>
        ''' Integer key for the owning company; it starts at 0, and nothing in this class checks
        ''' that a real value has been set before the object is serialized.
        ''' </summary>
        Private companyIDField As Integer
        
        ''' <summary>
        ''' Backing store for WorkstationName; this field and workstationDomainField keep exactly
        ''' what was assigned, with no trimming, casing or length limit applied here.
        ''' </summary>
        Private workstationNameField As String
        
        Private workstationDomainField As String
        
        ''' <summary>
        ''' Backing store for OperatingSystem; a free-form string whose format is decided by
        ''' whatever code fills the record.
        ''' </summary>
        Private operatingSystemField As String
        
        ''' <summary>
        ''' Backing store for DotNETVersion, held as text rather than a Version object, so any
        ''' comparison of versions has to parse it first.
        ''' </summary>
        Private dotNETVersionField As String
        
        ''' <summary>
        ''' Start of the Integer tallies. Each begins at 0, and none carries a DefaultValue
        ''' attribute or a companion Specified flag, so XmlSerializer writes every one; an untouched
        ''' tally reaches the service as an explicit 0, not as a missing element.
        ''' </summary>
        Private viewsSearchedField As Integer
        
        Private voVsSearchedField As Integer
        
        ''' <summary>
        ''' Schedule tallies; each is an independent count, and no member here relates one to
        ''' another or keeps a running total across them.
        ''' </summary>
        Private schedulesAddedField As Integer
        
        Private schedulesRanField As Integer
        
        Private schedulesRunNowField As Integer
        
        ''' <summary>
        ''' Tallies whose names mention failed executions; like the rest they are stored unchecked,
        ''' so no rule here keeps one count consistent with another.
        ''' </summary>
        Private runFailedExecutionsField As Integer
        
        Private failedExecutionsRanField As Integer
        
        Private failedExecutionsAddedField As Integer
        
        Private clearedFailedExecutionsField As Integer
        
        Private clearRunningExecutionsField As Integer
        
        Private scheduleCreatedField As Integer
        
        Private scheduleEditedField As Integer
        
        Private masterJobsRanField As Integer
        
        Private executionsAddedField As Integer
        
        Private executionsRanField As Integer
        
        Private executionsFailedField As Integer
        
        ''' <summary>
        ''' View-related tallies. The saved-as, saved-with-data and opened-recent counts are
        ''' separate fields from ViewsSaved and ViewsOpened, and no member here sums or cross-checks
        ''' them.
        ''' </summary>
        Private viewsSavedField As Integer
        
        Private viewsOpenedField As Integer
        
        Private voVsOpenedField As Integer
        
        Private jobsOpenedField As Integer
        
        Private masterJobsSavedField As Integer
        
        Private viewsSavedAsField As Integer
        
        Private viewsOpenedRecentField As Integer
        
        Private masterJobsOpenedField As Integer
        
        ''' <summary>
        ''' Tallies with short names such as Detail, Summary and Chart; they share the Integer type
        ''' and zero default of the others and are reported as one element each.
        ''' </summary>
        Private detailField As Integer
        
        Private summaryField As Integer
        
        Private pivotGridField As Integer
        
        Private chartField As Integer
        
        Private mapField As Integer
        
        Private notesField As Integer
        
        Private advQueryField As Integer
        
        Private finishedReportsDesignerField As Integer
        
        Private finishedReportsViewerField As Integer
        
        ''' <summary>
        ''' Four legacy export tallies, then two preview-related export tallies; they are stored
        ''' independently, so any aggregate export count has to be computed by whoever reads them.
        ''' </summary>
        Private legacyExportAllField As Integer
        
        Private legacyExportDetailField As Integer
        
        Private legacyExportSummaryField As Integer
        
        Private legacyExportChartField As Integer
        
        Private exportWithPreviewField As Integer
        
        Private exportNoPreviewField As Integer
        
        Private expressionsCreatedField As Integer
        
        Private expressionsEditedField As Integer
        
        ''' <summary>
        ''' LoginSuccess and LoginFailure are separate counts; nothing here derives a total or a
        ''' rate from them.
        ''' </summary>
        Private loginSuccessField As Integer
        
        Private loginFailureField As Integer
        
        Private viewSavedWithDataField As Integer
        
        Private advFilteringField As Integer
        
        Private gridClearedField As Integer
        
        Private emailProfileSavedField As Integer
        
        Private updatedField As Integer
        
        Private supportField As Integer
        
        ''' <summary>
        ''' The only Decimal in the record; Decimal keeps the value exact in base ten, so a running
        ''' sum does not drift through repeated binary rounding.
        ''' </summary>
        Private totalSearchTimeField As Decimal
        
        ''' <summary>
        ''' Second time stamp, independent of activityDateField; no member here requires it to be
        ''' earlier than or equal to the activity date.
        ''' </summary>
        Private startTimeField As Date
        
        Private visualizeDesignerField As Integer
        
        Private visualizeViewerField As Integer
        
        Private webAPIField As Integer
        
        ''' <summary>
        ''' Run of tallies prefixed Insights. They echo several general tallies above, such as
        ''' detail, summary, pivot, chart and finished report, but are kept as distinct fields and
        ''' are never summed with them here.
        ''' </summary>
        Private insightsOpenedField As Integer
        
        Private insightsSavedField As Integer
        
        Private insightsSavedAsField As Integer
        
        Private insightsGroupAddedField As Integer
        
        Private insightsRenameGroupField As Integer
        
        Private insightsDeleteGroupField As Integer
        
        Private insightsAddPageField As Integer
        
        Private insightsRenamePageField As Integer
        
        Private insightsDeletePageField As Integer
        
        Private insightsSelectDataField As Integer
        
        Private insightsDetailField As Integer
        
        Private insightsSummaryField As Integer
        
        Private insightsPivotField As Integer
        
        Private insightsChartField As Integer
        
        Private insightsVisualizationField As Integer
        
        Private insightsFinishedReportField As Integer
        
        ''' <summary>
        ''' Options tallies follow; used and created are separate counts for both the global and the
        ''' service options.
        ''' </summary>
        Private schedulerServiceCallField As Integer
        
        Private globalOptionsUsedField As Integer
        
        Private globalOptionsCreatedField As Integer
        
        Private serviceOptionsUsedField As Integer
        
        Private serviceOptionsCreatedField As Integer
        
        Private gaugeField As Integer
        
        Private communityField As Integer
        
        Private newsField As Integer
        
        Private forumField As Integer
        
        ''' <summary>
        ''' Data-source tallies: add and edit counts for DB connections and command tables, plus
        ''' used counts for command tables and the DBF items.
        ''' </summary>
        Private dBConnectionAddField As Integer
        
        Private dBConnectionEditField As Integer
        
        Private commandTableAddField As Integer
        
        Private commandTableEditField As Integer
        
        Private commandTableUsedField As Integer
        
        Private dBFAddField As Integer
        
        Private dBFEditField As Integer
        
        Private dBFUsedField As Integer
        
        ''' <summary>
        ''' Service start, stop and restart tallies, each counted in its own field with no link
        ''' between them.
        ''' </summary>
        Private serviceStartedField As Integer
        
        Private serviceStoppedField As Integer
        
        Private serviceRestartField As Integer
        
        Private settingsClickedField As Integer
        
        ''' <summary>
        ''' License-related tallies for convert, deactivate and view actions; like every field here
        ''' they are plain numbers.
        ''' </summary>
        Private convertLicensesField As Integer
        
        Private deactivateLicensesField As Integer
        
        Private viewLicensesField As Integer
        
        Private logsRefreshedField As Integer
        
        ''' <summary>
        ''' Scheduler tallies, one per kind of output plus no-data, post-command and post-PowerShell
        ''' counts; they stand apart from the general Detail, Summary and Chart tallies above.
        ''' </summary>
        Private schedulerDetailsField As Integer
        
        Private schedulerSummaryField As Integer
        
        Private schedulerChartField As Integer
        
        Private schedulerPivotField As Integer
        
        Private schedulerGaugeField As Integer
        
        Private schedulerFinishedReportField As Integer
        
        Private schedulerInsightsField As Integer
        
        Private schedulerNoDataNoExportField As Integer
        
        Private schedulerPostCommandField As Integer
        
        Private schedulerPostPowerShellField As Integer
        
        ''' <summary>
        ''' Straight pass-through to activityDateField. XmlSerializer writes a Date as xs:dateTime
        ''' and follows its Kind: a UTC value gets a Z suffix, a local value gets the machine's
        ''' offset, and an unspecified one gets neither. Set the Kind deliberately if the service
        ''' compares times.
        ''' </summary>
        Public Property ActivityDate() As Date
            Get
                Return Me.activityDateField
            End Get
            Set
                Me.activityDateField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Returns the field untouched, so an unset Version reads back as Nothing; callers that
        ''' format or compare it should allow for that.
        ''' </summary>
        Public Property Version() As String
            Get
                Return Me.versionField
            End Get
            Set
                Me.versionField = value
            End Set
        End Property
        
        ''' <summary>
        ''' No range check: zero, negatives and any other Integer are stored as given.
        ''' </summary>
        Public Property CompanyID() As Integer
            Get
                Return Me.companyIDField
            End Get
            Set
                Me.companyIDField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Stores whatever is passed, including Nothing or an empty string; Nothing is dropped from
        ''' the XML, while an empty string is written as an empty element.
        ''' </summary>
        Public Property WorkstationName() As String
            Get
                Return Me.workstationNameField
            End Get
            Set
                Me.workstationNameField = value
            End Set
        End Property
        
        Public Property WorkstationDomain() As String
            Get
                Return Me.workstationDomainField
            End Get
            Set
                Me.workstationDomainField = value
            End Set
        End Property
        
        Public Property OperatingSystem() As String
            Get
                Return Me.operatingSystemField
            End Get
            Set
                Me.operatingSystemField = value
            End Set
        End Property
        
        ''' <summary>
        ''' With no XmlElement attribute, the property name itself becomes the element name.
        ''' Renaming DotNETVersion, or any property here, therefore changes the XML the service
        ''' receives.
        ''' </summary>
        Public Property DotNETVersion() As String
            Get
                Return Me.dotNETVersionField
            End Get
            Set
                Me.dotNETVersionField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Typical tally accessor: the setter overwrites rather than adds, so a count is raised by
        ''' reading, adding and writing back, as in ViewsSearched = ViewsSearched + 1. With Visual
        ''' Basic's default overflow checking, that addition throws OverflowException once the value
        ''' is Integer.MaxValue.
        ''' </summary>
        Public Property ViewsSearched() As Integer
            Get
                Return Me.viewsSearchedField
            End Get
            Set
                Me.viewsSearchedField = value
            End Set
        End Property
        
        Public Property VoVsSearched() As Integer
            Get
                Return Me.voVsSearchedField
            End Get
            Set
                Me.voVsSearchedField = value
            End Set
        End Property
        
        Public Property SchedulesAdded() As Integer
            Get
                Return Me.schedulesAddedField
            End Get
            Set
                Me.schedulesAddedField = value
            End Set
        End Property
        
        Public Property SchedulesRan() As Integer
            Get
                Return Me.schedulesRanField
            End Get
            Set
                Me.schedulesRanField = value
            End Set
        End Property
        
        Public Property SchedulesRunNow() As Integer
            Get
                Return Me.schedulesRunNowField
            End Get
            Set
                Me.schedulesRunNowField = value
            End Set
        End Property
        
        Public Property RunFailedExecutions() As Integer
            Get
                Return Me.runFailedExecutionsField
            End Get
            Set
                Me.runFailedExecutionsField = value
            End Set
        End Property
        
        Public Property FailedExecutionsRan() As Integer
            Get
                Return Me.failedExecutionsRanField
            End Get
            Set
                Me.failedExecutionsRanField = value
            End Set
        End Property
        
        Public Property FailedExecutionsAdded() As Integer
            Get
                Return Me.failedExecutionsAddedField
            End Get
            Set
                Me.failedExecutionsAddedField = value
            End Set
        End Property
        
        Public Property ClearedFailedExecutions() As Integer
            Get
                Return Me.clearedFailedExecutionsField
            End Get
            Set
                Me.clearedFailedExecutionsField = value
            End Set
        End Property
        
        Public Property ClearRunningExecutions() As Integer
            Get
                Return Me.clearRunningExecutionsField
            End Get
            Set
                Me.clearRunningExecutionsField = value
            End Set
        End Property
        
        Public Property ScheduleCreated() As Integer
            Get
                Return Me.scheduleCreatedField
            End Get
            Set
                Me.scheduleCreatedField = value
            End Set
        End Property
        
        Public Property ScheduleEdited() As Integer
            Get
                Return Me.scheduleEditedField
            End Get
            Set
                Me.scheduleEditedField = value
            End Set
        End Property
        
        Public Property MasterJobsRan() As Integer
            Get
                Return Me.masterJobsRanField
            End Get
            Set
                Me.masterJobsRanField = value
            End Set
        End Property
        
        Public Property ExecutionsAdded() As Integer
            Get
                Return Me.executionsAddedField
            End Get
            Set
                Me.executionsAddedField = value
            End Set
        End Property
        
        Public Property ExecutionsRan() As Integer
            Get
                Return Me.executionsRanField
            End Get
            Set
                Me.executionsRanField = value
            End Set
        End Property
        
        Public Property ExecutionsFailed() As Integer
            Get
                Return Me.executionsFailedField
            End Get
            Set
                Me.executionsFailedField = value
            End Set
        End Property
        
        Public Property ViewsSaved() As Integer
            Get
                Return Me.viewsSavedField
            End Get
            Set
                Me.viewsSavedField = value
            End Set
        End Property
        
        Public Property ViewsOpened() As Integer
            Get
                Return Me.viewsOpenedField
            End Get
            Set
                Me.viewsOpenedField = value
            End Set
        End Property
        
        Public Property VoVsOpened() As Integer
            Get
                Return Me.voVsOpenedField
            End Get
            Set
                Me.voVsOpenedField = value
            End Set
        End Property
        
        Public Property JobsOpened() As Integer
            Get
                Return Me.jobsOpenedField
            End Get
            Set
                Me.jobsOpenedField = value
            End Set
        End Property
        
        Public Property MasterJobsSaved() As Integer
            Get
                Return Me.masterJobsSavedField
            End Get
            Set
                Me.masterJobsSavedField = value
            End Set
        End Property
        
        Public Property ViewsSavedAs() As Integer
            Get
                Return Me.viewsSavedAsField
            End Get
            Set
                Me.viewsSavedAsField = value
            End Set
        End Property
        
        Public Property ViewsOpenedRecent() As Integer
            Get
                Return Me.viewsOpenedRecentField
            End Get
            Set
                Me.viewsOpenedRecentField = value
            End Set
        End Property
        
        Public Property MasterJobsOpened() As Integer
            Get
                Return Me.masterJobsOpenedField
            End Get
            Set
                Me.masterJobsOpenedField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Detail, like the other one-word tallies, is a plain Integer with no link to
        ''' InsightsDetail or SchedulerDetails; each is read and written only through its own field.
        ''' </summary>
        Public Property Detail() As Integer
            Get
                Return Me.detailField
            End Get
            Set
                Me.detailField = value
            End Set
        End Property
        
        Public Property Summary() As Integer
            Get
                Return Me.summaryField
            End Get
            Set
                Me.summaryField = value
            End Set
        End Property
        
        Public Property PivotGrid() As Integer
            Get
                Return Me.pivotGridField
            End Get
            Set
                Me.pivotGridField = value
            End Set
        End Property
        
        Public Property Chart() As Integer
            Get
                Return Me.chartField
            End Get
            Set
                Me.chartField = value
            End Set
        End Property
        
        Public Property Map() As Integer
            Get
                Return Me.mapField
            End Get
            Set
                Me.mapField = value
            End Set
        End Property
        
        Public Property Notes() As Integer
            Get
                Return Me.notesField
            End Get
            Set
                Me.notesField = value
            End Set
        End Property
        
        Public Property AdvQuery() As Integer
            Get
                Return Me.advQueryField
            End Get
            Set
                Me.advQueryField = value
            End Set
        End Property
        
        Public Property FinishedReportsDesigner() As Integer
            Get
                Return Me.finishedReportsDesignerField
            End Get
            Set
                Me.finishedReportsDesignerField = value
            End Set
        End Property
        
        Public Property FinishedReportsViewer() As Integer
            Get
                Return Me.finishedReportsViewerField
            End Get
            Set
                Me.finishedReportsViewerField = value
            End Set
        End Property
        
        ''' <summary>
        ''' LegacyExportAll is stored on its own and is not computed from the detail, summary and
        ''' chart export tallies.
        ''' </summary>
        Public Property LegacyExportAll() As Integer
            Get
                Return Me.legacyExportAllField
            End Get
            Set
                Me.legacyExportAllField = value
            End Set
        End Property
        
        Public Property LegacyExportDetail() As Integer
            Get
                Return Me.legacyExportDetailField
            End Get
            Set
                Me.legacyExportDetailField = value
            End Set
        End Property
        
        Public Property LegacyExportSummary() As Integer
            Get
                Return Me.legacyExportSummaryField
            End Get
            Set
                Me.legacyExportSummaryField = value
            End Set
        End Property
        
        Public Property LegacyExportChart() As Integer
            Get
                Return Me.legacyExportChartField
            End Get
            Set
                Me.legacyExportChartField = value
            End Set
        End Property
        
        Public Property ExportWithPreview() As Integer
            Get
                Return Me.exportWithPreviewField
            End Get
            Set
                Me.exportWithPreviewField = value
            End Set
        End Property
        
        Public Property ExportNoPreview() As Integer
            Get
                Return Me.exportNoPreviewField
            End Get
            Set
                Me.exportNoPreviewField = value
            End Set
        End Property
        
        Public Property ExpressionsCreated() As Integer
            Get
                Return Me.expressionsCreatedField
            End Get
            Set
                Me.expressionsCreatedField = value
            End Set
        End Property
        
        Public Property ExpressionsEdited() As Integer
            Get
                Return Me.expressionsEditedField
            End Get
            Set
                Me.expressionsEditedField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Setting LoginSuccess leaves LoginFailure and every other member unchanged; each setter
        ''' in this class touches exactly one field.
        ''' </summary>
        Public Property LoginSuccess() As Integer
            Get
                Return Me.loginSuccessField
            End Get
            Set
                Me.loginSuccessField = value
            End Set
        End Property
        
        Public Property LoginFailure() As Integer
            Get
                Return Me.loginFailureField
            End Get
            Set
                Me.loginFailureField = value
            End Set
        End Property
        
        Public Property ViewSavedWithData() As Integer
            Get
                Return Me.viewSavedWithDataField
            End Get
            Set
                Me.viewSavedWithDataField = value
            End Set
        End Property
        
        Public Property AdvFiltering() As Integer
            Get
                Return Me.advFilteringField
            End Get
            Set
                Me.advFilteringField = value
            End Set
        End Property
        
        Public Property GridCleared() As Integer
            Get
                Return Me.gridClearedField
            End Get
            Set
                Me.gridClearedField = value
            End Set
        End Property
        
        Public Property EmailProfileSaved() As Integer
            Get
                Return Me.emailProfileSavedField
            End Get
            Set
                Me.emailProfileSavedField = value
            End Set
        End Property
        
        Public Property Updated() As Integer
            Get
                Return Me.updatedField
            End Get
            Set
                Me.updatedField = value
            End Set
        End Property
        
        Public Property Support() As Integer
            Get
                Return Me.supportField
            End Get
            Set
                Me.supportField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Pass-through for the Decimal total. XmlSerializer writes it as xs:decimal, so a value
        ''' such as 12.5 is sent as 12.5 without the binary rounding a Double could introduce. No
        ''' unit travels with the number.
        ''' </summary>
        Public Property TotalSearchTime() As Decimal
            Get
                Return Me.totalSearchTimeField
            End Get
            Set
                Me.totalSearchTimeField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Same rules as ActivityDate: the Date default is sent when the value is unassigned, and
        ''' the value's Kind decides the zone marker in the XML.
        ''' </summary>
        Public Property StartTime() As Date
            Get
                Return Me.startTimeField
            End Get
            Set
                Me.startTimeField = value
            End Set
        End Property
        
        Public Property VisualizeDesigner() As Integer
            Get
                Return Me.visualizeDesignerField
            End Get
            Set
                Me.visualizeDesignerField = value
            End Set
        End Property
        
        Public Property VisualizeViewer() As Integer
            Get
                Return Me.visualizeViewerField
            End Get
            Set
                Me.visualizeViewerField = value
            End Set
        End Property
        
        Public Property WebAPI() As Integer
            Get
                Return Me.webAPIField
            End Get
            Set
                Me.webAPIField = value
            End Set
        End Property
        
        ''' <summary>
        ''' First of the Insights accessors; each maps to its own field, and its property name is
        ''' the element name the service receives.
        ''' </summary>
        Public Property InsightsOpened() As Integer
            Get
                Return Me.insightsOpenedField
            End Get
            Set
                Me.insightsOpenedField = value
            End Set
        End Property
        
        Public Property InsightsSaved() As Integer
            Get
                Return Me.insightsSavedField
            End Get
            Set
                Me.insightsSavedField = value
            End Set
        End Property
        
        Public Property InsightsSavedAs() As Integer
            Get
                Return Me.insightsSavedAsField
            End Get
            Set
                Me.insightsSavedAsField = value
            End Set
        End Property
        
        Public Property InsightsGroupAdded() As Integer
            Get
                Return Me.insightsGroupAddedField
            End Get
            Set
                Me.insightsGroupAddedField = value
            End Set
        End Property
        
        Public Property InsightsRenameGroup() As Integer
            Get
                Return Me.insightsRenameGroupField
            End Get
            Set
                Me.insightsRenameGroupField = value
            End Set
        End Property
        
        Public Property InsightsDeleteGroup() As Integer
            Get
                Return Me.insightsDeleteGroupField
            End Get
            Set
                Me.insightsDeleteGroupField = value
            End Set
        End Property
        
        Public Property InsightsAddPage() As Integer
            Get
                Return Me.insightsAddPageField
            End Get
            Set
                Me.insightsAddPageField = value
            End Set
        End Property
        
        Public Property InsightsRenamePage() As Integer
            Get
                Return Me.insightsRenamePageField
            End Get
            Set
                Me.insightsRenamePageField = value
            End Set
        End Property
        
        Public Property InsightsDeletePage() As Integer
            Get
                Return Me.insightsDeletePageField
            End Get
            Set
                Me.insightsDeletePageField = value
            End Set
        End Property
        
        Public Property InsightsSelectData() As Integer
            Get
                Return Me.insightsSelectDataField
            End Get
            Set
                Me.insightsSelectDataField = value
            End Set
        End Property
        
        Public Property InsightsDetail() As Integer
            Get
                Return Me.insightsDetailField
            End Get
            Set
                Me.insightsDetailField = value
            End Set
        End Property
        
        Public Property InsightsSummary() As Integer
            Get
                Return Me.insightsSummaryField
            End Get
            Set
                Me.insightsSummaryField = value
            End Set
        End Property
        
        Public Property InsightsPivot() As Integer
            Get
                Return Me.insightsPivotField
            End Get
            Set
                Me.insightsPivotField = value
            End Set
        End Property
        
        Public Property InsightsChart() As Integer
            Get
                Return Me.insightsChartField
            End Get
            Set
                Me.insightsChartField = value
            End Set
        End Property
        
        Public Property InsightsVisualization() As Integer
            Get
                Return Me.insightsVisualizationField
            End Get
            Set
                Me.insightsVisualizationField = value
            End Set
        End Property
        
        Public Property InsightsFinishedReport() As Integer
            Get
                Return Me.insightsFinishedReportField
            End Get
            Set
                Me.insightsFinishedReportField = value
            End Set
        End Property
        
        Public Property SchedulerServiceCall() As Integer
            Get
                Return Me.schedulerServiceCallField
            End Get
            Set
                Me.schedulerServiceCallField = value
            End Set
        End Property
        
        Public Property GlobalOptionsUsed() As Integer
            Get
                Return Me.globalOptionsUsedField
            End Get
            Set
                Me.globalOptionsUsedField = value
            End Set
        End Property
        
        Public Property GlobalOptionsCreated() As Integer
            Get
                Return Me.globalOptionsCreatedField
            End Get
            Set
                Me.globalOptionsCreatedField = value
            End Set
        End Property
        
        Public Property ServiceOptionsUsed() As Integer
            Get
                Return Me.serviceOptionsUsedField
            End Get
            Set
                Me.serviceOptionsUsedField = value
            End Set
        End Property
        
        Public Property ServiceOptionsCreated() As Integer
            Get
                Return Me.serviceOptionsCreatedField
            End Get
            Set
                Me.serviceOptionsCreatedField = value
            End Set
        End Property
        
        Public Property Gauge() As Integer
            Get
                Return Me.gaugeField
            End Get
            Set
                Me.gaugeField = value
            End Set
        End Property
        
        Public Property Community() As Integer
            Get
                Return Me.communityField
            End Get
            Set
                Me.communityField = value
            End Set
        End Property
        
        Public Property News() As Integer
            Get
                Return Me.newsField
            End Get
            Set
                Me.newsField = value
            End Set
        End Property
        
        Public Property Forum() As Integer
            Get
                Return Me.forumField
            End Get
            Set
                Me.forumField = value
            End Set
        End Property
        
        ''' <summary>
        ''' The property name keeps its two-capital prefix, and since the element name comes from
        ''' the property, that exact casing is what goes over the wire.
        ''' </summary>
        Public Property DBConnectionAdd() As Integer
            Get
                Return Me.dBConnectionAddField
            End Get
            Set
                Me.dBConnectionAddField = value
            End Set
        End Property
        
        Public Property DBConnectionEdit() As Integer
            Get
                Return Me.dBConnectionEditField
            End Get
            Set
                Me.dBConnectionEditField = value
            End Set
        End Property
        
        Public Property CommandTableAdd() As Integer
            Get
                Return Me.commandTableAddField
            End Get
            Set
                Me.commandTableAddField = value
            End Set
        End Property
        
        Public Property CommandTableEdit() As Integer
            Get
                Return Me.commandTableEditField
            End Get
            Set
                Me.commandTableEditField = value
            End Set
        End Property
        
        Public Property CommandTableUsed() As Integer
            Get
                Return Me.commandTableUsedField
            End Get
            Set
                Me.commandTableUsedField = value
            End Set
        End Property
        
        Public Property DBFAdd() As Integer
            Get
                Return Me.dBFAddField
            End Get
            Set
                Me.dBFAddField = value
            End Set
        End Property
        
        Public Property DBFEdit() As Integer
            Get
                Return Me.dBFEditField
            End Get
            Set
                Me.dBFEditField = value
            End Set
        End Property
        
        Public Property DBFUsed() As Integer
            Get
                Return Me.dBFUsedField
            End Get
            Set
                Me.dBFUsedField = value
            End Set
        End Property
        
        Public Property ServiceStarted() As Integer
            Get
                Return Me.serviceStartedField
            End Get
            Set
                Me.serviceStartedField = value
            End Set
        End Property
        
        Public Property ServiceStopped() As Integer
            Get
                Return Me.serviceStoppedField
            End Get
            Set
                Me.serviceStoppedField = value
            End Set
        End Property
        
        Public Property ServiceRestart() As Integer
            Get
                Return Me.serviceRestartField
            End Get
            Set
                Me.serviceRestartField = value
            End Set
        End Property
        
        Public Property SettingsClicked() As Integer
            Get
                Return Me.settingsClickedField
            End Get
            Set
                Me.settingsClickedField = value
            End Set
        End Property
        
        ''' <summary>
        ''' License tallies are counters like the rest; setting one only stores a number and
        ''' triggers no other action.
        ''' </summary>
        Public Property ConvertLicenses() As Integer
            Get
                Return Me.convertLicensesField
            End Get
            Set
                Me.convertLicensesField = value
            End Set
        End Property
        
        Public Property DeactivateLicenses() As Integer
            Get
                Return Me.deactivateLicensesField
            End Get
            Set
                Me.deactivateLicensesField = value
            End Set
        End Property
        
        Public Property ViewLicenses() As Integer
            Get
                Return Me.viewLicensesField
            End Get
            Set
                Me.viewLicensesField = value
            End Set
        End Property
        
        Public Property LogsRefreshed() As Integer
            Get
                Return Me.logsRefreshedField
            End Get
            Set
                Me.logsRefreshedField = value
            End Set
        End Property
        
        Public Property SchedulerDetails() As Integer
            Get
                Return Me.schedulerDetailsField
            End Get
            Set
                Me.schedulerDetailsField = value
            End Set
        End Property
        
        Public Property SchedulerSummary() As Integer
            Get
                Return Me.schedulerSummaryField
            End Get
            Set
                Me.schedulerSummaryField = value
            End Set
        End Property
        
        Public Property SchedulerChart() As Integer
            Get
                Return Me.schedulerChartField
            End Get
            Set
                Me.schedulerChartField = value
            End Set
        End Property
        
        Public Property SchedulerPivot() As Integer
            Get
                Return Me.schedulerPivotField
            End Get
            Set
                Me.schedulerPivotField = value
            End Set
        End Property
        
        Public Property SchedulerGauge() As Integer
            Get
                Return Me.schedulerGaugeField
            End Get
            Set
                Me.schedulerGaugeField = value
            End Set
        End Property
        
        Public Property SchedulerFinishedReport() As Integer
            Get
                Return Me.schedulerFinishedReportField
            End Get
            Set
                Me.schedulerFinishedReportField = value
            End Set
        End Property
        
        Public Property SchedulerInsights() As Integer
            Get
                Return Me.schedulerInsightsField
            End Get
            Set
                Me.schedulerInsightsField = value
            End Set
        End Property
        
        Public Property SchedulerNoDataNoExport() As Integer
            Get
                Return Me.schedulerNoDataNoExportField
            End Get
            Set
                Me.schedulerNoDataNoExportField = value
            End Set
        End Property
        
        Public Property SchedulerPostCommand() As Integer
            Get
                Return Me.schedulerPostCommandField
            End Get
            Set
                Me.schedulerPostCommandField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Last of the tallies. Like every accessor in this class it reads and writes one field
        ''' with no side effect, so the order in which properties are set does not matter.
        ''' </summary>
        Public Property SchedulerPostPowerShell() As Integer
            Get
                Return Me.schedulerPostPowerShellField
            End Get
            Set
                Me.schedulerPostPowerShellField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Completion data for one asynchronous service call. The base AsyncCompletedEventArgs keeps
    ''' Error, Cancelled and UserState; this subclass adds only the raw results array and exposes
    ''' its first element, typed as Object.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9037.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class CreateTrialLicenseCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Raw return values of the call; only index 0 is read, so any further entries are ignored
        ''' by this class.
        ''' </summary>
        Private results As Object()
        
        ''' <summary>
        ''' Friend, so only code in this assembly can create one. The exception, cancel flag and
        ''' caller state go straight to the base constructor, and the array reference is stored as
        ''' given, so later changes to that array show through Result.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        ''' <summary>
        ''' Reading Result first calls RaiseExceptionIfNecessary. It throws a
        ''' TargetInvocationException wrapping Error when the call failed and an
        ''' InvalidOperationException when the call was cancelled, so a handler should check Error
        ''' and Cancelled before reading Result. On success the element comes back as an untyped
        ''' Object, possibly Nothing, and the caller must cast it.
        ''' </summary>
        Public ReadOnly Property Result() As Object
            Get
                Me.RaiseExceptionIfNecessary
                ' An empty results array makes this index throw IndexOutOfRangeException, and a
                ' Nothing array throws NullReferenceException; the constructor accepts both
                ' without checking.
                Return Me.results(0)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Same completion pattern, but Result is typed as String.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9037.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class EchoIPCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results As Object()
        
        ''' <summary>
        ''' Builds the event data; the error and cancellation state live in the base class, which is
        ''' what RaiseExceptionIfNecessary later inspects.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As String
            Get
                Me.RaiseExceptionIfNecessary
                ' CType from Object to String returns Nothing for a Nothing element and converts
                ' other primitive values to text rather than throwing; an Integer 5, for example,
                ' becomes the text 5.
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Completion data whose Result stays an untyped Object; its concrete type is whatever the call
    ''' deserialized.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9037.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class GetDistributorCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results As Object()
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        ''' <summary>
        ''' Error and cancellation are raised before the element is read, so a failed call never
        ''' yields a partial or default Result here.
        ''' </summary>
        Public ReadOnly Property Result() As Object
            Get
                Me.RaiseExceptionIfNecessary
                Return Me.results(0)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Another Object-typed completion class; its constructor and Result behave as in the classes
    ''' above and differ only in name.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9037.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class CreateLicenseCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results As Object()
        
        ''' <summary>
        ''' The base class receives exception, cancelled and userState; UserState lets one handler
        ''' tell several outstanding calls apart by the token passed when each call was started.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As Object
            Get
                Me.RaiseExceptionIfNecessary
                ' Returns results(0) as is; when that element is Nothing, Result is Nothing even
                ' though the call succeeded.
                Return Me.results(0)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Completion data whose Result is converted to Boolean.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9037.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class CheckCommunityFeedCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results As Object()
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As Boolean
            Get
                Me.RaiseExceptionIfNecessary
                ' CType to Boolean turns a Nothing element into False, so a missing value cannot
                ' be told apart from a real False. A String element holding True, False or a
                ' number is parsed, and any other text throws InvalidCastException.
                Return CType(Me.results(0),Boolean)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' String-typed completion data, built and read the same way as the EchoIP class.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9037.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class CommunityFeedCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results As Object()
        
        ''' <summary>
        ''' Friend constructor; the array is kept without copying, and nothing in this class
        ''' modifies it afterwards.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        ''' <summary>
        ''' Throws on error or cancellation first; otherwise converts the first element to String,
        ''' giving Nothing when that element is Nothing.
        ''' </summary>
        Public ReadOnly Property Result() As String
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' String-typed completion data matching the CommunityFeed class.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9037.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class NewsFeedCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results As Object()
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        ''' <summary>
        ''' Result converts results(0) with CType, so a successful call whose element is Nothing
        ''' reads as Nothing, not as an empty string.
        ''' </summary>
        Public ReadOnly Property Result() As String
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' One more String-typed completion class; only its name separates it from the NewsFeed one.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9037.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class MessageFeedCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results As Object()
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        ''' <summary>
        ''' Raises stored failures before conversion; each read repeats the check and the
        ''' conversion, since nothing is cached.
        ''' </summary>
        Public ReadOnly Property Result() As String
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Object-typed completion data; the caller casts Result to the type the call actually
    ''' returned.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9037.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class CheckForUpdateCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results As Object()
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        ''' <summary>
        ''' Untyped Result: no conversion happens in this getter, so a wrong cast fails in the
        ''' caller's code rather than here.
        ''' </summary>
        Public ReadOnly Property Result() As Object
            Get
                Me.RaiseExceptionIfNecessary
                Return Me.results(0)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Last of the completion classes, again with an Object-typed Result.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9037.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class CheckVersionCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results As Object()
        
        ''' <summary>
        ''' Passes exception, cancelled and userState to the base class. If an exception is set,
        ''' Result throws before the array is indexed, so the array's contents do not matter for a
        ''' failed call.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As Object
            Get
                Me.RaiseExceptionIfNecessary
                ' Returns the first element unchanged; reading Result twice gives the same object,
                ' because the array field is only assigned in the constructor.
                Return Me.results(0)
            End Get
        End Property
    End Class
    
End Namespace
