' Turns tree-list selections into pivot-grid layout and maps quoted or database-function names for
' display. The column and row walks start at a node and follow only its first child at each level.
' Each field they resolve gets its own one-field group in the column or row area. The data group
' takes every TLMeasures node, with "Count" as the fallback. Cell formats are picked from the
' measure's name or its DataTable column type. The text compare option makes the "=" match in
' ReturnDBFName case-insensitive.
Option Compare Text

Imports DevExpress.Utils
Imports DevExpress.XtraTreeList.Nodes
Imports DevExpress.XtraTreeList
Imports DevExpress.XtraPivotGrid
Imports GlobalVars

Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm
    Implements IAdvancedQueryAutocompleteHost

    ''' <summary>
    ''' Recursive column walk; the caller passes the top node, and each deeper level is reached only
    ''' through Nodes.Item(0), so sibling nodes never become columns.
    ''' </summary>
    Private Sub GetColumnGroupSubForPivot(Node As TreeListNode, Pivot As PivotGridControl)
        Try
            Dim Group As PivotGridGroup = New PivotGridGroup
            ' The lookup tries the node's first value as written, then upper-cased, before falling
            ' back to its second value.
            Dim nodeValue As String = Node.GetValue(0)

            Dim gridField As PivotGridField = Pivot.Fields.Item(nodeValue)
            If gridField Is Nothing Then gridField = Pivot.Fields.Item(nodeValue.ToUpper)

            If gridField Is Nothing Then
                ' The fallback takes the last dot-separated part of the second value and strips
                ' brackets, so "[dbo].[Orders].[Amount]" gives "Amount".
                Dim TypesArray As String() = Split(Node.GetValue(1), ".")
                Dim NewNodeValue As String = TypesArray(TypesArray.Count - 1).Replace("]", "")
                NewNodeValue = NewNodeValue.Replace("[", "")
                gridField = Pivot.Fields.Item(NewNodeValue)
                If gridField Is Nothing Then
                    gridField = Pivot.Fields.Item(NewNodeValue.ToUpper)
                    ' Only an upper-case match is captioned upper-cased here; the row walk keeps
                    ' the stripped name as the caption.
                    If gridField IsNot Nothing Then gridField.Caption = NewNodeValue.ToUpper
                Else
                    gridField.Caption = NewNodeValue
                End If
            End If
            If gridField IsNot Nothing Then
                gridField.Area = PivotArea.ColumnArea
                Group.Add(gridField)
                ' A new group is made per level, so each group holds one field and its order in
                ' Pivot.Groups follows the depth of the tree.
                Pivot.Groups.Add(Group)
            End If

            ' Recursion happens inside the Try, so a child's error is caught and reported at the
            ' child's own level.
            If Node.Nodes.Count > 0 Then
                GetColumnGroupSubForPivot(Node.Nodes.Item(0), Pivot)
            End If
        Catch ex As Exception
            ' A failure shows its message and stops the descent below this node; fields placed
            ' before it stay in their areas.
            DevExpress.XtraEditors.XtraMessageBox.Show(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Row-area twin of the column walk, following the same first-child path.
    ''' </summary>
    Private Sub GetRowGroupSubForPivot(Node As TreeListNode, Pivot As PivotGridControl)
        Try
            Dim Group As PivotGridGroup = New PivotGridGroup
            Dim nodeValue As String = Node.GetValue(0)

            Dim gridField As PivotGridField = Pivot.Fields.Item(nodeValue)
            If gridField Is Nothing Then gridField = Pivot.Fields.Item(nodeValue.ToUpper)
            ' As in the column walk, the fallback name is retried upper-cased; an unmatched name
            ' places no field at this level, and the walk goes on with the child.
            If gridField Is Nothing Then
                Dim temp As String() = Split(Node.GetValue(1), ".")
                nodeValue = temp(temp.Count - 1).Replace("]", "")
                nodeValue = nodeValue.Replace("[", "")
                gridField = Pivot.Fields.Item(nodeValue)
                If gridField Is Nothing Then gridField = Pivot.Fields.Item(nodeValue.ToUpper)
                If gridField IsNot Nothing Then gridField.Caption = nodeValue
            End If
            If gridField IsNot Nothing Then
                gridField.Area = PivotArea.RowArea
                Group.Add(gridField)
                Pivot.Groups.Add(Group)
            End If

            If Node.Nodes.Count > 0 Then
                GetRowGroupSubForPivot(Node.Nodes.Item(0), Pivot)
            End If
        Catch ex As Exception
            DevExpress.XtraEditors.XtraMessageBox.Show(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Builds one group of data-area fields; the caller receives the group, and its fields are
    ''' already placed in the data area.
    ''' </summary>
    Private Function GetDataGroupForPivot(Pivot As PivotGridControl) As PivotGridGroup
        Dim Group As PivotGridGroup = New PivotGridGroup

        Try
            ' With no measures chosen, the "Count" field alone is shown, as whole numbers.
            If TLMeasures.Nodes.Count = 0 Then
                Dim nodeValue As String = "Count"
                Pivot.Fields.Item(nodeValue).Area = PivotArea.DataArea
                Pivot.Fields.Item(nodeValue).CellFormat.FormatType = FormatType.Numeric
                Pivot.Fields.Item(nodeValue).CellFormat.FormatString = "0"

                Group.Add(Pivot.Fields.Item(nodeValue))
            Else
                For Each Node As TreeListNode In TLMeasures.Nodes
                    Dim nodeValue As String = Node.GetValue(0)
                    Dim columnName As String = nodeValue
                    ' Unlike the row and column walks, this lookup has no upper-case retry.
                    Dim gridField As PivotGridField = Pivot.Fields.Item(nodeValue)
                    If gridField Is Nothing Then
                        Dim TypesArray As String() = Split(Node.GetValue(1), ".")
                        Dim NewNodeValue As String = TypesArray(TypesArray.Count - 1).Replace("]", "")
                        NewNodeValue = NewNodeValue.Replace("[", "")
                        gridField = Pivot.Fields.Item(NewNodeValue)
                        If gridField IsNot Nothing Then
                            columnName = NewNodeValue
                            ' Name and caption keep the node's own text, while columnName holds
                            ' the stripped name for the DataTable lookup below.
                            gridField.Name = nodeValue
                            gridField.Caption = nodeValue
                        End If
                    End If
                    ' An unresolved measure falls back to "Count", and nodeValue and columnName
                    ' change too, so the column lookup below checks "Count".
                    If gridField Is Nothing Then
                        nodeValue = "Count"
                        columnName = nodeValue
                        gridField = Pivot.Fields.Item(nodeValue)
                        gridField.Name = nodeValue
                        gridField.Caption = nodeValue
                    End If

                    ' Reaching this line needs a resolved field; if "Count" is also missing, the
                    ' property access fails into the silent Catch.
                    gridField.Area = PivotArea.DataArea

                    Dim NoCOlumnFound As Boolean = False
                    ' The pivot's data source must be a DataTable; an unknown column name gives
                    ' Nothing, and the field is then formatted as whole numbers.
                    Dim dataColumn As DataColumn = CType(Pivot.DataSource, DataTable).Columns(columnName)
                    If dataColumn Is Nothing Then NoCOlumnFound = True

                    If NoCOlumnFound = True Then
                        gridField.CellFormat.FormatType = FormatType.Numeric
                        gridField.CellFormat.FormatString = "0"
                    ElseIf nodeValue.ToUpper.Contains("COUNT") Then
                        gridField.CellFormat.FormatType = FormatType.Numeric
                        gridField.CellFormat.FormatString = "0"
                    Else
                        ' Only Decimal columns get grouped two-place output, so 1234.5 shows as
                        ' "1,234.50"; Long and Double fall to Case Else and show as whole numbers.
                        Select Case dataColumn.DataType
                            Case GetType(String)
                                gridField.CellFormat.FormatType = FormatType.None
                            Case GetType(Integer)
                                gridField.CellFormat.FormatType = FormatType.Numeric
                                gridField.CellFormat.FormatString = "0"
                            Case GetType(Decimal)
                                gridField.CellFormat.FormatType = FormatType.Numeric
                                gridField.CellFormat.FormatString = "##,0.00"
                            Case Else
                                gridField.CellFormat.FormatType = FormatType.Numeric
                                gridField.CellFormat.FormatString = "0"
                        End Select
                    End If
                    Group.Add(gridField)
                Next
            End If
        Catch ex As Exception
        End Try

        ' Errors are swallowed, so the group returned holds whichever fields were added before the
        ' failure.
        Return Group
    End Function

    ''' <summary>
    ''' A fully quoted name becomes bracketed, so "Order Date" in quotes gives [Order Date]; every
    ''' quote inside is removed too.
    ''' </summary>
    Private Function ReplaceQuotes(Field As String) As String
        If Field.StartsWith("""") AndAlso Field.EndsWith("""") Then
            Field = Field.Replace("""", "")
            Field = "[" & Field & "]"
        End If
        Return Field
    End Function

    Private Function ReturnDBFName(DBFunction As String) As String
        Dim Name As String = ""
        For I As Integer = 0 To ViewDBFunctions.Count - 1
            ' The first entry whose DBFunction matches wins, compared without regard to letter
            ' case.
            If DBFunction = ViewDBFunctions.Item(I).DBFunction Then
                Name = ViewDBFunctions.Item(I).Name
                Return Name
            End If
        Next

        ' With no match, the input is returned unchanged as its own display name.
        Name = DBFunction
        Return Name
    End Function
End Class
