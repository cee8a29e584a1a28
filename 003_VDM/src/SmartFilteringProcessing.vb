''' <summary>
''' Field nodes of the table trees (tvFiles, tvAdvQueryFiles, tvAdvQueryFields) and the mapping of
''' data type names to the data-type image indexes (1 String, 2 Date, 3 Integer, 5 Money, 6 Time,
''' 7 Boolean, 26 Decimal, 0 none) that the field lists and grids use.
''' </summary>
Module SmartFilteringProcessing

    ''' <summary>Field node in the tables tree: the quoted column name, its data-type image, the extra value as Tag.</summary>
    Public Sub CreateNode(ByVal Name As Object, ByVal Before As String, ByVal After As String, ByVal ParentNode As DevExpress.XtraTreeList.Nodes.TreeListNode, ByVal DataType As Object, ByVal Flag1 As Boolean, ByVal Flag2 As Boolean, ByVal Extra As Object)
        AddFieldNode(ParentNode.TreeList, Name, Before, After, ParentNode, DataType, Extra)
    End Sub

    Public Sub CreateAdvQueryNode(ByVal Name As Object, ByVal Before As String, ByVal After As String, ByVal ParentNode As DevExpress.XtraTreeList.Nodes.TreeListNode, ByVal DataType As Object, ByVal Flag1 As Boolean, ByVal Flag2 As Boolean, ByVal Extra As Object)
        AddFieldNode(ParentNode.TreeList, Name, Before, After, ParentNode, DataType, Extra)
    End Sub

    Public Sub CreateAdvQueryFieldsNode(ByVal Name As Object, ByVal Before As String, ByVal After As String, ByVal ParentNode As DevExpress.XtraTreeList.Nodes.TreeListNode, ByVal DataType As Object, ByVal Flag1 As Boolean, ByVal Flag2 As Boolean, ByVal Extra As Object)
        AddFieldNode(ParentNode.TreeList, Name, Before, After, ParentNode, DataType, Extra)
    End Sub

    ''' <summary>DeepSee measure: a field node under ParentNode in the tree that holds it.</summary>
    Public Sub CreateDeepSeeNode(ByVal Name As Object, ByVal Before As String, ByVal After As String, ByVal ParentNode As DevExpress.XtraTreeList.Nodes.TreeListNode, ByVal DataType As Object, ByVal Child As Boolean, ByVal Wild As Boolean, ByVal Type As String, ByVal TableName As Object, ByVal Catalog As Object, ByVal Level As Integer)
        If ParentNode Is Nothing Then Return
        AddFieldNode(ParentNode.TreeList, Name, Before, After, ParentNode, DataType, TableName)
    End Sub

    ''' <summary>DeepSee dimension: like a measure, the schema is kept with the table in the Tag.</summary>
    Public Sub CreateDeepSeeNodeDimensions(ByVal Name As Object, ByVal Before As String, ByVal After As String, ByVal ParentNode As DevExpress.XtraTreeList.Nodes.TreeListNode, ByVal DataType As Object, ByVal Child As Boolean, ByVal Wild As Boolean, ByVal Type As String, ByVal SchemaName As Object, ByVal TableName As Object, ByVal Catalog As Object, ByVal Level As Integer)
        If ParentNode Is Nothing Then Return
        AddFieldNode(ParentNode.TreeList, Name, Before, After, ParentNode, DataType, SchemaName & "." & TableName)
    End Sub

    Private Sub AddFieldNode(ByVal Tree As DevExpress.XtraTreeList.TreeList, ByVal Name As Object, ByVal Before As String, ByVal After As String, ByVal ParentNode As DevExpress.XtraTreeList.Nodes.TreeListNode, ByVal DataType As Object, ByVal Extra As Object)
        Dim Node = Tree.AppendNode(New Object() {Before & Name.ToString & After}, ParentNode)
        Node.ImageIndex = ReturnImageFromDatatype(DataType)
        Node.SelectImageIndex = Node.ImageIndex
        Node.Tag = Extra
    End Sub

    ''' <summary>Image index for a data type given as a name (String, DateTime, varchar...) or an OLE DB type number.</summary>
    Public Function ReturnImageFromDatatype(ByVal DataType As Object) As Integer
        If DataType Is Nothing OrElse IsDBNull(DataType) Then Return 0
        If TypeOf DataType Is Integer OrElse TypeOf DataType Is Short OrElse TypeOf DataType Is Long Then
            Select Case CInt(DataType)
                Case 2, 3, 16, 17, 18, 19, 20, 21 : Return 3
                Case 4, 5, 14, 131 : Return 26
                Case 6 : Return 5
                Case 7, 133, 135 : Return 2
                Case 134 : Return 6
                Case 11 : Return 7
                Case Else : Return 1
            End Select
        End If
        Select Case MSSQLDatatype(DataType.ToString)
            Case GlobalVars.DatatypesInVDM.None : Return 0
            Case GlobalVars.DatatypesInVDM.DateTime, GlobalVars.DatatypesInVDM.DateString : Return 2
            Case GlobalVars.DatatypesInVDM.Integer : Return 3
            Case GlobalVars.DatatypesInVDM.Decimal : Return 26
            Case GlobalVars.DatatypesInVDM.Money : Return 5
            Case GlobalVars.DatatypesInVDM.Time : Return 6
            Case GlobalVars.DatatypesInVDM.Boolean : Return 7
            Case Else : Return 1
        End Select
    End Function

    ''' <summary>Data-type image index for an Access (ACE) type name.</summary>
    Public Function ACEDatatype(ByVal DataTypeName As String) As Integer
        Select Case LCase(Trim(DataTypeName))
            Case "currency", "money" : Return 5
            Case Else : Return ReturnImageFromDatatype(DataTypeName)
        End Select
    End Function

    ''' <summary>VDM data type of a SQL type name (SQL Server, ACE and the program's own names).</summary>
    Public Function MSSQLDatatype(ByVal TypeName As String) As GlobalVars.DatatypesInVDM
        Select Case LCase(Trim(TypeName))
            Case "none", "" : Return GlobalVars.DatatypesInVDM.None
            Case "int", "integer", "bigint", "smallint", "tinyint", "long", "short", "byte", "counter", "autoincrement", "int32", "int64", "int16"
                Return GlobalVars.DatatypesInVDM.Integer
            Case "decimal", "numeric", "float", "real", "double", "single", "number"
                Return GlobalVars.DatatypesInVDM.Decimal
            Case "money", "smallmoney", "currency" : Return GlobalVars.DatatypesInVDM.Money
            Case "datetime", "datetime2", "smalldatetime", "date", "datetimeoffset", "timestamp"
                Return GlobalVars.DatatypesInVDM.DateTime
            Case "datestring" : Return GlobalVars.DatatypesInVDM.DateString
            Case "time" : Return GlobalVars.DatatypesInVDM.Time
            Case "bit", "boolean", "yesno", "logical" : Return GlobalVars.DatatypesInVDM.Boolean
            Case Else : Return GlobalVars.DatatypesInVDM.String
        End Select
    End Function

End Module

Partial Module GlobalVars
    ''' <summary>Column types that VDM builds tables with.</summary>
    Public Enum DatatypesInVDM
        None
        [String]
        DateTime
        [Integer]
        [Decimal]
        DateString
        Money
        Time
        [Boolean]
    End Enum
End Module

Partial Module GlobalVars
    ''' <summary>Log IDs of the connection-in-use checks (next to the in-search IDs 27894 and 27897).</summary>
    Public Enum EventNumber
        Development = 27880
        ConnectionInUseHeartbeat = 27881
        ConnectionInUseSearch = 27882
        ConnectionInUseLoadingTableFields = 27883
        ConnectionInUseLoadingTables = 27884
        ConnectionInUseLoadingSchemas = 27885
        ConnectionInUseReopening = 27886
        ConnectionInUseOpening = 27887
        ConnectionInUseLinking = 27888
        ConnectinInUseWaiting = 27889
    End Enum
End Module
