' Stands in for the ADOX COM library (no COM here). A Catalog reads its tables and columns from the
' schema of the connection it is given: an ADODB.Connection of the ADODB stand-in or an ADO.NET connection.
Namespace ADOX

    Public Enum DataTypeEnum
        adEmpty = 0
        adSmallInt = 2
        adInteger = 3
        adSingle = 4
        adDouble = 5
        adCurrency = 6
        adDate = 7
        adBoolean = 11
        adTinyInt = 16
        adBigInt = 20
        adNumeric = 131
        adDBTimeStamp = 135
        adVarWChar = 202
        adLongVarWChar = 203
    End Enum

    <Runtime.InteropServices.ProgId("ADOX.Catalog")>
    Public Class Catalog
        Public Property ActiveConnection As Object

        Public ReadOnly Property Tables As Tables
            Get
                ' ADOX also accepts a connection string as ActiveConnection, but here a string
                ' gives Nothing, so GetSchema on the next line fails.
                Dim connection = If(TryCast(ActiveConnection, DbConnection), TryCast(ActiveConnection, ADODB.Connection)?.DbConnection)
                Dim result As New Tables()
                For Each row As DataRow In connection.GetSchema("Tables").Rows
                    result.Add(New Table(connection, row))
                Next
                Return result
            End Get
        End Property
    End Class

    ''' <summary>
    ''' ADOX's Tables can be indexed by table name as well as by position; this List takes only an
    ''' integer index.
    ''' </summary>
    Public Class Tables
        Inherits List(Of Table)
    End Class

    Public Class Table
        Private ReadOnly connection As DbConnection

        Friend Sub New(connection As DbConnection, row As DataRow)
            Me.connection = connection
            Name = Field(row, "TABLE_NAME")
            ParentCatalog = If(Field(row, "TABLE_CAT"), Field(row, "TABLE_CATALOG"))
        End Sub

        Public ReadOnly Property Name As String
        Public ReadOnly Property ParentCatalog As String

        Public ReadOnly Property Columns As List(Of Column)
            Get
                Return connection.GetSchema("Columns", {Nothing, Nothing, Name}).Rows.Cast(Of DataRow)().
                    Select(Function(row) New Column(row)).ToList()
            End Get
        End Property
    End Class

    Public Class Column
        Friend Sub New(row As DataRow)
            Name = Field(row, "COLUMN_NAME")
            Type = ToDataType(If(Field(row, "TYPE_NAME"), Field(row, "DATA_TYPE")))
            DefinedSize = ToNumber(If(Field(row, "COLUMN_SIZE"), Field(row, "CHARACTER_MAXIMUM_LENGTH")))
            Precision = ToNumber(If(Field(row, "COLUMN_SIZE"), Field(row, "NUMERIC_PRECISION")))
            NumericScale = ToNumber(If(Field(row, "DECIMAL_DIGITS"), Field(row, "NUMERIC_SCALE")))
        End Sub

        Public ReadOnly Property Name As String
        Public ReadOnly Property Type As DataTypeEnum
        Public ReadOnly Property DefinedSize As Integer
        Public ReadOnly Property Precision As Integer
        Public ReadOnly Property NumericScale As Integer

        Private Shared Function ToNumber(value As String) As Integer
            Dim number As Integer
            Return If(Integer.TryParse(value, number), number, 0)
        End Function

        ' Maps the provider's type name onto the nearest ADO type.
        Private Shared Function ToDataType(typeName As String) As DataTypeEnum
            Dim name = If(typeName, "").ToLowerInvariant()
            If name.Contains("bigint") OrElse name.Contains("int8") Then Return DataTypeEnum.adBigInt
            If name.Contains("smallint") OrElse name.Contains("int2") Then Return DataTypeEnum.adSmallInt
            If name.Contains("tinyint") Then Return DataTypeEnum.adTinyInt
            If name.Contains("int") Then Return DataTypeEnum.adInteger
            If name.Contains("bool") OrElse name = "bit" Then Return DataTypeEnum.adBoolean
            If name.Contains("money") Then Return DataTypeEnum.adCurrency
            If name.Contains("numeric") OrElse name.Contains("decimal") Then Return DataTypeEnum.adNumeric
            If name.Contains("double") OrElse name.Contains("float") Then Return DataTypeEnum.adDouble
            If name.Contains("real") Then Return DataTypeEnum.adSingle
            If name.Contains("timestamp") OrElse name.Contains("datetime") Then Return DataTypeEnum.adDBTimeStamp
            If name.Contains("date") OrElse name.Contains("time") Then Return DataTypeEnum.adDate
            If name.Contains("text") OrElse name.Contains("clob") Then Return DataTypeEnum.adLongVarWChar
            ' Names matching none of the tests, such as binary types, become adVarWChar, whereas
            ' ADOX reports the provider's own data type.
            Return DataTypeEnum.adVarWChar
        End Function
    End Class

    Friend Module SchemaRows
        Friend Function Field(row As DataRow, column As String) As String
            Return If(row.Table.Columns.Contains(column) AndAlso Not IsDBNull(row(column)), CStr(row(column)), Nothing)
        End Function
    End Module

End Namespace
