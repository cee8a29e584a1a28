' Holds the settings of one scheduled job as plain mutable state. It covers output names and
' locations, on/off flags for many output kinds, text-export options, mail and FTP delivery
' values, password fields, a connection object and several parameter collections. Each property is
' a direct get/set over its own private field, with no validation, conversion, events or
' cross-checks between fields. Any combination of values can therefore be stored, and the code
' that reads the object decides which fields matter together. Reference-typed members are created
' with the instance, so a new job returns no Nothing for them until a caller assigns Nothing.
Namespace VDM
''' <summary>
''' The class declares no constructor, so a new instance starts from the field initializers alone:
''' empty strings, False flags (except ColumnHeadings), empty collections and fresh profile objects.
''' </summary>
Public Class AutoSchedulerJob
    ''' <summary>
    ''' The encrypted PDF password and PDFPassword further down are stored in separate fields.
    ''' Setting one leaves the other unchanged, so a caller that writes one must keep the pair
    ''' consistent itself.
    ''' </summary>
    Private _PDFEncryptedPassword As String = ""
    Private _JobName As String = ""
    Private _FileName As String = ""
    ''' <summary>
    ''' Each job builds its own two profile objects here. Two jobs share a profile only if a caller
    ''' assigns the same object to both.
    ''' </summary>
    Private _FailureEmail As New EmailProfile
    Private _SuccessEmail As New EmailProfile
    Private _WRType As String = ""
    Private _WRUser As String = ""
    Private _WRSessionID As String = ""
    ''' <summary>
    ''' This is the one string field with no initializer, so on a new job it is Nothing rather than
    ''' an empty string. A caller that compares it with "" or reads its Length must allow for that.
    ''' </summary>
    Private _WRExportLocation As String
    ''' <summary>
    ''' The list is created with the instance, so items can be added through LegacyParameters on a
    ''' new job without first assigning a list.
    ''' </summary>
    Private _LegacyParameters As New List(Of String)

    Public Property LegacyParameters As List(Of String)
        Get
            ' The getter returns the stored list itself, not a copy. Adding or removing items
            ' through the returned reference changes this job's state directly.
            Return _LegacyParameters
        End Get
        Set(ByVal value As List(Of String))
            ' The setter keeps whatever reference it is given, Nothing included. After Nothing is
            ' assigned, the getter returns Nothing and a caller that then adds items will get a
            ' NullReferenceException.
            _LegacyParameters = value
        End Set
    End Property

    Public Property WRExportLocation As String
        Get
            Return _WRExportLocation
        End Get
        Set(ByVal value As String)
            ' No path check happens here. Empty, Nothing or malformed values are stored as given.
            _WRExportLocation = value
        End Set
    End Property

    Public Property WRSessionID As String
        Get
            Return _WRSessionID
        End Get
        Set(ByVal value As String)
            _WRSessionID = value
        End Set
    End Property

    Public Property WRUser As String
        Get
            Return _WRUser
        End Get
        Set(ByVal value As String)
            _WRUser = value
        End Set
    End Property

    Public Property WRType As String
        Get
            Return _WRType
        End Get
        Set(ByVal value As String)
            _WRType = value
        End Set
    End Property



    ''' <summary>
    ''' FileName is kept apart from ExportLocation and WRExportLocation. Joining a name to a
    ''' location is left to whatever code reads the job.
    ''' </summary>
    Public Property FileName As String
        Get
            Return _FileName
        End Get
        Set(value As String)
            _FileName = value
        End Set
    End Property

    Public Property SuccessEmail As EmailProfile
        Get
            Return _SuccessEmail
        End Get
        Set(ByVal value As EmailProfile)
            ' Assigning replaces the whole profile object. References taken earlier from the
            ' getter still point at the old object and no longer affect this job.
            _SuccessEmail = value
        End Set
    End Property

    Public Property FailureEmail As EmailProfile
        Get
            Return _FailureEmail
        End Get
        Set(ByVal value As EmailProfile)
            _FailureEmail = value
        End Set
    End Property

    Public Property PDFEncryptedPassword As String
        Get
            Return _PDFEncryptedPassword
        End Get
        Set(ByVal value As String)
            _PDFEncryptedPassword = value
        End Set
    End Property

    Public Property JobName As String
        Get
            Return _JobName
        End Get
        Set(ByVal value As String)
            _JobName = value
        End Set
    End Property

    ''' <summary>
    ''' This typed parameter list is separate from ParameterArray and
    ''' OriginalMasterJobParameterArray below. The class never copies items between them, so each
    ''' must be filled on its own.
    ''' </summary>
    Private _Parameters As New List(Of ViewParameter)

    Public Property Parameters As List(Of ViewParameter)
        Get
            Return _Parameters
        End Get
        Set(ByVal value As List(Of ViewParameter))
            _Parameters = value
        End Set
    End Property

    ''' <summary>
    ''' Defaults to False. It is stored independently of Delimiter and AdvDelimiter, and the class
    ''' does not check that a delimiter is set when quoting is on.
    ''' </summary>
    Private _QuoteStringsWithSeparators As Boolean = False

    Public Property QuoteStringsWithSeparators As Boolean
        Get
            Return _QuoteStringsWithSeparators
        End Get
        Set(ByVal value As Boolean)
            _QuoteStringsWithSeparators = value
        End Set
    End Property

    Private _TextExportMode As String = ""

    Public Property TextExportMode As String
        Get
            Return _TextExportMode
        End Get
        Set(ByVal value As String)
            _TextExportMode = value
        End Set
    End Property

    ''' <summary>
    ''' Defaults to False, so a new job carries no instruction to skip output when there is no data.
    ''' </summary>
    Private _NoDataNoExport As Boolean = False

    Public Property NoDataNoExport As Boolean
        Get
            Return _NoDataNoExport
        End Get
        Set(ByVal value As Boolean)
            _NoDataNoExport = value
        End Set
    End Property

    Private _PDFPassword As String = ""

    Public Property PDFPassword As String
        Get
            Return _PDFPassword
        End Get
        Set(ByVal value As String)
            _PDFPassword = value
        End Set
    End Property

    ''' <summary>
    ''' This flag and PDFPassword are not tied together. For example, setting PDFPasswordEnabled to
    ''' True while PDFPassword stays "" is accepted without complaint.
    ''' </summary>
    Private _PDFPasswordEnabled As Boolean = False

    Public Property PDFPasswordEnabled As Boolean
        Get
            Return _PDFPasswordEnabled
        End Get
        Set(ByVal value As Boolean)
            _PDFPasswordEnabled = value
        End Set
    End Property

    Private _AdvPNG As Boolean = False

    Public Property AdvPNG As Boolean
        Get
            Return _AdvPNG
        End Get
        Set(ByVal value As Boolean)
            _AdvPNG = value
        End Set
    End Property

    ''' <summary>
    ''' Like the other flags, it is a bare stored Boolean. Nothing in the class sets it in response
    ''' to other properties.
    ''' </summary>
    Private _FinishedReport As Boolean = False

    Public Property FinishedReport As Boolean
        Get
            Return _FinishedReport
        End Get
        Set(ByVal value As Boolean)
            _FinishedReport = value
        End Set
    End Property

    Private _SaveWithData As Boolean = False

    Public Property SaveWithData As Boolean
        Get
            Return _SaveWithData
        End Get
        Set(ByVal value As Boolean)
            _SaveWithData = value
        End Set
    End Property

    ''' <summary>
    ''' TextAppend and OverWrite can both be True at once. The class does not resolve which one
    ''' wins.
    ''' </summary>
    Private _TextAppend As Boolean = False

    Public Property TextAppend As Boolean
        Get
            Return _TextAppend
        End Get
        Set(ByVal value As Boolean)
            _TextAppend = value
        End Set
    End Property

    ''' <summary>
    ''' ShowHeader and ColumnHeadings are two separate flags with different defaults (False here,
    ''' True for ColumnHeadings). A new job therefore has one on and the other off.
    ''' </summary>
    Private _ShowHeader As Boolean = False

    Public Property ShowHeader As Boolean
        Get
            Return _ShowHeader
        End Get
        Set(ByVal value As Boolean)
            _ShowHeader = value
        End Set
    End Property

    ''' <summary>
    ''' AdvDelimiter and Delimiter are separate strings. Setting one does not fill in the other.
    ''' </summary>
    Private _AdvDelimiter As String = ""

    Public Property AdvDelimiter As String
        Get
            Return _AdvDelimiter
        End Get
        Set(ByVal value As String)
            _AdvDelimiter = value
        End Set
    End Property

    Private _AdvText As Boolean = False

    Public Property AdvText As Boolean
        Get
            Return _AdvText
        End Get
        Set(ByVal value As Boolean)
            _AdvText = value
        End Set
    End Property

    Private _AdvPrinter As String = ""

    Public Property AdvPrinter As String
        Get
            Return _AdvPrinter
        End Get
        Set(ByVal value As String)
            _AdvPrinter = value
        End Set
    End Property

    Private _AdvPrint As Boolean = False

    Public Property AdvPrint As Boolean
        Get
            Return _AdvPrint
        End Get
        Set(ByVal value As Boolean)
            _AdvPrint = value
        End Set
    End Property

    Private _AdvPivot As Boolean = False

    Public Property AdvPivot As Boolean
        Get
            Return _AdvPivot
        End Get
        Set(ByVal value As Boolean)
            _AdvPivot = value
        End Set
    End Property

    Private _Gauge As Boolean = False

    Public Property Gauge As Boolean
        Get
            Return _Gauge
        End Get
        Set(ByVal value As Boolean)
            _Gauge = value
        End Set
    End Property

    Private _AdvChart As Boolean = False

    Public Property AdvChart As Boolean
        Get
            Return _AdvChart
        End Get
        Set(ByVal value As Boolean)
            _AdvChart = value
        End Set
    End Property

    ''' <summary>
    ''' AdvXLS and AdvXLSX, like the other output flags, are not mutually exclusive. Several output
    ''' kinds may be True together.
    ''' </summary>
    Private _AdvXLS As Boolean = False

    Public Property AdvXLS As Boolean
        Get
            Return _AdvXLS
        End Get
        Set(ByVal value As Boolean)
            _AdvXLS = value
        End Set
    End Property

    Private _AdvXLSX As Boolean = False

    Public Property AdvXLSX As Boolean
        Get
            Return _AdvXLSX
        End Get
        Set(ByVal value As Boolean)
            _AdvXLSX = value
        End Set
    End Property

    Private _AdvRTF As Boolean = False

    Public Property AdvRTF As Boolean
        Get
            Return _AdvRTF
        End Get
        Set(ByVal value As Boolean)
            _AdvRTF = value
        End Set
    End Property

    Private _AdvHTML As Boolean = False

    Public Property AdvHTML As Boolean
        Get
            Return _AdvHTML
        End Get
        Set(ByVal value As Boolean)
            _AdvHTML = value
        End Set
    End Property

    Private _AdvCSV As Boolean = False

    Public Property AdvCSV As Boolean
        Get
            Return _AdvCSV
        End Get
        Set(ByVal value As Boolean)
            _AdvCSV = value
        End Set
    End Property

    Private _AdvPDF As Boolean = False

    Public Property AdvPDF As Boolean
        Get
            Return _AdvPDF
        End Get
        Set(ByVal value As Boolean)
            _AdvPDF = value
        End Set
    End Property

    ''' <summary>
    ''' SelectedEmailProfile, EmailProfile and EmailFailureProfile are plain strings. They are not
    ''' linked to the SuccessEmail and FailureEmail objects, so changing a name here does not change
    ''' those objects.
    ''' </summary>
    Private _SelectedEmailProfile As String = ""

    Public Property SelectedEmailProfile As String
        Get
            Return _SelectedEmailProfile
        End Get
        Set(ByVal value As String)
            _SelectedEmailProfile = value
        End Set
    End Property

    ''' <summary>
    ''' Defaults to False. The class does not require a profile name to be set when it is True.
    ''' </summary>
    Private _UseEmailProfile As Boolean = False

    Public Property UseEmailProfile As Boolean
        Get
            Return _UseEmailProfile
        End Get
        Set(ByVal value As Boolean)
            _UseEmailProfile = value
        End Set
    End Property

    Private _EmailFailureProfile As String = ""

    Public Property EmailFailureProfile As String
        Get
            Return _EmailFailureProfile
        End Get
        Set(ByVal value As String)
            _EmailFailureProfile = value
        End Set
    End Property

    Private _EmailProfile As String = ""

    Public Property EmailProfile As String
        Get
            Return _EmailProfile
        End Get
        Set(ByVal value As String)
            _EmailProfile = value
        End Set
    End Property

    ''' <summary>
    ''' EmailOnFailure and EmailOnSuccess both default to False, so a new job has neither
    ''' notification switched on.
    ''' </summary>
    Private _EmailOnFailure As Boolean = False

    Public Property EmailOnFailure As Boolean
        Get
            Return _EmailOnFailure
        End Get
        Set(ByVal value As Boolean)
            _EmailOnFailure = value
        End Set
    End Property

    Private _EmailOnSuccess As Boolean = False

    Public Property EmailOnSuccess As Boolean
        Get
            Return _EmailOnSuccess
        End Get
        Set(ByVal value As Boolean)
            _EmailOnSuccess = value
        End Set
    End Property

    ''' <summary>
    ''' Defaults to False. It is a stored value only and has no effect inside this class.
    ''' </summary>
    Private _SeparateInstance As Boolean = False

    Public Property SeparateInstance As Boolean
        Get
            Return _SeparateInstance
        End Get
        Set(ByVal value As Boolean)
            _SeparateInstance = value
        End Set
    End Property

    Private _ConnectionProfile As String = ""

    Public Property ConnectionProfile As String
        Get
            Return _ConnectionProfile
        End Get
        Set(ByVal value As String)
            _ConnectionProfile = value
        End Set
    End Property

    ''' <summary>
    ''' This ArrayList and ParameterArray are separate instances on a new job. If a caller assigns
    ''' one list to both properties, they share it, and a change made through either property shows
    ''' in the other.
    ''' </summary>
    Private _OriginalMasterJobParameterArray As New ArrayList

    Public Property OriginalMasterJobParameterArray As ArrayList
        Get
            Return _OriginalMasterJobParameterArray
        End Get
        Set(ByVal value As ArrayList)
            _OriginalMasterJobParameterArray = value
        End Set
    End Property

    ''' <summary>
    ''' ArrayList is untyped, so its elements come back as Object. A reader must cast them to
    ''' whatever type was stored.
    ''' </summary>
    Private _ParameterArray As New ArrayList

    Public Property ParameterArray As ArrayList
        Get
            Return _ParameterArray
        End Get
        Set(ByVal value As ArrayList)
            _ParameterArray = value
        End Set
    End Property

    ''' <summary>
    ''' The Connection object is created per instance and has no link to the ConnectionProfile
    ''' string above. Changing either one leaves the other as it was.
    ''' </summary>
    Private _Connection As New ConnectionProfile

    Public Property Connection As ConnectionProfile
        Get
            Return _Connection
        End Get
        Set(ByVal value As ConnectionProfile)
            _Connection = value
        End Set
    End Property

    ''' <summary>
    ''' The FTP server, user, password and type values default to "". The FTP flag below defaults to
    ''' False, and none of these are checked against each other.
    ''' </summary>
    Private _FTPPassword As String = ""

    Public Property FTPPassword As String
        Get
            Return _FTPPassword
        End Get
        Set(ByVal value As String)
            _FTPPassword = value
        End Set
    End Property

    Private _FTPUserName As String = ""

    Public Property FTPUserName As String
        Get
            Return _FTPUserName
        End Get
        Set(ByVal value As String)
            _FTPUserName = value
        End Set
    End Property

    Private _FTPServer As String = ""

    Public Property FTPServer As String
        Get
            Return _FTPServer
        End Get
        Set(ByVal value As String)
            _FTPServer = value
        End Set
    End Property

    Private _FTPType As String = ""

    Public Property FTPType As String
        Get
            Return _FTPType
        End Get
        Set(ByVal value As String)
            _FTPType = value
        End Set
    End Property

    ''' <summary>
    ''' Turning FTP on does not require FTPServer or the credentials to be set. That combination is
    ''' accepted here.
    ''' </summary>
    Private _FTP As Boolean = False

    Public Property FTP As Boolean
        Get
            Return _FTP
        End Get
        Set(ByVal value As Boolean)
            _FTP = value
        End Set
    End Property

    ''' <summary>
    ''' The subject and body are kept as given, with no length or content checks.
    ''' </summary>
    Private _MailBody As String = ""

    Public Property MailBody As String
        Get
            Return _MailBody
        End Get
        Set(ByVal value As String)
            _MailBody = value
        End Set
    End Property

    Private _MailSubject As String = ""

    Public Property MailSubject As String
        Get
            Return _MailSubject
        End Get
        Set(ByVal value As String)
            _MailSubject = value
        End Set
    End Property

    Private _MailFrom As String = ""

    Public Property MailFrom As String
        Get
            Return _MailFrom
        End Get
        Set(ByVal value As String)
            _MailFrom = value
        End Set
    End Property

    Private _MailCC As String = ""

    Public Property MailCC As String
        Get
            Return _MailCC
        End Get
        Set(ByVal value As String)
            _MailCC = value
        End Set
    End Property

    ''' <summary>
    ''' MailTo and MailCC are single strings, so how several recipients are written inside one value
    ''' is up to the code that writes and reads them.
    ''' </summary>
    Private _MailTo As String = ""

    Public Property MailTo As String
        Get
            Return _MailTo
        End Get
        Set(ByVal value As String)
            _MailTo = value
        End Set
    End Property

    ''' <summary>
    ''' Mail server credentials are stored like any other string property. The getter returns
    ''' exactly what the setter received.
    ''' </summary>
    Private _MailServerPassword As String = ""

    Public Property MailServerPassword As String
        Get
            Return _MailServerPassword
        End Get
        Set(ByVal value As String)
            _MailServerPassword = value
        End Set
    End Property

    Private _MailServerUserName As String = ""

    Public Property MailServerUserName As String
        Get
            Return _MailServerUserName
        End Get
        Set(ByVal value As String)
            _MailServerUserName = value
        End Set
    End Property

    ''' <summary>
    ''' The port is a String rather than a number. A value such as "abc" is accepted here, and any
    ''' numeric conversion is left to the reader.
    ''' </summary>
    Private _MailServerPort As String = ""

    Public Property MailServerPort As String
        Get
            Return _MailServerPort
        End Get
        Set(ByVal value As String)
            _MailServerPort = value
        End Set
    End Property

    Private _MailServer As String = ""

    Public Property MailServer As String
        Get
            Return _MailServer
        End Get
        Set(ByVal value As String)
            _MailServer = value
        End Set
    End Property

    ''' <summary>
    ''' Defaults to False. It is independent of MailServerPort, and the class does not adjust one
    ''' when the other changes.
    ''' </summary>
    Private _EmailSSL As Boolean = False

    Public Property EmailSSL As Boolean
        Get
            Return _EmailSSL
        End Get
        Set(ByVal value As Boolean)
            _EmailSSL = value
        End Set
    End Property

    ''' <summary>
    ''' This delivery flag is separate from EmailOnSuccess and EmailOnFailure. Each can be True or
    ''' False regardless of the others.
    ''' </summary>
    Private _EmailDelivery As Boolean = False

    Public Property EmailDelivery As Boolean
        Get
            Return _EmailDelivery
        End Get
        Set(ByVal value As Boolean)
            _EmailDelivery = value
        End Set
    End Property

    ''' <summary>
    ''' Follows the same pattern as the PDF password pair: ExcelPassword and ExcelPasswordEnabled
    ''' are stored separately, with no check that a password exists when the flag is True.
    ''' </summary>
    Private _ExcelPassword As String = ""

    Public Property ExcelPassword As String
        Get
            Return _ExcelPassword
        End Get
        Set(ByVal value As String)
            _ExcelPassword = value
        End Set
    End Property

    Private _ExcelPasswordEnabled As Boolean = False

    Public Property ExcelPasswordEnabled As Boolean
        Get
            Return _ExcelPasswordEnabled
        End Get
        Set(ByVal value As Boolean)
            _ExcelPasswordEnabled = value
        End Set
    End Property

    ''' <summary>
    ''' This is the only Boolean field that defaults to True, so a new job has column headings on
    ''' while every other flag starts off.
    ''' </summary>
    Private _ColumnHeadings As Boolean = True

    Public Property ColumnHeadings As Boolean
        Get
            Return _ColumnHeadings
        End Get
        Set(ByVal value As Boolean)
            _ColumnHeadings = value
        End Set
    End Property

    Private _Delimiter As String = ""

    Public Property Delimiter As String
        Get
            Return _Delimiter
        End Get
        Set(ByVal value As String)
            _Delimiter = value
        End Set
    End Property

    ''' <summary>
    ''' HTML_W and HTML_E are two independent flags, both starting False.
    ''' </summary>
    Private _HTML_W As Boolean = False

    Public Property HTML_W As Boolean
        Get
            Return _HTML_W
        End Get
        Set(ByVal value As Boolean)
            _HTML_W = value
        End Set
    End Property

    Private _HTML_E As Boolean = False

    Public Property HTML_E As Boolean
        Get
            Return _HTML_E
        End Get
        Set(ByVal value As Boolean)
            _HTML_E = value
        End Set
    End Property

    ''' <summary>
    ''' Excel, Word and PDF sit alongside the Adv-prefixed format flags as separate fields. For
    ''' instance, PDF and AdvPDF can differ, and the class does not reconcile them.
    ''' </summary>
    Private _Excel As Boolean = False

    Public Property Excel As Boolean
        Get
            Return _Excel
        End Get
        Set(ByVal value As Boolean)
            _Excel = value
        End Set
    End Property

    Private _Word As Boolean = False

    Public Property Word As Boolean
        Get
            Return _Word
        End Get
        Set(ByVal value As Boolean)
            _Word = value
        End Set
    End Property

    Private _PDF As Boolean = False

    Public Property PDF As Boolean
        Get
            Return _PDF
        End Get
        Set(ByVal value As Boolean)
            _PDF = value
        End Set
    End Property

    Private _Chart As Boolean = False

    Public Property Chart As Boolean
        Get
            Return _Chart
        End Get
        Set(ByVal value As Boolean)
            _Chart = value
        End Set
    End Property

    ''' <summary>
    ''' Summary and Details are independent flags. Both may be True, or both False, on the same job.
    ''' </summary>
    Private _Summary As Boolean = False

    Public Property Summary As Boolean
        Get
            Return _Summary
        End Get
        Set(ByVal value As Boolean)
            _Summary = value
        End Set
    End Property

    Private _Details As Boolean = False

    Public Property Details As Boolean
        Get
            Return _Details
        End Get
        Set(ByVal value As Boolean)
            _Details = value
        End Set
    End Property

    Private _OverWrite As Boolean = False

    Public Property OverWrite As Boolean
        Get
            Return _OverWrite
        End Get
        Set(ByVal value As Boolean)
            _OverWrite = value
        End Set
    End Property

    ''' <summary>
    ''' ExportType is free text, with no fixed set of allowed values enforced here.
    ''' </summary>
    Private _ExportType As String = ""

    Public Property ExportType As String
        Get
            Return _ExportType
        End Get
        Set(ByVal value As String)
            _ExportType = value
        End Set
    End Property

    ''' <summary>
    ''' ExportLocation and WRExportLocation are separate fields with different defaults: "" here and
    ''' Nothing for WRExportLocation.
    ''' </summary>
    Private _ExportLocation As String = ""

    Public Property ExportLocation As String
        Get
            Return _ExportLocation
        End Get
        Set(ByVal value As String)
            _ExportLocation = value
        End Set
    End Property

End Class
End Namespace
