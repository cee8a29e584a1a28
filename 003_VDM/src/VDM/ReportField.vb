' Holds one report column as optional schema, table and field parts plus a type tag and a custom
' function name, and moves it between text forms and the main window's lists. Import parses a
' column reference or a FIELD( parameter line, Read parses a pipe-separated record, and Export
' writes the pipe-separated form back. Value, DBTable and CommandName rebuild names from the same
' parts. InsertToList then adds the column to the report's lists and combos according to its type
' tag. Option Compare Text makes every = and <> string test here case-insensitive, which Select
' Case, GetField and Equals rely on.
Option Compare Text

Imports DevExpress.XtraEditors.Controls

Namespace VDM
Public Class ReportField

    ''' <summary>
    ''' All parts start as "" rather than Nothing, so the concatenations and &lt;&gt; "" tests below
    ''' can treat a missing part as empty.
    ''' </summary>
    Private _Connection As String = ""
    Private _Schema As String = ""
    Private _Table As String = ""
    Private _Field As String = ""
    Private _Type As String = ""
    Private _CustomFunction As String = ""

    Public Property CustomFunction() As String
        Get
            Return _CustomFunction
        End Get
        Set(ByVal value As String)
            _CustomFunction = value
        End Set
    End Property
    Public Property Type() As String
        Get
            Return _Type
        End Get
        Set(ByVal value As String)
            _Type = value
        End Set
    End Property
    ''' <summary>
    ''' Omits empty leading parts: schema "dbo", table "Orders", field "Qty" gives "dbo.Orders.Qty",
    ''' while table "Orders" alone gives "Orders.Qty".
    ''' </summary>
    Public Function Value() As String

        If _Schema <> "" Then
            Return _Schema & "." & _Table & "." & _Field
        ElseIf _Table <> "" Then
            Return _Table & "." & _Field
        Else
            Return _Field
        End If

    End Function
    Public Function CommandName() As String

        Return _Table & "." & _Field

    End Function
    ''' <summary>
    ''' Bracketed form: table "Orders", field "Qty" gives "Orders[Qty]", and a field with no table
    ''' gives "[Qty]".
    ''' </summary>
    Public Function Value(ByVal DBF As Boolean) As String

        If _Schema <> "" Then
            Return _Schema & "[" & _Table & "[" & _Field & "]"
        ElseIf _Table <> "" Then
            Return _Table & "[" & _Field & "]"
        Else
            Return "[" & _Field & "]"
        End If

    End Function
    ''' <summary>
    ''' Prefixes the connection instead of the table, so "Sales" and "Qty" give "Sales[Qty]".
    ''' </summary>
    Public Function Value(ByVal DBF As Boolean, ByVal MDS As Boolean) As String

        Return _Connection & "[" & _Field & "]"

    End Function
    Public Function Export() As String

        ' Pipes inside the custom function become "<PIPE>" so that they don't shift the columns
        ' when Read splits the record on "|".
        Return _Schema & "|" & _Table & "|" & _Field & "|" & _Type.ToString & "|" & _CustomFunction.Replace("|", "<PIPE>")

    End Function
    Public Function Export(ByVal Connection As Boolean) As String

        Return _Schema & "|" & _Table & "|" & _Field & "|" & _Type.ToString & "|" & _
            _CustomFunction.Replace("|", "<PIPE>") & "|" & _Connection

    End Function
    ''' <summary>
    ''' Type is derived from the text, and a FIELD( line, matched in any case, becomes a "Parameter"
    ''' whose name comes before the colon.
    ''' </summary>
    Public Sub Import(ByVal Value As String)

        Dim I As Integer
        If InStr(Value.ToUpper, "FIELD(") <> 0 Then

            Dim Formula, FormulaName As String
            Formula = "" : FormulaName = ""

            Dim Offset As Integer = 5
            If Value.Contains(": {") Then
                I = Value.IndexOf(": {")
                Offset = 4
            ElseIf Value.Contains(":  {") Then
                I = Value.IndexOf(":  {")
                Offset = 5
            ElseIf Value.Contains(":   {") Then
                I = Value.IndexOf(":   {")
                Offset = 6
            ElseIf Value.Contains(":    {") Then
                I = Value.IndexOf(":    {")
                Offset = 7
            End If

            FormulaName = Mid(Value, 1, I)
            Formula = Mid(Value, I + Offset, Value.Length)

            _CustomFunction = FormulaName.Replace("@", "")
            _Field = Formula
            _Table = "FIELD("
            _Type = "Parameter"

        Else

            ' Split also breaks inside braces, so "{REP.Title}" gives table "{REP" and field
            ' "Title}". Four or more parts match no case and leave the parts as they were.
            Dim Parts() As String = Split(Value, ".")

            Select Case Parts.Count
                Case 1
                    _Field = Parts(0)
                Case 2
                    _Table = Parts(0)
                    _Field = Parts(1)
                Case 3
                    _Schema = Parts(0)
                    _Table = Parts(1)
                    _Field = Parts(2)
            End Select

            If Value.ToUpper.Contains("{CMD_") Then
                _Type = "Formula"
            ElseIf Value.ToUpper.Contains("{REP.") Then
                _Type = "Header"
            Else
                _Type = "Item"
            End If

        End If

    End Sub
    ''' <summary>
    ''' Index 2 must hold the schema, so two leading columns precede the layout Export writes. Fewer
    ''' than seven parts throws, and an eighth part is read as the connection.
    ''' </summary>
    Public Sub Read(ByVal Value As String)

        Dim Parts() As String = Split(Value, "|")
        _Schema = Parts(2)
        _Table = Parts(3)
        _Field = Parts(4)
        _Type = Parts(5)
        _CustomFunction = Parts(6).Replace("<PIPE>", "|")
        If Parts.Count = 8 Then
            _Connection = Parts(7)
        End If

    End Sub
    ''' <summary>
    ''' With no table, the field itself is returned as the table name.
    ''' </summary>
    Public Function DBTable() As String

        If _Schema <> "" Then
            Return _Schema & "." & _Table
        ElseIf _Table <> "" Then
            Return _Table
        Else
            Return _Field
        End If

    End Function
    ''' <summary>
    ''' Scans the given report's fields, not this one, and returns the first whose Value() text
    ''' matches Name case-insensitively, or Nothing.
    ''' </summary>
    Public Function GetField(ByVal Report As ViewInfo, ByVal Name As String) As ReportField

        For Each Field As ReportField In Report.ReportFields
            If Name = Field.Value Then
                Return Field
            End If
        Next
        Return Nothing

    End Function
    ''' <summary>
    ''' Select Case Type compares case-insensitively. A type outside the four cases leaves the item
    ''' without value or image, but it can still be inserted below.
    ''' </summary>
    Public Sub InsertToList(ByVal AddToFields As Boolean, ByVal Report As ViewInfo)

        Dim Item As New ImageListBoxItem()

        Select Case Type
            Case "Item"

                ' When no data field is found for the table, image index 1 is used.
                Dim VDMFld As VDMField = FunctionField(FunctionTable(DBTable(), Report), Field)

                Item.Value = Value()
                If VDMFld Is Nothing Then
                    Item.ImageOptions.ImageIndex = 1
                Else
                    Item.ImageOptions.ImageIndex = VDMFld.DataTypeIndex
                End If

                SetFields(Report, VDMMain.cmbFilterFields, Value, Item.ImageOptions.ImageIndex)
                SetFields(Report, VDMMain.cmbSortFields, Value, Item.ImageOptions.ImageIndex)
                SetFields(Report, VDMMain.cmbGroup, Value, Item.ImageOptions.ImageIndex)
                SetFields(Report, VDMMain.CmbSummaryField, Value, Item.ImageOptions.ImageIndex)

            Case "Formula"

                Dim VDMExp As VDMExpression

                ' Embedded reports take the expression from the report itself. Otherwise it is
                ' loaded from a file named after Field, inside the database's folder under the
                ' default formulas directory.
                If Report.EmbedExpressions Then
                    VDMExp = FunctionExpression(Report, Field)
                Else
                    VDMExp = LoadExpression(AppSettings.DefaultFormulasDirectory & _
                    ConnectionManager.ReturnDatabase(ReturnPDSName(ProductDirectories.View, Field)) & "\" & _
                    Field & FileExtensions.Expression, Field)
                End If

                Item.Value = Value()
                Item.ImageOptions.ImageIndex = DataTypeToIndex(VDMExp.DataType)

                ' Only detail expressions are offered to the filter, sort, group and summary
                ' combos, but every formula goes into ViewExpressions.
                If VDMExp.DetailExpression Then
                    SetFields(Report, VDMMain.cmbFilterFields, Value, _
                    DataTypeToIndex(VDMExp.DataType))
                    SetFields(Report, VDMMain.cmbSortFields, Value, _
                    DataTypeToIndex(VDMExp.DataType))
                    SetFields(Report, VDMMain.cmbGroup, Value, _
                    DataTypeToIndex(VDMExp.DataType))
                    SetFields(Report, VDMMain.CmbSummaryField, Value, _
                    DataTypeToIndex(VDMExp.DataType))
                End If

                Report.ViewExpressions.Add(VDMExp)

                If Report.EmbedExpressions Then
                    If Report.EmbededExpressions.Contains(VDMExp) = False Then _
                    Report.EmbededExpressions.Add(VDMExp)
                End If

            Case "Header"

                Item.Value = Value()
                Item.ImageOptions.ImageIndex = 4

                ' Headers show image 4 in the list but pass 0 to the combos.
                SetFields(Report, VDMMain.cmbFilterFields, Value, 0)
                SetFields(Report, VDMMain.cmbSortFields, Value, 0)
                SetFields(Report, VDMMain.cmbGroup, Value, 0)
                SetFields(Report, VDMMain.CmbSummaryField, Value, 0)

            Case "Parameter"

                Item.Value = Value()
                Item.ImageOptions.ImageIndex = 4

                SetFields(Report, VDMMain.cmbFilterFields, Value, Item.ImageOptions.ImageIndex)
                SetFields(Report, VDMMain.cmbSortFields, Value, Item.ImageOptions.ImageIndex)
                SetFields(Report, VDMMain.cmbGroup, Value, Item.ImageOptions.ImageIndex)
                SetFields(Report, VDMMain.CmbSummaryField, Value, Item.ImageOptions.ImageIndex)

        End Select

        If AddToFields Then

            Dim Index As Integer = 0
            ' When the report holds at least as many fields as the list has items, the item is
            ' appended at the end. Otherwise it goes in at position ReportFields.Count - 1.
            If Report.ReportFields.Count >= VDMMain.lstReportFields.Items.Count Then
                Index = VDMMain.lstReportFields.Items.Count : If Index < 0 Then Index = 0
            Else
                Index = Report.ReportFields.Count - 1
            End If

            VDMMain.lstReportFields.Items.Insert(Index, Item)

        End If

        ' Counts distinct non-empty connections across all report fields. More than one turns the
        ' MDS label on, and nothing here turns it off.
        Dim ConnList As New List(Of String)
        For I = 0 To Report.ReportFields.Count - 1
            If ConnList.Contains(Report.ReportFields(I).Connection) = False AndAlso
            Report.ReportFields(I).Connection <> "" Then
                ConnList.Add(Report.ReportFields(I).Connection)
            End If
        Next
        If ConnList.Count > 1 Then VDMMain.SetMDSLabel(True)

    End Sub
    Public Sub AddTable()

        VDMMain.AddReportTable(DBTable)

    End Sub
    Public Sub AddTable(ByVal Field As String)

        VDMMain.AddReportTable(DBTable, Field)

    End Sub
    Public Sub AddTable(ByVal Field As String, CommandTable As Boolean)

        VDMMain.AddReportTable(DBTable, Field, CommandTable)

    End Sub
    Public Property Field() As String
        Get
            Return _Field
        End Get
        Set(ByVal value As String)
            _Field = value
        End Set
    End Property
    Public Property Table() As String
        Get
            Return _Table
        End Get
        Set(ByVal value As String)
            _Table = value
        End Set
    End Property
    Public Property Schema() As String
        Get
            Return _Schema
        End Get
        Set(ByVal value As String)
            _Schema = value
        End Set
    End Property
    Public Property Connection() As String
        Get
            Return _Connection
        End Get
        Set(ByVal value As String)
            _Connection = value
        End Set
    End Property
    ''' <summary>
    ''' Type is left out of the comparison, and Option Compare Text makes the string tests ignore
    ''' case. The non-short-circuit And still evaluates all five tests.
    ''' </summary>
    Public Overrides Function Equals(ByVal obj As Object) As Boolean

        Dim Fld As ReportField = obj
        Return Field = Fld.Field And Table = Fld.Table And Schema = Fld.Schema _
             And Connection = Fld.Connection And CustomFunction = Fld.CustomFunction

    End Function
    Public Overrides Function GetHashCode() As Integer

        ' Hashes the same five parts Equals compares, so equal fields hash alike. XOR makes
        ' swapped values, such as table and field exchanged, collide.
        Return TextHash(Field) Xor TextHash(Table) Xor TextHash(Schema) Xor TextHash(Connection) Xor TextHash(CustomFunction)

    End Function
    Private Shared Function TextHash(ByVal Text As String) As Integer

        ' These options are the ones Option Compare Text applies with the current culture, so the
        ' hash agrees with the case-insensitive Equals. Nothing hashes as "".
        Return Globalization.CultureInfo.CurrentCulture.CompareInfo.GetHashCode(If(Text, ""), _
            Globalization.CompareOptions.IgnoreCase Or Globalization.CompareOptions.IgnoreKanaType Or Globalization.CompareOptions.IgnoreWidth)

    End Function

End Class
End Namespace
