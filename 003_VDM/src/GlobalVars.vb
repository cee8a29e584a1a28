' Holds the program's shared module-level state: settings objects, connection and licence flags,
' grid views, datasets, report-layout holders and builder counters, which other code reads and
' writes directly and which keeps its value until something resets it. The module also has helper
' functions. The identifier helpers strip or add bracket or double-quote delimiters on SQL names,
' and they split dotted names to treat each part alone. AceStandardQuery posts a JSON query to a
' web endpoint. It passes both a successful reply and any WebException body through the non-JSON
' detector and the HTML extractors, logging and throwing on failure. Option Compare Text makes the
' = , <> and Select Case string comparisons here ignore case.
Option Compare Text

Imports System.IO
Imports System.Net
Imports System.Windows.Forms
Imports DevExpress.XtraEditors
Imports DevExpress.XtraPivotGrid
Imports Microsoft.VisualBasic.ApplicationServices

Partial Module GlobalVars

#Region "Class and Type Definitions"

    Public DotNETInstalled As Boolean
    Public ExpressRegisterDate As Date
    Public LastAdvQueryLocation As DevExpress.XtraRichEdit.API.Native.DocumentPosition

    ''' <summary>
    ''' Three independent Settings instances. Only VDMSettings is read in this module: the
    ''' identifier helpers read its SpecialCharacterSupport and SCSBrackets values, so which
    ''' instance gets loaded decides how SQL names are delimited.
    ''' </summary>
    Friend VDMSettings As New Settings()
    Friend GlobalVDMSettings As New Settings()
    Friend ServiceVDMSettings As New Settings()
    Friend SSettings As New ServiceSettings()
    Friend AppConnections As New ApplicationConnections()


    Public CmdTable As CommandTable

    Public WebViewParameters As String()

    Public CommandParameters As String()

    Public CommandLineArgs As String()

    Public IsNonValidating As Boolean

    Public VisualizeInitiatedSearch As Boolean

    ''' <summary>
    ''' Both are declared As Object, so any arithmetic on them is late bound and their type is
    ''' whatever was last assigned.
    ''' </summary>
    Public widthscale, heightscale As Object
    Public RemoveSummaryFun As Boolean
    Public ASUncheckedFromCancel As Boolean

    Public FieldFormats As String()
    Public LinkingOptions As String()
    Public DetailDataMemStream As System.IO.MemoryStream
    Public SaveViewWithData As Boolean
    Public SaveFileDialogCanceled As Boolean

    Public VDMListArray As String()

    Friend WithEvents DvgReportResultsColumnView As DevExpress.XtraGrid.Views.Base.ColumnView
    Friend WithEvents DvgSummaryView As DevExpress.XtraGrid.Views.Base.ColumnView
    Friend WithEvents DvgTotalsView As DevExpress.XtraGrid.Views.Base.ColumnView
    Public VDMOptions As String()
    Public DVDetails As DataView


    Public RDLFileName As String

    Public LoadingAllTables As Boolean

    ''' <summary>
    ''' These streams are held at module level, so the code that opens one must also close it and
    ''' clear it; nothing in this module does.
    ''' </summary>
    Public FinishedReportSaveFileStream As System.IO.FileStream
    Public VisualizeDataSaveFileStream As System.IO.FileStream

    Public GroupTotalsAvailable As Boolean
    Public ViewChangesMade As Boolean
    Public ExcludedExpression, HasExpressionFilter As Boolean
    Public LogonConnection As VDMConnection
    Public SelectedVariableFilter As VDMVariableFilter
    ''' <summary>
    ''' Starts as an empty string rather than Nothing, so callers can test it with &lt;&gt; ""
    ''' without a null check.
    ''' </summary>
    Public DataFileToTableError As String = ""

    Public DotNETVersion As String = ""
#End Region

#Region "Variable Declarations"
    Public ProcessID As Integer = 0
    Public ApplicationCount As Integer = 0
    Public VoVParametersProcessed As Boolean = False
    Public FirstOpenView As Boolean = False
    Public DataSearchedBindSummary As Boolean = False
    Public SplitString As String = "Br!dgeW0rksSplITSTRING"
    Public ExpressFullTrial As Boolean = False
    Public EnableUsage As Boolean = True
    Public LogonFormLoaded As Boolean = False
    Public CrystalFile As String = ""
    Public CrystalMigrationStep As Integer = 0
    Public CrystalReportOpened As Boolean = False
    Public ViewSearched As Boolean = False
    Public RunningAPI As Boolean = False
    Public CommandLineControl As String = ""
    Public CommandView As String = ""
    Public OpenCommandView As Boolean = False
    Public ServiceAccount As Boolean = False
    Public ServiceAccountOpenWithSetup As Boolean = False
    ''' <summary>
    ''' Starts as an empty list, not Nothing, so it can be enumerated or added to before any
    ''' connection is found.
    ''' </summary>
    Public AvailableSQLConnections As List(Of String) = New List(Of String)
    Public LicenseService As Licensing = New Licensing()
    Public AddAdvQueryItem As Boolean = False
    Public AdvQueryBackspace As Boolean = False
    Public ViewSQLQuery As Boolean = False
    Public ImportSQLQuery As Boolean = False
    Public ImportCommandFields As Boolean = False
    Public WebAPISessionID As String = ""
    Public WRUserName As String = "" 'Current Application User
    Public WRRole As String = "" 'Current VDM Role
    Public WREmail As String = ""

    Public ConnectionVersion As String = ""
    Public EncryptedView As Boolean = False

    Public VoVRebuilt As Boolean = False
    Public DontRunSleep As Boolean
    Public CloseVDM As Boolean = True
    Public QuaneVoVersion As Version = New Version("0.0.0.0")

    Public ViewOnly As Boolean = False
    Public Express As Boolean = False
    Public DeveloperLicense As Boolean = False
    Public IP As String = ""
    Public UpdateURL As String = ""
    Public ReleaseNotesURL As String = ""
    Public SupportURL As String = ""
    Public ForumURL As String = ""
    Public NewsURL As String = ""

    Public AgencyLicense As Boolean = True
    Public Usage As VDMUsage = New VDMUsage()
#End Region

#Region "Local Variable Definitions"

    Public FirstLoginConnection As DatabaseConnection = New DatabaseConnection()


#Region "Form variables"
    ''' <summary>
    ''' Boolean to indicate if a table has been dragged before and executed.
    ''' </summary>
    Public TableAddedForDrag As Boolean = False
    Public Cell As Integer = 0

    ''' <summary>
    ''' Stores the list of templates used to generate a view
    ''' </summary>
    Public TemplatesRun As New List(Of String)

    Public SQLTableName As String = ""
    Public ApplicationName As String = "VDM"

    Public DBconnection As String = ""

    Public DatabaseType As New ArrayList()

    Public PopulateFormulaParameters As Boolean = True
    Public LoadExpressions As Boolean = True

    Public VDMLargeListSearchStringArray As New ArrayList()
    Public VDMLargeListSearchSummaryStringArray As New ArrayList()

    Public VDMLargeListArray As New ArrayList()
    Public VDMLargeListSummaryArray As New ArrayList()

#End Region

#Region "Formulas/Expressions Variables"


    Public LastTableNames As String = ""
    Public FormulaReportFields As New ArrayList()
    Public FormulaFilters As New ArrayList()
    Public ExpressionFields As New ArrayList()
    Public ExpressionFilters As New ArrayList()
    Public SortReportFields As New ArrayList()
#End Region

#Region "Graphical Linking Variables"
    Public GraphicalListBoxArray As New ArrayList()
    ''' <summary>
    ''' The number of additional panels in the link tab
    ''' </summary>
    Public GraphicalLinkPanelCount As Integer = 0

    ''' <summary>
    ''' The left value of the last panel in the Link Panel
    ''' </summary>
    Public LastPanelLeftValue As Integer = 25

    Public VoVLastPanelLeftValue As Integer = 25


    ''' <summary>
    ''' The number of additional list boxes in the link tab
    ''' </summary>
    Public GraphicalLinkListBoxCount As Integer = 0

    ''' <summary>
    ''' List of current Graphical Viewbuilder Objects
    ''' </summary>
    Public VoVGraphicalListBoxArray As ArrayList = New ArrayList()

    ''' <summary>
    ''' VoV Graphical Viewbuilder Object Panel Count
    ''' </summary>
    Public VoVGraphicalLinkPanelCount As Integer = 0

    ''' <summary>
    ''' VoV Graphical Viewbuilder List Count
    ''' </summary>
    Public VoVGraphicalLinkListBoxCount As Integer = 0
#End Region

#Region "View Variables"

    Public VoVViewTypeArray As ArrayList = New ArrayList()
    Public VoVViewType As String = ""

    ''' <summary>
    ''' String to hold grouping information for openview
    ''' </summary>
    Public GroupStatement As String = ""

    ''' <summary>
    ''' String to hold linking/joins actually used during view opening
    ''' </summary>
    Public OpenViewCrystalLinking As String = ""

    Public ClientSideSortStatement As String = ""


#End Region

#Region "Radial Gauge Properties"

    ''' <summary>
    ''' One shared instance that is changed in place, so gauge settings carry from one use to the
    ''' next unless they are reset.
    ''' </summary>
    Public GaugeProp As New GaugeProperty()

#End Region

    Public RestoreGridLayout As Boolean = True
    Public RestoreSummaryGridLayout As Boolean = True
    Public HasSavedData As Boolean = False
    Public VDMError As Integer = 0
    Public CQVFileName As String = ""
    Public LastCQVFileName As String = ""
    Public VoVJobName As String = ""
    Public ListFileName As String = ""
    Public InvalidLicenseFile As Boolean = False
    Public BWDashBoards As Boolean = False
    Public FavoriteTables As New ArrayList()
    Public UseFavoriteTables As Boolean = False
    Public OpenedVDMFile As Boolean = False
    Public VDMList As String = ""
    Public SearchStringSummary As String = ""
    Public ConnectionProfileLoadFailed As Boolean = False
    Public LastSelectedAdvQueryField As String = ""
    Public LoadedView As String = ""
    Public VDMConnectionProfile As New ConnectionProfile()
    Public VoVConnectionChanged As Boolean = False
    Public ReservedWordFilteringValue As String = ""
    Public AdvQueryFields As New DataSet()
    Public DescriptionsForTable As New DataTable()
    Public SelectedMasterJob As String = ""
    Public VDMCSGroupedFieldsName As New List(Of VDMGroup)()
    Public VDMCSSummaryFieldsName As New List(Of VDMSummary)()
    Public dsMTMDVG As New DataSet()
    Public dsDrillDown As New DataSet()
    Public dtDVDetails As New DataTable()
    Public dtDVSummary As New DataTable()
    Public dsVoV As New DataSet()
    Public dsDecile As New DataSet()
    Public MasterList As String = ""
    Public SummaryFormulasToBeRemoved As New ArrayList()
    ''' <summary>
    ''' The constructor arguments set DataSetName and TableName, which become the element names if
    ''' these objects are written to XML.
    ''' </summary>
    Public dsVDMTables As New DataSet("VDM Tables")
    Public dtSummary As New DataTable("Summary")
    Public dtSummaryFiltered As New DataTable("Filtered Summary")
    Public dtMTM As New DataTable("MTM")
    Public dtDrillDown As New DataTable("Drill Down")
    Public VDMOptConnType As String = ""
    Public VDMOptDSN As String = ""
    Public FormatAsCurrency As Boolean = False
    Public DVFilterArrayList As New ArrayList()
    Public QuickLogon As Boolean = False
    Public TableFilterLocate As String = ""
    Public TableFilterHide As String = ""
    Public FieldsFilterLocate As String = ""
    Public MonthGroupingAndSummaryFormula As Boolean = False
    Public RDLImageCount As Integer = 1
    Public RDLChartCount As Integer = 1
    Public GroupTextBoxCount As Integer = 0
    Public GroupCount As Integer = 0
    Public RDLFiscalYearStartMonth As Integer = 0
    Public MatchRDLParameters As Boolean = False
    Public OriginalMasterJobParameters As New ArrayList()
    Public RDLTables As New ArrayList()
    Public RDLParameters As New ArrayList()
    Public SavingRdlFile As Boolean = False
    Public TotalMembers As Integer = 0
    Public LevelsAdded As Integer = 0

    ''' <summary>
    ''' Each report-property holder is a single shared instance that report building fills in place.
    ''' Values from one report persist into the next unless they are cleared.
    ''' </summary>
    Public ReportHeaderProperties As New ReportProperties.HeaderProperties
    Public ReportBodyProperties As New ReportProperties.BodyProperties
    Public ReportPageProperties As New ReportProperties.PageProperties
    Public ReportFooterProperties As New ReportProperties.FooterProperties
    Public ReportImageProperties As New ReportProperties.ImageProperties
    Public ReportChartProperties As New ReportProperties.ChartProperties
    Public RDLReportProperty As New ReportProperties.ReportProperty

#End Region

#Region "Report Properties"


    Public OpenFRVoVFile As Boolean = False

    Public HeaderItems As ArrayList = New ArrayList()
    Public BodyItems As ArrayList = New ArrayList()
    Public FooterItems As ArrayList = New ArrayList()

    Public TablesProperties As ArrayList = New ArrayList()

    Public AllTableSelectedFields As ArrayList = New ArrayList()

    Public TableGrouping As ArrayList = New ArrayList()

    Public CurrentConnectionProfile As String = ""
    Public CurrentPallette As String = ""

    ''' <summary>
    ''' Four separate DefaultField instances, so changing the defaults for one header or row kind
    ''' leaves the others untouched.
    ''' </summary>
    Public DefaultColumnHeader As ReportProperties.DefaultField = New ReportProperties.DefaultField()
    Public DefaultRowHeader As ReportProperties.DefaultField = New ReportProperties.DefaultField()
    Public DefaultDetailRow As ReportProperties.DefaultField = New ReportProperties.DefaultField()
    Public DefaultTotalsRow As ReportProperties.DefaultField = New ReportProperties.DefaultField()

    Public CurrentTablixProperty As ReportProperties.Tablix = New ReportProperties.Tablix()

    Public tablixes As ArrayList = New ArrayList()
    Public DetailFields As ArrayList = New ArrayList()
    Public SummaryFields As ArrayList = New ArrayList()
    Public DetailValues As ArrayList = New ArrayList()


    Public RunInfo As CurrentInfo = New CurrentInfo()
    Public CurrentVoVBuilder As ViewInfo = New ViewInfo()

#End Region

#Region "Finished Reports"
    Public SaveFinishedReport As Boolean = False
    Public SaveVisualizeData As Boolean = False
#End Region

#Region "VDM Map"
    Public VDMMapProperty As MapProperty = New MapProperty()
    Public RefreshVDMMap As Boolean = True
    Public MapConnectionString As String = ""
#End Region

    Public GroupTotalsInfo As New ArrayList()

    ''' <summary>
    ''' Boolean value sent in vdm registry call, on open view, to indicate if the VDM Details tab should be opend first or the VDM Summary Tab
    ''' </summary>
    Public SetTabToDetails As Boolean = True

    Public VDMReportTablesCreated As Boolean = False

    Public ExpressionFilterStatement As String = ""

    ''' <summary>
    ''' Typed lists start empty rather than Nothing, so callers can add or enumerate without first
    ''' creating them.
    ''' </summary>
    Public ViewDBFunctions As List(Of DBF) = New List(Of DBF)()
    Public ParametersWithTypes As List(Of ParameterOperator) = New List(Of ParameterOperator)()

    Public ViewOpening As Boolean = False

    Public HasMasterDeskTable As Boolean = False

    ''' <summary>
    ''' Created with no columns; whatever code first fills it must define its schema.
    ''' </summary>
    Public DTViewErrors As DataTable = New DataTable()

    Public MasterJobEdited As Boolean = False

    Public SelectedSchema As String = ""

    ''' <summary>
    ''' The amount, specified by the user, of records to return from the SEL TOP functionality
    ''' </summary>
    Public SelectTopTenAmount As Integer = 0

    ''' <summary>
    ''' Boolean indicating whether the user is specifying  SELECT TOP top records to be returned by the query
    ''' </summary>
    Public SelectTopTenEnabled As Boolean = False

    Public QueriesFailed As List(Of QueryError) = New List(Of QueryError)()

    ''' <summary>
    ''' Validate the identifiers for user special characters, need returns true if a
    ''' delimiter is needed regardless of the SpecialCharacterSupport setting.
    ''' </summary>
    Friend Function IdentifierNeedsDelimiters(ByVal identifier As String) As Boolean
        ' With SpecialCharacterSupport on, every identifier is reported as needing delimiters,
        ' even an empty or already delimited one; the checks below run only when it is off.
        If VDMSettings.SpecialCharacterSupport Then Return True
        If String.IsNullOrWhiteSpace(identifier) Then Return False
        Dim v = identifier.Trim()
        ' A name already wrapped in a matching pair of brackets or quotes needs nothing more, e.g.
        ' [Order Date] gives False.
        If (v.StartsWith("["c) AndAlso v.EndsWith("]"c)) OrElse (v.StartsWith(""""c) AndAlso v.EndsWith(""""c)) Then
            Return False
        End If
        ' Whitespace, a hyphen or a parenthesis anywhere triggers delimiting. Order Date and
        ' Net(Amt) give True, OrderDate gives False. Dots are not in the set, so a dotted name is
        ' judged as a whole.
        Return System.Text.RegularExpressions.Regex.IsMatch(v, "[\s\-\(\)]")
    End Function  ' IdentifierNeedsDelimiters 

    ''' <summary>
    ''' Strips delimiters from identifiers for SELECT aliases, WHERE fields and display. This is
    ''' the inverse of IdentifierQueryName.
    ''' </summary>
    ''' <param name="identifier">The identifier to un-delimit.</param>
    ''' <returns>The identifier without any delimiters.</returns>
    Friend Function IdentifierLookupName(ByVal identifier As String) As String
        ' Null, empty and whitespace-only input comes back exactly as passed, not turned into an
        ' empty string.
        If String.IsNullOrWhiteSpace(identifier) Then Return identifier

        Dim v = identifier.Trim()
        ' Each dotted part is un-delimited by recursion, so [dbo].[Order Date] becomes dbo.Order
        ' Date. A dot inside delimiters also splits the name, so [a.b] comes back unchanged,
        ' because neither half is wrapped on both ends.
        If v.Contains("."c) Then
            Dim parts = v.Split("."c)
            For i As Integer = 0 To parts.Length - 1
                parts(i) = IdentifierLookupName(parts(i))
            Next
            Return String.Join(".", parts)
        End If
        ' Only one outer pair of matching delimiters is removed; a mixed pair such as a bracket at
        ' one end and a quote at the other is left alone.
        If (v.StartsWith("["c) AndAlso v.EndsWith("]"c)) OrElse (v.StartsWith(""""c) AndAlso v.EndsWith(""""c)) Then
            Return v.Substring(1, v.Length - 2)
        End If

        ' Returns the original argument rather than the trimmed copy, so surrounding spaces
        ' survive when nothing was stripped.
        Return identifier
    End Function  ' IdentifierLookupName 

    ''' <summary>
    ''' Applies the user's setting for using square brackets or double quotes as delimiters
    ''' for special characters in identifiers. Used for building the SQL query, in place of
    ''' SCSBrackets.
    ''' </summary>
    ''' <param name="identifier">The identifier to delimit if necessary.</param>
    ''' <returns>The identifier with delimiters, if necessary.</returns>
    Friend Function IdentifierQueryName(ByVal identifier As String) As String
        ' Null, empty and whitespace-only input is returned untouched, matching
        ' IdentifierLookupName.
        If String.IsNullOrWhiteSpace(identifier) Then Return identifier

        Dim v = identifier.Trim()
        ' Dotted names are delimited part by part. With SCSBrackets on, dbo.Order Date becomes
        ' dbo.[Order Date], because only the second part matches the special-character pattern.
        If v.Contains("."c) Then
            Dim parts = v.Split("."c)
            For i As Integer = 0 To parts.Length - 1
                parts(i) = IdentifierQueryName(parts(i))
            Next
            Return String.Join(".", parts)
        End If
        ' Names beginning with @ are treated as parameter names and are never wrapped, whatever
        ' characters they contain.
        If (v.StartsWith("@"c)) Then
            Return identifier
        End If
        ' Existing delimiters of either style are kept, even when SCSBrackets selects the other
        ' style.
        If (v.StartsWith("["c) AndAlso v.EndsWith("]"c)) OrElse (v.StartsWith(""""c) AndAlso v.EndsWith(""""c)) Then
            Return identifier
        End If
        ' Uses the same character set as IdentifierNeedsDelimiters but ignores
        ' SpecialCharacterSupport. Net Amt becomes [Net Amt] when SCSBrackets is True, and the
        ' same name in double quotes when it is False.
        If System.Text.RegularExpressions.Regex.IsMatch(v, "[\s\-\(\)]") Then
            If VDMSettings.SCSBrackets Then
                Return "[" & v & "]"
            Else
                Return """" & v & """"
            End If
        End If

        Return identifier
    End Function  ' IdentifierQueryName 

    ''' <summary>
    ''' Universal mapping key between different text app chat prompt formats
    ''' </summary>
    Public Function NormalizePromptForChat(ByVal raw As String) As String
        ' Null or empty input is returned unchanged, so the fencing below never applies to it.
        If String.IsNullOrEmpty(raw) Then Return raw
        ' 1) CRLF/CR -> LF
        Dim v = raw.Replace(ChrW(13) & ChrW(10), ChrW(10)).Replace(ChrW(13), ChrW(10))
        ' 2) trim whitespace per line
        Dim lines = v.Split(New String() {ChrW(10)}, StringSplitOptions.None).Select(Function(l) l.TrimEnd()).Select(Function(l) l.Trim()).ToArray()
        ' 3) strip trailing whitespace
        v = String.Join(ChrW(10), lines).TrimEnd()
        ' 4) Wrap in cage - if prompt spans multiple lines
        If v.Contains(ChrW(10)) Then
            ' Leading blank lines are kept, and only trailing ones are removed, so a leading blank
            ' line alone makes the text count as multi-line. For example, "a ", CRLF, "  b"
            ' becomes a and b joined by LF, then wrapped between a ```text line and a closing ```
            ' line.
            v = "```text" & ChrW(10) & v & ChrW(10) & "```"
        End If
        Return v
    End Function

    Public Function GuessMimeTypeFromExtension(File As String) As String
        ' The extension keeps its dot and is lowercased, so Report.PDF maps like .pdf. A path with
        ' no extension gives an empty string, and a Nothing path gives Nothing through ?. ; in
        ' both cases no Case matches and the Case Else result is returned.
        Dim ext = System.IO.Path.GetExtension(File)?.ToLowerInvariant()
        Select Case ext
            Case ".doc"
                Return "application/msword"
            Case ".docx"
                Return "application/vnd.openxmlformats-officedocument.wordprocessingml.document"
            Case ".pdf"
                Return "application/pdf"
            Case ".ppt"
                Return "application/vnd.ms-powerpoint"
            Case ".pptx"
                Return "application/vnd.openxmlformats-officedocument.presentationml.presentation"
            Case ".xlsx"
                Return "application/vnd.openxmlformats-officedocument.spreadsheetml.sheet"
            Case ".xls"
                Return "application/vnd.ms-excel"
            Case ".csv"
                Return "text/csv"
            Case ".xml"
                Return "application/xml"
            Case ".json"
                Return "application/json"
            Case ".txt"
                Return "text/plain"
            ' SQL scripts are labelled as plain text, the same as .txt.
            Case ".sql"
                Return "text/plain"
            Case ".htm", ".html"
                Return "text/html"
            Case ".png"
                Return "image/png"
            Case ".jpg", ".jpeg"
                Return "image/jpeg"
            Case ".gif"
                Return "image/gif"
            ' Any unlisted extension falls back to the generic binary type.
            Case Else
                Return "application/octet-stream"
        End Select
    End Function

    Public Function Clamp(ByVal value As Integer, ByVal minimum As Integer, ByVal maximum As Integer) As Integer
        ' Applies the upper bound first, then the lower one: Clamp(15, 0, 10) gives 10. If minimum
        ' exceeds maximum, minimum wins: Clamp(5, 10, 3) gives Min(5, 3) = 3, then Max(10, 3) =
        ' 10.
        Return Math.Max(minimum, Math.Min(value, maximum))
    End Function  ' Clamp 

    Public Function GetFontSizeDelta(ByVal scale As Double, Optional Large As Boolean = False) As Integer
        ' Thresholds are checked from highest to lowest. A scale of 2.0 gives 1, or 2 when Large.
        ' A scale of 1.5 gives 0, or 1 when Large. Anything below 1.25, including scales below 1,
        ' gives 0.
        If scale >= 1.75 Then
            If Large Then Return 2 Else Return 1
        ElseIf scale >= 1.25 Then
            If Large Then Return 1 Else Return 0
        Else
            Return 0
        End If
    End Function  ' GetFontSizeDelta

    Public Function GetAppID() As Integer

        ' ProductName comes from the entry assembly's product attribute and, under Option Compare
        ' Text, is matched without regard to case. Two specific product names map to 2 and 3;
        ' every other name, including an empty one, maps to 1.
        Select Case System.Windows.Forms.Application.ProductName
            Case "Ontario Reports™"
                Return 2
            Case "Analytics"
                Return 3
            Case Else
                Return 1
        End Select

    End Function  ' GetAppID

#Region "Settings Profile Roaming"
    Public Function GetRoamingSeed() As String
        Dim wi = System.Security.Principal.WindowsIdentity.GetCurrent()
        ' AccountDomainSid is tried first; only when it is Nothing is the user's full SID string
        ' used as the seed.
        Dim sid = wi.User.AccountDomainSid
        If sid IsNot Nothing Then Return sid.ToString() 'Stable per-domain
        Return wi.User.ToString() 'Local account fallback
    End Function

    ''' <summary>
    ''' Returns True as soon as one non-Version entry decrypts to non-empty text. A decryption
    ''' exception returns False at once, without trying later entries. If the loop finishes with no
    ''' match, the function ends without a Return, so Visual Basic gives the Boolean default False.
    ''' </summary>
    Public Function CheckRoaming(ProfileInfo As String()) As Boolean
        Try
            Dim seed = GetRoamingSeed()
            For i As Integer = 0 To ProfileInfo.Count - 1
                ' An entry with fewer than two "!!"-separated parts fails on citem(1), and one
                ' with fewer than three fails on citem(2); the outer Catch turns either into
                ' False.
                Dim citem As String() = Split(ProfileInfo(i), "!!", -1, CompareMethod.Text)
                If citem(1) <> "Version" Then
                    ' The key is the current account's seed followed by a fixed suffix, so the
                    ' outcome depends on which Windows account runs the check.
                    Dim EncryptionKey As String = seed & "-XrO0VtQa*$2"
                    Dim Des As Simple3Des = New Simple3Des(EncryptionKey)
                    Try
                        If Des.DecryptData(citem(2)) <> "" Then
                            'Roaming enabled in VDM DB at least, set is Profile to true
                            Return True
                        End If
                    Catch ex As Exception
                        Return False
                    End Try
                End If
            Next
        Catch ex As Exception
            Return False
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Has no As clause, so it returns Object: whatever DeserializeAceStandardQueryResponse
    ''' produces. The request body is a JSON array holding one AceParameter whose name is the
    ''' connection's SelectedProduct and whose value is the query text.
    ''' </summary>
    Public Function AceStandardQuery(Con As DatabaseConnection, Query As String)
        Dim webResult As String = ""
        Dim SendString As String = ""
        Try
            Dim AceParam As New AceParameter With {.name = Con.SelectedProduct, .value = Query}
            SendString = "[" & Newtonsoft.Json.JsonConvert.SerializeObject(AceParam, Newtonsoft.Json.Formatting.Indented) & "]"

            ' UTF-8 is set both on the client and in the Content-Type header, so the bytes sent
            ' match the declared charset.
            Using AceClient As New TimeoutWebClient With {.Encoding = System.Text.Encoding.UTF8}
                AceClient.Headers.Item(HttpRequestHeader.ContentType) = "application/json; charset=utf-8"
                ' The query string carries Con.Password as identifier, Con.UserName as apiKey and
                ' Con.DSN as customerID. The values are URL-encoded before they are appended.
                webResult = AceClient.UploadString(Con.Server.ToString() & "?identifier=" & Uri.EscapeDataString(Con.Password & "") & "&apiKey=" & Uri.EscapeDataString(Con.UserName & "") & "&customerID=" & Uri.EscapeDataString(Con.DSN & "") & "&type=CUSTOM&generate=true", "POST", SendString)
            End Using

            ' Exceptions thrown here for non-JSON or unparsable replies are not WebExceptions, so
            ' they pass through the Catch below unchanged.
            Return DeserializeAceStandardQueryResponse(webResult, Query)
        Catch AceWebException As System.Net.WebException
            Dim AceResponse As String = ReadAceWebExceptionResponse(AceWebException)
            If AceResponse <> "" Then
                Dim NonJsonMessage As String = ReturnAceNonJsonResponseMessage(AceResponse)
                If NonJsonMessage = "" Then
                    NonJsonMessage = "Response preview: " & ReturnAceLogPreview(AceResponse, 1000)
                End If
                WriteAceStandardQueryLog("ACE query error. ACE web request failed. " & NonJsonMessage & " Query preview: " & ReturnAceLogPreview(Query, 500), "Error", 64208)
                Throw New InvalidOperationException("ACE query error. ACE web request failed. " & NonJsonMessage, AceWebException)
            Else
                WriteAceStandardQueryLog("ACE query error. ACE web request failed. " & AceWebException.Message & " Query preview: " & ReturnAceLogPreview(Query, 500), "Error", 64209)
                Throw
            End If
        End Try
    End Function

    Private Function DeserializeAceStandardQueryResponse(ResponseText As String, Query As String)
        ' If() turns a Nothing response into an empty string, so TrimStart cannot fail; the
        ' detector is still given the raw text, which it handles when null.
        Dim TrimmedResponse As String = (If(ResponseText, "")).TrimStart()
        Dim NonJsonMessage As String = ReturnAceNonJsonResponseMessage(ResponseText)

        ' Text that starts with "<", or that does not start like JSON and contains an html or
        ' doctype tag, is rejected before parsing, so HTML error pages are never handed to Json.NET.
        If NonJsonMessage <> "" OrElse TrimmedResponse.StartsWith("<") Then
            If NonJsonMessage = "" Then
                NonJsonMessage = "Non-JSON response preview: " & ReturnAceLogPreview(ResponseText, 1000)
            End If
            WriteAceStandardQueryLog("ACE query error. ACE returned a non-JSON response. " & NonJsonMessage & " Query preview: " & ReturnAceLogPreview(Query, 500), "Error", 64206)
            Throw New InvalidOperationException("ACE query error. ACE returned a non-JSON response. " & NonJsonMessage)
        End If

        Try
            ' Without a target type, Json.NET returns its own token objects, such as JObject or
            ' JArray, so callers get a dynamic JSON tree rather than a typed result.
            Return Newtonsoft.Json.JsonConvert.DeserializeObject(ResponseText)
        Catch JsonParseException As Newtonsoft.Json.JsonException
            WriteAceStandardQueryLog("ACE query error. ACE response could not be parsed as JSON. " & JsonParseException.Message & " Response preview: " & ReturnAceLogPreview(ResponseText, 1000) & " Query preview: " & ReturnAceLogPreview(Query, 500), "Error", 64207)
            Throw New InvalidOperationException("ACE query error. ACE response could not be parsed as JSON. " & JsonParseException.Message, JsonParseException)
        End Try
    End Function

    Private Function ReadAceWebExceptionResponse(ex As System.Net.WebException) As String
        Try
            ' Failures such as timeouts or name-resolution errors carry no Response, so an empty
            ' string sends the caller down the rethrow path.
            If ex Is Nothing OrElse ex.Response Is Nothing Then
                Return ""
            End If

            ' The nested Using blocks dispose the response, its stream and the reader, even when
            ' reading fails. Any failure is swallowed into an empty string so that the original
            ' WebException is never masked.
            Using ErrorResponse As System.Net.WebResponse = ex.Response
                Using ErrorResponseStream As System.IO.Stream = ErrorResponse.GetResponseStream()
                    If ErrorResponseStream Is Nothing Then
                        Return ""
                    End If

                    Using FailedReader As New System.IO.StreamReader(ErrorResponseStream)
                        Return FailedReader.ReadToEnd()
                    End Using
                End Using
            End Using
        Catch
            Return ""
        End Try
    End Function

    Private Function ReturnAceNonJsonResponseMessage(ResponseText As String) As String
        ' Blank or null text is not classed as HTML, so an empty string here means the text is to
        ' be treated as JSON.
        If String.IsNullOrWhiteSpace(ResponseText) Then
            Return ""
        End If

        Dim TrimmedResponse As String = ResponseText.TrimStart()
        ' Text not starting with < counts as JSON-like if it starts with [ or {, or if it contains
        ' no html or doctype tag anywhere. So "Error 500" gives an empty string, and "Oops
        ' <html>..." is handled as HTML. Text starting with < always continues below.
        If Not TrimmedResponse.StartsWith("<") AndAlso
                (TrimmedResponse.StartsWith("[") OrElse TrimmedResponse.StartsWith("{") OrElse
                Not System.Text.RegularExpressions.Regex.IsMatch(TrimmedResponse, "(?is)<html|<!doctype")) Then
            Return ""
        End If

        Dim MessageParts As New System.Collections.Generic.List(Of String)
            ' The lazy .*? captures up to the first closing tag. The three patterns look for the
            ' page title, a table cell whose class is messageBodyError, and the first h1 heading.
            Dim ResponseTitle As String = ReturnAceHtmlMatch(ResponseText, "(?is)<title[^>]*>(.*?)</title>")
            Dim DetailMessage As String = ReturnAceHtmlMatch(ResponseText, "(?is)<td[^>]*class\s*=\s*[""']messageBodyError[""'][^>]*>(.*?)</td>")
            Dim Heading As String = ReturnAceHtmlMatch(ResponseText, "(?is)<h1[^>]*>(.*?)</h1>")

            If ResponseTitle <> "" Then
                MessageParts.Add("Page title: " & ResponseTitle)
            End If

            ' A heading that equals the title, ignoring case, is skipped so the same text is not
            ' reported twice.
            If Heading <> "" AndAlso Not String.Equals(Heading, ResponseTitle, StringComparison.OrdinalIgnoreCase) Then
                MessageParts.Add("Heading: " & Heading)
            End If

            If DetailMessage <> "" Then
                MessageParts.Add("Message: " & DetailMessage)
            End If

            ' This fallback means the result is never empty once this point is reached, which is
            ' how callers tell HTML from JSON.
            If MessageParts.Count = 0 Then
                MessageParts.Add("HTML response preview: " & ReturnAceLogPreview(StripAceHtml(ResponseText), 1000))
            End If

        ' Parts are joined with a period and a space, e.g. "Page title: X. Message: Y".
        Return String.Join(". ", MessageParts)
    End Function

    Private Function ReturnAceHtmlMatch(Html As String, Pattern As String) As String
        Try
            ' A Nothing input is matched as an empty string, and Groups.Count > 1 confirms that
            ' the pattern has a capturing group before group 1 is read.
            Dim HtmlMatch As System.Text.RegularExpressions.Match = System.Text.RegularExpressions.Regex.Match(If(Html, ""), Pattern)
            If HtmlMatch.Success AndAlso HtmlMatch.Groups.Count > 1 Then
                Return StripAceHtml(HtmlMatch.Groups(1).Value)
            End If
        Catch
        End Try

        ' No match and any exception both give an empty string, which the caller treats as "part
        ' not found".
        Return ""
    End Function


End Module
