' Supplies the objects and drop-down lists that a PropertyGrid uses to edit report gauge settings,
' connection fields and various voice, model and file options. GaugeProperty is the editable
' property bag, and its Aggregate, Value and Format properties name StringConverter subclasses
' through TypeConverter attributes, so the grid asks those converters for choices whenever a
' drop-down opens. Every converter with its overrides shown works the same way: GetStandardValues
' wraps a fresh list from its private AlignList, and the Supported and Exclusive overrides both
' return True, so the grid shows a closed list the user must pick from. Most lists are fixed
' strings. The gauge value, printer, email-profile and SQL-connection lists read program state at
' call time, and the embedding-model list queries a web endpoint once and then reuses a cache.
Imports System.ComponentModel
Imports System.Net.Http
Imports DevExpress.Utils
Imports Newtonsoft.Json.Linq

Partial Module GlobalVars

    ''' <summary>
    ''' Plain property bag edited in a PropertyGrid: each property only reads or writes its backing
    ''' field with no validation, so any check on Max, MajorTickCount or the chosen strings has to
    ''' happen where the gauge is used. Category groups properties under Title Properties or Gauge
    ''' Properties, and DisplayName replaces the caption the grid shows.
    ''' </summary>
    Public Class GaugeProperty

        ''' <summary>
        ''' Starts empty, which is not one of the numeric column names GaugeValues offers, so a new
        ''' gauge has no value column until the user picks one.
        ''' </summary>
        Private m_Value As String = ""
        ''' <summary>
        ''' Default upper bound of the gauge scale; MajorTickCount has no initializer and starts at
        ''' 0.
        ''' </summary>
        Private m_Max As Integer = 100
        Private m_MajorTickCount As Integer
        ''' <summary>
        ''' Default matches the fourth GaugeFormat entry character for character; the stored value
        ''' is the whole display label, not a format pattern, so code that applies it has to
        ''' recognise these labels.
        ''' </summary>
        Private m_Format As String = "Numeric (1,123)"
        ''' <summary>
        ''' Default is the first GaugeAggregate choice.
        ''' </summary>
        Private m_Aggregate As String = "SUM"
        ''' <summary>
        ''' Each GaugeProperty instance creates its own Font objects for the gauge and the title;
        ''' the setters just overwrite these references.
        ''' </summary>
        Private m_font As Font = New Font("Microsoft Sans Serif", 8.25)
        ''' <summary>
        ''' No initializer, so Title is Nothing until it is set.
        ''' </summary>
        Private m_Title As String
        Private m_TitleFont As Font = New Font("Microsoft Sans Serif", 8.25)
        Private m_ShowTotal As Boolean
        Private m_BackGroundColor As Color = System.Drawing.Color.White
        ''' <summary>
        ''' Together with the background default, this gives black title and total text on a white
        ''' gauge.
        ''' </summary>
        Private m_TitleTotalColor As Color = System.Drawing.Color.Black


        <Category("Title Properties")>
        <DisplayName("Title/Total Color")>
        Public Property TitleTotalColor As Color
            Get
                Return m_TitleTotalColor
            End Get
            Set(value As Color)
                m_TitleTotalColor = value
            End Set
        End Property


        ''' <summary>
        ''' Shown in the grid as Value under Title Properties; the gauge's data column, also
        ''' captioned Value, sits under Gauge Properties, so only the category tells the two apart.
        ''' </summary>
        <Category("Title Properties")>
        <DisplayName("Value")>
        Public Property Title As String
            Get
                Return m_Title
            End Get
            Set(value As String)
                m_Title = value
            End Set
        End Property

        <Category("Gauge Properties")>
        <DisplayName("Font")>
        Public Property Font As Font
            Get
                Return m_font
            End Get
            Set(value As Font)
                m_font = value
            End Set
        End Property

        <Category("Title Properties")>
        <DisplayName("Font")>
        Public Property TitleFont As Font
            Get
                Return m_TitleFont
            End Get
            Set(value As Font)
                m_TitleFont = value
            End Set
        End Property

        <Category("Title Properties")>
        <DisplayName("Show Total")>
        Public Property ShowTotal As Boolean
            Get
                Return m_ShowTotal
            End Get
            Set(value As Boolean)
                m_ShowTotal = value
            End Set
        End Property


        <Category("Gauge Properties")>
        <DisplayName("Background Color")>
        Public Property BackGroundColor As Color
            Get
                Return m_BackGroundColor
            End Get
            Set(value As Color)
                m_BackGroundColor = value
            End Set
        End Property

        ''' <summary>
        ''' GaugeAggregate limits this to SUM, MIN, MAX, COUNT or AVG in the grid; the setter itself
        ''' accepts any string assigned from code.
        ''' </summary>
        <Category("Gauge Properties")>
        <TypeConverter(GetType(GaugeAggregate))>
        Public Property Aggregate As String
            Get
                Return m_Aggregate
            End Get
            Set(value As String)
                m_Aggregate = value
            End Set
        End Property


        ''' <summary>
        ''' GaugeValues fills the drop-down with the field names of numeric columns from the results
        ''' view at the moment it opens.
        ''' </summary>
        <Category("Gauge Properties")>
        <TypeConverter(GetType(GaugeValues))>
        Public Property Value As String
            Get
                Return m_Value
            End Get
            Set(value As String)
                m_Value = value

            End Set
        End Property

        ''' <summary>
        ''' No range check: zero or negative values are stored as given.
        ''' </summary>
        <Category("Gauge Properties")>
        Public Property Max As Integer
            Get
                Return m_Max
            End Get
            Set(value As Integer)
                m_Max = value
            End Set
        End Property

        ''' <summary>
        ''' Starts at 0 because its field has no initializer; nothing here bounds it.
        ''' </summary>
        <Category("Gauge Properties")>
        Public Property MajorTickCount As Integer
            Get
                Return m_MajorTickCount
            End Get
            Set(value As Integer)
                m_MajorTickCount = value
            End Set
        End Property


        ''' <summary>
        ''' GaugeFormat supplies the six currency, numeric and percentage labels.
        ''' </summary>
        <Category("Gauge Properties")>
        <TypeConverter(GetType(GaugeFormat))>
        Public Property Format As String
            Get
                Return m_Format
            End Get
            Set(value As String)
                m_Format = value
            End Set
        End Property
    End Class


    ''' <summary>
    ''' Lists field names rather than captions, so the stored Value can be matched to a results
    ''' column by FieldName.
    ''' </summary>
    Public Class GaugeValues
        Inherits StringConverter

        Public Overrides Function GetStandardValues(ByVal context As _
         ITypeDescriptorContext) As StandardValuesCollection
            ' Rebuilt on every call, so columns added to or removed from the results view show up
            ' the next time the drop-down opens.
            Return New StandardValuesCollection(AlignList)
        End Function

        ' Indicates this converter provides a list of standard values.
        Public Overrides Function GetStandardValuesSupported(ByVal context As _
         ITypeDescriptorContext) As Boolean
            Return True
        End Function

        ''' <summary>
        ''' True keeps the grid's combo box to the listed values only; the same holds for every
        ''' converter below that returns True here.
        ''' </summary>
        Public Overrides Function GetStandardValuesExclusive(ByVal context As _
         ITypeDescriptorContext) As Boolean
            Return True
        End Function

        ' Fills an array list with values to be displayed in a PropertyGrid's 
        ' combo box.
        Private Function AlignList() As IList
            Dim i As Integer
            Dim newcol As New Microsoft.VisualBasic.Collection

            ' Any exception while reading the view is swallowed, so the grid gets whatever names
            ' were collected before the failure, possibly none.
            Try
                ' Only columns whose DisplayFormat type is Numeric are offered: a column formatted
                ' as Numeric is listed, while a text or date-formatted column is skipped.
                For i = 0 To DvgReportResultsColumnView.Columns.Count - 1
                    If DvgReportResultsColumnView.Columns(i).DisplayFormat.FormatType = FormatType.Numeric Then
                        newcol.Add(DvgReportResultsColumnView.Columns(i).FieldName.ToString)
                    End If
                Next
            Catch ex As Exception

            End Try

            ' The VB Collection implements IList and therefore ICollection, which
            ' StandardValuesCollection accepts; items keep insertion order.
            Return newcol

        End Function

    End Class

    Public Class GaugeAggregate
        Inherits StringConverter

        Public Overrides Function GetStandardValues(ByVal context As _
         ITypeDescriptorContext) As StandardValuesCollection
            Return New StandardValuesCollection(AlignList)
        End Function

        ' Indicates this converter provides a list of standard values.
        Public Overrides Function GetStandardValuesSupported(ByVal context As _
         ITypeDescriptorContext) As Boolean
            Return True
        End Function

        Public Overrides Function GetStandardValuesExclusive(ByVal context As _
         ITypeDescriptorContext) As Boolean
            Return True
        End Function

        ' Fills an array list with values to be displayed in a PropertyGrid's 
        ' combo box.
        Private Function AlignList() As IList
            ' The order added here is the order shown in the drop-down.
            Dim newcol As New Microsoft.VisualBasic.Collection
            newcol.Add("SUM")
            newcol.Add("MIN")
            newcol.Add("MAX")
            newcol.Add("COUNT")
            newcol.Add("AVG")
            Return newcol
        End Function

    End Class

    Public Class GaugeFormat
        Inherits StringConverter

        Public Overrides Function GetStandardValues(ByVal context As _
         ITypeDescriptorContext) As StandardValuesCollection
            Return New StandardValuesCollection(AlignList)
        End Function

        ' Indicates this converter provides a list of standard values.
        Public Overrides Function GetStandardValuesSupported(ByVal context As _
         ITypeDescriptorContext) As Boolean
            Return True
        End Function

        Public Overrides Function GetStandardValuesExclusive(ByVal context As _
         ITypeDescriptorContext) As Boolean
            Return True
        End Function

        ' Fills an array list with values to be displayed in a PropertyGrid's 
        ' combo box.
        Private Function AlignList() As IList
            Dim newcol As New Microsoft.VisualBasic.Collection
            ' The stored value is the whole label, including the sample in parentheses.
            newcol.Add("Currency ($1,123.00)")
            newcol.Add("Currency ($1,123)")
            newcol.Add("Numeric (1,123.00)")
            newcol.Add("Numeric (1,123)")
            newcol.Add("Percentage (100.00%)")
            newcol.Add("Percentage (100%)")
            Return newcol
        End Function

    End Class

    Partial Public Class VDMConnection

        ''' <summary>
        ''' Backing fields for connection settings; most strings start empty, while
        ''' m_DataServiceConnector and m_APIKey have no initializer and hold Nothing rather than an
        ''' empty string until set.
        ''' </summary>
        Private m_ConnectionType As String = ""
        Private m_Instance As String = ""
        Private m_Server As String = ""
        Private m_Port As String = ""
        Private m_Database As String = ""
        Private m_Username As String = ""
        Private m_Password As String = ""
        Private m_Trusted As Boolean
        Private m_QuickLogon As Boolean
        Private m_Prefix As Boolean
        Private m_DSN As String = ""
        Private m_SelectProduct As String = ""
        Private m_TLSSSL As Boolean
        Private m_UseDataServiceConnector As Boolean
        Private m_DataServiceConnector As String
        Private m_APIKey As String
        Private m_Encrypted As Boolean
        ''' <summary>
        ''' With no As clause this field is typed Object, and it starts as Nothing rather than False
        ''' like the Boolean flags above.
        ''' </summary>
        Private m_TrustServerCertificate

    End Class


    ''' <summary>
    ''' Fixed list of three names with no blank entry, so once a value is chosen the grid offers no
    ''' way back to empty.
    ''' </summary>
    Public Class OpenAPISearchModels
        Inherits StringConverter

        Public Overrides Function GetStandardValues(ByVal context As _
         ITypeDescriptorContext) As StandardValuesCollection
            Return New StandardValuesCollection(AlignList)
        End Function

        ' Indicates this converter provides a list of standard values.
        Public Overrides Function GetStandardValuesSupported(ByVal context As _
         ITypeDescriptorContext) As Boolean
            Return True
        End Function

        Public Overrides Function GetStandardValuesExclusive(ByVal context As _
         ITypeDescriptorContext) As Boolean
            Return True
        End Function

        ' Fills an array list with values to be displayed in a PropertyGrid's 
        ' combo box.
        Private Function AlignList() As IList
            Dim newcol As New Microsoft.VisualBasic.Collection
            newcol.Add("davinci")
            newcol.Add("ada")
            newcol.Add("curie")

            Return newcol
        End Function

    End Class

    Public Class MMOptions
        Inherits StringConverter

        Public Overrides Function GetStandardValues(ByVal context As _
         ITypeDescriptorContext) As StandardValuesCollection
            Return New StandardValuesCollection(AlignList)
        End Function

        ' Indicates this converter provides a list of standard values.
        Public Overrides Function GetStandardValuesSupported(ByVal context As _
         ITypeDescriptorContext) As Boolean
            Return True
        End Function

        Public Overrides Function GetStandardValuesExclusive(ByVal context As _
         ITypeDescriptorContext) As Boolean
            Return True
        End Function

        ' Fills an array list with values to be displayed in a PropertyGrid's 
        ' combo box.
        Private Function AlignList() As IList
            Dim newcol As New Microsoft.VisualBasic.Collection

            ' The leading empty string is the only way to clear the choice, because the list is
            ' exclusive.
            newcol.Add("")
            newcol.Add("Selfpay")
            newcol.Add("Insurance")
            newcol.Add("Both")

            Return newcol
        End Function

    End Class


    Public Class Printers
        Inherits StringConverter

        Public Overrides Function GetStandardValues(ByVal context As _
         ITypeDescriptorContext) As StandardValuesCollection
            Return New StandardValuesCollection(AlignList)
        End Function

        ' Indicates this converter provides a list of standard values.
        Public Overrides Function GetStandardValuesSupported(ByVal context As _
         ITypeDescriptorContext) As Boolean
            Return True
        End Function

        Public Overrides Function GetStandardValuesExclusive(ByVal context As _
         ITypeDescriptorContext) As Boolean
            Return True
        End Function

        ' Fills an array list with values to be displayed in a PropertyGrid's 
        ' combo box.
        Private Function AlignList() As IList
            Dim newcol As New Microsoft.VisualBasic.Collection

            With newcol
                ' A blank first entry lets the user choose no printer.
                .Add("")
                ' InstalledPrinters is queried each time the drop-down opens, so printers added to
                ' the machine appear without a restart; each item is a printer name string.
                For Each printer As Object In System.Drawing.Printing.PrinterSettings.InstalledPrinters
                    .Add(printer)
                Next

            End With
            Return newcol
        End Function

    End Class

    Public Class EmailProfiles
        Inherits StringConverter

        Public Overrides Function GetStandardValues(ByVal context As _
         ITypeDescriptorContext) As StandardValuesCollection
            Return New StandardValuesCollection(AlignList)
        End Function

        ' Indicates this converter provides a list of standard values.
        Public Overrides Function GetStandardValuesSupported(ByVal context As _
         ITypeDescriptorContext) As Boolean
            Return True
        End Function

        Public Overrides Function GetStandardValuesExclusive(ByVal context As _
         ITypeDescriptorContext) As Boolean
            Return True
        End Function

        ' Fills an array list with values to be displayed in a PropertyGrid's 
        ' combo box.
        Private Function AlignList() As IList
            Dim newcol As New Microsoft.VisualBasic.Collection
            Dim profilenames As ArrayList
            Dim i As Integer

            ' GetEmailProfiles runs on every drop-down open, and its names follow a blank entry in
            ' the order returned; for example, two profiles A and B give the list blank, A, B.
            profilenames = GetEmailProfiles()

            newcol.Add("")
            For i = 0 To profilenames.Count - 1
                newcol.Add(profilenames(i))
            Next

            Return newcol
        End Function

    End Class

    Public Class SQLConProfiles
        Inherits StringConverter

        Public Overrides Function GetStandardValues(ByVal context As _
         ITypeDescriptorContext) As StandardValuesCollection
            Return New StandardValuesCollection(AlignList)
        End Function

        ' Indicates this converter provides a list of standard values.
        Public Overrides Function GetStandardValuesSupported(ByVal context As _
         ITypeDescriptorContext) As Boolean
            Return True
        End Function

        Public Overrides Function GetStandardValuesExclusive(ByVal context As _
         ITypeDescriptorContext) As Boolean
            Return True
        End Function

        ' Fills an array list with values to be displayed in a PropertyGrid's 
        ' combo box.
        Private Function AlignList() As IList
            Dim newcol As New Microsoft.VisualBasic.Collection
            Dim i As Integer

            newcol.Add("")
            ' AvailableSQLConnections is read by zero-based index when the drop-down opens, so the
            ' list reflects the connections loaded at that moment.
            For i = 0 To AvailableSQLConnections.Count - 1
                newcol.Add(AvailableSQLConnections(i))
            Next

            Return newcol
        End Function

    End Class

    Public Class OBDAVIOReports
        Inherits StringConverter

        Public Overrides Function GetStandardValues(ByVal context As _
         ITypeDescriptorContext) As StandardValuesCollection
            Return New StandardValuesCollection(AlignList)
        End Function

        ' Indicates this converter provides a list of standard values.
        Public Overrides Function GetStandardValuesSupported(ByVal context As _
         ITypeDescriptorContext) As Boolean
            Return True
        End Function

        Public Overrides Function GetStandardValuesExclusive(ByVal context As _
         ITypeDescriptorContext) As Boolean
            Return True
        End Function

        ' Fills an array list with values to be displayed in a PropertyGrid's 
        ' combo box.
        Private Function AlignList() As IList
            Dim newcol As New Microsoft.VisualBasic.Collection
            ' A blank entry comes first, then four fixed report names stored exactly as written.
            newcol.Add("")
            newcol.Add("Agency_Perf_Report_By_BC")
            newcol.Add("Agency_Perf_Report_By_Client")
            newcol.Add("Agency_Perf_Report_By_Salesman")
            newcol.Add("OBDAVIO_Statement")
            Return newcol
        End Function

    End Class

    Public Class JSONAWSCommands
        Inherits StringConverter

        Public Overrides Function GetStandardValues(ByVal context As _
         ITypeDescriptorContext) As StandardValuesCollection
            Return New StandardValuesCollection(AlignList)
        End Function

        ' Indicates this converter provides a list of standard values.
        Public Overrides Function GetStandardValuesSupported(ByVal context As _
         ITypeDescriptorContext) As Boolean
            Return True
        End Function

        Public Overrides Function GetStandardValuesExclusive(ByVal context As _
         ITypeDescriptorContext) As Boolean
            Return True
        End Function

        ' Fills an array list with values to be displayed in a PropertyGrid's 
        ' combo box.
        Private Function AlignList() As IList
            Dim newcol As New Microsoft.VisualBasic.Collection

            ' Blank plus one command, so the drop-down has exactly two choices.
            newcol.Add("")
            newcol.Add("GetAccountAuthorizationDetails_V2")

            Return newcol
        End Function

    End Class

    Public Class JSONTypes
        Inherits StringConverter

        Public Overrides Function GetStandardValues(ByVal context As _
         ITypeDescriptorContext) As StandardValuesCollection
            Return New StandardValuesCollection(AlignList)
        End Function

        ' Indicates this converter provides a list of standard values.
        Public Overrides Function GetStandardValuesSupported(ByVal context As _
         ITypeDescriptorContext) As Boolean
            Return True
        End Function

        Public Overrides Function GetStandardValuesExclusive(ByVal context As _
         ITypeDescriptorContext) As Boolean
            Return True
        End Function

        ' Fills an array list with values to be displayed in a PropertyGrid's 
        ' combo box.
        Private Function AlignList() As IList
            Dim newcol As New Microsoft.VisualBasic.Collection

            ' Blank or AWS are the only values the grid accepts here.
            newcol.Add("")
            newcol.Add("AWS")

            Return newcol
        End Function

    End Class


    ''' <summary>
    ''' Same three entries as FileSelection; the two converters are independent, so editing one list
    ''' does not change the other.
    ''' </summary>
    Public Class DialogTypes
        Inherits StringConverter

        Public Overrides Function GetStandardValues(ByVal context As ITypeDescriptorContext) As StandardValuesCollection
            Return New StandardValuesCollection(AlignList)
        End Function

        ' Indicates this converter provides a list of standard values.
        Public Overrides Function GetStandardValuesSupported(ByVal context As ITypeDescriptorContext) As Boolean
            Return True
        End Function

        Public Overrides Function GetStandardValuesExclusive(ByVal context As ITypeDescriptorContext) As Boolean
            Return True
        End Function

        ' Fills an array list with values to be displayed in a PropertyGrid's 
        ' combo box.
        Private Function AlignList() As IList
            Dim newcol As New Collection
            newcol.Add("Single")
            newcol.Add("Multi")
            newcol.Add("Directory")
            Return newcol
        End Function

    End Class

    ''' <summary>
    ''' Offers Single, Multi or Directory with no blank entry, so a selection cannot be cleared in
    ''' the grid.
    ''' </summary>
    Public Class FileSelection
        Inherits StringConverter

        Public Overrides Function GetStandardValues(ByVal context As ITypeDescriptorContext) As StandardValuesCollection
            Return New StandardValuesCollection(AlignList)
        End Function

        ' Indicates this converter provides a list of standard values.
        Public Overrides Function GetStandardValuesSupported(ByVal context As ITypeDescriptorContext) As Boolean
            Return True
        End Function

        Public Overrides Function GetStandardValuesExclusive(ByVal context As ITypeDescriptorContext) As Boolean
            Return True
        End Function

        ' Fills an array list with values to be displayed in a PropertyGrid's 
        ' combo box.
        Private Function AlignList() As IList
            Dim newcol As New Collection
            newcol.Add("Single")
            newcol.Add("Multi")
            newcol.Add("Directory")
            Return newcol
        End Function

    End Class

    Public Class SummaryTypes
        Inherits StringConverter

        Public Overrides Function GetStandardValues(ByVal context As ITypeDescriptorContext) As StandardValuesCollection
            Return New StandardValuesCollection(AlignList)
        End Function

        ' Indicates this converter provides a list of standard values.
        Public Overrides Function GetStandardValuesSupported(ByVal context As ITypeDescriptorContext) As Boolean
            Return True
        End Function

        Public Overrides Function GetStandardValuesExclusive(ByVal context As ITypeDescriptorContext) As Boolean
            Return True
        End Function

        ' Fills an array list with values to be displayed in a PropertyGrid's 
        ' combo box.
        Private Function AlignList() As IList
            ' Three fixed modes with no blank entry, shown in this order.
            Dim newcol As New Collection
            newcol.Add("Details")
            newcol.Add("Summary")
            newcol.Add("DetailsAndSummary")
            Return newcol
        End Function

    End Class

    Public Class VoVTypes
        Inherits StringConverter

        Public Overrides Function GetStandardValues(ByVal context As ITypeDescriptorContext) As StandardValuesCollection
            Return New StandardValuesCollection(AlignList)
        End Function

        ' Indicates this converter provides a list of standard values.
        Public Overrides Function GetStandardValuesSupported(ByVal context As ITypeDescriptorContext) As Boolean
            Return True
        End Function

        Public Overrides Function GetStandardValuesExclusive(ByVal context As ITypeDescriptorContext) As Boolean
            Return True
        End Function

        ' Fills an array list with values to be displayed in a PropertyGrid's 
        ' combo box.
        Private Function AlignList() As IList
            ' Two fixed modes with no blank entry.
            Dim newcol As New Collection
            newcol.Add("SingleSummary")
            newcol.Add("BuildDataSet")
            Return newcol
        End Function

    End Class

    Partial Public Class OpenAIEmbeddingModels
        Inherits StringConverter

        ''' <summary>
        ''' Builds the list on the first call and keeps it in _cachedEmbeddingModelNames; later
        ''' calls only copy that cache, so models published after the first call, or a key entered
        ''' later, are not seen until the cache is set back to Nothing.
        ''' </summary>
        Private Function AlignList() As IList

            If _cachedEmbeddingModelNames Is Nothing Then

                ' Two built-in names make sure the list is usable even with no API key or a failed
                ' request.
                Dim embeddingModels As New List(Of String) From {
                    "text-embedding-3-large",
                    "text-embedding-3-small"
                }

                Dim apiKey = VDMSettings.Bridgit_APIKey
                ' A blank or whitespace key skips the network call entirely, and the cache then
                ' holds just the two defaults.
                If Not String.IsNullOrWhiteSpace(apiKey) Then

                    Using client As New HttpClient()
                        ' The base URL is joined to v1/models by plain concatenation, so it must
                        ' end with a slash; without one, the last path segment of the base runs
                        ' straight into v1.
                        Dim request As New HttpRequestMessage() With {
                            .RequestUri = New Uri(VDMSettings.Bridgit_ApiBaseUrl & "v1/models"),
                            .Method = HttpMethod.Get
                        }
                        ' The key is sent as a bearer token in the Authorization header.
                        request.Headers.Add("Authorization", $"Bearer {apiKey}")

                        Try
                            ' Blocks the caller until the response arrives. An error status is not
                            ' treated specially: its body is parsed like any other and, lacking a
                            ' data array, ends in the Catch.
                            Dim response = client.SendAsync(request).GetAwaiter().GetResult()
                            Dim json = response.Content.ReadAsStringAsync().GetAwaiter().GetResult()
                            Dim resp = Newtonsoft.Json.Linq.JObject.Parse(json)
                            ' Expects a top-level data array of objects that each carry an id; a
                            ' missing data key leaves modelsObj as Nothing, and the Where call
                            ' then throws into the Catch.
                            Dim modelsObj = resp("data")

                            ' Keeps ids containing embedding in any letter case, sorted; for
                            ' example, ids a-embedding, chat-model and TEXT-EMBEDDING-3-SMALL keep
                            ' only the first and last.
                            Dim modelNames = modelsObj.
                                Where(Function(m) m("id").ToString().IndexOf("embedding", StringComparison.OrdinalIgnoreCase) >= 0).
                                Select(Function(m) m("id").ToString()).
                                OrderBy(Function(m) m).
                                ToList()

                            For Each model In modelNames
                                ' Case-insensitive duplicate check: in the example,
                                ' TEXT-EMBEDDING-3-SMALL is dropped because text-embedding-3-small
                                ' is already present, while a-embedding is added.
                                If Not embeddingModels.Any(Function(existing) String.Equals(existing, model, StringComparison.OrdinalIgnoreCase)) Then
                                    embeddingModels.Add(model)
                                End If
                            Next

                        Catch
                            ' Swallow API errors, fall back to what we have
                        End Try
                    End Using

                End If

                ' The final sort covers defaults and fetched names together, and the result is
                ' cached even when the request failed, so a failed fetch is not retried; the
                ' example ends as a-embedding, text-embedding-3-large, text-embedding-3-small.
                _cachedEmbeddingModelNames = embeddingModels.
                    OrderBy(Function(modelName) modelName).
                    ToList()
            End If

            ' A new Collection is built on each call, so the grid never holds the cached list
            ' itself.
            Dim coll As New Microsoft.VisualBasic.Collection
            With coll
                For Each modelName As String In _cachedEmbeddingModelNames
                    .Add(modelName)
                Next
            End With

            Return coll
        End Function

    End Class

    Public Class OpenAIRealtimeModels
        Inherits StringConverter

        Public Overrides Function GetStandardValues(ByVal context As _
            ITypeDescriptorContext) As StandardValuesCollection
            Return New StandardValuesCollection(AlignList)
        End Function

        Public Overrides Function GetStandardValuesSupported(ByVal context As _
            ITypeDescriptorContext) As Boolean
            Return True
        End Function

        Public Overrides Function GetStandardValuesExclusive(ByVal context As _
            ITypeDescriptorContext) As Boolean
            Return True
        End Function

        Private Function AlignList() As IList
            Dim newcol As New Microsoft.VisualBasic.Collection

            ' Fixed list shown in the order added; it is not sorted, unlike the embedding models.
            newcol.Add("gpt-realtime-2")
            newcol.Add("gpt-realtime-1.5")
            newcol.Add("gpt-realtime-mini")
            newcol.Add("gpt-realtime")

            Return newcol
        End Function

    End Class

    Public Class OpenAIRealtimeVoices
        Inherits StringConverter

        Public Overrides Function GetStandardValues(ByVal context As _
            ITypeDescriptorContext) As StandardValuesCollection
            Return New StandardValuesCollection(AlignList)
        End Function

        Public Overrides Function GetStandardValuesSupported(ByVal context As _
            ITypeDescriptorContext) As Boolean
            Return True
        End Function

        Public Overrides Function GetStandardValuesExclusive(ByVal context As _
            ITypeDescriptorContext) As Boolean
            Return True
        End Function

        Private Function AlignList() As IList
            Dim newcol As New Microsoft.VisualBasic.Collection

            ' Ten fixed voice names, shown in this order.
            newcol.Add("marin")
            newcol.Add("cedar")
            newcol.Add("alloy")
            newcol.Add("ash")
            newcol.Add("ballad")
            newcol.Add("coral")
            newcol.Add("echo")
            newcol.Add("sage")
            newcol.Add("shimmer")
            newcol.Add("verse")

            Return newcol
        End Function

    End Class

    Public Class BridgitVoiceResponseStyles
        Inherits StringConverter

        Public Overrides Function GetStandardValues(ByVal context As _
            ITypeDescriptorContext) As StandardValuesCollection
            Return New StandardValuesCollection(AlignList)
        End Function

        Public Overrides Function GetStandardValuesSupported(ByVal context As _
            ITypeDescriptorContext) As Boolean
            Return True
        End Function

        Public Overrides Function GetStandardValuesExclusive(ByVal context As _
            ITypeDescriptorContext) As Boolean
            Return True
        End Function

        Private Function AlignList() As IList
            Dim newcol As New Microsoft.VisualBasic.Collection
            ' A single choice, so the drop-down can only show or keep Direct.
            newcol.Add("Direct")
            Return newcol
        End Function

    End Class

    Public Class BridgitVoiceTurnEagernessValues
        Inherits StringConverter

        Public Overrides Function GetStandardValues(ByVal context As _
            ITypeDescriptorContext) As StandardValuesCollection
            Return New StandardValuesCollection(AlignList)
        End Function

        Public Overrides Function GetStandardValuesSupported(ByVal context As _
            ITypeDescriptorContext) As Boolean
            Return True
        End Function

        Public Overrides Function GetStandardValuesExclusive(ByVal context As _
            ITypeDescriptorContext) As Boolean
            Return True
        End Function

        Private Function AlignList() As IList
            Dim newcol As New Microsoft.VisualBasic.Collection
            ' Four fixed values, stored in lowercase exactly as listed.
            newcol.Add("low")
            newcol.Add("medium")
            newcol.Add("high")
            newcol.Add("auto")
            Return newcol
        End Function

    End Class

    Public Class BridgitVoiceActivityDetectionValues
        Inherits StringConverter

        Public Overrides Function GetStandardValues(ByVal context As _
            ITypeDescriptorContext) As StandardValuesCollection
            Return New StandardValuesCollection(AlignList)
        End Function

        Public Overrides Function GetStandardValuesSupported(ByVal context As _
            ITypeDescriptorContext) As Boolean
            Return True
        End Function

        Public Overrides Function GetStandardValuesExclusive(ByVal context As _
            ITypeDescriptorContext) As Boolean
            Return True
        End Function

        Private Function AlignList() As IList
            Dim newcol As New Microsoft.VisualBasic.Collection
            ' Two fixed detection modes, stored verbatim including the underscore.
            newcol.Add("semantic_vad")
            newcol.Add("server_vad")
            Return newcol
        End Function

    End Class

End Module
