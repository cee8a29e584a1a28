' Builds the final query text for a search and finishes the search once it ends, then cleans up
' result tables. UpdateParameterQuery puts each view parameter's value in place of its name in the
' query text. SearchParameter and ReturnSQLJoin first rewrite that value for the user's chosen
' operator, and Salesforce connections also get their defined field placeholders replaced.
' SearchComplete resets the search controls and then either builds command values from the view's
' report fields or shows the gathered query text in a dialog. The ReturnTransformed functions fix
' column names and replace nulls in result tables. Option Compare Text makes every String "=" and
' string Select Case in this file case-insensitive.
Option Compare Text
Imports DevExpress.Utils.Menu
Imports DevExpress.XtraBars
Imports DevExpress.XtraGrid
Imports System.Text.RegularExpressions

Namespace VDM
Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

#Region "Search Thread"
    ''' <summary>
    ''' When True, the non-SetSearchedFields path of SearchComplete shows the query text in the
    ''' SQLStatement dialog.
    ''' </summary>
    Dim SQLStatementView As Boolean

    Private Sub PopulateSQL()
        ExecuteSearch()
    End Sub

    ''' <summary>
    ''' Looks up the current user's parameter by name, case-insensitively, and returns the operator
    ''' of the first match. It returns "" when no name matches, which UpdateParameterQuery reads as
    ''' "no operator".
    ''' </summary>
    Private Function SearchParameter(ByVal Input As String) As String
        Dim i As Integer
        For i = 0 To CurrentUser.Parameters.Count - 1
            If Input = CurrentUser.Parameters(i).Name Then
                Return CurrentUser.Parameters(i).POperator
            End If
        Next
        Return ""
    End Function

    ''' <summary>
    ''' Each parameter name is replaced by plain text substitution across the whole query, in the
    ''' order of view.Parameters. So a name that is part of a longer name already matched, and
    ''' changed, inside it if it comes first.
    ''' </summary>
    Public Function UpdateParameterQuery(ByVal Query As String)
        Dim view As ViewInfo = CurrentUser.DAO.ReturnView()
        Dim i As Integer
        For i = 0 To view.Parameters.Count - 1
            Dim Parameter As New ViewParameter
            Parameter = view.Parameters(i)
            Dim paramoperator = SearchParameter(Parameter.Name)
            If Not paramoperator = "" Then
                ' The operator rewrite only runs when the user holds a parameter of the same name
                ' with a non-empty operator.
                Parameter.Value = ReturnSQLJoin(Parameter.Value, paramoperator)
            End If
            Dim ReserveWord As New ReservedWords
            ' Each reserved word is used as a case-insensitive regex pattern. On the first match
            ' the value loses its single quotes (non-Access) or the text "VDM ACCESS" (Access),
            ' then the loop stops, so a value is changed at most once.
            For j = 0 To ReserveWord.ReservedWords.Count - 1
                Dim regex = Regex.Match(Parameter.Value, ReserveWord.ReservedWords(j), RegexOptions.IgnoreCase)
                If regex.Success Then
                    If Not CurrentCompany.IsAccess Then
                        Parameter.Value = Parameter.Value.Replace("'", "")
                    Else
                        Parameter.Value = Parameter.Value.Replace("VDM ACCESS", "")
                    End If
                    Exit For
                End If
            Next
            Dim ValueIndex = 0
            ' On a suppressible parameter whose value equals SuppressValue, the placeholder is
            ' removed outright. Otherwise it becomes SQLStatement, and then any copy of the name,
            ' including one inside SQLStatement, becomes Value. For example, "WHERE 1=1 @P" with
            ' SQLStatement " AND x = @P" and Value "'5'" becomes "WHERE 1=1  AND x = '5'".
            If Parameter.AllowSuppressSQL Then
                If Parameter.Value = Parameter.SuppressValue Then
                    Query = Query.Replace(Parameter.Name, "")
                Else
                    Query = Query.Replace(Parameter.Name, Parameter.SQLStatement)
                    Query = Query.Replace(Parameter.Name, Parameter.Value)
                End If
            Else
                Query = Query.Replace(Parameter.Name, Parameter.Value)
            End If


        Next
        ' On Salesforce connections, each defined field's QueryValue is swapped for its Value. Any
        ' exception here is swallowed, and the query is returned with only the parameter
        ' substitutions.
        Try
            Dim connection = CurrentCompany.ReturnConnection(CurrentCompany.SelectedConnection)
            If connection.DConnection.Type = "Salesforce" Then
                Dim Fields As List(Of VDMDefinedField) = SFController.ReturnConnectionDefinedFields(connection)
                For Each field In Fields
                    If Query.Contains(field.QueryValue) Then
                        Query = Query.Replace(field.QueryValue, field.Value)
                    End If
                Next
            End If
        Catch ex As Exception

        End Try
        Return Query
    End Function

    ''' <summary>
    ''' Maps an operator label to the symbol passed to ReplaceTextbyOperator. The plain "!=" label
    ''' yields "&lt;&gt;" and "IS NOT" yields "!=". Any other label, including "", returns Input
    ''' unchanged.
    ''' </summary>
    Private Function ReturnSQLJoin(Input As String, ByVal sOperator As String) As String
        Select Case sOperator
            Case "<> (Does not Equal)"
                Return ReplaceTextbyOperator(Input, "<>")
            Case "!= (Does not Equal)"
                Return ReplaceTextbyOperator(Input, "!=")
            Case "="
                Return ReplaceTextbyOperator(Input, "=")
            Case "!="
                Return ReplaceTextbyOperator(Input, "<>")
            Case "IS NOT"
                Return ReplaceTextbyOperator(Input, "!=")
            Case "IS"
                Return ReplaceTextbyOperator(Input, "=")
        End Select

        Return Input
    End Function

    ''' <summary>
    ''' QueryList is read before any flags change. QueryTimeOut and AbortQuery are both set to True,
    ''' and the search and VDM timers are stopped.
    ''' </summary>
    Private Sub SearchComplete()
        Dim QueryList As List(Of String) = ReturnQueries()
        CurrentUser.SearchView = False
        CurrentCompany.SearchInProgress = False
        tmrSearch.Stop()
        tssRowCount.Caption = ""
        btnSearch.Enabled = True
        btnViewSqlQuery.Enabled = True
        ResetToolStripMenuItem.Enabled = True
        iOpen.Enabled = True
        RecentToolStripMenuItem.Enabled = True
        tmrVDM.Enabled = False
        ProgressBar1.Visibility = BarItemVisibility.Never
        btnAbortSearch.Visibility = BarItemVisibility.Always


        CurrentUser.QueryTimeOut = True
        CurrentUser.AbortQuery = True
        tmrSearch.Stop()
        ' Builds one command value per report field. Every field except the last ends with a line
        ' feed (Chr(10)); the last ends with a tab (Chr(9)), which marks the end of the list.
        If CurrentUser.SetSearchedFields Then
            Dim connection = CurrentCompany.ReturnConnection(CurrentCompany.SelectedConnection)
            For i = 0 To CurrentUser.DAO.View.ReportFields.Count - 1
                Dim field As VDMField = CurrentUser.ReturnVDMField(ReturnViewTable(CurrentUser.DAO.View, CurrentUser.DAO.View.ReportFields(i).Table), CurrentUser.DAO.View.ReportFields(i).Field)
                ' Falls back to System.String when no VDMField matches the field's table and name.
                Dim datatypeindex As String = "System.String"
                If Not field Is Nothing Then
                    datatypeindex = ReturnDataType(field.DataTypeIndex)
                End If
                If CurrentUser.DAO.View.ReportFields(i).Table = "User Defined" Then
                    If i = CurrentUser.DAO.View.ReportFields.Count - 1 Then
                        ' A User Defined field's CustomFunction is wrapped in CAST(... AS
                        ' VARCHAR(2000)) instead of using its command name.
                        CurrentUser.Command.Values.Add(New CommandValue With {.Name = CurrentUser.DAO.View.ReportFields(i).Field, .Description = "", .FieldName = "CAST( " & CurrentUser.DAO.View.ReportFields(i).CustomFunction & " AS VARCHAR(2000))", .FieldEndCharacter = Chr(9), .DataType = datatypeindex})
                    Else
                        CurrentUser.Command.Values.Add(New CommandValue With {.Name = CurrentUser.DAO.View.ReportFields(i).Field, .Description = "", .FieldName = "CAST( " & CurrentUser.DAO.View.ReportFields(i).CustomFunction & " AS VARCHAR(2000))", .FieldEndCharacter = Chr(10), .DataType = datatypeindex})
                    End If
                    Dim index As Integer = CurrentUser.Command.LstValues.Items.Add(CurrentUser.DAO.View.ReportFields(i).Field)
                ElseIf CurrentUser.DAO.View.ReportFields(i).Table = "MultipleDB" Then
                    If i = CurrentUser.DAO.View.ReportFields.Count - 1 Then
                        ' When the MultipleDB field is last, the previous value becomes the
                        ' terminator: its final character, taken to be its line feed, is cut off
                        ' and replaced with a tab.
                        If CurrentUser.Command.Values.Count > 0 Then
                            Dim lastValue = CurrentUser.Command.Values(CurrentUser.Command.Values.Count - 1)
                            lastValue.FieldEndCharacter = Chr(9)
                            lastValue.FieldName = lastValue.FieldName.Substring(0, lastValue.FieldName.Length - 1)
                            lastValue.FieldName = lastValue.FieldName & Chr(9)
                        End If
                        connection.Query = connection.Query.Replace(vbCrLf & CurrentUser.DAO.View.ReportFields(i).CommandName().Replace("#", "$") & Chr(9), "")
                    Else
                        connection.Query = connection.Query.Replace(Chr(9) & CurrentUser.DAO.View.ReportFields(i).CommandName().Replace("#", "$") & Chr(10), "")
                    End If
                Else
                    If i = CurrentUser.DAO.View.ReportFields.Count - 1 Then
                        CurrentUser.Command.Values.Add(New CommandValue With {.Name = CurrentUser.DAO.View.ReportFields(i).Field, .Description = "", .FieldName = CurrentUser.DAO.View.ReportFields(i).CommandName & Chr(9), .FieldEndCharacter = Chr(9), .DataType = datatypeindex})
                    Else
                        CurrentUser.Command.Values.Add(New CommandValue With {.Name = CurrentUser.DAO.View.ReportFields(i).Field, .Description = "", .FieldName = CurrentUser.DAO.View.ReportFields(i).CommandName & Chr(10), .FieldEndCharacter = Chr(10), .DataType = datatypeindex})
                    End If
                    CurrentUser.Command.LstValues.Items.Add(CurrentUser.DAO.View.ReportFields(i).Field)
                End If

            Next
            ' The command text gets the connection query only after all MultipleDB lines are
            ' removed from it.
            CurrentUser.Command.TxtCommandText.Text = connection.Query
        Else
            Dim Statement As New SQLStatement
            If CurrentUser.VDMConfig.MultipleDatabase And QueryList.Count > 1 Then
                For i = 0 To QueryList.Count - 1
                    Dim connection = CurrentCompany.ReturnConnection(QueryList(i))
                    Statement.QueryText = Statement.QueryText & vbCrLf & "/***** Database: " & connection.ConnectionName & " *****/" & vbCrLf & connection.Query & vbCrLf
                Next
            Else
                Dim connection = CurrentCompany.ReturnConnection(CurrentCompany.SelectedConnection)
                Statement.QueryText = connection.Query
                Statement.QuerySummaryText = CurrentUser.SummaryColumns
            End If
            If SQLStatementView Then
                Statement.ShowDialog()
            End If
        End If

        ' The flag is cleared, so the next completion takes the dialog path unless it is set
        ' again.
        CurrentUser.SetSearchedFields = False
    End Sub
    ''' <summary>
    ''' Turns a VDMField data type index into a type name string. Only 1, 2, 3 and 26 are mapped,
    ''' and every other index, including 0, gives "System.String".
    ''' </summary>
    Private Function ReturnDataType(ByVal Index As Integer) As String
        Select Case Index
            Case 1
                Return "System.String"
            Case 2
                Return "System.Float"
            Case 3
                Return "System.Int32"
            Case 26
                Return "SYSTEM.Date"
        End Select
        Return "System.String"
    End Function

    Private Function ReturnDatabaseList() As List(Of String)
        Dim DBList As New List(Of String)
        Return DBList
    End Function

    ''' <summary>
    ''' Only the first row is checked. Any cell whose text contains "MultipleDB" or "User Defined"
    ''' (case-sensitive Contains) becomes its column's name, and that row stays in the table.
    ''' </summary>
    Private Function ReturnTransformedDT(ByVal DT As DataTable) As DataTable
        If DT.Rows.Count > 0 Then
            Dim dr As DataRow = DT.Rows(0)
            For i = 0 To dr.ItemArray.Count - 1
                If dr(i).ToString.Contains("MultipleDB") Or dr(i).ToString.Contains("User Defined") Then
                    DT.Columns(i).ColumnName = CStr(dr(i))
                End If
            Next

        End If
        Return DT
    End Function

    ''' <summary>
    ''' Replaces null cells in integer, decimal and floating-point columns with 0, while date
    ''' columns are left as they are. On an exception it logs the error, sets ErrorCode to 1 and
    ''' returns the table partly processed.
    ''' </summary>
    Private Function ReturnTransformedDates(ByVal DT As DataTable) As DataTable
        If DT.Rows.Count > 0 Then
            Try
                For Each datarow As DataRow In DT.Rows
                    For i = 0 To datarow.ItemArray.Count - 1
                        Select Case DT.Columns(i).DataType
                            Case GetType(Integer)
                                If datarow.IsNull(i) Then
                                    datarow(i) = 0
                                End If
                            Case GetType(Int16)
                                If datarow.IsNull(i) Then
                                    datarow(i) = 0
                                End If
                            Case GetType(Int32)
                                If datarow.IsNull(i) Then
                                    datarow(i) = 0
                                End If
                            Case GetType(Int64)
                                If datarow.IsNull(i) Then
                                    datarow(i) = 0
                                End If
                            Case GetType(Decimal)
                                If datarow.IsNull(i) Then
                                    datarow(i) = 0
                                End If
                            Case GetType(Long)
                                If datarow.IsNull(i) Then
                                    datarow(i) = 0
                                End If
                            Case GetType(Double)
                                If datarow.IsNull(i) Then
                                    datarow(i) = 0
                                End If
                            Case GetType(Single)
                                If datarow.IsNull(i) Then
                                    datarow(i) = 0
                                End If
                        End Select
                    Next
                Next
            Catch ex As Exception
                CurrentUser.WriteErrorLog(ex.Message, "VDMMain", "ReturnTransformedDates")
                CurrentUser.ErrorCode = 1
            End Try

        End If
        Return DT
    End Function
    ''' <summary>
    ''' Replaces null cells in String columns with String.Empty. It handles errors the same way as
    ''' ReturnTransformedDates: it logs the error, sets ErrorCode to 1 and returns the table partly
    ''' processed.
    ''' </summary>
    Private Function ReturnTransformedStrings(ByVal DT As DataTable) As DataTable
        If DT.Rows.Count > 0 Then
            Try
                For Each datarow As DataRow In DT.Rows
                    For i = 0 To datarow.ItemArray.Count - 1
                        Select Case DT.Columns(i).DataType
                            Case GetType(String)
                                If datarow.IsNull(i) Then
                                    datarow(i) = String.Empty
                                End If
                        End Select
                    Next
                Next
            Catch ex As Exception
                CurrentUser.WriteErrorLog(ex.Message, "VDMMain", "ReturnTransformedStrings")
                CurrentUser.ErrorCode = 1
            End Try
        End If
        Return DT
    End Function

#End Region


End Class
End Namespace
