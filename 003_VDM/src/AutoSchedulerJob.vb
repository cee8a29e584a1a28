' Holds every setting of one scheduled export job as plain properties over private fields: output
' format switches, file name and location, e-mail and FTP delivery details, and connection and
' parameter data. No property does more than store and return its value. Callers therefore decide
' how the flags combine and which overlapping settings apply, such as Delimiter versus
' AdvDelimiter or the mail-server fields versus the EmailProfile objects. Every string starts
' empty except WRExportLocation, and each collection and profile object is created per instance.
' Getters hand out the stored objects themselves, so changes made through a returned list or
' profile alter this job.
Imports System.IO

Public Class AutoSchedulerJob

    ''' <summary>
    ''' Created empty with each job. The setter replaces the whole list reference, and assigning
    ''' Nothing leaves the getter returning Nothing.
    ''' </summary>
    Private m_LegacyParameters As New System.Collections.Generic.List(Of String)
    'Legacy file deliveries
    Public Property LegacyParameters As System.Collections.Generic.List(Of String)
        Get
            Return m_LegacyParameters
        End Get
        Set(ByVal value As System.Collections.Generic.List(Of String))
            m_LegacyParameters = value
        End Set
    End Property

    ''' <summary>
    ''' Like this one, the string fields below start as an empty string, so a fresh job yields ""
    ''' rather than Nothing from these properties.
    ''' </summary>
    Private m_FileName As String = ""
    ''' <summary>
    ''' Each job gets its own pair of EmailProfile objects. The getters return those objects, so
    ''' changes made through them alter this job directly.
    ''' </summary>
    Private m_FailureEmail As New EmailProfile
    Private m_SuccessEmail As New EmailProfile
    Private m_JobName As String = ""
    Private m_ExportLocation As String = ""
    Private m_ExportType As String = ""
    ''' <summary>
    ''' These format and content flags are independent Booleans that all start False. The class
    ''' allows any combination of them, including none set.
    ''' </summary>
    Private m_OverWrite As Boolean = False
    Private m_Details As Boolean = False
    Private m_Summary As Boolean = False
    Private m_Chart As Boolean = False
    Private m_PDF As Boolean = False
    Private m_Word As Boolean = False
    Private m_Excel As Boolean = False
    Private m_HTML_E As Boolean = False
    Private m_HTML_W As Boolean = False
    Private m_Delimiter As String = ""
    ''' <summary>
    ''' The only Boolean field in the class that defaults to True, so a new job has ColumnHeadings
    ''' on while every other flag is off.
    ''' </summary>
    Private m_ColumnHeadings As Boolean = True
    ''' <summary>
    ''' The enabled flag and the password are stored separately. Setting a password does not switch
    ''' the flag on, and turning the flag off keeps the password text.
    ''' </summary>
    Private m_ExcelPasswordEnabled As Boolean = False
    Private m_ExcelPassword As String = ""

    ''' <summary>
    ''' These direct mail-server settings sit alongside the EmailProfile objects and the
    ''' profile-name strings. This class keeps all three without linking them, so the caller chooses
    ''' which one applies.
    ''' </summary>
    Private m_EmailDelivery As Boolean = False
    Private m_EmailSSL As Boolean = False
    Private m_MailServer As String = ""
    Private m_MailServerPort As String = ""
    Private m_MailServerUserName As String = ""
    Private m_MailServerPassword As String = ""
    Private m_MailTo As String = ""
    Private m_MailCC As String = ""
    Private m_MailFrom As String = ""
    Private m_MailSubject As String = ""
    Private m_MailBody As String = ""

    ''' <summary>
    ''' The FTP flag, the free-text FTPType and the server, user and password strings are stored
    ''' without any check that they agree with one another.
    ''' </summary>
    Private m_FTP As Boolean = False
    Private m_FTPType As String = ""
    Private m_FTPServer As String = ""
    Private m_FTPUserName As String = ""
    Private m_FTPPassword As String = ""

    ''' <summary>
    ''' Connection holds a ConnectionProfile object, while the ConnectionProfile property further
    ''' down is a String. They are separate fields, and setting one does not change the other.
    ''' </summary>
    Private m_Connection As New ConnectionProfile
    ''' <summary>
    ''' An untyped ArrayList, so items come back as Object and callers must cast them, unlike
    ''' Parameters, which is typed to ViewParameter.
    ''' </summary>
    Private m_ParameterArray As New System.Collections.ArrayList
    ''' <summary>
    ''' Kept in its own field so it can hold a different list from ParameterArray; the two share
    ''' contents only if the same list object is assigned to both.
    ''' </summary>
    Private m_OriginalMasterJobParameterArray As New System.Collections.ArrayList
    Private m_ConnectionProfile As String = ""
    Private m_SeparateInstance As Boolean = False
    Private m_EmailOnSuccess As Boolean = False
    Private m_EmailOnFailure As Boolean = False
    ''' <summary>
    ''' EmailProfile and EmailFailureProfile are strings, distinct from the EmailProfile objects
    ''' held in SuccessEmail and FailureEmail.
    ''' </summary>
    Private m_EmailProfile As String = ""
    Private m_EmailFailureProfile As String = ""
    Private m_UseEmailProfile As Boolean = False
    Private m_SelectedEmailProfile As String = ""
    ''' <summary>
    ''' The Adv flags form a second set of format switches next to PDF, Word, Excel and the HTML
    ''' flags. Each pair, such as PDF and AdvPDF, is stored separately and never synchronized here.
    ''' </summary>
    Private m_AdvPDF As Boolean = False
    Private m_AdvCSV As Boolean = False
    Private m_AdvHTML As Boolean = False
    Private m_AdvRTF As Boolean = False
    Private m_AdvXLSX As Boolean = False
    Private m_AdvXLS As Boolean = False
    Private m_AdvChart As Boolean = False
    Private m_Gauge As Boolean = False
    Private m_AdvPivot As Boolean = False
    Private m_AdvPrint As Boolean = False
    Private m_AdvPrinter As String = ""
    Private m_AdvText As Boolean = False
    Private m_AdvDelimiter As String = ""
    Private m_AdvShowHeader As Boolean = False
    Private m_TextAppend As Boolean = False
    Private m_SaveWithData As Boolean = False
    Private m_FinishedReport As Boolean = False
    Private m_AdvPNG As Boolean = False
    ''' <summary>
    ''' PDFPassword, PDFPasswordEnabled and PDFEncryptedPassword are three independent fields. The
    ''' class never derives the encrypted value from the plain one, and it clears neither when the
    ''' flag is False.
    ''' </summary>
    Private m_PDFPasswordEnabled As Boolean = False
    Private m_PDFPassword As String = ""

    Private m_NoDataNoExport As Boolean = False

    ''' <summary>
    ''' Any string is accepted: the setter does not restrict the value to the modes named, and a new
    ''' job holds "", which matches none of them.
    ''' </summary>
    Private m_TextExportMode As String = "" 'text (old) or tall or wide - mode
    Private m_QuoteStringsWithSeparators As Boolean = False

    ''' <summary>
    ''' A typed parameter list, held independently of ParameterArray and LegacyParameters; the class
    ''' does not copy entries between the three.
    ''' </summary>
    Private m_Parameters As New System.Collections.Generic.List(Of ViewParameter)

    Private m_PDFEncryptedPassword As String = ""

    ''' <summary>
    ''' The WR fields are plain pass-through values with no interaction with the other settings.
    ''' </summary>
    Private m_WRType As String = ""
    Private m_WRUser As String = ""
    Private m_WRSessionID As String = ""
    ''' <summary>
    ''' The only string field without an initializer, so it is Nothing on a new job until assigned.
    ''' </summary>
    Private m_WRExportLocation As String

    ''' <summary>
    ''' Field initializers have already run when this body executes, so WRSessionID is an empty
    ''' string both before and after the assignment. The constructor changes no other field.
    ''' </summary>
    Public Sub New()
        m_WRSessionID = ""
    End Sub

    Public Property WRExportLocation As String
        Get
            Return m_WRExportLocation
        End Get
        Set(ByVal value As String)
            m_WRExportLocation = value
        End Set
    End Property
    Public Property WRSessionID As String
        Get
            Return m_WRSessionID
        End Get
        Set(ByVal value As String)
            m_WRSessionID = value
        End Set
    End Property
    Public Property WRUser As String
        Get
            Return m_WRUser
        End Get
        Set(ByVal value As String)
            m_WRUser = value
        End Set
    End Property
    Public Property WRType As String
        Get
            Return m_WRType
        End Get
        Set(ByVal value As String)
            m_WRType = value
        End Set
    End Property

    Property FileName() As String
        Get
            Return m_FileName
        End Get
        Set(ByVal Value As String)
            m_FileName = Value
        End Set
    End Property

    ''' <summary>
    ''' The setter replaces the stored object reference; assigning Nothing makes the getter return
    ''' Nothing instead of a profile.
    ''' </summary>
    Property SuccessEmail() As EmailProfile
        Get
            Return m_SuccessEmail
        End Get
        Set(ByVal value As EmailProfile)
            m_SuccessEmail = value
        End Set
    End Property
    Property FailureEmail() As EmailProfile
        Get
            Return m_FailureEmail
        End Get
        Set(ByVal value As EmailProfile)
            m_FailureEmail = value
        End Set
    End Property
    Property PDFEncryptedPassword() As String
        Get
            Return m_PDFEncryptedPassword
        End Get
        Set(ByVal Value As String)
            m_PDFEncryptedPassword = Value
        End Set
    End Property
    Property JobName() As String
        Get
            Return m_JobName
        End Get
        Set(ByVal Value As String)
            m_JobName = Value
        End Set
    End Property
    ''' <summary>
    ''' The getter returns the live list, so adding or removing items through it changes this job's
    ''' parameters without calling the setter.
    ''' </summary>
    Property Parameters() As System.Collections.Generic.List(Of ViewParameter)
        Get
            Return m_Parameters
        End Get
        Set(ByVal Value As System.Collections.Generic.List(Of ViewParameter))
            m_Parameters = Value
        End Set
    End Property

    Property QuoteStringsWithSeparators() As Boolean
        Get
            Return m_QuoteStringsWithSeparators
        End Get
        Set(ByVal value As Boolean)
            m_QuoteStringsWithSeparators = value
        End Set
    End Property

    Property TextExportMode() As String
        Get
            Return m_TextExportMode
        End Get
        Set(ByVal value As String)
            m_TextExportMode = value
        End Set
    End Property

    Property NoDataNoExport() As Boolean
        Get
            Return m_NoDataNoExport
        End Get
        Set(ByVal value As Boolean)
            m_NoDataNoExport = value
        End Set
    End Property

    Property PDFPassword() As String
        Get
            Return m_PDFPassword
        End Get
        Set(ByVal Value As String)
            m_PDFPassword = Value
        End Set
    End Property
    Property PDFPasswordEnabled() As Boolean
        Get
            Return m_PDFPasswordEnabled
        End Get
        Set(ByVal Value As Boolean)
            m_PDFPasswordEnabled = Value
        End Set
    End Property
    Property AdvPNG() As Boolean
        Get
            Return m_AdvPNG
        End Get
        Set(ByVal Value As Boolean)
            m_AdvPNG = Value
        End Set
    End Property
    Property FinishedReport() As Boolean
        Get
            Return m_FinishedReport
        End Get
        Set(ByVal Value As Boolean)
            m_FinishedReport = Value
        End Set
    End Property
    Property SaveWithData() As Boolean
        Get
            Return m_SaveWithData
        End Get
        Set(ByVal Value As Boolean)
            m_SaveWithData = Value
        End Set
    End Property
    Property TextAppend() As Boolean
        Get
            Return m_TextAppend
        End Get
        Set(ByVal Value As Boolean)
            m_TextAppend = Value
        End Set
    End Property
    ''' <summary>
    ''' Despite its name, this property is the only access to m_AdvShowHeader. That field is
    ''' separate from ColumnHeadings, so the two header flags can differ.
    ''' </summary>
    Property ShowHeader() As Boolean
        Get
            Return m_AdvShowHeader
        End Get
        Set(ByVal Value As Boolean)
            m_AdvShowHeader = Value
        End Set
    End Property
    ''' <summary>
    ''' Kept apart from Delimiter. The two may hold different text, and neither falls back to the
    ''' other when empty.
    ''' </summary>
    Property AdvDelimiter() As String
        Get
            Return m_AdvDelimiter
        End Get
        Set(ByVal Value As String)
            m_AdvDelimiter = Value
        End Set
    End Property
    Property AdvText() As Boolean
        Get
            Return m_AdvText
        End Get
        Set(ByVal Value As Boolean)
            m_AdvText = Value
        End Set
    End Property
    ''' <summary>
    ''' The printer name is stored as given; the default empty string is not replaced with any
    ''' fallback here.
    ''' </summary>
    Property AdvPrinter() As String
        Get
            Return m_AdvPrinter
        End Get
        Set(ByVal Value As String)
            m_AdvPrinter = Value
        End Set
    End Property
    Property AdvPrint() As Boolean
        Get
            Return m_AdvPrint
        End Get
        Set(ByVal Value As Boolean)
            m_AdvPrint = Value
        End Set
    End Property
    Property AdvPivot() As Boolean
        Get
            Return m_AdvPivot
        End Get
        Set(ByVal Value As Boolean)
            m_AdvPivot = Value
        End Set
    End Property
    Property Gauge() As Boolean
        Get
            Return m_Gauge
        End Get
        Set(ByVal Value As Boolean)
            m_Gauge = Value
        End Set
    End Property
    Property AdvChart() As Boolean
        Get
            Return m_AdvChart
        End Get
        Set(ByVal Value As Boolean)
            m_AdvChart = Value
        End Set
    End Property
    Property AdvXLS() As Boolean
        Get
            Return m_AdvXLS
        End Get
        Set(ByVal Value As Boolean)
            m_AdvXLS = Value
        End Set
    End Property
    Property AdvXLSX() As Boolean
        Get
            Return m_AdvXLSX
        End Get
        Set(ByVal Value As Boolean)
            m_AdvXLSX = Value
        End Set
    End Property
    Property AdvRTF() As Boolean
        Get
            Return m_AdvRTF
        End Get
        Set(ByVal Value As Boolean)
            m_AdvRTF = Value
        End Set
    End Property
    Property AdvHTML() As Boolean
        Get
            Return m_AdvHTML
        End Get
        Set(ByVal Value As Boolean)
            m_AdvHTML = Value
        End Set
    End Property
    Property AdvCSV() As Boolean
        Get
            Return m_AdvCSV
        End Get
        Set(ByVal Value As Boolean)
            m_AdvCSV = Value
        End Set
    End Property
    Property AdvPDF() As Boolean
        Get
            Return m_AdvPDF
        End Get
        Set(ByVal Value As Boolean)
            m_AdvPDF = Value
        End Set
    End Property
    ''' <summary>
    ''' SelectedEmailProfile and UseEmailProfile are stored independently, so a name can be set
    ''' while UseEmailProfile stays False.
    ''' </summary>
    Property SelectedEmailProfile() As String
        Get
            Return m_SelectedEmailProfile
        End Get
        Set(ByVal Value As String)
            m_SelectedEmailProfile = Value
        End Set
    End Property

    Property UseEmailProfile() As Boolean
        Get
            Return m_UseEmailProfile
        End Get
        Set(ByVal Value As Boolean)
            m_UseEmailProfile = Value
        End Set
    End Property
    Property EmailFailureProfile() As String
        Get
            Return m_EmailFailureProfile
        End Get
        Set(ByVal Value As String)
            m_EmailFailureProfile = Value
        End Set
    End Property
    Property EmailProfile() As String
        Get
            Return m_EmailProfile
        End Get
        Set(ByVal Value As String)
            m_EmailProfile = Value
        End Set
    End Property
    Property EmailOnFailure() As Boolean
        Get
            Return m_EmailOnFailure
        End Get
        Set(ByVal Value As Boolean)
            m_EmailOnFailure = Value
        End Set
    End Property
    Property EmailOnSuccess() As Boolean
        Get
            Return m_EmailOnSuccess
        End Get
        Set(ByVal Value As Boolean)
            m_EmailOnSuccess = Value
        End Set
    End Property
    Property SeparateInstance() As Boolean
        Get
            Return m_SeparateInstance
        End Get
        Set(ByVal Value As Boolean)
            m_SeparateInstance = Value
        End Set
    End Property
    Property ConnectionProfile() As String
        Get
            Return m_ConnectionProfile
        End Get
        Set(ByVal Value As String)
            m_ConnectionProfile = Value
        End Set
    End Property
    ''' <summary>
    ''' Assigns the given reference without copying, so later changes to the caller's list also
    ''' appear here.
    ''' </summary>
    Property OriginalMasterJobParameterArray() As System.Collections.ArrayList
        Get
            Return m_OriginalMasterJobParameterArray
        End Get
        Set(ByVal Value As System.Collections.ArrayList)
            'don't ever persist this variable... 

            m_OriginalMasterJobParameterArray = Value


        End Set
    End Property
    ''' <summary>
    ''' Replaces the list reference; a caller still holding the old list keeps editing a list this
    ''' job no longer uses.
    ''' </summary>
    Property ParameterArray() As System.Collections.ArrayList
        Get
            Return m_ParameterArray
        End Get
        Set(ByVal Value As System.Collections.ArrayList)
            m_ParameterArray = Value
        End Set
    End Property
    Property Connection() As ConnectionProfile
        Get
            Return m_Connection
        End Get
        Set(ByVal Value As ConnectionProfile)
            m_Connection = Value
        End Set
    End Property
    Property FTPPassword() As String
        Get
            Return m_FTPPassword
        End Get
        Set(ByVal Value As String)
            m_FTPPassword = Value
        End Set
    End Property
    Property FTPUserName() As String
        Get
            Return m_FTPUserName
        End Get
        Set(ByVal Value As String)
            m_FTPUserName = Value
        End Set
    End Property
    Property FTPServer() As String
        Get
            Return m_FTPServer
        End Get
        Set(ByVal Value As String)
            m_FTPServer = Value
        End Set
    End Property
    ''' <summary>
    ''' FTPType is free text; no value is checked or mapped to a protocol in this class.
    ''' </summary>
    Property FTPType() As String
        Get
            Return m_FTPType
        End Get
        Set(ByVal Value As String)
            m_FTPType = Value
        End Set
    End Property
    Property FTP() As Boolean
        Get
            Return m_FTP
        End Get
        Set(ByVal Value As Boolean)
            m_FTP = Value
        End Set
    End Property
    Property MailBody() As String
        Get
            Return m_MailBody
        End Get
        Set(ByVal Value As String)
            m_MailBody = Value
        End Set
    End Property
    Property MailSubject() As String
        Get
            Return m_MailSubject
        End Get
        Set(ByVal Value As String)
            m_MailSubject = Value
        End Set
    End Property
    Property MailFrom() As String
        Get
            Return m_MailFrom
        End Get
        Set(ByVal Value As String)
            m_MailFrom = Value
        End Set
    End Property
    Property MailCC() As String
        Get
            Return m_MailCC
        End Get
        Set(ByVal Value As String)
            m_MailCC = Value
        End Set
    End Property
    Property MailTo() As String
        Get
            Return m_MailTo
        End Get
        Set(ByVal Value As String)
            m_MailTo = Value
        End Set
    End Property
    Property MailServerPassword() As String
        Get
            Return m_MailServerPassword
        End Get
        Set(ByVal Value As String)
            m_MailServerPassword = Value
        End Set
    End Property
    Property MailServerUserName() As String
        Get
            Return m_MailServerUserName
        End Get
        Set(ByVal Value As String)
            m_MailServerUserName = Value
        End Set
    End Property
    ''' <summary>
    ''' The port is kept as text and no parsing or range check happens on set. Values such as "" or
    ''' "abc" are stored unchanged, so any numeric conversion by a caller must handle them.
    ''' </summary>
    Property MailServerPort() As String
        Get
            Return m_MailServerPort
        End Get
        Set(ByVal Value As String)
            m_MailServerPort = Value
        End Set
    End Property
    Property MailServer() As String
        Get
            Return m_MailServer
        End Get
        Set(ByVal Value As String)
            m_MailServer = Value
        End Set
    End Property
    Property EmailSSL() As Boolean
        Get
            Return m_EmailSSL
        End Get
        Set(ByVal Value As Boolean)
            m_EmailSSL = Value
        End Set
    End Property
    Property EmailDelivery() As Boolean
        Get
            Return m_EmailDelivery
        End Get
        Set(ByVal Value As Boolean)
            m_EmailDelivery = Value
        End Set
    End Property
    Property ExcelPassword() As String
        Get
            Return m_ExcelPassword
        End Get
        Set(ByVal Value As String)
            m_ExcelPassword = Value
        End Set
    End Property
    Property ExcelPasswordEnabled() As Boolean
        Get
            Return m_ExcelPasswordEnabled
        End Get
        Set(ByVal Value As Boolean)
            m_ExcelPasswordEnabled = Value
        End Set
    End Property
    ''' <summary>
    ''' Because this flag alone starts True, a caller that builds a job from saved data must set it
    ''' explicitly to get False.
    ''' </summary>
    Property ColumnHeadings() As Boolean
        Get
            Return m_ColumnHeadings
        End Get
        Set(ByVal Value As Boolean)
            m_ColumnHeadings = Value
        End Set
    End Property
    Property Delimiter() As String
        Get
            Return m_Delimiter
        End Get
        Set(ByVal Value As String)
            m_Delimiter = Value
        End Set
    End Property
    ''' <summary>
    ''' HTML_E and HTML_W are two separate flags; both may be True, and nothing here chooses between
    ''' them.
    ''' </summary>
    Property HTML_W() As Boolean
        Get
            Return m_HTML_W
        End Get
        Set(ByVal Value As Boolean)
            m_HTML_W = Value
        End Set
    End Property
    Property HTML_E() As Boolean
        Get
            Return m_HTML_E
        End Get
        Set(ByVal Value As Boolean)
            m_HTML_E = Value
        End Set
    End Property
    Property Excel() As Boolean
        Get
            Return m_Excel
        End Get
        Set(ByVal Value As Boolean)
            m_Excel = Value
        End Set
    End Property
    Property Word() As Boolean
        Get
            Return m_Word
        End Get
        Set(ByVal Value As Boolean)
            m_Word = Value
        End Set
    End Property
    Property PDF() As Boolean
        Get
            Return m_PDF
        End Get
        Set(ByVal Value As Boolean)
            m_PDF = Value
        End Set
    End Property
    Property Chart() As Boolean
        Get
            Return m_Chart
        End Get
        Set(ByVal Value As Boolean)
            m_Chart = Value
        End Set
    End Property
    Property Summary() As Boolean
        Get
            Return m_Summary
        End Get
        Set(ByVal Value As Boolean)
            m_Summary = Value
        End Set
    End Property
    Property Details() As Boolean
        Get
            Return m_Details
        End Get
        Set(ByVal Value As Boolean)
            m_Details = Value
        End Set
    End Property
    Property OverWrite() As Boolean
        Get
            Return m_OverWrite
        End Get
        Set(ByVal Value As Boolean)
            m_OverWrite = Value
        End Set
    End Property
    ''' <summary>
    ''' ExportType is free text and is not tied to the Boolean format flags; setting it does not
    ''' change them, nor do they change it.
    ''' </summary>
    Property ExportType() As String
        Get
            Return m_ExportType
        End Get
        Set(ByVal Value As String)
            m_ExportType = Value
        End Set
    End Property
    ''' <summary>
    ''' ExportLocation and WRExportLocation are separate paths: a new job has "" here but Nothing in
    ''' WRExportLocation.
    ''' </summary>
    Property ExportLocation() As String
        Get
            Return m_ExportLocation
        End Get
        Set(ByVal Value As String)
            m_ExportLocation = Value
        End Set
    End Property
End Class
