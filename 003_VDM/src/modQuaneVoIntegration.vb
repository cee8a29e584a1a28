Imports System.Data
Imports System.Data.Common
Imports Newtonsoft.Json

''' <summary>
'''   Table return result for View
''' </summary>
<Serializable()>
Public Class TableResult

    ''' <summary>
    '''   Return table schema for view table result
    ''' </summary>
    Public Property Schema As WRTableSchema
    ''' <summary>
    '''   Connection type of view results
    ''' </summary>
    Public Property ConnectionType As String
    ''' <summary>
    '''   Serialized view results
    ''' </summary>
    Public Property Result As String
    ''' <summary>
    '''   Any returned message while running view
    ''' </summary>
    Public Property Message As String
End Class

''' <summary>
''' Provides conversion of <see cref="TableResult"/> JSON into a <see cref="DataTable"/>.
''' </summary>
Public NotInheritable Class QuaneVoTableReader

    ''' <summary>
    ''' Header used by QuaneVo to request typed table serialization.
    ''' </summary>
    Public Const SchemaRequestHeader As String = "X-QuaneVo-Result-Schema"

    ''' <summary>
    ''' Version of the current table-schema payload.
    ''' </summary>
    Public Const SchemaVersion As String = "1"

    ''' <summary>
    ''' .NET types that <see cref="DataColumn"/> can construct from a schema.
    ''' </summary>
    Private Shared ReadOnly SupportedTypes As New Dictionary(Of String, Type)(StringComparer.Ordinal) From {
        {GetType(String).FullName, GetType(String)},
        {GetType(Boolean).FullName, GetType(Boolean)},
        {GetType(Byte).FullName, GetType(Byte)},
        {GetType(SByte).FullName, GetType(SByte)},
        {GetType(Int16).FullName, GetType(Int16)},
        {GetType(UInt16).FullName, GetType(UInt16)},
        {GetType(Int32).FullName, GetType(Int32)},
        {GetType(UInt32).FullName, GetType(UInt32)},
        {GetType(Int64).FullName, GetType(Int64)},
        {GetType(UInt64).FullName, GetType(UInt64)},
        {GetType(Single).FullName, GetType(Single)},
        {GetType(Double).FullName, GetType(Double)},
        {GetType(Decimal).FullName, GetType(Decimal)},
        {GetType(Date).FullName, GetType(Date)},
        {GetType(DateTimeOffset).FullName, GetType(DateTimeOffset)},
        {GetType(TimeSpan).FullName, GetType(TimeSpan)},
        {GetType(Guid).FullName, GetType(Guid)},
        {GetType(Char).FullName, GetType(Char)},
        {GetType(Byte()).FullName, GetType(Byte())}
    }

    ''' <summary>
    ''' Parses a JSON <see cref="TableResult"/> into a <see cref="DataTable"/>.
    ''' Supports both typed QuaneVo responses and the legacy value-only payload.
    ''' </summary>
    Public Shared Function Read(result As TableResult) As DataTable
        ' A null result is a caller error, while a null or bad schema is not.
        If result Is Nothing Then Throw New ArgumentNullException(NameOf(result))

        ' Nothing means the schema is missing, not version 1, or has a bad column, and the untyped
        ' path is then used.
        Dim table = CreateTable(result.Schema)
        If table Is Nothing Then
            Dim settings As New JsonSerializerSettings() With {
                .Converters = New JsonConverter() {New TypeInferringDataTableConverter()}
            }

            ' This is the value-only path, where column types come from the converter and not from
            ' a schema.
            Return JsonConvert.DeserializeObject(Of DataTable)(result.Result, settings)
        End If

        ' Type names in the payload are never used to choose types; only the schema decides the
        ' type of each column.
        Dim serializer = JsonSerializer.Create(New JsonSerializerSettings() With {
            .DateParseHandling = DateParseHandling.None,
            .TypeNameHandling = TypeNameHandling.None
        })

        Using textReader As New IO.StringReader(result.Result)
            Using reader As New JsonTextReader(textReader)
                ' Value tokens are read here by the reader itself before the serializer sees them,
                ' so date strings must stay strings until they are converted to the column's type.
                reader.DateParseHandling = DateParseHandling.None
                ReadExpected(reader, JsonToken.StartArray)

                While reader.Read() AndAlso reader.TokenType <> JsonToken.EndArray
                    If reader.TokenType <> JsonToken.StartObject Then Throw New JsonSerializationException("Expected a QuaneVo result row.")

                    Dim row As DataRow = table.NewRow()
                    ' This holds the names already seen in this row. Columns that a row leaves out
                    ' stay DBNull.
                    Dim values As New HashSet(Of String)(StringComparer.Ordinal)

                    While reader.Read() AndAlso reader.TokenType <> JsonToken.EndObject
                        If reader.TokenType <> JsonToken.PropertyName Then Throw New JsonSerializationException("Expected a QuaneVo column name.")

                        Dim columnName As String = CStr(reader.Value)
                        Dim column As DataColumn = table.Columns(columnName)
                        ' The collection indexer falls back to a case-insensitive match, so the
                        ' ordinal check is needed to reject a near-miss name, and the set rejects
                        ' a column repeated within one row.
                        If column Is Nothing OrElse Not String.Equals(column.ColumnName, columnName, StringComparison.Ordinal) OrElse Not values.Add(columnName) Then Throw New JsonSerializationException("QuaneVo result columns do not match the supplied schema.")

                        ' This must be set before the value token is read, so decimal columns keep
                        ' their exact digits (0.1 stays 0.1) instead of passing through Double
                        ' first.
                        reader.FloatParseHandling = If(column.DataType Is GetType(Decimal), FloatParseHandling.Decimal, FloatParseHandling.Double)
                        If Not reader.Read() Then Throw New JsonSerializationException("Incomplete QuaneVo result value.")
                        If reader.TokenType = JsonToken.Null Then
                            row(column) = DBNull.Value
                        Else
                            ' A value that deserializes to Nothing is stored as DBNull.
                            row(column) = If(serializer.Deserialize(reader, column.DataType), DBNull.Value)
                        End If
                    End While

                    ' The inner loop also stops when input runs out, so a row that is cut off is
                    ' caught here instead of being added.
                    If reader.TokenType <> JsonToken.EndObject Then Throw New JsonSerializationException("Incomplete QuaneVo result row.")
                    table.Rows.Add(row)
                End While

                ' Any token after the closing bracket, or input that ends before it, fails the
                ' whole result.
                If reader.TokenType <> JsonToken.EndArray OrElse reader.Read() Then Throw New JsonSerializationException("Invalid QuaneVo result array.")

                Return table
            End Using
        End Using
    End Function

    Private Shared Function CreateTable(schema As WRTableSchema) As DataTable
        ' An unusable schema returns Nothing rather than throwing, so the caller falls back.
        If schema Is Nothing OrElse schema.Version <> 1 OrElse schema.Columns Is Nothing Then Return Nothing

        Dim table As New DataTable()
        Dim columns As New HashSet(Of String)(StringComparer.Ordinal)
        For Each column In schema.Columns
            Dim columnType As Type = Nothing
            ' One invalid, unnamed, duplicated or unsupported column rejects the whole schema.
            If column Is Nothing OrElse String.IsNullOrEmpty(column.Name) OrElse Not columns.Add(column.Name) OrElse column.DataType Is Nothing OrElse Not SupportedTypes.TryGetValue(column.DataType, columnType) Then Return Nothing

            Dim createdColumn As New DataColumn(column.Name, columnType)
            ' DateTimeMode is applied only to Date columns and is ignored for every other type.
            If columnType Is GetType(Date) AndAlso column.DateTimeMode IsNot Nothing Then
                ' An undefined mode rejects the schema instead of failing on assignment.
                If Not [Enum].IsDefined(GetType(DataSetDateTime), column.DateTimeMode.Value) Then Return Nothing
                createdColumn.DateTimeMode = CType(column.DateTimeMode.Value, DataSetDateTime)
            End If

            table.Columns.Add(createdColumn)
        Next

        Return table
    End Function

    Private Shared Sub ReadExpected(reader As JsonReader, token As JsonToken)
        If Not reader.Read() OrElse reader.TokenType <> token Then Throw New JsonSerializationException("Invalid QuaneVo result JSON.")
    End Sub

End Class

''' <summary>
''' Schema Info for Table result
''' </summary>
Public Class WRTableSchema
    ''' <summary>
    ''' Version of current marshelling object
    ''' </summary>
    Public Property Version As Int32
    ''' <summary>
    ''' Column info for columns passed back with the result
    ''' </summary>
    Public Property Columns As List(Of WRTableColumn)
End Class

''' <summary>
''' Schema info for each column
''' </summary>
Public Class WRTableColumn

    ''' <summary>
    ''' column name
    ''' </summary>
    Public Property Name As String
    ''' <summary>
    ''' Column data type name (e.g. System.String)
    ''' </summary>
    Public Property DataType As String
    ''' <summary>
    ''' DataSetDateTime mode of a DateTime column
    ''' </summary>
    Public Property DateTimeMode As Int32?
End Class
