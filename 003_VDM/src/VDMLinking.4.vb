' Loads the tables of a report view into the linking form and turns the view's table links into
' join text. CreateReportTables hands off to CreateReportTablesCrystal. That method fills each
' table's fields, either from a command-table definition file or through GetTableFields, then asks
' VDMMain to draw the table, all between paired bulk-load begin and end calls.
' CreateMultiDBLinkStatement walks every source table's links, grouped by OrderTableLinks, and
' writes join text only for links whose two tables sit on different connections. Option Compare
' Text makes every = and <> on strings here, including names, aliases and connections,
' case-insensitive.
Option Compare Text

Imports System.Threading
Imports System.Net.Mail
Imports System.IO
Imports System.Xml.Serialization
Imports System.Threading.CancellationToken

''' <summary>
''' Partial containing all table and link generation functionality for VDMLinking
''' </summary>
Partial Module VDMLinking

    ''' <summary>
    ''' True only when the table exists and already holds at least one field. AndAlso stops at the
    ''' first Nothing, so a Nothing table or a Nothing Fields list gives False instead of throwing.
    ''' CreateReportTablesCrystal uses this to skip GetTableFields for tables whose fields were
    ''' loaded earlier, so an empty Fields list is reloaded just like a missing one.
    ''' </summary>
    Private Function TableFieldsAlreadyLoaded(table As VDMTable) As Boolean
        Return table IsNot Nothing AndAlso table.Fields IsNot Nothing AndAlso table.Fields.Count > 0
    End Function

    ''' <summary>
    ''' Public entry point for loading a report's tables. Because it is an Async Sub, the caller
    ''' regains control at the Await and has no task to wait on. Completion can only be seen through
    ''' side effects such as VDMReportTablesCreated. RepopList and Tables are passed through
    ''' unchanged.
    ''' </summary>
    Public Async Sub CreateReportTables(Report As ViewInfo, RepopList As Boolean, Tables As Boolean)
        ' With CloudSourceEnabled the load runs synchronously on the calling thread. Otherwise it
        ' is queued through Task.Run and marshalled back to the form's thread.
        If VDMSettings.CloudSourceEnabled Then
            ' In this branch the whole load finishes before CreateReportTables returns, on
            ' whatever thread called it.
            CreateReportTablesCrystal(Report, RepopList, Tables)
        Else
            With VDMMain
                ' Control.Invoke is synchronous, so the pool thread started by Task.Run blocks
                ' until CreateReportTablesCrystal has finished on the thread that owns VDMMain.
                ' The form's controls are therefore changed from their own thread.
                Await System.Threading.Tasks.Task.Run(Sub() .Invoke(New Action(Sub() CreateReportTablesCrystal(Report, RepopList, Tables))))
            End With
        End If
    End Sub
    ''' <summary>
    ''' Does the actual table load. Tables decides whether the connections of the report's tables
    ''' are first gathered into AppConnections.LoadingConnectionTables. Each table then gets its
    ''' fields and a control, and RepopList is handed on to VDMMain.CreateTable and
    ''' EndLinkingTableBulkLoad.
    ''' </summary>
    Public Sub CreateReportTablesCrystal(Report As ViewInfo, RepopList As Boolean, Tables As Boolean)
        ' InThread stays True for the whole load and is reset in the Finally block, so it is
        ' cleared even when a table fails to load.
        AppConnections.InThread = True

        ' Begin is called before the Try and its matching EndLinkingTableBulkLoad sits in the
        ' Finally, so a begun bulk load is ended even after an exception.
        VDMMain.BeginLinkingTableBulkLoad()
        Try
            ' Old table controls, the panel counter and the filter-field list are reset first, so
            ' a reload does not add to what an earlier load left behind.
            VDMMain.ClearLinkingTableControls()
            GraphicalLinkPanelCount = 0
            VDMMain.cmbFilterFields.Items.Clear()
            ' Pre-pass that records each connection the report's tables use. A table with an empty
            ' connection name counts under the currently selected connection, the same fallback
            ' the main loop uses. The Contains check keeps the same schema object from being
            ' listed twice.
            If Tables Then
                For i As Integer = 0 To Report.ReportTables.Count - 1
                    Dim ActiveConnection As ConnectionSchema
                    If Report.ReportTables(i).Connection <> "" Then
                        ActiveConnection = AppConnections.ReturnConnection(Report.ReportTables(i).Connection)
                    Else
                        ActiveConnection = AppConnections.ReturnConnection(AppConnections.SelectedConnection)
                    End If
                    If Not AppConnections.LoadingConnectionTables.Contains(ActiveConnection) Then AppConnections.LoadingConnectionTables.Add(ActiveConnection)
                Next
            End If

            Dim IsInUse As Boolean = False
            'Loop Through Tables In Report
            For i As Integer = 0 To Report.ReportTables.Count - 1
                Dim ActiveConnection As ConnectionSchema
                'Check The Connection of the table.
                If Report.ReportTables(i).Connection <> "" Then
                    ActiveConnection = AppConnections.ReturnConnection(Report.ReportTables(i).Connection)
                    'Check If Connection Is In Use
                    If Not IsInUse Then
                        If Report.ReportTables(i).CommandTable Then
                            ' The definition file path is built by plain concatenation, so
                            ' CommandTablesDirectory must end with a path separator. For example,
                            ' table "@CommandTable.Orders" with connection "Sales" reads
                            ' "<CommandTablesDirectory>Command Tables\Sales\Orders.vdmct". If the
                            ' file is missing, the table's Fields and CommandTables are left as
                            ' they were.
                            If Report.ReportTables(i).Connection <> "" AndAlso File.Exists(VDMSettings.CommandTablesDirectory & "Command Tables\" & Report.ReportTables(i).Connection & "\" & Report.ReportTables(i).TableName.Replace("@CommandTable.", "") & ".vdmct") Then
                                ' The definition file is parsed by CTable.ReadCommandTable. Its
                                ' Name is then set to the table name without the "@CommandTable."
                                ' prefix, so "@CommandTable.Orders" becomes "Orders".
                                Dim Cmt As New CTable
                                Cmt.ReadCommandTable(VDMSettings.CommandTablesDirectory & "Command Tables\" & Report.ReportTables(i).Connection & "\" & Report.ReportTables(i).TableName.Replace("@CommandTable.", "") & ".vdmct")
                                Cmt.Name = Report.ReportTables(i).TableName.Replace("@CommandTable.", "")
                                ' Fields is replaced rather than appended to. Any fields the table
                                ' held before are dropped, and the list ends up with one VDMField
                                ' per CValues entry, in file order.
                                Report.ReportTables(i).Fields = New List(Of VDMField)

                                For i2 As Integer = 0 To Cmt.CValues.Count - 1
                                    Dim NewField As New VDMField
                                    NewField.FieldName = Cmt.CValues(i2).Name
                                    ' DataTypeIndex takes whatever
                                    ' SmartFilteringProcessing.ReturnImageFromDatatype returns for
                                    ' the column's DataType; nothing here interprets the value.
                                    NewField.DataTypeIndex = SmartFilteringProcessing.ReturnImageFromDatatype(Cmt.CValues(i2).DataType)
                                    Report.ReportTables(i).Fields.Add(NewField)
                                Next
                                ' Keeps Report.CommandTables to one entry for this table. The
                                ' first entry whose Name equals the table's full TableName
                                ' (case-insensitively) is overwritten with the freshly read
                                ' CTable, and Exit For stops after that single replacement. If no
                                ' entry matches, the CTable is appended.
                                Dim Replaced As Boolean = False
                                For i2 As Integer = 0 To Report.CommandTables.Count - 1
                                    If Report.CommandTables(i2).Name = Report.ReportTables(i).TableName Then
                                        Report.CommandTables(i2) = Cmt
                                        Replaced = True
                                        Exit For
                                    End If
                                Next
                                If Replaced = False Then
                                    Report.CommandTables.Add(Cmt)
                                End If
                            End If
                        Else
                            ' Regular tables only query their fields when none are loaded yet, so
                            ' a repeated call does not hit the connection again for tables already
                            ' filled. GetTableFields receives the report together with the table's
                            ' name, alias, prefix and own connection name.
                            If Not TableFieldsAlreadyLoaded(Report.ReportTables(i)) Then
                                GetTableFields(Report, Report.ReportTables(i).TableName, Report.ReportTables(i).TableAlias, Report.ReportTables(i).TablePrefix, Report.ReportTables(i).Connection)
                            End If
                        End If
                    Else
                        WriteLog(ProcessID, RunInfo.View.ViewName, "The connection: " & ActiveConnection.ConnectionName & " is in use. Adding table has been canceled.", False, "", "Warning", 19640, ActiveConnection)
                    End If
                Else
                    ' Fallback branch for tables without a connection name.
                    ' AppConnections.SelectedConnection stands in both as the folder under Command
                    ' Tables and as the connection passed to GetTableFields.
                    ActiveConnection = AppConnections.ReturnConnection(AppConnections.SelectedConnection)
                    If Not IsInUse Then
                        If Report.ReportTables(i).CommandTable Then
                            ' Same path shape as the branch above, but the folder is the selected
                            ' connection, e.g. "<CommandTablesDirectory>Command
                            ' Tables\<SelectedConnection>\Orders.vdmct".
                            If File.Exists(VDMSettings.CommandTablesDirectory & "Command Tables\" & AppConnections.SelectedConnection & "\" & Report.ReportTables(i).TableName.Replace("@CommandTable.", "") & ".vdmct") Then
                                Dim Cmt As New CTable
                                Cmt.ReadCommandTable(VDMSettings.CommandTablesDirectory & "Command Tables\" & AppConnections.SelectedConnection & "\" & Report.ReportTables(i).TableName.Replace("@CommandTable.", "") & ".vdmct")
                                Cmt.Name = Report.ReportTables(i).TableName.Replace("@CommandTable.", "")
                                Report.ReportTables(i).Fields = New List(Of VDMField)

                                For i2 As Integer = 0 To Cmt.CValues.Count - 1
                                    Dim NewField As New VDMField
                                    NewField.FieldName = Cmt.CValues(i2).Name
                                    NewField.DataTypeIndex = SmartFilteringProcessing.ReturnImageFromDatatype(Cmt.CValues(i2).DataType)
                                    Report.ReportTables(i).Fields.Add(NewField)
                                Next
                                Dim Replaced As Boolean = False
                                For i2 As Integer = 0 To Report.CommandTables.Count - 1
                                    If Report.CommandTables(i2).Name = Report.ReportTables(i).TableName Then
                                        Report.CommandTables(i2) = Cmt
                                        Replaced = True
                                        Exit For
                                    End If
                                Next
                                If Replaced = False Then
                                    Report.CommandTables.Add(Cmt)
                                End If
                            End If
                        Else
                            If Not TableFieldsAlreadyLoaded(Report.ReportTables(i)) Then
                                GetTableFields(Report, Report.ReportTables(i).TableName, Report.ReportTables(i).TableAlias, Report.ReportTables(i).TablePrefix, AppConnections.SelectedConnection)
                            End If
                        End If
                    Else
                        WriteLog(ProcessID, RunInfo.View.ViewName, "The connection: " & ActiveConnection.ConnectionName & " is in use. Adding table has been canceled.", False, "", "Warning", 19641, ActiveConnection)
                    End If
                End If

                If Not IsInUse Then
                    ' Every table gets a control by its alias, even when its fields could not be
                    ' loaded, for example when the .vdmct file is absent. In that case the table
                    ' keeps whatever Fields it had before.
                    VDMMain.CreateTable(Report, Report.ReportTables(i).TableAlias, RepopList)
                End If
            Next
            ' Set only after the loop finishes. An exception leaves the flag as it was, while the
            ' Finally block still runs.
            VDMReportTablesCreated = True
        Finally
            ' The loading-connection list lives only for the duration of one load and is emptied
            ' here whatever the outcome.
            AppConnections.LoadingConnectionTables.Clear()
            ' Closes the bulk load opened before the Try, passing on the report and RepopList.
            VDMMain.EndLinkingTableBulkLoad(Report, RepopList)
            AppConnections.InThread = False
        End Try
    End Sub

    ''' <summary>
    ''' Linear search in which TableName is matched against each table's TableAlias. Returns the
    ''' first table whose alias equals the argument case-insensitively, or Nothing when none does.
    ''' If two tables share an alias, the later one is never returned.
    ''' </summary>
    Private Function ReturnVDMTableByAlias(Report As ViewInfo, TableName As String) As VDMTable
        For i As Integer = 0 To Report.ReportTables.Count - 1
            If Report.ReportTables(i).TableAlias = TableName Then
                Return Report.ReportTables(i)
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' True when both the source and destination names equal the ones recorded for the previous
    ''' link. Both comparisons are always evaluated (And, not AndAlso) and are case-insensitive.
    ''' CreateMultiDBLinkStatement passes VoV names, which are bracketed connection names. Two links
    ''' therefore count as the same pair whenever their tables' connections match, even if the
    ''' tables differ.
    ''' </summary>
    Private Function CheckPreviousTables(PreviousSourceTable As String, PreviousDestinationTable As String, SourceTable As String, DestinationTable As String) As Boolean
        If PreviousSourceTable = SourceTable And PreviousDestinationTable = DestinationTable Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' A link counts as already added when an entry has the same source table, destination table,
    ''' source field and destination field. Type and Operand are not compared, so two links
    ''' differing only there are treated as duplicates and the later one is not added. An empty
    ''' OrderedLinks gives False.
    ''' </summary>
    Private Function CheckIfLinkAlreadyAdded(OrderedLinks As List(Of VDMTableLink), Link As VDMTableLink) As Boolean
        For i As Integer = 0 To OrderedLinks.Count - 1
            If Link.SourceTable = OrderedLinks(i).SourceTable And Link.DestinationTable = OrderedLinks(i).DestinationTable And Link.SourceField = OrderedLinks(i).SourceField And Link.DestinationField = OrderedLinks(i).DestinationField Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Groups the table's links so that links between the same source and destination are adjacent.
    ''' For each link in turn it appends that link, then every link with the same table pair,
    ''' skipping duplicates. Example: links O→C on CustID, O→P on ProdID and O→C on Region come out
    ''' as O→C CustID, O→C Region, O→P ProdID. OrderedLinks is filled in place, because a List is a
    ''' reference type, and is also returned.
    ''' </summary>
    Private Function OrderTableLinks(ByVal OrderedLinks As List(Of VDMTableLink), Table As VDMTable) As List(Of VDMTableLink)
        For i As Integer = 0 To Table.Links.Count - 1
            If Not CheckIfLinkAlreadyAdded(OrderedLinks, Table.Links(i)) Then OrderedLinks.Add(Table.Links(i))
            ' The inner scan compares only SourceTable and DestinationTable, so every field
            ' pairing between the same two tables is pulled in right after the first one.
            For i2 As Integer = 0 To Table.Links.Count - 1
                If Table.Links(i).SourceTable = Table.Links(i2).SourceTable And Table.Links(i).DestinationTable = Table.Links(i2).DestinationTable Then
                    If Not CheckIfLinkAlreadyAdded(OrderedLinks, Table.Links(i2)) Then OrderedLinks.Add(Table.Links(i2))
                End If
            Next
        Next
        Return OrderedLinks
    End Function

    ''' <summary>
    ''' Collects every link of the other source tables in RunInfo.View whose DestinationTable equals
    ''' this link's. Tables are skipped when their TableName equals CurrentTable's. Returns an empty
    ''' list when nothing matches.
    ''' </summary>
    Private Function GetAdditionalDestinationTableLinks(Link As VDMTableLink, CurrentTable As VDMTable) As List(Of VDMTableLink)
        Dim Links As New List(Of VDMTableLink)
        For i As Integer = 0 To RunInfo.View.VDMSourceTables.Count - 1
            If CurrentTable.TableName <> RunInfo.View.VDMSourceTables(i).TableName Then
                For i2 As Integer = 0 To RunInfo.View.VDMSourceTables(i).Links.Count - 1
                    If RunInfo.View.VDMSourceTables(i).Links(i2).DestinationTable = Link.DestinationTable Then
                        Links.Add(RunInfo.View.VDMSourceTables(i).Links(i2))
                    End If
                Next
            End If
        Next
        Return Links
    End Function

    ''' <summary>
    ''' Same search as GetAdditionalDestinationTableLinks, but over the given report instead of
    ''' RunInfo.View. CreateMultiDBLinkStatement uses it to find the extra links that point at a
    ''' destination it is writing, so their conditions can follow that link's condition.
    ''' </summary>
    Private Function GetAdditionalDestinationVoVTableLinks(Link As VDMTableLink, CurrentTable As VDMTable, CurrentReport As ViewInfo) As List(Of VDMTableLink)
        Dim Links As New List(Of VDMTableLink)
        For i As Integer = 0 To CurrentReport.VDMSourceTables.Count - 1
            If CurrentTable.TableName <> CurrentReport.VDMSourceTables(i).TableName Then
                For i2 As Integer = 0 To CurrentReport.VDMSourceTables(i).Links.Count - 1
                    If CurrentReport.VDMSourceTables(i).Links(i2).DestinationTable = Link.DestinationTable Then
                        Links.Add(CurrentReport.VDMSourceTables(i).Links(i2))
                    End If
                Next
            End If
        Next
        Return Links
    End Function

    ''' <summary>
    ''' Builds join text for links that cross connections, naming each table by its connection as
    ''' "[#Connection]". The first join opens the statement with "Src &lt;TYPE&gt; JOIN Dst ON
    ''' Src.[f] = Dst.[g]". A new pair of connections adds " &lt;TYPE&gt; JOIN Dst ON ..." unless
    ''' Dst's alias was already joined. A link for the same pair as the previous one adds "
    ''' &lt;Operand&gt; Src.[f] = Dst.[g]". Links within one connection, or of a Type not listed,
    ''' add nothing.
    ''' </summary>
    Public Function CreateMultiDBLinkStatement() As String
        Dim CurrentReport As ViewInfo = RunInfo.ReturnView
        ' FirstJoin marks whether the opening "X JOIN Y" has been written. V2RemovedTables holds
        ' destination aliases already joined, across all source tables. Opp keeps the operand the
        ' last Implicit link appended, so it can be trimmed at the end.
        Dim FirstJoin As Boolean = True, V2RemovedTables As New List(Of String), LinkStatement As String = "", Opp As String = ""
        For Each Table In CurrentReport.VDMSourceTables
            ' The previous-pair memory is reset for each source table, so continuation only
            ' applies between consecutive links of one table.
            Dim PreviousSourceTable As String = "", PreviousDestinationTable As String = ""
            Dim OrderedLinks As New List(Of VDMTableLink)
            ' OrderTableLinks places links with the same table pair next to each other. That is
            ' what lets the continuation branch fire for the second and later links of a pair.
            OrderedLinks = OrderTableLinks(OrderedLinks, Table)
            For Each Link In OrderedLinks
                ' Holds the links of other source tables that point at this link's destination.
                ' Whenever this link writes a join or a condition, their conditions are appended
                ' after it.
                Dim DestinationTableTableLinks As List(Of VDMTableLink) = GetAdditionalDestinationVoVTableLinks(Link, Table, CurrentReport)
                Dim SourceTable As VDMTable = ReturnVDMTableByAlias(CurrentReport, Link.SourceTable)
                ' VoVName is written onto the report's own VDMTable objects, so the change stays
                ' on them after this function returns. A table on connection Sales, for example,
                ' gets "[#Sales]".
                SourceTable.VoVName = "[#" & SourceTable.Connection & "]"
                Dim DestinationTable As VDMTable = ReturnVDMTableByAlias(CurrentReport, Link.DestinationTable)
                DestinationTable.VoVName = "[#" & DestinationTable.Connection & "]"
                Dim StandardSourceTableName As String = "[" & Link.SourceField & "]"
                Dim StandardDestinationTableName As String = "[" & Link.DestinationField & "]"
                ' Same-connection links are skipped entirely; only links whose tables come from
                ' two different connections are written.
                If SourceTable.Connection <> DestinationTable.Connection Then
                    Select Case Link.Type
                        Case "Equal"
                            ' Example with Operand "AND". The first Equal link Orders.CustID
                            ' (Sales) → Customers.ID (CRM) writes "[#Sales] INNER JOIN [#CRM] ON
                            ' [#Sales].[CustID] = [#CRM].[ID]". The next link of that pair, Region
                            ' → Region, fails this test and falls to the Else, adding " AND
                            ' [#Sales].[Region] = [#CRM].[Region]".
                            If Not CheckPreviousTables(PreviousSourceTable, PreviousDestinationTable, SourceTable.VoVName, DestinationTable.VoVName) Then
                                PreviousSourceTable = SourceTable.VoVName
                                PreviousDestinationTable = DestinationTable.VoVName
                                If FirstJoin = True Then
                                    FirstJoin = False
                                    LinkStatement = "" & LinkStatement & SourceTable.VoVName & " INNER JOIN " & DestinationTable.VoVName & " ON " & SourceTable.VoVName & "." & StandardSourceTableName & " = " & DestinationTable.VoVName & "." & StandardDestinationTableName
                                    V2RemovedTables.Add(Link.DestinationTable)
                                    If DestinationTableTableLinks.Count > 0 Then
                                        For Each VoVLink In DestinationTableTableLinks
                                            ' Extra conditions name fields as "[<SetVoVName
                                            ' result>_<field>]" on both sides and are joined with
                                            ' the extra link's own Operand. They are qualified
                                            ' with this join's source and destination VoV names
                                            ' rather than the extra link's own tables.
                                            Dim VoVSourceFieldName As String = "[" & SetVoVName(CurrentReport, VoVLink.SourceTable) & "_" & VoVLink.SourceField & "]"
                                            Dim VoVDestinationFieldName As String = "[" & SetVoVName(CurrentReport, VoVLink.DestinationTable) & "_" & VoVLink.DestinationField & "]"
                                            LinkStatement = "" & LinkStatement & " " & VoVLink.Operand & " " & SourceTable.VoVName & "." & VoVSourceFieldName & " = " & DestinationTable.VoVName & "." & VoVDestinationFieldName
                                        Next
                                    End If
                                Else
                                    ' When the destination alias was joined earlier, this link
                                    ' adds nothing at all, its extra conditions included. As a
                                    ' result each destination alias appears in at most one JOIN
                                    ' clause.
                                    If V2RemovedTables.Contains(Link.DestinationTable) = False Then
                                        LinkStatement = "" & LinkStatement & " INNER JOIN " & DestinationTable.VoVName & " ON " & SourceTable.VoVName & "." & StandardSourceTableName & " = " & DestinationTable.VoVName & "." & StandardDestinationTableName
                                        V2RemovedTables.Add(Link.DestinationTable)
                                        If DestinationTableTableLinks.Count > 0 Then
                                            For Each VoVLink In DestinationTableTableLinks
                                                Dim VoVSourceFieldName As String = "[" & SetVoVName(CurrentReport, VoVLink.SourceTable) & "_" & VoVLink.SourceField & "]"
                                                Dim VoVDestinationFieldName As String = "[" & SetVoVName(CurrentReport, VoVLink.DestinationTable) & "_" & VoVLink.DestinationField & "]"
                                                LinkStatement = "" & LinkStatement & " " & VoVLink.Operand & " " & SourceTable.VoVName & "." & VoVSourceFieldName & " = " & DestinationTable.VoVName & "." & VoVDestinationFieldName
                                            Next
                                        End If
                                    End If
                                End If
                            Else
                                ' Continuation of the previous pair. The link's own Operand is
                                ' placed before the condition, with no JOIN keyword and no check
                                ' against V2RemovedTables.
                                LinkStatement = "" & LinkStatement & " " & Link.Operand & " " & SourceTable.VoVName & "." & StandardSourceTableName & " = " & DestinationTable.VoVName & "." & StandardDestinationTableName
                                V2RemovedTables.Add(Link.DestinationTable)
                                If DestinationTableTableLinks.Count > 0 Then
                                    For Each VoVLink In DestinationTableTableLinks
                                        Dim VoVSourceFieldName As String = "[" & SetVoVName(CurrentReport, VoVLink.SourceTable) & "_" & VoVLink.SourceField & "]"
                                        Dim VoVDestinationFieldName As String = "[" & SetVoVName(CurrentReport, VoVLink.DestinationTable) & "_" & VoVLink.DestinationField & "]"
                                        LinkStatement = "" & LinkStatement & " " & VoVLink.Operand & " " & SourceTable.VoVName & "." & VoVSourceFieldName & " = " & DestinationTable.VoVName & "." & VoVDestinationFieldName
                                    Next
                                End If
                            End If
                        ' Left, Right and Full follow the Equal case step for step and differ only
                        ' in the join keyword written.
                        Case "Left"
                            If Not CheckPreviousTables(PreviousSourceTable, PreviousDestinationTable, SourceTable.VoVName, DestinationTable.VoVName) Then
                                PreviousSourceTable = SourceTable.VoVName
                                PreviousDestinationTable = DestinationTable.VoVName
                                If FirstJoin = True Then
                                    FirstJoin = False
                                    LinkStatement = "" & LinkStatement & SourceTable.VoVName & " LEFT JOIN " & DestinationTable.VoVName & " ON " & SourceTable.VoVName & "." & StandardSourceTableName & " = " & DestinationTable.VoVName & "." & StandardDestinationTableName
                                    V2RemovedTables.Add(Link.DestinationTable)
                                    If DestinationTableTableLinks.Count > 0 Then
                                        For Each VoVLink In DestinationTableTableLinks
                                            Dim VoVSourceFieldName As String = "[" & SetVoVName(CurrentReport, VoVLink.SourceTable) & "_" & VoVLink.SourceField & "]"
                                            Dim VoVDestinationFieldName As String = "[" & SetVoVName(CurrentReport, VoVLink.DestinationTable) & "_" & VoVLink.DestinationField & "]"
                                            LinkStatement = "" & LinkStatement & " " & VoVLink.Operand & " " & SourceTable.VoVName & "." & VoVSourceFieldName & " = " & DestinationTable.VoVName & "." & VoVDestinationFieldName
                                        Next
                                    End If
                                Else
                                    If V2RemovedTables.Contains(Link.DestinationTable) = False Then
                                        LinkStatement = "" & LinkStatement & " LEFT JOIN " & DestinationTable.VoVName & " ON " & SourceTable.VoVName & "." & StandardSourceTableName & " = " & DestinationTable.VoVName & "." & StandardDestinationTableName
                                        V2RemovedTables.Add(Link.DestinationTable)
                                        If DestinationTableTableLinks.Count > 0 Then
                                            For Each VoVLink In DestinationTableTableLinks
                                                Dim VoVSourceFieldName As String = "[" & SetVoVName(CurrentReport, VoVLink.SourceTable) & "_" & VoVLink.SourceField & "]"
                                                Dim VoVDestinationFieldName As String = "[" & SetVoVName(CurrentReport, VoVLink.DestinationTable) & "_" & VoVLink.DestinationField & "]"
                                                LinkStatement = "" & LinkStatement & " " & VoVLink.Operand & " " & SourceTable.VoVName & "." & VoVSourceFieldName & " = " & DestinationTable.VoVName & "." & VoVDestinationFieldName
                                            Next
                                        End If
                                    End If
                                End If
                            Else
                                LinkStatement = "" & LinkStatement & " " & Link.Operand & " " & SourceTable.VoVName & "." & StandardSourceTableName & " = " & DestinationTable.VoVName & "." & StandardDestinationTableName
                                V2RemovedTables.Add(Link.DestinationTable)
                                If DestinationTableTableLinks.Count > 0 Then
                                    For Each VoVLink In DestinationTableTableLinks
                                        Dim VoVSourceFieldName As String = "[" & SetVoVName(CurrentReport, VoVLink.SourceTable) & "_" & VoVLink.SourceField & "]"
                                        Dim VoVDestinationFieldName As String = "[" & SetVoVName(CurrentReport, VoVLink.DestinationTable) & "_" & VoVLink.DestinationField & "]"
                                        LinkStatement = "" & LinkStatement & " " & VoVLink.Operand & " " & SourceTable.VoVName & "." & VoVSourceFieldName & " = " & DestinationTable.VoVName & "." & VoVDestinationFieldName
                                    Next
                                End If
                            End If
                        Case "Right"
                            If Not CheckPreviousTables(PreviousSourceTable, PreviousDestinationTable, SourceTable.VoVName, DestinationTable.VoVName) Then
                                PreviousSourceTable = SourceTable.VoVName
                                PreviousDestinationTable = DestinationTable.VoVName
                                If FirstJoin = True Then
                                    FirstJoin = False
                                    LinkStatement = "" & LinkStatement & SourceTable.VoVName & " RIGHT JOIN " & DestinationTable.VoVName & " ON " & SourceTable.VoVName & "." & StandardSourceTableName & " = " & DestinationTable.VoVName & "." & StandardDestinationTableName
                                    V2RemovedTables.Add(Link.DestinationTable)
                                    If DestinationTableTableLinks.Count > 0 Then
                                        For Each VoVLink In DestinationTableTableLinks
                                            Dim VoVSourceFieldName As String = "[" & SetVoVName(CurrentReport, VoVLink.SourceTable) & "_" & VoVLink.SourceField & "]"
                                            Dim VoVDestinationFieldName As String = "[" & SetVoVName(CurrentReport, VoVLink.DestinationTable) & "_" & VoVLink.DestinationField & "]"
                                            LinkStatement = "" & LinkStatement & " " & VoVLink.Operand & " " & SourceTable.VoVName & "." & VoVSourceFieldName & " = " & DestinationTable.VoVName & "." & VoVDestinationFieldName
                                        Next
                                    End If
                                Else
                                    If V2RemovedTables.Contains(Link.DestinationTable) = False Then
                                        LinkStatement = "" & LinkStatement & " RIGHT JOIN " & DestinationTable.VoVName & " ON " & SourceTable.VoVName & "." & StandardSourceTableName & " = " & DestinationTable.VoVName & "." & StandardDestinationTableName
                                        V2RemovedTables.Add(Link.DestinationTable)
                                        If DestinationTableTableLinks.Count > 0 Then
                                            For Each VoVLink In DestinationTableTableLinks
                                                Dim VoVSourceFieldName As String = "[" & SetVoVName(CurrentReport, VoVLink.SourceTable) & "_" & VoVLink.SourceField & "]"
                                                Dim VoVDestinationFieldName As String = "[" & SetVoVName(CurrentReport, VoVLink.DestinationTable) & "_" & VoVLink.DestinationField & "]"
                                                LinkStatement = "" & LinkStatement & " " & VoVLink.Operand & " " & SourceTable.VoVName & "." & VoVSourceFieldName & " = " & DestinationTable.VoVName & "." & VoVDestinationFieldName
                                            Next
                                        End If
                                    End If
                                End If
                            Else
                                LinkStatement = "" & LinkStatement & " " & Link.Operand & " " & SourceTable.VoVName & "." & StandardSourceTableName & " = " & DestinationTable.VoVName & "." & StandardDestinationTableName
                                V2RemovedTables.Add(Link.DestinationTable)
                                If DestinationTableTableLinks.Count > 0 Then
                                    For Each VoVLink In DestinationTableTableLinks
                                        Dim VoVSourceFieldName As String = "[" & SetVoVName(CurrentReport, VoVLink.SourceTable) & "_" & VoVLink.SourceField & "]"
                                        Dim VoVDestinationFieldName As String = "[" & SetVoVName(CurrentReport, VoVLink.DestinationTable) & "_" & VoVLink.DestinationField & "]"
                                        LinkStatement = "" & LinkStatement & " " & VoVLink.Operand & " " & SourceTable.VoVName & "." & VoVSourceFieldName & " = " & DestinationTable.VoVName & "." & VoVDestinationFieldName
                                    Next
                                End If
                            End If
                        Case "Full"
                            If Not CheckPreviousTables(PreviousSourceTable, PreviousDestinationTable, SourceTable.VoVName, DestinationTable.VoVName) Then
                                PreviousSourceTable = SourceTable.VoVName
                                PreviousDestinationTable = DestinationTable.VoVName
                                If FirstJoin = True Then
                                    FirstJoin = False
                                    LinkStatement = "" & LinkStatement & SourceTable.VoVName & " FULL JOIN " & DestinationTable.VoVName & " ON " & SourceTable.VoVName & "." & StandardSourceTableName & " = " & DestinationTable.VoVName & "." & StandardDestinationTableName
                                    V2RemovedTables.Add(Link.DestinationTable)
                                    If DestinationTableTableLinks.Count > 0 Then
                                        For Each VoVLink In DestinationTableTableLinks
                                            Dim VoVSourceFieldName As String = "[" & SetVoVName(CurrentReport, VoVLink.SourceTable) & "_" & VoVLink.SourceField & "]"
                                            Dim VoVDestinationFieldName As String = "[" & SetVoVName(CurrentReport, VoVLink.DestinationTable) & "_" & VoVLink.DestinationField & "]"
                                            LinkStatement = "" & LinkStatement & " " & VoVLink.Operand & " " & SourceTable.VoVName & "." & VoVSourceFieldName & " = " & DestinationTable.VoVName & "." & VoVDestinationFieldName
                                        Next
                                    End If
                                Else
                                    If V2RemovedTables.Contains(Link.DestinationTable) = False Then
                                        LinkStatement = "" & LinkStatement & " FULL JOIN " & DestinationTable.VoVName & " ON " & SourceTable.VoVName & "." & StandardSourceTableName & " = " & DestinationTable.VoVName & "." & StandardDestinationTableName
                                        V2RemovedTables.Add(Link.DestinationTable)
                                        If DestinationTableTableLinks.Count > 0 Then
                                            For Each VoVLink In DestinationTableTableLinks
                                                Dim VoVSourceFieldName As String = "[" & SetVoVName(CurrentReport, VoVLink.SourceTable) & "_" & VoVLink.SourceField & "]"
                                                Dim VoVDestinationFieldName As String = "[" & SetVoVName(CurrentReport, VoVLink.DestinationTable) & "_" & VoVLink.DestinationField & "]"
                                                LinkStatement = "" & LinkStatement & " " & VoVLink.Operand & " " & SourceTable.VoVName & "." & VoVSourceFieldName & " = " & DestinationTable.VoVName & "." & VoVDestinationFieldName
                                            Next
                                        End If
                                    End If
                                End If
                            Else
                                LinkStatement = "" & LinkStatement & " " & Link.Operand & " " & SourceTable.VoVName & "." & StandardSourceTableName & " = " & DestinationTable.VoVName & "." & StandardDestinationTableName
                                V2RemovedTables.Add(Link.DestinationTable)
                                If DestinationTableTableLinks.Count > 0 Then
                                    For Each VoVLink In DestinationTableTableLinks
                                        Dim VoVSourceFieldName As String = "[" & SetVoVName(CurrentReport, VoVLink.SourceTable) & "_" & VoVLink.SourceField & "]"
                                        Dim VoVDestinationFieldName As String = "[" & SetVoVName(CurrentReport, VoVLink.DestinationTable) & "_" & VoVLink.DestinationField & "]"
                                        LinkStatement = "" & LinkStatement & " " & VoVLink.Operand & " " & SourceTable.VoVName & "." & VoVSourceFieldName & " = " & DestinationTable.VoVName & "." & VoVDestinationFieldName
                                    Next
                                End If
                            End If
                        Case "Implicit"
                            ' Implicit links write only "Src.[f] = Dst.[g] <Operand> ", with no
                            ' JOIN keyword. They leave FirstJoin, the previous pair and
                            ' V2RemovedTables untouched, and the trailing operand is left for the
                            ' trim after the loops.
                            LinkStatement = "" & LinkStatement & SourceTable.VoVName & "." & StandardSourceTableName & " = " & DestinationTable.VoVName & "." & StandardDestinationTableName & " " & Link.Operand & " "
                            Opp = " " & Link.Operand & " "
                    End Select
                End If
            Next
        Next
        ' Removes one trailing copy of the last Implicit operand, e.g. "[#A].[x] = [#B].[y] AND "
        ' becomes "[#A].[x] = [#B].[y]". If a later non-Implicit link wrote text after it, the
        ' statement no longer ends with that operand and nothing is cut.
        If LinkStatement.EndsWith(Opp) Then
            LinkStatement = LinkStatement.Substring(0, LinkStatement.Length - Opp.Length)
        End If
        Return LinkStatement
    End Function

    ''' <summary>
    ''' Returns "&lt;table&gt; &lt;alias&gt;" as a table reference, with each part passed through
    ''' IdentifierLookupName and then IdentifierQueryName. When the processed alias is empty or
    ''' whitespace, only the table part is returned. A Nothing table yields an empty string.
    ''' </summary>
    Private Function BuildLinkTableReference(table As VDMTable, aliasName As String) As String
        If table Is Nothing Then Return ""
        Dim tableReference As String = IdentifierQueryName(IdentifierLookupName(table.TableName))
        Dim aliasReference As String = IdentifierQueryName(IdentifierLookupName(aliasName))
        If String.IsNullOrWhiteSpace(aliasReference) Then Return tableReference
        Return tableReference & " " & aliasReference
    End Function

    ''' <summary>
    ''' Builds "&lt;alias&gt;.&lt;field&gt;" with both parts passed through the same
    ''' IdentifierLookupName then IdentifierQueryName chain used for table references, so field
    ''' references match the table naming.
    ''' </summary>
    Private Function BuildLinkFieldReference(tableAlias As String, fieldName As String) As String
        Return IdentifierQueryName(IdentifierLookupName(tableAlias)) & "." & IdentifierQueryName(IdentifierLookupName(fieldName))
    End Function

    ''' <summary>
    ''' Produces an equality condition between two qualified fields. Aliases O and C with fields
    ''' CustID and ID give the two field references joined by " = ". No other operator is produced.
    ''' </summary>
    Private Function BuildLinkCondition(sourceTableAlias As String, sourceField As String, destinationTableAlias As String, destinationField As String) As String
        Return BuildLinkFieldReference(sourceTableAlias, sourceField) & " = " & BuildLinkFieldReference(destinationTableAlias, destinationField)
    End Function

End Module
