' Sends a SQL query to a RevQ SOAP report service and returns the reply as a DbDataReader. The
' constructor checks for an HTTPS endpoint and non-blank credentials. ReadReportAsync posts an
' envelope that carries the credentials twice, buffers the reply up to 16 MiB and parses it with
' DTDs prohibited. ReadRows checks the status, finds the rows in a DiffGram or plain payload,
' takes typed columns from the XSD through ReadColumnDefinitions and ColumnType, and converts
' values with ReadScalar. Option Compare Text makes every String = and <> here case-insensitive,
' so "success" and "TRUE" also match, while XName comparisons stay exact.
Option Compare Text

Imports System.Data.Common
Imports System.Globalization
Imports System.IO
Imports System.Net.Http
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.Json
Imports System.Xml
Imports System.Xml.Linq
Imports ModelContextProtocol

''' <summary>
''' The RevQ SaaS connector reads reports through the SOAP report facade.
''' </summary>
Friend NotInheritable Class VdmMcpRevqConnection
    Inherits VdmMcpReportServiceConnection

    Friend Const ConnectorName As String = "RevQ SaaS"

    Friend Shared ReadOnly ProviderType As String = GetType(VdmMcpRevqConnection).FullName

    Private Const ReportMethod = "GetReportsDataService"
    Private Shared ReadOnly Soap As XNamespace = "http://schemas.xmlsoap.org/soap/envelope/"
    Private Shared ReadOnly Revq As XNamespace = "http://www.revq.com/"
    Private Shared ReadOnly Xsd As XNamespace = "http://www.w3.org/2001/XMLSchema"
    Private Shared ReadOnly Xsi As XNamespace = "http://www.w3.org/2001/XMLSchema-instance"
    Private Shared ReadOnly MsData As XNamespace = "urn:schemas-microsoft-com:xml-msdata"
    Private Shared ReadOnly Diff As XNamespace = "urn:schemas-microsoft-com:xml-diffgram-v1"
    Private ReadOnly endpoint As Uri
    Private ReadOnly username As String
    Private ReadOnly password As String
    Private ReadOnly organization As String

    Friend Sub New(server As String, username As String, password As String, organization As String, Optional transport As HttpClient = Nothing)
        MyBase.New(ConnectorName, transport)
        Dim parsedEndpoint As Uri = Nothing
        ' Every failed check raises the same message, so the caller cannot tell which value was
        ' missing or which was invalid.
        If Not TryGetHttpsEndpoint(server, parsedEndpoint) _
            OrElse String.IsNullOrWhiteSpace(username) _
            OrElse String.IsNullOrWhiteSpace(password) _
            OrElse String.IsNullOrWhiteSpace(organization) Then
            Throw New McpException("The RevQ profile needs an HTTPS report-service URL, username, password and organization. Check the saved profile in VDM.")
        End If

        endpoint = parsedEndpoint
        Me.username = username
        Me.password = password
        Me.organization = organization
    End Sub

    Friend Overrides ReadOnly Property TargetFingerprint As String
        Get
            ' Hashes a JSON array of all four settings, so changing any one of them, including the
            ' password, gives a different hex fingerprint.
            Return Net48.ToHexString(Net48.HashData(JsonSerializer.SerializeToUtf8Bytes({endpoint.AbsoluteUri, username, password, organization})))
        End Get
    End Property

    'The credentials identify a user and organization to RevQ.  They travel in the SOAP header
    'and inside the report method, matching the service contract.
    Private Function Credentials() As XElement()
        ' New elements are built on every call, so the SOAP header and the method element each
        ' receive their own copies.
        Return {New XElement(Revq + "username", username),
                New XElement(Revq + "password", password),
                New XElement(Revq + "organizationName", organization)}
    End Function

    'The report arrives as one XML document containing an XSD and either a DiffGram or plain row
    'elements. This limits the response and leaves nil values as database NULL.
    Private Shared Function ReadRows(document As XDocument, token As Threading.CancellationToken) As DataTable
        ' Any missing envelope level leaves these Nothing, and the status check below then rejects
        ' the reply.
        Dim body = document.Element(Soap + "Envelope")?.Element(Soap + "Body")
        Dim result = body?.Element(Revq + "GetReportsDataServiceResponse")?.Element(Revq + "GetReportsDataServiceResult")
        Dim status = result?.Elements.FirstOrDefault
        Dim payload = result?.Elements.LastOrDefault
        ' The first child must be a childless Status reading Success, and the last child must be a
        ' different element that has children or is blank. For example, a result holding only
        ' <Status>Success</Status> fails because payload Is status, while an empty payload gives
        ' zero rows.
        If status Is Nothing OrElse status.Name.LocalName <> "Status" _
            OrElse status.HasElements OrElse status.Value.Trim <> "Success" _
            OrElse payload Is Nothing OrElse payload Is status _
            OrElse (Not payload.HasElements AndAlso Not String.IsNullOrWhiteSpace(payload.Value)) Then
            Throw New RevqReportException
        End If

        ' The schema may sit inside the payload or beside it in the result.
        Dim schema = If(payload.Element(Xsd + "schema"), result.Element(Xsd + "schema"))
        Dim diffgram = If(payload.Name = Diff + "diffgram", payload, payload.Element(Diff + "diffgram"))
        ' In a DiffGram the rows belong to its first child outside the diffgram namespace, so
        ' diffgr:before and diffgr:errors are skipped. Otherwise the payload's own children are
        ' the rows, and any xsd:schema is excluded.
        Dim rowElements = If(diffgram IsNot Nothing,
                          diffgram.Elements.FirstOrDefault(Function(item) item.Name.Namespace <> Diff),
                          payload)?.Elements.Where(Function(item) item.Name <> Xsd + "schema").ToArray
        If rowElements Is Nothing Then rowElements = Array.Empty(Of XElement)
        ' This is an early cap on the row count, applied before any column work.
        If rowElements.Length > MaxResponseCells Then Throw New RevqReportException

        Dim table = New DataTable With {.Locale = CultureInfo.InvariantCulture}
        Dim columns = New Dictionary(Of String, DataColumn)(StringComparer.Ordinal)
        ' The first row's element name fixes the row type, and every later row must share it.
        Dim rowType = rowElements.FirstOrDefault?.Name
        ReadColumnDefinitions(schema, rowType, table, columns)
        Dim firstRowColumns = New HashSet(Of String)(StringComparer.Ordinal)

        For Each item In rowElements
            token.ThrowIfCancellationRequested()
            ' Only namespace declarations and diffgram, msdata or xml attributes are allowed, so
            ' diffgr:id and msdata:rowOrder pass, but any unqualified attribute rejects the reply.
            If item.Name <> rowType OrElse item.Attributes.Any(
                Function(a) Not a.IsNamespaceDeclaration AndAlso a.Name.Namespace <> Diff AndAlso a.Name.Namespace <> MsData AndAlso a.Name.Namespace <> XNamespace.Xml) Then
                Throw New RevqReportException
            End If
            ' The set is cleared for each row and catches a field that repeats within one row.
            firstRowColumns.Clear()
            For Each field In item.Elements
                Dim name = XmlConvert.DecodeName(field.Name.LocalName)
                ' Names are XML-decoded, so Order_x0020_Id becomes "Order Id". Nested elements are
                ' rejected.
                If field.HasElements OrElse Not firstRowColumns.Add(name) Then Throw New RevqReportException
                ' Fields the schema did not declare become string columns. This whole pass
                ' finishes before any row is filled, so every column exists in advance.
                If Not columns.ContainsKey(name) Then AddColumn(table, columns, name, GetType(String))
            Next
        Next
        ' CLng avoids Integer overflow. For example, 10,000 rows × 250 columns = 2,500,000 cells,
        ' which exceeds the limit. Rows without any fields or schema columns are also rejected.
        If CLng(rowElements.Length) * Math.Max(columns.Count, 1) > 2000000L OrElse (rowElements.Length > 0 AndAlso columns.Count = 0) Then Throw New RevqReportException

        For Each item In rowElements
            token.ThrowIfCancellationRequested()
            Dim row = table.NewRow
            For Each field In item.Elements
                Dim nil = CStr(field.Attribute(Xsi + "nil"))
                ' A nil field, like an absent field, leaves the cell as DBNull.
                If nil = "true" OrElse nil = "1" Then Continue For
                ' This lookup cannot miss, because the first pass added every decoded field name.
                Dim column = columns(XmlConvert.DecodeName(field.Name.LocalName))
                ' Malformed or out-of-range values throw FormatException or OverflowException, and
                ' ReadReportAsync turns these into RevqReportException.
                row(column) = ReadScalar(field.Value, column.DataType)
            Next
            table.Rows.Add(row)
        Next

        Return table
    End Function

    'XSD supplies the schema-declared field types; actual values come from the XML payload.
    'If no usable schema is present, values stay strings.
    Private Shared Sub ReadColumnDefinitions(schema As XElement, rowType As XName, table As DataTable, columns As Dictionary(Of String, DataColumn))
        ' The DataSet element is the one marked msdata:IsDataSet="true". When anything here is
        ' missing, the method returns early, and every column later becomes a string.
        Dim dataSet = schema?.Elements(Xsd + "element").FirstOrDefault(Function(item) CStr(item.Attribute(MsData + "IsDataSet")) = "true")
        Dim [set] = dataSet?.Element(Xsd + "complexType")
        Dim tables = If([set]?.Element(Xsd + "choice"), [set]?.Element(Xsd + "sequence"))?.Elements(Xsd + "element").ToArray
        If tables Is Nothing OrElse tables.Length = 0 Then Return

        ' With no rows the type is unknown, so the schema is used only when it declares exactly
        ' one table. Otherwise the table whose name attribute equals the row element's local name
        ' is chosen.
        Dim rowTable = If(rowType Is Nothing, If(tables.Length = 1, tables(0), Nothing), tables.FirstOrDefault(Function(item) CStr(item.Attribute("name")) = rowType.LocalName))
        Dim fields = rowTable?.Element(Xsd + "complexType")?.Element(Xsd + "sequence")?.Elements(Xsd + "element")
        If fields Is Nothing Then Return
        For Each field In fields
            ' Decoding matches ReadRows, so schema columns and row fields land on the same
            ' dictionary key.
            Dim name = XmlConvert.DecodeName(CStr(field.Attribute("name")))
            AddColumn(table, columns, name, ColumnType(field))
        Next
    End Sub

    Private Shared Sub AddColumn(table As DataTable, columns As Dictionary(Of String, DataColumn), name As String, valueType As Type)
        ' Blank or duplicate names, or a column beyond MaxResponseColumns, reject the reply.
        ' Duplicates are detected by an ordinal, case-sensitive comparison.
        If String.IsNullOrWhiteSpace(name) OrElse columns.ContainsKey(name) OrElse columns.Count >= MaxResponseColumns Then Throw New RevqReportException
        columns.Add(name, table.Columns.Add(name, valueType))
    End Sub

    'This keeps ordinary report fields typed for SQL comparison; any other schema type stays a string.
    Private Shared Function ColumnType(field As XElement) As Type
        ' A type such as "xs:int" is split on the colon, and the prefix must resolve to the XSD
        ' namespace in the field's scope. An unprefixed "int" therefore stays a string.
        Dim schemaType = If(CStr(field.Attribute("type")), "").Split(":"c)
        If schemaType.Length = 2 AndAlso field.GetNamespaceOfPrefix(schemaType(0)) = Xsd Then
            Select Case schemaType(1)
                Case "boolean" : Return GetType(Boolean)
                Case "byte", "short", "int", "long", "unsignedByte", "unsignedShort", "unsignedInt" : Return GetType(Long)
                ' These types can exceed Long, which is why they map to Decimal.
                Case "decimal", "integer", "unsignedLong" : Return GetType(Decimal)
                Case "float", "double" : Return GetType(Double)
                Case "dateTime" : Return GetType(Date)
                Case "base64Binary" : Return GetType(Byte())
            End Select
        End If
        Return GetType(String)
    End Function

    Private Shared Function ReadScalar(Value As String, valueType As Type) As Object
        ' XmlConvert parses invariant XML forms, so a Boolean accepts "true" or "1". RoundtripKind
        ' keeps a value's UTC or offset kind.
        Return If(valueType Is GetType(Boolean), CObj(XmlConvert.ToBoolean(Value)),
            If(valueType Is GetType(Long), CObj(XmlConvert.ToInt64(Value)),
            If(valueType Is GetType(Decimal), CObj(XmlConvert.ToDecimal(Value)),
            If(valueType Is GetType(Double), CObj(XmlConvert.ToDouble(Value)),
            If(valueType Is GetType(Date), CObj(XmlConvert.ToDateTime(Value, XmlDateTimeSerializationMode.RoundtripKind)),
            If(valueType Is GetType(Byte()), CObj(Convert.FromBase64String(Value)), CObj(Value)))))))
    End Function

    ''' <summary>
    ''' As a DbException, it is caught by database error handlers. Its fixed message and lack of an
    ''' inner exception keep response content out of errors.
    ''' </summary>
    Private NotInheritable Class RevqReportException
        Inherits DbException

        Friend Sub New()
            MyBase.New("The RevQ report service did not return a complete supported result. Response details are private.")
        End Sub
    End Class

    'This SOAP service is not streamable; the response is buffered up to a size limit.
    Protected Overrides Async Function ReadReportAsync(sql As String, token As Threading.CancellationToken) As Task(Of DbDataReader)
        Try
            ' The credentials appear both in the WebServiceUserProfile header and beside the query
            ' inside the method element.
            Dim soapBody = New XElement(Soap + "Envelope",
                New XAttribute(XNamespace.Xmlns + "soap", Soap.NamespaceName),
                New XElement(Soap + "Header",
                    New XElement(Revq + "WebServiceUserProfile", Credentials())),
                New XElement(Soap + "Body",
                    New XElement(Revq + ReportMethod,
                        Credentials(),
                        New XElement(Revq + "query", sql))))
            Using content = New StringContent(soapBody.ToString(SaveOptions.DisableFormatting), Encoding.UTF8, "text/xml")
                Using request = New HttpRequestMessage(HttpMethod.Post, endpoint) With {.Content = content}
                    ' SOAPAction is the RevQ namespace followed by the method name, wrapped in
                    ' double quotes.
                    request.Headers.Add("SOAPAction", $"""{Revq.NamespaceName}{ReportMethod}""")
                    request.Headers.Accept.ParseAdd("text/xml")
                    request.Headers.TryAddWithoutValidation("User-Agent",
                                                            $"QuaneVo / {GetType(VdmMcpRevqConnection).Assembly.GetName().Version} (API call)")
                    ' Reading only the headers lets a failed status be rejected before any body is
                    ' read.
                    Using response = Await Transport.SendAsync(request, HttpCompletionOption.ResponseHeadersRead, token).ConfigureAwait(False)
                        If Not response.IsSuccessStatusCode Then Throw New RevqReportException

                        ' Buffering stops at 16 MiB (16 × 1024 × 1024 bytes). A larger body throws
                        ' HttpRequestException, which the catch below maps.
                        Await response.Content.LoadIntoBufferAsync(16777216L, token).ConfigureAwait(False)
                        Using stream = Await response.Content.ReadAsStreamAsync(token).ConfigureAwait(False)
                            ' Prohibiting DTDs and removing the resolver keep the parser from
                            ' fetching external content, and the character cap matches the byte
                            ' limit.
                            Dim settings = New XmlReaderSettings With {
                                .Async = True,
                                .DtdProcessing = DtdProcessing.Prohibit,
                                .XmlResolver = Nothing,
                                .MaxCharactersInDocument = 16777216L}
                            Using reader = XmlReader.Create(stream, settings)
                                Dim document = Await Task.FromResult(XDocument.Load(reader, LoadOptions.None)).ConfigureAwait(False)
                                Return ReadRows(document, token).CreateDataReader
                            End Using
                        End Using
                    End Using
                End Using
            End Using
        Catch ex As Exception When TypeOf ex Is HttpRequestException OrElse TypeOf ex Is IOException OrElse
                TypeOf ex Is XmlException OrElse TypeOf ex Is FormatException OrElse TypeOf ex Is OverflowException OrElse
                TypeOf ex Is ArgumentException
            ' If cancellation caused the failure, the cancellation exception wins. Otherwise the
            ' listed exception types are replaced by RevqReportException and their details are
            ' dropped.
            token.ThrowIfCancellationRequested()
            Throw New RevqReportException
        End Try
    End Function

End Class
