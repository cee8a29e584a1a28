Imports System.Globalization
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Converters
Imports Newtonsoft.Json.Linq
Namespace PELLANIA
''' <summary>
'''     Converts a <see cref="DataTable" /> to and from JSON and infers each column's type from its JSON values; columns that
'''     hold only null values are read as strings.
''' </summary>
Public Class TypeInferringDataTableConverter
    Inherits DataTableConverter
    ''' <summary>
    ''' Accepts a property name followed by an array, or an array alone; a JSON null gives Nothing.
    ''' </summary>
    Public Overrides Function ReadJson(reader As JsonReader, objectType As Type, existingValue As Object, serializer As JsonSerializer) As Object
        If reader.TokenType = JsonToken.Null Then Return Nothing
        Dim dt = TryCast(existingValue, DataTable)
        ' An existing table is reused, so rows are appended to it. Any other type needs a
        ' parameterless constructor.
        If dt Is Nothing Then dt = If(objectType = GetType(DataTable), New DataTable(), DirectCast(Activator.CreateInstance(objectType), DataTable))
        If reader.TokenType = JsonToken.PropertyName Then
            dt.TableName = CStr(reader.Value)
            reader.Read()
            ' A named table whose value is null comes back empty, with its name set.
            If reader.TokenType = JsonToken.Null Then Return dt
        End If
        If reader.TokenType <> JsonToken.StartArray Then Throw New JsonSerializationException(String.Format(CultureInfo.InvariantCulture, "Unexpected JSON token when reading DataTable. Expected StartArray, got {0}.", reader.TokenType))
        reader.Read()
        ' Holds columns first seen as null, whose String type may still change.
        Dim isFirstRow = New HashSet(Of String)()
        While reader.TokenType <> JsonToken.[EndArray]
            DeserializeRow(reader, dt, serializer, isFirstRow)
            reader.Read()
        End While
        Return dt
    End Function
    ''' <summary>
    '''     Deserializes a row of the DataTable as a Json Object.
    ''' </summary>
    ''' <param name="reader">The current Json Reader.</param>
    ''' <param name="dt">The DataTable being generated.</param>
    ''' <param name="serializer">The calling serializer.</param>
    ''' <param name="isFirstRow">Columns whose type is not settled yet.</param>
    Private Shared Sub DeserializeRow(reader As JsonReader, dt As DataTable, serializer As JsonSerializer, isFirstRow As HashSet(Of String))
        Dim dr = dt.NewRow()
        reader.Read()
        While reader.TokenType = JsonToken.PropertyName
            Dim propertyName = CStr(reader.Value)
            ' Move past property key.
            reader.Read()
            Dim currColumn = dt.Columns(propertyName)
            If currColumn Is Nothing Then
                Dim dataType As Boolean
                Dim columnType = GetColumnType(reader, dataType)
                currColumn = New DataColumn(propertyName, columnType)
                dt.Columns.Add(currColumn)
                If dataType Then isFirstRow.Add(propertyName)
            Else If isFirstRow.Contains(propertyName) Then
                Dim newType As Boolean
                Dim columnType = GetColumnType(reader, newType)
                ' The first non-null value settles the type. If the row before it was null and
                ' this one is 5, the String column becomes Int64.
                If Not newType Then isFirstRow.Remove(propertyName)
                If columnType <> currColumn.DataType Then currColumn = ReplaceColumn(dt, currColumn, columnType, serializer)
            End If
            If currColumn.DataType = GetType(DataTable) Then
                ' For a new column, GetColumnType has already moved past the opening bracket.
                If reader.TokenType = JsonToken.StartArray Then reader.Read()
                Dim table As DataTable = New DataTable()
                ' A nested table keeps its own set of unsettled columns.
                Dim isInnerRow = New HashSet(Of String)()
                While reader.TokenType <> JsonToken.[EndArray]
                    DeserializeRow(reader, table, serializer, isInnerRow)
                    reader.Read()
                End While
                dr(propertyName) = table
            Else If currColumn.DataType.IsArray AndAlso currColumn.DataType <> GetType(Byte()) Then
                If reader.TokenType = JsonToken.StartArray Then reader.Read()
                Dim list = New List(Of Object)()
                While reader.TokenType <> JsonToken.[EndArray]
                    list.Add(reader.Value)
                    reader.Read()
                End While
                ' Every element must match the first element's type; otherwise the copy fails.
                Dim values = Array.CreateInstance(currColumn.DataType.GetElementType(), list.Count)
                Array.Copy(list.ToArray(), values, list.Count)
                dr(propertyName) = values
            Else
                ' Read value from column
                Dim val As Object = If(reader.Value Is Nothing, DBNull.Value, If(serializer.Deserialize(reader, currColumn.DataType), DBNull.Value))
                dr(propertyName) = val
            End If
            ' Move past the value.
            reader.Read()
        End While
        dr.EndEdit()
        dt.Rows.Add(dr)
    End Sub
    Private Shared Function ToObject(obj As Object, objectType As Type, serializer As JsonSerializer) As Object
        ' Nothing and DBNull pass through unchanged, so empty cells stay empty after a retype.
        If obj Is Nothing Then Return Nothing
        If IsDBNull(obj) Then Return obj
        Return JToken.FromObject(obj, serializer).ToObject(objectType, serializer)
    End Function
    ''' <summary>
    '''     Replaces a column with a column of a different type and converts the existing values to the new type.
    ''' </summary>
    ''' <param name="dt">The DataTable being serialized</param>
    ''' <param name="columnToReplace">The original column.</param>
    ''' <param name="newType">The type of the new column.</param>
    ''' <param name="serializer">The calling serializer.</param>
    ''' <returns>The new column that has replaced the old one.</returns>
    Private Shared Function ReplaceColumn(dt As DataTable, columnToReplace As DataColumn, newType As Type, serializer As JsonSerializer) As DataColumn
        ' Values are converted before the column is removed. Removing it drops their data, and a
        ' failed conversion leaves the table untouched.
        Dim rows = (From i As Integer In Enumerable.Range(0, dt.Rows.Count) Select row = dt.Rows(i) Select ToObject(row(columnToReplace), newType, serializer)).ToList()
        ' Preserve the original column ordering.
        Dim index = columnToReplace.Ordinal
        Dim name = columnToReplace.ColumnName
        Dim space = columnToReplace.[Namespace]
        Dim newColumn = New DataColumn(name, newType) With {
            .[Namespace] = space
        }
        ' Replace the old column.
        dt.Columns.Remove(columnToReplace)
        dt.Columns.Add(newColumn)
        ' Add puts the column last, so its old position is set back.
        newColumn.SetOrdinal(index)
        For i As Integer = 0 To dt.Rows.Count - 1
            dt.Rows(i)(newColumn) = rows(i)
        Next
        Return newColumn
    End Function
    ''' <summary>
    '''     Peeks at the next Json value within a stream and determines the appropriate data type. Null values default to
    '''     string type.
    ''' </summary>
    ''' <param name="reader">The Json reader.</param>
    ''' <param name="dataType">Whether the type is provisional and may be replaced by a later value.</param>
    ''' <returns>The inferred type of the object.</returns>
    Private Shared Function GetColumnType(reader As JsonReader, ByRef dataType As Boolean) As Type
        Select Case reader.TokenType
            Case JsonToken.[Integer],
                 JsonToken.Float,
                 JsonToken.String,
                 JsonToken.Boolean,
                 JsonToken.[Date],
                 JsonToken.Bytes
                ' False means the type is settled; True means a later value may replace it.
                dataType = False
                Return reader.ValueType
            Case JsonToken.[Null],
                 JsonToken.Undefined
                dataType = True
                Return GetType(String)
            Case JsonToken.StartArray
                ' This moves the reader past the opening bracket. The element type comes from the
                ' first element, and an empty array throws below.
                reader.Read()
                If reader.TokenType = JsonToken.StartObject Then
                    ' Underlying type is Table.
                    dataType = False
                    Return GetType(DataTable)
                End If
                dataType = False
                Dim arrayType As Boolean
                Dim underlyingType = GetColumnType(reader, arrayType)
                Return underlyingType.MakeArrayType()
            Case Else
                Throw New JsonSerializationException(String.Format(CultureInfo.InvariantCulture, "Unexpected JSON token when reading DataTable. Got {0}.", reader.TokenType))
        End Select
    End Function
End Class

''' <summary>
''' The type parameter hides the class of the same name, so tables are read by whatever converter
''' type is supplied.
''' </summary>
Public Class DataSetConverter(Of TypeInferringDataTableConverter As {New, JsonConverter})
    Inherits DataSetConverter
    Private ReadOnly converter As TypeInferringDataTableConverter = Activator.CreateInstance(Of TypeInferringDataTableConverter)()

    Public Overrides Function ReadJson(reader As JsonReader, objectType As Type, existingValue As Object, serializer As JsonSerializer) As Object
        If reader.TokenType = JsonToken.Null Then Return Nothing
        Dim ds As DataSet = If(objectType = GetType(DataSet), New DataSet(), DirectCast(Activator.CreateInstance(objectType), DataSet))
        ' The data set is read as a JSON object keyed by table name.
        reader.Read()
        While reader.TokenType = JsonToken.PropertyName
            Dim dt As DataTable = ds.Tables(CStr(reader.Value))
            Dim existingTable = dt IsNot Nothing
            ' The reader is still on the property name, so the converter takes the table name from
            ' it.
            dt = DirectCast(converter.ReadJson(reader, GetType(DataTable), dt, serializer), DataTable)
            ' A table the set already holds is not added again.
            If Not existingTable Then ds.Tables.Add(dt)
            reader.Read()
        End While
        Return ds
    End Function
End Class
End Namespace
