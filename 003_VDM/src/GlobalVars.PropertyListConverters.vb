' Supplies the choice lists that property-grid editors show for map, connection, scheduler,
' layout, export-type and AI-model settings, alongside two plain holder classes for reserved
' tokens and database function names. Every converter follows one pattern.
' GetStandardValuesSupported and GetStandardValuesExclusive return True, and GetStandardValues
' wraps whatever the private AlignList builds, so the list is rebuilt on every call. Lists come
' from literals, from module state such as the report column view or the VDMSettings model cache,
' or from helper functions that load profile and layout names. MapProperty binds several of these
' converters through TypeConverterAttribute, and ExTypeConverter turns a chosen export-type string
' back into a DevExpress ExportType.
Option Compare Text

Imports CoreWCF.Channels
Imports System.Collections
Imports System.ComponentModel
Imports System.Net.Http
Imports Microsoft.Web.WebView2.WinForms
Imports System.Net.Http.Headers
Imports System.Reflection
Imports DevExpress.XtraRichEdit.Commands
Imports DevExpress.XtraEditors
Imports Microsoft.Identity.Client
Imports DevExpress.Utils.Frames
Imports DevExpress.XtraCharts.Native
Imports DevExpress.XtraCharts.Designer.Native
Imports System.Drawing.Imaging
Imports DevExpress.XtraPrinting.Native

Partial Module GlobalVars

    Partial Public Class NonRangedReservedWords

        Private m_ReservedWords As List(Of String) = New List(Of String)({"@LASTDAY[0-9]?[0-9]?[0-9]?[0-9]?MONTHSAGO",
                                                                          "@LASTDAY[0-9]?[0-9]?[0-9]?[0-9]?MONTHSOUT",
                                                                          "@[0-9]?[0-9]?DAY[0-9]?[0-9]?[0-9]?[0-9]?MONTHSAGO",
                                                                          "@[0-9]?[0-9]?DAY[0-9]?[0-9]?[0-9]?[0-9]?MONTHSOUT",
                                                                          "@[0-9]?[0-9]?[0-9]?[0-9]?[0-9]?[0-9]?DAYSAGO",
                                                                          "@[0-9]?[0-9]?[0-9]?[0-9]?[0-9]?[0-9]?DAYSOUT",
                                                                          "@TODAY[0-9]?[0-9]?[0-9]?[0-9]?[0-9]?[0-9]?YEARSAGO",
                                                                          "@TODAY[0-9]?[0-9]?[0-9]?[0-9]?[0-9]?[0-9]?YEARSOUT",
                                                                          "@[0-9]?[0-9]?QUARTER[0-9]?[0-9]?[0-9]?[0-9]?YEARSAGOSTARTDATE",
                                                                          "@[0-9]?[0-9]?QUARTER[0-9]?[0-9]?[0-9]?[0-9]?YEARSAGOENDDATE",
                                                                          "@[0-9]?[0-9]?QUARTER[0-9]?[0-9]?[0-9]?[0-9]?YEARSOUTSTARTDATE",
                                                                          "@[0-9]?[0-9]?QUARTER[0-9]?[0-9]?[0-9]?[0-9]?YEARSOUTENDDATE",
                                                                          "@[0-9]?[0-9]?[0-9]?[0-9]?[0-9]?[0-9]?YEARSAGOSTARTDATE",
                                                                          "@[0-9]?[0-9]?[0-9]?[0-9]?[0-9]?[0-9]?YEARSAGOENDDATE",
                                                                          "@[0-9]?[0-9]?[0-9]?[0-9]?[0-9]?[0-9]?YEARSOUTSTARTDATE",
                                                                          "@[0-9]?[0-9]?[0-9]?[0-9]?[0-9]?[0-9]?YEARSOUTENDDATE",
                                                                          "@[0-9]?[0-9]?[0-9]?[0-9]?[0-9]?[0-9]?MONTHSAGOSTARTDATE",
                                                                          "@[0-9]?[0-9]?[0-9]?[0-9]?[0-9]?[0-9]?MONTHSAGOENDDATE",
                                                                          "@[0-9]?[0-9]?[0-9]?[0-9]?[0-9]?[0-9]?MONTHSOUTSTARTDATE",
                                                                          "@[0-9]?[0-9]?[0-9]?[0-9]?[0-9]?[0-9]?MONTHSOUTENDDATE",
                                                                          "@[0-9]?[0-9]?[0-9]?[0-9]?[0-9]?[0-9]?WEEKSAGOSTARTDATE",
                                                                          "@[0-9]?[0-9]?[0-9]?[0-9]?[0-9]?[0-9]?WEEKSAGOENDDATE",
                                                                          "@[0-9]?[0-9]?[0-9]?[0-9]?[0-9]?[0-9]?WEEKSOUTSTARTDATE",
                                                                          "@[0-9]?[0-9]?[0-9]?[0-9]?[0-9]?[0-9]?WEEKSOUTENDDATE",
                                                                          "@FIRSTDAYTHISMONTH",
                                                                          "@LASTDAYTHISMONTH",
                                                                          "@DATE",
                                                                          "@LASTDAYOFLASTMONTH",
                                                                          "@USERNAME",
                                                                          "@WORKSTATION",
                                                                          "@DOMAIN",
                                                                          "@CONNECTIONUSERNAME",
                                                                          "@DSN",
                                                                          "@SERVERNAME",
                                                                          "@DATABASE",
                                                                          "@WRUSERNAME",
                                                                          "@WRROLE",
                                                                          "@WREMAIL",
                                                                          "@WRHOSTNAME",
                                                                          "@WRCONNECTIONPROFILE",
                                                                          "@WRREPORTNAME"})

        ''' <summary>
        ''' Get returns the live list, so callers that add or remove items change this instance's
        ''' set directly. Set swaps the reference, so code holding the list from an earlier Get
        ''' keeps the old contents.
        ''' </summary>
        Public Property ReservedWords() As List(Of String)
            Get
                Return m_ReservedWords
            End Get
            Set(ByVal Value As List(Of String))
                m_ReservedWords = Value
            End Set
        End Property

    End Class


#Region "Public Classes"

    ''' <summary>
    ''' A bag of four independent strings with no validation or defaults; every property starts as
    ''' Nothing until a caller assigns it.
    ''' </summary>
    Public Class DBF

        Private m_Name As String
        Private m_DBFunction As String
        ''' <summary>
        ''' Backs AlternateName despite the spelling; rename both together if it is ever changed.
        ''' </summary>
        Private m_AternateName As String
        Private m_FullName As String

        Public Property FullName() As String
            Get
                Return m_FullName
            End Get
            Set(ByVal value As String)
                m_FullName = value
            End Set
        End Property
        Public Property AlternateName() As String
            Get
                Return m_AternateName
            End Get
            Set(ByVal value As String)
                m_AternateName = value
            End Set
        End Property

        Public Property DBFunction() As String
            Get
                Return m_DBFunction
            End Get
            Set(ByVal value As String)
                m_DBFunction = value
            End Set
        End Property
        Public Property Name() As String
            Get
                Return m_Name
            End Get
            Set(ByVal value As String)
                m_Name = value
            End Set
        End Property

    End Class
    ''' <summary>
    ''' Fills a dropdown with the FieldName of each column currently in
    ''' GlobalVars.DvgReportResultsColumnView, so map properties can only point at columns of the
    ''' loaded report.
    ''' </summary>
    Public Class MapValues
        Inherits System.ComponentModel.StringConverter

        Public Overrides Function _
    GetStandardValues(ByVal context As System.ComponentModel.ITypeDescriptorContext) _
         As System.ComponentModel.TypeConverter.StandardValuesCollection

            ' AlignList runs on each request, so the dropdown reflects the column view as it is
            ' when the grid asks, not as it was when the converter was created.
            Return New TypeConverter.StandardValuesCollection(AlignList())

        End Function

        Public Overrides Function _
             GetStandardValuesSupported(ByVal context As System.ComponentModel.ITypeDescriptorContext) _
                             As Boolean

            ' True tells the property grid that a standard-value list exists, so it shows a
            ' dropdown button for the property.
            Return True

        End Function

        Public Overrides Function _
             GetStandardValuesExclusive(ByVal context As System.ComponentModel.ITypeDescriptorContext) _
                                         As Boolean


            ' True marks the list as exclusive, so the grid offers a pick-only dropdown instead of
            ' a free-text box. Every value must therefore come from AlignList.
            Return True

        End Function

        ''' <summary>
        ''' Builds a VB Collection, which implements IList and so can seed StandardValuesCollection.
        ''' Column order is kept, so a view with columns City, State, Sales yields those three names
        ''' in that order.
        ''' </summary>
        Private Function AlignList() As IList
            Dim RecColl As Collection = New Collection

            Dim i As Integer
            ' Any exception while reading the view is swallowed. That covers a view not yet
            ' assigned or columns changing mid-loop. Names already added survive, so the result
            ' can be empty or partial rather than an error.
            Try
                For i = 0 To GlobalVars.DvgReportResultsColumnView.Columns.Count - 1
                    RecColl.Add(GlobalVars.DvgReportResultsColumnView.Columns(i).FieldName.ToString)
                Next
            Catch ex As Exception

            End Try


            Return RecColl

        End Function
    End Class
    ''' <summary>
    ''' Settings object for a map visual, shown in a property grid. Each property is a string whose
    ''' allowed values come from the converter named in its TypeConverterAttribute, and all of them
    ''' group under the "Map Properties" category.
    ''' </summary>
    Public Class MapProperty

        ''' <summary>
        ''' Defaults are chosen to be members of the matching converter lists: "US" from MapType and
        ''' "False" from MapDetail. Blank strings for the column and state fields mean nothing is
        ''' selected yet.
        ''' </summary>
        Private m_MapType As String = "US"
        Private m_CityLocation As String = ""
        Private m_StateLocation As String = ""
        Private m_State As String = ""
        Private m_Value As String = ""
        ''' <summary>
        ''' Held as the text "False" rather than a Boolean because MapDetail offers only the strings
        ''' "True" and "False".
        ''' </summary>
        Private m_IncludeDetail As String = "False"
        ''' <summary>
        ''' Chooses between the two map scopes offered by the MapType converter. The grid labels it
        ''' "Map Type".
        ''' </summary>
        <System.ComponentModel.CategoryAttribute("Map Properties"), _
        System.ComponentModel.TypeConverterAttribute(GetType(MapType)), _
        System.ComponentModel.DisplayNameAttribute("Map Type")> _
        Public Property MapType() As String
            Get
                Return m_MapType
            End Get
            Set(ByVal Value As String)
                m_MapType = Value
            End Set
        End Property

        ''' <summary>
        ''' Column name, picked from the report's current columns, that holds the state for each
        ''' row.
        ''' </summary>
        <System.ComponentModel.CategoryAttribute("Map Properties"), _
       System.ComponentModel.TypeConverterAttribute(GetType(MapValues)), _
       System.ComponentModel.DisplayNameAttribute("State Value")> _
        Public Property StateLocation() As String
            Get
                Return m_StateLocation
            End Get
            Set(ByVal Value As String)
                m_StateLocation = Value
            End Set
        End Property

        ''' <summary>
        ''' Column name, picked from the report's current columns, whose amounts are plotted; the
        ''' grid labels it "Amount Value".
        ''' </summary>
        <System.ComponentModel.CategoryAttribute("Map Properties"), _
        System.ComponentModel.TypeConverterAttribute(GetType(MapValues)), _
        System.ComponentModel.DisplayNameAttribute("Amount Value")> _
        Public Property Value() As String
            Get
                Return m_Value
            End Get
            Set(ByVal Value As String)
                m_Value = Value
            End Set
        End Property
        ''' <summary>
        ''' Exposed to the grid as "Show Map Detail" and restricted to the strings "True" and
        ''' "False" by MapDetail.
        ''' </summary>
        <System.ComponentModel.CategoryAttribute("Map Properties"), _
             System.ComponentModel.TypeConverterAttribute(GetType(MapDetail)), _
             System.ComponentModel.DisplayNameAttribute("Show Map Detail")> _
        Public Property ShowDetail() As String
            Get
                Return m_IncludeDetail
            End Get
            Set(ByVal Value As String)
                m_IncludeDetail = Value
            End Set
        End Property
        ''' <summary>
        ''' Has no DisplayNameAttribute, so the grid shows the property name itself. Its values are
        ''' restricted to the two-letter codes from States.
        ''' </summary>
        <System.ComponentModel.CategoryAttribute("Map Properties"), _
        System.ComponentModel.TypeConverterAttribute(GetType(States))> _
        Public Property State() As String
            Get
                Return m_State
            End Get
            Set(ByVal Value As String)
                m_State = Value
            End Set
        End Property

        ''' <summary>
        ''' Column name, picked from the report's current columns, that holds the city for each row.
        ''' </summary>
        <System.ComponentModel.CategoryAttribute("Map Properties"), _
             System.ComponentModel.TypeConverterAttribute(GetType(MapValues)), _
             System.ComponentModel.DisplayNameAttribute("City Value")> _
        Public Property CityLocation() As String
            Get
                Return m_CityLocation
            End Get
            Set(ByVal Value As String)
                m_CityLocation = Value
            End Set
        End Property
    End Class
    ''' <summary>
    ''' Fixed two-item list for MapProperty.MapType; it shares the property's name but is the
    ''' converter class.
    ''' </summary>
    Public Class MapType
        Inherits System.ComponentModel.StringConverter

        Public Overrides Function _
    GetStandardValues(ByVal context As System.ComponentModel.ITypeDescriptorContext) _
         As System.ComponentModel.TypeConverter.StandardValuesCollection

            Return New TypeConverter.StandardValuesCollection(AlignList())

        End Function

        Public Overrides Function _
             GetStandardValuesSupported(ByVal context As System.ComponentModel.ITypeDescriptorContext) _
                             As Boolean

            Return True

        End Function

        Public Overrides Function _
             GetStandardValuesExclusive(ByVal context As System.ComponentModel.ITypeDescriptorContext) _
                                         As Boolean


            Return True

        End Function

        Private Function AlignList() As IList
            Dim RecColl As Collection = New Collection

            ' "US" is listed first and is also the default held in MapProperty, so a fresh object
            ' shows a value that is in the list.
            RecColl.Add("US")
            RecColl.Add("State")
            Return RecColl

        End Function
    End Class
    ''' <summary>
    ''' Restricts ShowDetail to the two literal strings, which the property keeps as text.
    ''' </summary>
    Public Class MapDetail
        Inherits System.ComponentModel.StringConverter

        Public Overrides Function _
    GetStandardValues(ByVal context As System.ComponentModel.ITypeDescriptorContext) _
         As System.ComponentModel.TypeConverter.StandardValuesCollection

            Return New TypeConverter.StandardValuesCollection(AlignList())

        End Function

        Public Overrides Function _
             GetStandardValuesSupported(ByVal context As System.ComponentModel.ITypeDescriptorContext) _
                             As Boolean

            Return True

        End Function

        Public Overrides Function _
             GetStandardValuesExclusive(ByVal context As System.ComponentModel.ITypeDescriptorContext) _
                                         As Boolean


            Return True

        End Function

        Private Function AlignList() As IList
            Dim RecColl As Collection = New Collection

            ' The grid stores exactly these spellings, so code reading ShowDetail compares against
            ' the strings "True" and "False".
            RecColl.Add("True")
            RecColl.Add("False")
            Return RecColl

        End Function
    End Class

    ''' <summary>
    ''' Offers the fifty US state postal codes as the only choices for MapProperty.State.
    ''' </summary>
    Public Class States
        Inherits System.ComponentModel.StringConverter

        Public Overrides Function _
    GetStandardValues(ByVal context As System.ComponentModel.ITypeDescriptorContext) _
         As System.ComponentModel.TypeConverter.StandardValuesCollection

            Return New TypeConverter.StandardValuesCollection(AlignList())

        End Function

        Public Overrides Function _
             GetStandardValuesSupported(ByVal context As System.ComponentModel.ITypeDescriptorContext) _
                             As Boolean

            Return True

        End Function

        Public Overrides Function _
             GetStandardValuesExclusive(ByVal context As System.ComponentModel.ITypeDescriptorContext) _
                                         As Boolean


            Return True

        End Function

        Private Function AlignList() As IList
            Dim RecColl As Collection = New Collection

            ' Codes are ordered by full state name, which is why AK follows AL and IA follows IN.
            RecColl.Add("AL")
            RecColl.Add("AK")
            RecColl.Add("AZ")
            RecColl.Add("AR")
            RecColl.Add("CA")
            RecColl.Add("CO")
            RecColl.Add("CT")
            RecColl.Add("DE")
            RecColl.Add("FL")
            RecColl.Add("GA")
            RecColl.Add("HI")
            RecColl.Add("ID")
            RecColl.Add("IL")
            RecColl.Add("IN")
            RecColl.Add("IA")
            RecColl.Add("KS")
            RecColl.Add("KY")
            RecColl.Add("LA")
            RecColl.Add("ME")
            RecColl.Add("MD")
            RecColl.Add("MA")
            RecColl.Add("MI")
            RecColl.Add("MN")
            RecColl.Add("MS")
            RecColl.Add("MO")
            RecColl.Add("MT")
            RecColl.Add("NE")
            RecColl.Add("NV")
            RecColl.Add("NH")
            RecColl.Add("NJ")
            RecColl.Add("NM")
            RecColl.Add("NY")
            RecColl.Add("NC")
            RecColl.Add("ND")
            RecColl.Add("OH")
            RecColl.Add("OK")
            RecColl.Add("OR")
            RecColl.Add("PA")
            RecColl.Add("RI")
            RecColl.Add("SC")
            RecColl.Add("SD")
            RecColl.Add("TN")
            RecColl.Add("TX")
            RecColl.Add("UT")
            RecColl.Add("VT")
            RecColl.Add("VA")
            RecColl.Add("WA")
            RecColl.Add("WV")
            RecColl.Add("WI")
            RecColl.Add("WY")

            Return RecColl

        End Function

    End Class

    ''' <summary>
    ''' Dropdown of connection profile choices with two fixed entries ahead of the names
    ''' GetConnectionProfiles returns.
    ''' </summary>
    Public Class ConProfiles
        Inherits System.ComponentModel.StringConverter

        Public Overrides Function _
    GetStandardValues(ByVal context As System.ComponentModel.ITypeDescriptorContext) _
         As System.ComponentModel.TypeConverter.StandardValuesCollection

            Return New TypeConverter.StandardValuesCollection(AlignList())

        End Function

        Public Overrides Function _
             GetStandardValuesSupported(ByVal context As System.ComponentModel.ITypeDescriptorContext) _
                             As Boolean

            Return True

        End Function

        Public Overrides Function _
             GetStandardValuesExclusive(ByVal context As System.ComponentModel.ITypeDescriptorContext) _
                                         As Boolean


            Return True

        End Function

        Private Function AlignList() As IList
            Dim ConColl As Collection = New Collection
            ' Called on every GetStandardValues request, so profiles saved since the last open
            ' appear without a restart. Nothing here catches an exception from this call.
            Dim alProfiles As ArrayList = GetConnectionProfiles()
            With ConColl

                ' The blank entry lets the user clear the selection even though the list is
                ' exclusive. "Database Files" stays second, ahead of all loaded profiles.
                .Add("")
                .Add("Database Files")

                Dim i As Integer
                ' Profiles are appended in the order the ArrayList holds them. For example, loaded
                ' profiles Sales and HR give the list "", "Database Files", Sales, HR.
                For i = 0 To alProfiles.Count - 1
                    .Add(alProfiles(i))
                Next

            End With
            Return ConColl

        End Function

    End Class

    ''' <summary>
    ''' Same shape as ConProfiles but sourced from GetSchedulerProfiles, with only a blank entry in
    ''' front.
    ''' </summary>
    Public Class SchedulerProfiles
        Inherits System.ComponentModel.StringConverter

        Public Overrides Function _
    GetStandardValues(ByVal context As System.ComponentModel.ITypeDescriptorContext) _
         As System.ComponentModel.TypeConverter.StandardValuesCollection

            Return New TypeConverter.StandardValuesCollection(AlignList())

        End Function

        Public Overrides Function _
             GetStandardValuesSupported(ByVal context As System.ComponentModel.ITypeDescriptorContext) _
                             As Boolean

            Return True

        End Function

        Public Overrides Function _
             GetStandardValuesExclusive(ByVal context As System.ComponentModel.ITypeDescriptorContext) _
                                         As Boolean


            Return True

        End Function

        Private Function AlignList() As IList
            Dim ConColl As Collection = New Collection
            Dim alProfiles As ArrayList = GetSchedulerProfiles()
            With ConColl

                ' A blank first item keeps "no scheduler profile" selectable in an exclusive
                ' dropdown.
                .Add("")

                Dim i As Integer
                For i = 0 To alProfiles.Count - 1
                    .Add(alProfiles(i))
                Next

            End With
            Return ConColl

        End Function

    End Class

    ''' <summary>
    ''' Base converter that accepts strings and maps the three export-type names onto
    ''' DevExpress.Export.ExportType values for the property grid.
    ''' </summary>
    Public Class ExTypeConverter
        Inherits System.ComponentModel.TypeConverter

        Public Overrides Function CanConvertFrom(context As System.ComponentModel.ITypeDescriptorContext, sourceType As System.Type) As Boolean

            ' Declaring String as convertible lets the grid send the picked or typed text through
            ' ConvertFrom below.
            If sourceType Is GetType(System.String) Then
                Return True

            End If
            Return MyBase.CanConvertFrom(context, sourceType)

        End Function

        Public Overrides Function ConvertFrom(context As System.ComponentModel.ITypeDescriptorContext,
          culture As System.Globalization.CultureInfo, value As Object) As Object

            If TypeOf value Is System.String Then
                ' Under Option Compare Text this Select Case ignores case, so "wysiwyg" also
                ' yields ExportType.WYSIWYG.
                Select Case value
                    Case "Default"
                        Return DevExpress.Export.ExportType.Default
                    Case "DataAware"
                        Return DevExpress.Export.ExportType.DataAware
                    Case "WYSIWYG"
                        Return DevExpress.Export.ExportType.WYSIWYG
                End Select
            End If
            ' Strings other than the three names, and non-string values, go to the base
            ' TypeConverter. For an unsupported conversion the base throws NotSupportedException.
            Return MyBase.ConvertFrom(context, culture, value)

        End Function

    End Class

    ''' <summary>
    ''' Supplies the three export-type names as the closed list while inheriting the
    ''' string-to-ExportType conversion. A pick such as "DataAware" therefore becomes
    ''' ExportType.DataAware.
    ''' </summary>
    Public Class ExExportTypes
        Inherits ExTypeConverter

        Public Overrides Function GetStandardValues(context As System.ComponentModel.ITypeDescriptorContext) As System.ComponentModel.TypeConverter.StandardValuesCollection

            Return New TypeConverter.StandardValuesCollection(AlignList())

        End Function

        Public Overrides Function GetStandardValuesSupported(context As System.ComponentModel.ITypeDescriptorContext) _
        As Boolean

            Return True

        End Function

        Public Overrides Function GetStandardValuesExclusive(context As System.ComponentModel.ITypeDescriptorContext) _
        As Boolean


            Return True

        End Function

        Private Function AlignList() As IList
            Dim RecColl As Collection = New Collection

            ' These spellings must match the Case labels in ExTypeConverter.ConvertFrom, or a
            ' listed choice would fall through to the base conversion.
            RecColl.Add("Default")
            RecColl.Add("DataAware")
            RecColl.Add("WYSIWYG")

            Return RecColl

        End Function

    End Class
    ''' <summary>
    ''' Dropdown of layout names from GetInsightLayouts, reloaded on each request, with a blank
    ''' option in front.
    ''' </summary>
    Public Class InsightLayouts
        Inherits System.ComponentModel.StringConverter

        Public Overrides Function _
    GetStandardValues(ByVal context As System.ComponentModel.ITypeDescriptorContext) _
         As System.ComponentModel.TypeConverter.StandardValuesCollection

            Return New TypeConverter.StandardValuesCollection(AlignList())

        End Function

        Public Overrides Function _
             GetStandardValuesSupported(ByVal context As System.ComponentModel.ITypeDescriptorContext) _
                             As Boolean

            Return True

        End Function

        Public Overrides Function _
             GetStandardValuesExclusive(ByVal context As System.ComponentModel.ITypeDescriptorContext) _
                                         As Boolean

            Return True

        End Function

        Private Function AlignList() As IList
            Dim RecColl As Collection = New Collection
            Dim alList As ArrayList = GetInsightLayouts()
            With RecColl
                ' The blank entry gives the exclusive list a way to select no layout.
                .Add("")

                Dim i As Integer
                For i = 0 To alList.Count - 1
                    .Add(alList(i))
                Next

            End With
            Return RecColl

        End Function

    End Class
    ''' <summary>
    ''' Closed two-choice list for picking between pivot and crosstab presentation.
    ''' </summary>
    Public Class FRPivotorCrossTab
        Inherits System.ComponentModel.StringConverter

        Public Overrides Function _
    GetStandardValues(ByVal context As System.ComponentModel.ITypeDescriptorContext) _
         As System.ComponentModel.TypeConverter.StandardValuesCollection

            Return New TypeConverter.StandardValuesCollection(AlignList())

        End Function

        Public Overrides Function _
             GetStandardValuesSupported(ByVal context As System.ComponentModel.ITypeDescriptorContext) _
                             As Boolean

            Return True

        End Function

        Public Overrides Function _
             GetStandardValuesExclusive(ByVal context As System.ComponentModel.ITypeDescriptorContext) _
                                         As Boolean

            Return True

        End Function

        Private Function AlignList() As IList
            Dim RecColl As Collection = New Collection
            Dim alList As ArrayList = GetInsightLayouts()

            ' Only these two literal strings can be chosen; the stored value is one of "Pivot" or
            ' "Crosstab".
            RecColl.Add("Pivot")
            RecColl.Add("Crosstab")

            Return RecColl

        End Function

    End Class

    ''' <summary>
    ''' Closed list offering a single model identifier, so the property can hold only that value.
    ''' </summary>
    Public Class OpenAPIEngine
        Inherits System.ComponentModel.StringConverter

        Public Overrides Function _
    GetStandardValues(ByVal context As System.ComponentModel.ITypeDescriptorContext) _
         As System.ComponentModel.TypeConverter.StandardValuesCollection

            Return New TypeConverter.StandardValuesCollection(AlignList())

        End Function

        Public Overrides Function _
             GetStandardValuesSupported(ByVal context As System.ComponentModel.ITypeDescriptorContext) _
                             As Boolean

            Return True

        End Function

        Public Overrides Function _
             GetStandardValuesExclusive(ByVal context As System.ComponentModel.ITypeDescriptorContext) _
                                         As Boolean

            Return True

        End Function

        Private Function AlignList() As IList
            Dim RecColl As Collection = New Collection
            Dim alList As ArrayList = GetInsightLayouts()

            ' With exactly one entry, the dropdown can show nothing else.
            RecColl.Add("gpt-3.5-turbo-instruct")

            Return RecColl

        End Function

    End Class

    ''' <summary>
    ''' Lists model ids from the configured API by calling its v1/models endpoint once. The result
    ''' is cached in VDMSettings.TempModelNames, and later dropdown opens are served from that cache
    ''' without a network call.
    ''' </summary>
    Public Class OpenAPIModels
        Inherits System.ComponentModel.StringConverter

        Public Overrides Function _
    GetStandardValues(ByVal context As System.ComponentModel.ITypeDescriptorContext) _
         As System.ComponentModel.TypeConverter.StandardValuesCollection

            Return New TypeConverter.StandardValuesCollection(AlignList())

        End Function

        Public Overrides Function _
             GetStandardValuesSupported(ByVal context As System.ComponentModel.ITypeDescriptorContext) _
                             As Boolean

            Return True

        End Function

        Public Overrides Function _
             GetStandardValuesExclusive(ByVal context As System.ComponentModel.ITypeDescriptorContext) _
                                         As Boolean

            Return True

        End Function

        Private Function AlignList() As IList
            ' The key is read on each call, but it is only used when the cache is empty and a
            ' request is made.
            Dim ApiKey As String = VDMSettings.Bridgit_APIKey

            ' A Nothing cache means no fetch has succeeded yet. An empty but non-Nothing list
            ' counts as cached and skips the request.
            If VDMSettings.TempModelNames Is Nothing Then
                Dim httpClient As New HttpClient()
                ' The path is appended by plain concatenation, so Bridgit_ApiBaseUrl must end with
                ' a slash for the result to end in /v1/models.
                Dim request As New HttpRequestMessage() With {.RequestUri = New Uri(VDMSettings.Bridgit_ApiBaseUrl & "v1/models"), .Method = HttpMethod.Get}
                ' Sent as a Bearer token in the Authorization header for this single request only.
                request.Headers.Add("Authorization", "Bearer " & ApiKey)

                Try
                    ' GetAwaiter().GetResult() blocks the calling thread, typically the grid's UI
                    ' thread, until the response arrives. The body is read whatever the HTTP
                    ' status is.
                    Dim response As HttpResponseMessage = httpClient.SendAsync(request).GetAwaiter().GetResult()
                    Dim responseContent As String = response.Content.ReadAsStringAsync().GetAwaiter().GetResult()
                    ' Expects a JSON object whose "data" member is an array of model entries. An
                    ' error body, invalid JSON or a missing array makes the query below throw into
                    ' the Catch.
                    Dim modelsJson = Newtonsoft.Json.Linq.JObject.Parse(responseContent)("data")
                    ' Keeps ids containing "gpt" with String.Contains, which is case-sensitive
                    ' regardless of Option Compare, then sorts them. For example, ids gpt-4o,
                    ' text-embedding-3-small and gpt-3.5-turbo give gpt-3.5-turbo, gpt-4o.
                    Dim embeddingModels As List(Of String) = (From m In modelsJson
                                                              Where m("id").ToString().Contains("gpt")
                                                              Select id = m("id").ToString()).OrderBy(Function(m) m).ToList()
                    Dim RecColl As Collection = New Collection
                    ' The cache is created only after the query succeeds. A failure earlier leaves
                    ' it Nothing, so the next dropdown open retries the request.
                    VDMSettings.TempModelNames = New List(Of String)
                    With RecColl
                        For Each modelName As String In embeddingModels
                            VDMSettings.TempModelNames.Add(modelName)
                            .Add(modelName)
                        Next
                    End With
                    ' The returned Collection and the cache hold the same names in the same sorted
                    ' order.
                    Return RecColl
                Catch ex As Exception
                    ' Any failure yields an empty list, so the exclusive dropdown shows no choices
                    ' rather than raising an error in the grid.
                    Return New Collection
                End Try
            Else
                ' Copies the cached names into a new Collection on each call, so the grid never
                ' holds a reference to the shared cache list.
                Dim RecColl As Collection = New Collection
                With RecColl
                    For Each record As String In VDMSettings.TempModelNames
                        .Add(record)
                    Next
                End With
                Return RecColl
            End If

        End Function

    End Class

    Partial Public Class OpenAIEmbeddingModels
        Inherits System.ComponentModel.StringConverter

        ''' <summary>
        ''' Shared, so one list serves every instance of this converter, in contrast to
        ''' OpenAPIModels, which caches through VDMSettings.
        ''' </summary>
        Private Shared _cachedEmbeddingModelNames As List(Of String)

        Public Overrides Function _
    GetStandardValues(ByVal context As System.ComponentModel.ITypeDescriptorContext) _
         As System.ComponentModel.TypeConverter.StandardValuesCollection

            ' Converts whatever AlignList returns into the dropdown's standard values. Like its
            ' siblings, it marks the list as supported and exclusive.
            Return New TypeConverter.StandardValuesCollection(AlignList())

        End Function

        Public Overrides Function _
             GetStandardValuesSupported(ByVal context As System.ComponentModel.ITypeDescriptorContext) _
                             As Boolean

            Return True

        End Function

        Public Overrides Function _
             GetStandardValuesExclusive(ByVal context As System.ComponentModel.ITypeDescriptorContext) _
                                         As Boolean

            Return True

        End Function

    End Class

#End Region

End Module
