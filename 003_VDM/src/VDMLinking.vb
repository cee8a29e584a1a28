' Loads the fields of every table in a view and then creates the linking-table controls for them,
' and builds the join text that ties together tables held on different connections.
' CreateReportTablesCrystal fills each table's field list, either from a command-table file or
' through GetTableFields, before asking VDMMain to create that table, all inside a bulk-load
' bracket that is always closed. CreateMultiDBLinkStatement groups each source table's links with
' OrderTableLinks, resolves aliases to tables, and emits JOIN clauses or bare conditions, using
' one bracketed name per connection. The small Build* helpers produce quoted table and field
' references, and Option Compare Text makes every = and <> string test here ignore case.
Option Compare Text

Partial Module VDMLinking
    ''' <summary>
    ''' True only when the table exists and already holds at least one field, so a table whose
    ''' Fields list is empty, not just Nothing, has its fields fetched again.
    ''' </summary>
    Private Function TableFieldsAlreadyLoaded(table As VDMTable) As Boolean
        Return table IsNot Nothing AndAlso table.Fields IsNot Nothing AndAlso table.Fields.Count > 0
    End Function

    ''' <summary>
    ''' Bulk load is opened and InThread raised before the Try, and the Finally closes both even if
    ''' loading throws. Tables = True first registers the connection of each table, and fields are
    ''' then loaded table by table before that table is created, because CreateTable runs after each
    ''' table's fields are filled. RepopList is passed through to CreateTable and
    ''' EndLinkingTableBulkLoad.
    ''' </summary>
    Public Sub CreateReportTablesCrystal(Report As ViewInfo, RepopList As Boolean, ByVal Tables As Boolean)
        Dim i As Integer

        GlobalVars.AppConnections.InThread = True
        VDMMain.BeginLinkingTableBulkLoad()

        Try
            ' Old controls, the graphical panel count and the filter field list are reset, so
            ' calling this again for a view rebuilds from nothing instead of adding to earlier
            ' entries.
            VDMMain.ClearLinkingTableControls()

            GlobalVars.GraphicalLinkPanelCount = 0
            VDMMain.cmbFilterFields.Items.Clear()


            Dim sch As ConnectionSchema
            ' Each table with a blank Connection counts as using SelectedConnection, and a schema
            ' already in LoadingConnectionTables is not added again, so each schema appears there
            ' at most once.
            If Tables = True Then
                For i = 0 To Report.ReportTables.Count - 1
                    If Report.ReportTables(i).Connection <> "" Then
                        sch = GlobalVars.AppConnections.ReturnConnection(Report.ReportTables(i).Connection)
                    Else
                        sch = GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection)
                    End If
                    If GlobalVars.AppConnections.LoadingConnectionTables.Contains(sch) = False Then
                        GlobalVars.AppConnections.LoadingConnectionTables.Add(sch)
                    End If
                Next
            End If
            Dim Cancel As Boolean
            ' Tables naming their own connection are handled in this first branch, and tables with
            ' a blank connection fall to the second branch, which uses SelectedConnection.
            For i = 0 To Report.ReportTables.Count - 1
                If Report.ReportTables(i).Connection <> "" Then
                    sch = GlobalVars.AppConnections.ReturnConnection(Report.ReportTables(i).Connection)
                    If Cancel = False Then
                        ' Command tables have no database schema to query, so their fields come
                        ' from a saved .vdmct file instead of GetTableFields.
                        If Report.ReportTables(i).CommandTable = True Then
                            ' The file path is built under SelectedConnection even for a table
                            ' that names its own connection, so nothing is read when no connection
                            ' is selected.
                            If GlobalVars.AppConnections.SelectedConnection <> "" Then
                                ' Path example: TableName "@CommandTable.Sales" with
                                ' SelectedConnection "Prod" gives CommandTablesDirectory &
                                ' "Command Tables\Prod\Sales.vdmct", so the settings directory
                                ' must already end in a separator. A missing file leaves the
                                ' table's existing fields untouched.
                                If System.IO.File.Exists(GlobalVars.VDMSettings.CommandTablesDirectory & "Command Tables\" & GlobalVars.AppConnections.SelectedConnection & "\" & Report.ReportTables(i).TableName.Replace("@CommandTable.", "") & ".vdmct") = True Then
                                    Dim f As New CTable
                                    f.ReadCommandTable(GlobalVars.VDMSettings.CommandTablesDirectory & "Command Tables\" & GlobalVars.AppConnections.SelectedConnection & "\" & Report.ReportTables(i).TableName.Replace("@CommandTable.", "") & ".vdmct")
                                    f.Name = Report.ReportTables(i).TableName.Replace("@CommandTable.", "")
                                    ' Fields is replaced, not merged, with one VDMField per
                                    ' CValues entry, whose DataTypeIndex comes from
                                    ' ReturnImageFromDatatype.
                                    Report.ReportTables(i).Fields = New List(Of VDMField)
                                    For j = 0 To f.CValues.Count - 1
                                        Dim nF As New VDMField
                                        nF.FieldName = f.CValues(j).Name
                                        nF.DataTypeIndex = ReturnImageFromDatatype(f.CValues(j).DataType)
                                        Report.ReportTables(i).Fields.Add(nF)
                                    Next
                                    ' The command table is kept once per name: an entry whose Name
                                    ' matches, ignoring case, is overwritten, and otherwise the
                                    ' table is appended.
                                    Dim Found As Boolean = False
                                    For j = 0 To Report.CommandTables.Count - 1
                                        If Report.CommandTables(j).Name = f.Name Then
                                            Report.CommandTables(j) = f
                                            Found = True
                                            Exit For
                                        End If
                                    Next
                                    If Found = False Then
                                        Report.CommandTables.Add(f)
                                    End If
                                End If
                            End If
                        Else
                            ' Plain tables are fetched only when no fields are loaded yet, and
                            ' GetTableFields is given the table's own connection name.
                            If TableFieldsAlreadyLoaded(Report.ReportTables(i)) = False Then
                                GetTableFields(Report, Report.ReportTables(i).TableName, Report.ReportTables(i).TableAlias, Report.ReportTables(i).TablePrefix, Report.ReportTables(i).Connection)
                            End If
                        End If
                    Else
                        ' This warning names the connection that is busy, and the table is then
                        ' skipped, because creation below also needs Cancel to be False.
                        GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, "The connection: " & sch.ConnectionName & " is in use. Adding table has been canceled.", False, "", "Warning", 19640, sch, Nothing)
                    End If
                Else
                    ' Same steps as the branch above, but the schema, the command-table folder and
                    ' the GetTableFields connection all come from SelectedConnection.
                    sch = GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection)
                    If Cancel = False Then
                        If Report.ReportTables(i).CommandTable = True Then
                            ' Unlike the first branch, this path does not check that
                            ' SelectedConnection is non-empty before testing whether the file
                            ' exists.
                            If System.IO.File.Exists(GlobalVars.VDMSettings.CommandTablesDirectory & "Command Tables\" & GlobalVars.AppConnections.SelectedConnection & "\" & Report.ReportTables(i).TableName.Replace("@CommandTable.", "") & ".vdmct") = True Then
                                Dim f As New CTable
                                f.ReadCommandTable(GlobalVars.VDMSettings.CommandTablesDirectory & "Command Tables\" & GlobalVars.AppConnections.SelectedConnection & "\" & Report.ReportTables(i).TableName.Replace("@CommandTable.", "") & ".vdmct")
                                f.Name = Report.ReportTables(i).TableName.Replace("@CommandTable.", "")
                                Report.ReportTables(i).Fields = New List(Of VDMField)
                                For j = 0 To f.CValues.Count - 1
                                    Dim nF As New VDMField
                                    nF.FieldName = f.CValues(j).Name
                                    nF.DataTypeIndex = ReturnImageFromDatatype(f.CValues(j).DataType)
                                    Report.ReportTables(i).Fields.Add(nF)
                                Next
                                Dim Found As Boolean = False
                                For j = 0 To Report.CommandTables.Count - 1
                                    If Report.CommandTables(j).Name = f.Name Then
                                        Report.CommandTables(j) = f
                                        Found = True
                                        Exit For
                                    End If
                                Next
                                If Found = False Then
                                    Report.CommandTables.Add(f)
                                End If
                            End If
                        Else
                            If TableFieldsAlreadyLoaded(Report.ReportTables(i)) = False Then
                                ' SelectedConnection is passed here because this table carries no
                                ' connection of its own.
                                GetTableFields(Report, Report.ReportTables(i).TableName, Report.ReportTables(i).TableAlias, Report.ReportTables(i).TablePrefix, GlobalVars.AppConnections.SelectedConnection)
                            End If
                        End If
                    Else
                        ' Same warning as above, with its own message number so the two branches
                        ' can be told apart in the log.
                        GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, "The connection: " & sch.ConnectionName & " is in use. Adding table has been canceled.", False, "", "Warning", 19641, sch, Nothing)
                    End If
                End If
                ' CreateTable looks the table up by TableAlias, so the fields loaded above must
                ' already be on the ReportTables entry at this point.
                If Cancel = False Then
                    VDMMain.CreateTable(Report, Report.ReportTables(i).TableAlias, RepopList)
                End If
            Next
            ' The loading list is cleared and the created flag set only when the loop finishes; if
            ' an exception is thrown, both are skipped while the Finally still runs.
            GlobalVars.AppConnections.LoadingConnectionTables.Clear()
            GlobalVars.VDMReportTablesCreated = True
        Finally
            ' Runs on success and on failure, so the bulk-load state opened at the top is always
            ' closed and InThread is reset.
            VDMMain.EndLinkingTableBulkLoad(Report, RepopList)
            GlobalVars.AppConnections.InThread = False
        End Try

    End Sub




    ''' <summary>
    ''' Linear scan that returns the first table whose alias matches, ignoring case, or Nothing when
    ''' no alias matches.
    ''' </summary>
    Private Function ReturnVDMTableByAlias(Report As ViewInfo, TableName As String) As VDMTable
        For i = 0 To Report.ReportTables.Count - 1
            If Report.ReportTables(i).TableAlias = TableName Then
                Return Report.ReportTables(i)
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' True only when both the source and the destination equal the previous pair, which is how a
    ''' repeated table pair is detected.
    ''' </summary>
    Private Function CheckPreviousTables(PreviousSourceTable As String, PreviousDestinationTable As String, SourceTable As String, DestinationTable As String) As Boolean
        If PreviousSourceTable = SourceTable And PreviousDestinationTable = DestinationTable Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Two links count as the same when source table, destination table, source field and
    ''' destination field all match; Type and Operand are not compared.
    ''' </summary>
    Private Function CheckIfLinkAlreadyAdded(OrderedLinks As List(Of VDMTableLink), Link As VDMTableLink) As Boolean
        For i = 0 To OrderedLinks.Count - 1
            If Link.SourceTable = OrderedLinks(i).SourceTable And Link.DestinationTable = OrderedLinks(i).DestinationTable And Link.SourceField = OrderedLinks(i).SourceField And Link.DestinationField = OrderedLinks(i).DestinationField Then
                Return True
            End If
        Next
        Return False
    End Function


    ''' <summary>
    ''' Reorders the table's links so that links sharing a source and destination pair sit next to
    ''' each other, in order of first appearance. For example, A-&gt;B(x), A-&gt;C(y), A-&gt;B(z)
    ''' becomes A-&gt;B(x), A-&gt;B(z), A-&gt;C(y). The list passed in is appended to and returned.
    ''' </summary>
    Private Function OrderTableLinks(OrderedLinks As List(Of VDMTableLink), Table As VDMTable) As List(Of VDMTableLink)

        For i = 0 To Table.Links.Count - 1
            If CheckIfLinkAlreadyAdded(OrderedLinks, Table.Links(i)) = False Then
                OrderedLinks.Add(Table.Links(i))
            End If
            ' For each link, every link with the same table pair is pulled in right after it, and
            ' CheckIfLinkAlreadyAdded stops the later passes from adding them twice.
            For j = 0 To Table.Links.Count - 1
                If Table.Links(i).SourceTable = Table.Links(j).SourceTable And Table.Links(i).DestinationTable = Table.Links(j).DestinationTable Then
                    If CheckIfLinkAlreadyAdded(OrderedLinks, Table.Links(j)) = False Then
                        OrderedLinks.Add(Table.Links(j))
                    End If
                End If
            Next
        Next
        Return OrderedLinks
    End Function

    ''' <summary>
    ''' Collects the links of every other source table in the running view (tables with the current
    ''' table's name are skipped) whose destination is the same as the given link's destination.
    ''' </summary>
    Private Function GetAdditionalDestinationTableLinks(Link As VDMTableLink, CurrentTable As VDMTable) As List(Of VDMTableLink)
        Dim RetLinks As New List(Of VDMTableLink)
        For i = 0 To GlobalVars.RunInfo.View.VDMSourceTables.Count - 1
            If CurrentTable.TableName = GlobalVars.RunInfo.View.VDMSourceTables(i).TableName Then Continue For
            For j = 0 To GlobalVars.RunInfo.View.VDMSourceTables(i).Links.Count - 1
                If GlobalVars.RunInfo.View.VDMSourceTables(i).Links(j).DestinationTable = Link.DestinationTable Then
                    RetLinks.Add(GlobalVars.RunInfo.View.VDMSourceTables(i).Links(j))
                End If
            Next
        Next
        Return RetLinks
    End Function


    ''' <summary>
    ''' Same search as above, but over the view passed in rather than the global running view.
    ''' </summary>
    Private Function GetAdditionalDestinationVoVTableLinks(Link As VDMTableLink, CurrentTable As VDMTable, CurrentReport As ViewInfo) As List(Of VDMTableLink)
        Dim RetLinks As New List(Of VDMTableLink)
        For i = 0 To CurrentReport.VDMSourceTables.Count - 1
            If CurrentTable.TableName = CurrentReport.VDMSourceTables(i).TableName Then Continue For
            For j = 0 To CurrentReport.VDMSourceTables(i).Links.Count - 1
                If CurrentReport.VDMSourceTables(i).Links(j).DestinationTable = Link.DestinationTable Then
                    RetLinks.Add(CurrentReport.VDMSourceTables(i).Links(j))
                End If
            Next
        Next
        Return RetLinks
    End Function


    ''' <summary>
    ''' Each connection becomes one bracketed name, "[#" plus the connection with dots turned into
    ''' underscores plus "]", so connection "srv.db" becomes "[#srv_db]". Links between tables on
    ''' the same connection produce nothing. The first emitted join writes both sides; later joins
    ''' add only the destination, and only once per destination alias. A repeat of the previous
    ''' connection pair adds an Operand-joined condition instead of a new JOIN.
    ''' </summary>
    Public Function CreateMultiDBLinkStatement() As String
        Dim Report As ViewInfo = GlobalVars.RunInfo.ReturnView
        Dim FirstRun As Boolean = True
        Dim MoveCols As New List(Of String)
        Dim QueryText As String = ""
        Dim MoveText As String = ""
        ' FirstRun, MoveCols and MoveText carry across all source tables, but the previous-pair
        ' memory restarts for each table.
        For Each Table In Report.VDMSourceTables
            Dim PreviousSourceTable As String = ""
            Dim PreviousDestinationTable As String = ""
            Dim OrderedLinks As New List(Of VDMTableLink)

            ' Grouping links by table pair here is what lets CheckPreviousTables see consecutive
            ' links for the same pair as repeats.
            OrderedLinks = OrderTableLinks(OrderedLinks, Table)

            For Each Link In OrderedLinks
                Dim AdditionalLinks As List(Of VDMTableLink) = GetAdditionalDestinationVoVTableLinks(Link, Table, Report)
                Dim SourceT As VDMTable = ReturnVDMTableByAlias(Report, Link.SourceTable)


                ' VoVName is written onto the table object in the view itself, so it stays set
                ' after this method returns. An alias that matches no table leaves SourceT as
                ' Nothing.
                SourceT.VoVName = "[#" & Replace(SourceT.Connection, ".", "_") & "]"


                Dim DestinationT As VDMTable = ReturnVDMTableByAlias(Report, Link.DestinationTable)

                DestinationT.VoVName = "[#" & Replace(DestinationT.Connection, ".", "_") & "]"


                Dim SourceField As String = "[" & Link.SourceField & "]"
                Dim DestinationField As String = "[" & Link.DestinationField & "]"

                ' Tested after both VoVNames are assigned, so tables on the same connection still
                ' get their names even though no text is emitted for them.
                If SourceT.Connection = DestinationT.Connection Then Continue For
                ' Link.Type is matched ignoring case, and a type other than these five adds no
                ' text.
                Select Case Link.Type
                    Case "Equal"
                        ' Previous pairs are compared by connection name, not table, so two links
                        ' between different tables on the same two connections also count as a
                        ' repeat.
                        If CheckPreviousTables(PreviousSourceTable, PreviousDestinationTable, SourceT.VoVName, DestinationT.VoVName) = False Then
                            PreviousSourceTable = SourceT.VoVName
                            PreviousDestinationTable = DestinationT.VoVName
                            If FirstRun = True Then
                                FirstRun = False
                                QueryText = QueryText & SourceT.VoVName & " INNER JOIN " & DestinationT.VoVName & " ON " & SourceT.VoVName & "." & SourceField & " = " & DestinationT.VoVName & "." & DestinationField
                                ' MoveCols records destination aliases that are already joined;
                                ' later links to one of them add no new JOIN.
                                MoveCols.Add(Link.DestinationTable)
                                If AdditionalLinks.Count > 0 Then
                                    For Each ALink In AdditionalLinks
                                        ' Extra links are written as "[" plus the SetVoVName
                                        ' result plus "_" plus the field name plus "]", and are
                                        ' qualified with the current link's connection names, not
                                        ' the extra link's own tables.
                                        Dim SField As String = "[" & SetVoVName(Report, ALink.SourceTable) & "_" & ALink.SourceField & "]"
                                        Dim DField As String = "[" & SetVoVName(Report, ALink.DestinationTable) & "_" & ALink.DestinationField & "]"
                                        QueryText = QueryText & " " & ALink.Operand & " " & SourceT.VoVName & "." & SField & " = " & DestinationT.VoVName & "." & DField
                                    Next
                                End If
                            Else
                                ' List.Contains compares with ordinal String.Equals, so unlike the
                                ' = tests in this file this check is case-sensitive. A destination
                                ' already joined is skipped entirely, not even added as a
                                ' condition.
                                If MoveCols.Contains(Link.DestinationTable) = False Then
                                    QueryText = QueryText & " INNER JOIN " & DestinationT.VoVName & " ON " & SourceT.VoVName & "." & SourceField & " = " & DestinationT.VoVName & "." & DestinationField
                                    MoveCols.Add(Link.DestinationTable)
                                    If AdditionalLinks.Count > 0 Then
                                        For Each ALink In AdditionalLinks
                                            Dim SField As String = "[" & SetVoVName(Report, ALink.SourceTable) & "_" & ALink.SourceField & "]"
                                            Dim DField As String = "[" & SetVoVName(Report, ALink.DestinationTable) & "_" & ALink.DestinationField & "]"
                                            QueryText = QueryText & " " & ALink.Operand & " " & SourceT.VoVName & "." & SField & " = " & DestinationT.VoVName & "." & DField
                                        Next
                                    End If
                                End If
                            End If
                        Else
                            ' Repeated pair: the condition is appended with this link's Operand in
                            ' front, extending the ON clause of the JOIN written just before it.
                            QueryText = QueryText & " " & Link.Operand & " " & SourceT.VoVName & "." & SourceField & " = " & DestinationT.VoVName & "." & DestinationField
                            MoveCols.Add(Link.DestinationTable)
                            If AdditionalLinks.Count > 0 Then
                                For Each ALink In AdditionalLinks
                                    Dim SField As String = "[" & SetVoVName(Report, ALink.SourceTable) & "_" & ALink.SourceField & "]"
                                    Dim DField As String = "[" & SetVoVName(Report, ALink.DestinationTable) & "_" & ALink.DestinationField & "]"
                                    QueryText = QueryText & " " & ALink.Operand & " " & SourceT.VoVName & "." & SField & " = " & DestinationT.VoVName & "." & DField
                                Next
                            End If
                        End If
                    ' Same shape as the Equal case, with LEFT JOIN as the keyword.
                    Case "Left"
                        If CheckPreviousTables(PreviousSourceTable, PreviousDestinationTable, SourceT.VoVName, DestinationT.VoVName) = False Then
                            PreviousSourceTable = SourceT.VoVName
                            PreviousDestinationTable = DestinationT.VoVName
                            If FirstRun = True Then
                                FirstRun = False
                                QueryText = QueryText & SourceT.VoVName & " LEFT JOIN " & DestinationT.VoVName & " ON " & SourceT.VoVName & "." & SourceField & " = " & DestinationT.VoVName & "." & DestinationField
                                MoveCols.Add(Link.DestinationTable)
                                If AdditionalLinks.Count > 0 Then
                                    For Each ALink In AdditionalLinks
                                        Dim SField As String = "[" & SetVoVName(Report, ALink.SourceTable) & "_" & ALink.SourceField & "]"
                                        Dim DField As String = "[" & SetVoVName(Report, ALink.DestinationTable) & "_" & ALink.DestinationField & "]"
                                        QueryText = QueryText & " " & ALink.Operand & " " & SourceT.VoVName & "." & SField & " = " & DestinationT.VoVName & "." & DField
                                    Next
                                End If
                            Else
                                If MoveCols.Contains(Link.DestinationTable) = False Then
                                    QueryText = QueryText & " LEFT JOIN " & DestinationT.VoVName & " ON " & SourceT.VoVName & "." & SourceField & " = " & DestinationT.VoVName & "." & DestinationField
                                    MoveCols.Add(Link.DestinationTable)
                                    If AdditionalLinks.Count > 0 Then
                                        For Each ALink In AdditionalLinks
                                            Dim SField As String = "[" & SetVoVName(Report, ALink.SourceTable) & "_" & ALink.SourceField & "]"
                                            Dim DField As String = "[" & SetVoVName(Report, ALink.DestinationTable) & "_" & ALink.DestinationField & "]"
                                            QueryText = QueryText & " " & ALink.Operand & " " & SourceT.VoVName & "." & SField & " = " & DestinationT.VoVName & "." & DField
                                        Next
                                    End If
                                End If
                            End If
                        Else
                            QueryText = QueryText & " " & Link.Operand & " " & SourceT.VoVName & "." & SourceField & " = " & DestinationT.VoVName & "." & DestinationField
                            MoveCols.Add(Link.DestinationTable)
                            If AdditionalLinks.Count > 0 Then
                                For Each ALink In AdditionalLinks
                                    Dim SField As String = "[" & SetVoVName(Report, ALink.SourceTable) & "_" & ALink.SourceField & "]"
                                    Dim DField As String = "[" & SetVoVName(Report, ALink.DestinationTable) & "_" & ALink.DestinationField & "]"
                                    QueryText = QueryText & " " & ALink.Operand & " " & SourceT.VoVName & "." & SField & " = " & DestinationT.VoVName & "." & DField
                                Next
                            End If
                        End If
                    ' Same shape as the Equal case, with RIGHT JOIN as the keyword.
                    Case "Right"
                        If CheckPreviousTables(PreviousSourceTable, PreviousDestinationTable, SourceT.VoVName, DestinationT.VoVName) = False Then
                            PreviousSourceTable = SourceT.VoVName
                            PreviousDestinationTable = DestinationT.VoVName
                            If FirstRun = True Then
                                FirstRun = False
                                QueryText = QueryText & SourceT.VoVName & " RIGHT JOIN " & DestinationT.VoVName & " ON " & SourceT.VoVName & "." & SourceField & " = " & DestinationT.VoVName & "." & DestinationField
                                MoveCols.Add(Link.DestinationTable)
                                If AdditionalLinks.Count > 0 Then
                                    For Each ALink In AdditionalLinks
                                        Dim SField As String = "[" & SetVoVName(Report, ALink.SourceTable) & "_" & ALink.SourceField & "]"
                                        Dim DField As String = "[" & SetVoVName(Report, ALink.DestinationTable) & "_" & ALink.DestinationField & "]"
                                        QueryText = QueryText & " " & ALink.Operand & " " & SourceT.VoVName & "." & SField & " = " & DestinationT.VoVName & "." & DField
                                    Next
                                End If
                            Else
                                If MoveCols.Contains(Link.DestinationTable) = False Then
                                    QueryText = QueryText & " RIGHT JOIN " & DestinationT.VoVName & " ON " & SourceT.VoVName & "." & SourceField & " = " & DestinationT.VoVName & "." & DestinationField
                                    MoveCols.Add(Link.DestinationTable)
                                    If AdditionalLinks.Count > 0 Then
                                        For Each ALink In AdditionalLinks
                                            Dim SField As String = "[" & SetVoVName(Report, ALink.SourceTable) & "_" & ALink.SourceField & "]"
                                            Dim DField As String = "[" & SetVoVName(Report, ALink.DestinationTable) & "_" & ALink.DestinationField & "]"
                                            QueryText = QueryText & " " & ALink.Operand & " " & SourceT.VoVName & "." & SField & " = " & DestinationT.VoVName & "." & DField
                                        Next
                                    End If
                                End If
                            End If
                        Else
                            QueryText = QueryText & " " & Link.Operand & " " & SourceT.VoVName & "." & SourceField & " = " & DestinationT.VoVName & "." & DestinationField
                            MoveCols.Add(Link.DestinationTable)
                            If AdditionalLinks.Count > 0 Then
                                For Each ALink In AdditionalLinks
                                    Dim SField As String = "[" & SetVoVName(Report, ALink.SourceTable) & "_" & ALink.SourceField & "]"
                                    Dim DField As String = "[" & SetVoVName(Report, ALink.DestinationTable) & "_" & ALink.DestinationField & "]"
                                    QueryText = QueryText & " " & ALink.Operand & " " & SourceT.VoVName & "." & SField & " = " & DestinationT.VoVName & "." & DField
                                Next
                            End If
                        End If
                    ' Same shape as the Equal case, with FULL JOIN as the keyword.
                    Case "Full"
                        If CheckPreviousTables(PreviousSourceTable, PreviousDestinationTable, SourceT.VoVName, DestinationT.VoVName) = False Then
                            PreviousSourceTable = SourceT.VoVName
                            PreviousDestinationTable = DestinationT.VoVName
                            If FirstRun = True Then
                                FirstRun = False
                                QueryText = QueryText & SourceT.VoVName & " FULL JOIN " & DestinationT.VoVName & " ON " & SourceT.VoVName & "." & SourceField & " = " & DestinationT.VoVName & "." & DestinationField
                                MoveCols.Add(Link.DestinationTable)
                                If AdditionalLinks.Count > 0 Then
                                    For Each ALink In AdditionalLinks
                                        Dim SField As String = "[" & SetVoVName(Report, ALink.SourceTable) & "_" & ALink.SourceField & "]"
                                        Dim DField As String = "[" & SetVoVName(Report, ALink.DestinationTable) & "_" & ALink.DestinationField & "]"
                                        QueryText = QueryText & " " & ALink.Operand & " " & SourceT.VoVName & "." & SField & " = " & DestinationT.VoVName & "." & DField
                                    Next
                                End If
                            Else
                                If MoveCols.Contains(Link.DestinationTable) = False Then
                                    QueryText = QueryText & " FULL JOIN " & DestinationT.VoVName & " ON " & SourceT.VoVName & "." & SourceField & " = " & DestinationT.VoVName & "." & DestinationField
                                    MoveCols.Add(Link.DestinationTable)
                                    If AdditionalLinks.Count > 0 Then
                                        For Each ALink In AdditionalLinks
                                            Dim SField As String = "[" & SetVoVName(Report, ALink.SourceTable) & "_" & ALink.SourceField & "]"
                                            Dim DField As String = "[" & SetVoVName(Report, ALink.DestinationTable) & "_" & ALink.DestinationField & "]"
                                            QueryText = QueryText & " " & ALink.Operand & " " & SourceT.VoVName & "." & SField & " = " & DestinationT.VoVName & "." & DField
                                        Next
                                    End If
                                End If
                            End If
                        Else
                            QueryText = QueryText & " " & Link.Operand & " " & SourceT.VoVName & "." & SourceField & " = " & DestinationT.VoVName & "." & DestinationField
                            MoveCols.Add(Link.DestinationTable)
                            If AdditionalLinks.Count > 0 Then
                                For Each ALink In AdditionalLinks
                                    Dim SField As String = "[" & SetVoVName(Report, ALink.SourceTable) & "_" & ALink.SourceField & "]"
                                    Dim DField As String = "[" & SetVoVName(Report, ALink.DestinationTable) & "_" & ALink.DestinationField & "]"
                                    QueryText = QueryText & " " & ALink.Operand & " " & SourceT.VoVName & "." & SField & " = " & DestinationT.VoVName & "." & DField
                                Next
                            End If
                        End If
                    ' Implicit links skip the FirstRun, repeat and MoveCols logic: each one
                    ' appends "condition Operand ", and MoveText remembers the last operand so its
                    ' trailing copy can be cut off after the loop.
                    Case "Implicit"
                        QueryText = QueryText & SourceT.VoVName & "." & SourceField & " = " & DestinationT.VoVName & "." & DestinationField & " " & Link.Operand & " "
                        MoveText = " " & Link.Operand & " "

                End Select
            Next
        Next

        ' Removes one trailing operand. For example, "[#a].[x] = [#b].[y] AND " with MoveText "
        ' AND " becomes "[#a].[x] = [#b].[y]".
        If QueryText.EndsWith(MoveText) = True Then
            QueryText = QueryText.Substring(0, QueryText.Length - MoveText.Length)
        End If

        ' An empty string comes back when no link joins tables on different connections.
        Return QueryText
    End Function

    ''' <summary>
    ''' Name and alias each pass through IdentifierLookupName and then IdentifierQueryName. A
    ''' missing table gives an empty string, and the alias is left out when its processed form is
    ''' blank.
    ''' </summary>
    Private Function BuildLinkTableReference(table As VDMTable, aliasName As String) As String
        If table Is Nothing Then
            Return ""
        End If
        Dim TableReference As String = GlobalVars.IdentifierQueryName(GlobalVars.IdentifierLookupName(table.TableName))
        Dim AliasReference As String = GlobalVars.IdentifierQueryName(GlobalVars.IdentifierLookupName(aliasName))
        If String.IsNullOrWhiteSpace(AliasReference) Then
            Return TableReference
        Else
            Return TableReference & " " & AliasReference
        End If
    End Function

    ''' <summary>
    ''' Gives the qualified form alias.field, with each part processed the same way as in
    ''' BuildLinkTableReference.
    ''' </summary>
    Private Function BuildLinkFieldReference(tableAlias As String, fieldName As String) As String
        Return GlobalVars.IdentifierQueryName(GlobalVars.IdentifierLookupName(tableAlias)) & "." & GlobalVars.IdentifierQueryName(GlobalVars.IdentifierLookupName(fieldName))
    End Function

    ''' <summary>
    ''' Equality condition between two qualified fields, in the order source = destination.
    ''' </summary>
    Private Function BuildLinkCondition(sourceTableAlias As String, sourceField As String, destinationTableAlias As String, destinationField As String) As String
        Return BuildLinkFieldReference(sourceTableAlias, sourceField) & " = " & BuildLinkFieldReference(destinationTableAlias, destinationField)
    End Function
End Module
