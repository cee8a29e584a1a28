' Option Compare Text makes every = and <> string test in this file case-insensitive, including
' the connection-type checks and the ADOX table-name match. FRun fetches the data for the table
' node selected in the tree and shows it in the results grid. It first waits for the selected
' connection to be free, then registers the connection in LoadingSchemas while it works. It picks
' one fetch strategy from the connection's product and type: a GETDTBY restriction call, an FOBJ
' query, a JSON web request, an ADOX catalog walk or a SqlDataAdapter fill. Each strategy stores
' its table in the shared BindingTableFiltered and binds it to dvgReportResults, after which the
' details page is shown and laid out.
Option Compare Text

Imports DevExpress.XtraEditors
Imports DevExpress.XtraScheduler
Imports DevExpress.Utils.Frames
Imports System.Threading
Imports VDMCore
Imports System.Drawing.Design
Imports System.Net
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.ComponentModel.Design.ObjectSelectorEditor
Imports DevExpress.XtraPivotGrid
Imports System.Text
Imports System.Data.SqlClient
Imports DevExpress.XtraGrid.Views.Grid
Imports A = VDM.Language
Imports B = VDM.ReportTools

Namespace VDM
Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm


    Private Sub FRun()

        ' The form is reset before the wait, so it is cleared even when the run later gives up on
        ' a busy connection.
        ResetForm()

        Dim DTReturn As New DataTable
        '************************************************************************************************************************
        Dim SchemaName As String = "", TableName As String = "", ConnectionName As String = ""

        ' The selected connection is resolved once here. Most branches look it up again through
        ' ConnectionName, which differs from the selected connection only for multi-database
        ' schemas.
        Dim SelectedSchema As ConnectionSchema = SD.Schemas.Instance.ReturnConnection(SD.Schemas.Instance.SelectedConnection)

        ' LimitCount counts the waiting passes. With 30 passes of 2000 ms each, the wait lasts at
        ' most about 60 seconds before timedout is set.
        Dim LimitCount As Integer = 0
        Dim timedout As Boolean = False

        Try

            ' This loop blocks the calling thread while it waits. Trace: with the connection busy
            ' throughout, passes 0 to 29 each log an entry and sleep. On the 31st check LimitCount
            ' is 30, so the loop exits with timedout set.
            While SD.Schemas.Instance.ConnectionInUse(SelectedSchema)

                If LimitCount = 30 Then
                    timedout = True
                    Exit While
                End If

                ' Every waiting pass records an aborted/timeout entry, so a long wait leaves one
                ' entry per pass.
                CreateResult(CurrentTask, Ctl.View.ViewName, ILang.Translate(V.ExecutionAborted), False, "", ILang.Translate(V.Timeout), 90, SelectedSchema)
                LimitCount += 1
                System.Threading.Thread.Sleep(2000)

            End While

            ' On timeout the schema was never added to LoadingSchemas, so leaving here needs no
            ' removal.
            If timedout Then

                CreateResult(CurrentTask, Ctl.View.ViewName, ILang.Translate(V.Connectionisbusy), False, "", ILang.Translate(T.Error), 26562, SelectedSchema)

                Exit Sub

            End If
            ' The schema is registered before any fetch starts. Both the success path and the
            ' Catch remove it, so every path past this point takes it out again.
            SD.Schemas.Instance.LoadingSchemas.Add(SelectedSchema)


            ' The database index is used only when the schema spans several databases, to find the
            ' database node that names the connection.
            Dim DatabaseIndex As Integer = FindDatabaseIndex(SelectedTableNode, 0)

            TableName = SelectedTableNode.GetValue(0)

            If CurrentSchema.MultipleDatabase Then
                ConnectionName = FindDatabaseNode(SelectedTableNode, DatabaseIndex).GetValue(0)
            Else
                ConnectionName = SD.Schemas.Instance.SelectedConnection
            End If

            ' With PrefixSchema the table node's parent is the schema node. Otherwise SchemaName
            ' stays empty. It is later used by the web-request URL and by the file-interface
            ' branches.
            If SD.Schemas.Instance.ReturnConnection(SD.Schemas.Instance.SelectedConnection).DConnection.PrefixSchema Then

                SchemaName = SelectedTableNode.ParentNode.GetValue(0)

            End If


            ' Branch order matters here. Any non-PowerBI connection with a non-empty
            ' SelectedProduct lands in this first branch, so the next branch runs only for the Jet
            ' type with an empty product. Both branches pass a three-element restriction array
            ' with only the table name set.
            If (SD.Schemas.Instance.ReturnConnection(SD.Schemas.Instance.SelectedConnection).DConnection.SelectedProduct <> "" Or SD.Schemas.Instance.ReturnConnection(ConnectionName).DConnection.Type = A.GV(V.InterbaseMySQL)) AndAlso SD.Schemas.Instance.ReturnConnection(ConnectionName).DConnection.Type <> A.GV(V.PowerBI) Then

                DTReturn = SD.Schemas.Instance.ReturnConnection(ConnectionName).DConnection.Connection.GETDTBY(D.TABLE_NAME, {Nothing, Nothing, TableName})

                SD.Schemas.Instance.BindingTableFiltered = DTReturn


                dvgReportResults.DataSource = SD.Schemas.Instance.BindingTableFiltered

            ElseIf (SD.Schemas.Instance.ReturnConnection(SD.Schemas.Instance.SelectedConnection).DConnection.SelectedProduct <> "" Or SD.Schemas.Instance.ReturnConnection(ConnectionName).DConnection.Type = A.GV(V.InterbaseJet)) AndAlso SD.Schemas.Instance.ReturnConnection(ConnectionName).DConnection.Type <> A.GV(V.PowerBI) Then

                DTReturn = SD.Schemas.Instance.ReturnConnection(ConnectionName).DConnection.Connection.GETDTBY(D.TABLE_NAME, {Nothing, Nothing, TableName})

                SD.Schemas.Instance.BindingTableFiltered = DTReturn

                dvgReportResults.DataSource = SD.Schemas.Instance.BindingTableFiltered

            ElseIf SD.Schemas.Instance.ReturnConnection(ConnectionName).DConnection.Type = A.GV(V.Dynamics) Then

                ' FOBJ receives the credentials, the DSN and query text built around TableName.
                ' Its late-bound Result is treated as a DataSet, and only the first table is kept.
                Dim DVAX As Object = SelectedSchema.DConnection.Connection.FOBJ(SelectedSchema.DConnection.UserName, SelectedSchema.DConnection.Password, SelectedSchema.DConnection.DSN, A.GV(V.TableNameFrom) & TableName & A.GV(V.ComplexBrackets))
                Dim DSAX As DataSet = DVAX.Result

                DTReturn = DSAX.Tables(0)

                SD.Schemas.Instance.BindingTableFiltered = DTReturn

                dvgReportResults.DataSource = SD.Schemas.Instance.BindingTableFiltered

            ElseIf SD.Schemas.Instance.ReturnConnection(ConnectionName).DConnection.Type = A.GV(V.PowerBI) Then

                ' For this type the connection object is a WebClient. QueryString is replaced on
                ' every run so that parameters from an earlier run do not pile up.
                Dim WC As WebClient = SelectedSchema.DConnection.Connection

                WC.QueryString = New Specialized.NameValueCollection
                WC.QueryString.Add(D.Password, SelectedSchema.DConnection.Password)
                WC.QueryString.Add(D.UserName, SelectedSchema.DConnection.UserName)
                WC.QueryString.Add(D.DSN, SelectedSchema.DConnection.DSN)
                WC.QueryString.Add(D.METHOD_NAME, D.METHOD_NAME_PI)
                WC.QueryString.Add(D.Check, ILang.Translate(D.checkit))

                ' With PrefixSchema the schema or company name is inserted between the table name
                ' and the suffix of the requested URL.
                If SD.Schemas.Instance.ReturnConnection(SD.Schemas.Instance.SelectedConnection).DConnection.PrefixSchema Then
                    WC.QueryString.Add(D.TABLE_NAME, A.GV(V.Rooturl) & SelectedSchema.DConnection.SelectedProduct & A.GV(V.DATAURL) & TableName & A.GV(V.NAVCOMPANIES) & SchemaName & A.GV(V.COMPANIESSUFIX))
                Else
                    WC.QueryString.Add(D.TABLE_NAME, A.GV(V.Rooturl) & SelectedSchema.DConnection.SelectedProduct & A.GV(V.DATAURL) & TableName & A.GV(V.COMPANIESSUFIX))
                End If

                ' The query-string parameters are sent as a UTF-8 POST body to the server address.
                ' The reply bytes are decoded with the WebClient's own Encoding.
                Dim XX As Byte() = WC.UploadData(SelectedSchema.DConnection.Server.ToString, "POST", System.Text.Encoding.UTF8.GetBytes(WC.QueryString.ToString))
                Dim XResponse As String = WC.Encoding.GetString(XX)

                Dim XReturn As String = ""

                Dim XItem1 = JsonConvert.DeserializeObject(XResponse)

                ' The reply is expected to be a JSON object whose "value" array holds one object
                ' per row. Despite its name, columns holds those rows.
                Dim columns = XItem1("value")
                DTReturn = New DataTable

                ' Column names come only from the first row's properties; the outer loop exits
                ' after that row. An empty array yields a table with no columns and no rows.
                For Each row In columns.Children
                    For Each col In row.Children
                        DTReturn.Columns.Add(col.Name)
                    Next
                    Exit For
                Next

                ' Values are placed by position, not by property name, so the property order of
                ' the first row defines the layout. Every value is stored as text.
                For Each row In columns.Children
                    Dim xRow As DataRow = DTReturn.NewRow
                    Dim index As Integer = 0
                    For Each col In row.Children
                        xRow(index) = col.Value.ToString
                        index += 1
                    Next
                    DTReturn.Rows.Add(xRow)
                Next

                SD.Schemas.Instance.BindingTableFiltered = DTReturn

                dvgReportResults.DataSource = SD.Schemas.Instance.BindingTableFiltered

            ElseIf SD.Schemas.Instance.ReturnConnection(ConnectionName).DConnection.Type = A.GV(V.Oracle) Then

                ' Round brackets are stripped before the table name is used as a restriction, so
                ' "(EMP)" becomes "EMP". The ODBC Oracle branch below does the same.
                TableName = TableName.Replace(A.GV(V.CRoundBracket), A.GV(V.EmptyString))
                TableName = TableName.Replace(A.GV(V.ORoundBracket), A.GV(V.EmptyString))
                DTReturn = SD.Schemas.Instance.ReturnConnection(ConnectionName).DConnection.Connection.GETDTBY(D.TABLE_NAME, {Nothing, Nothing, TableName})

                SD.Schemas.Instance.BindingTableFiltered = DTReturn


                dvgReportResults.DataSource = SD.Schemas.Instance.BindingTableFiltered

            ElseIf SD.Schemas.Instance.ReturnConnection(ConnectionName).DConnection.Type = A.GV(V.ODBCOracleMagic) Then

                TableName = TableName.Replace(A.GV(V.CRoundBracket), A.GV(V.EmptyString))
                TableName = TableName.Replace(A.GV(V.ORoundBracket), A.GV(V.EmptyString))
                DTReturn = SD.Schemas.Instance.ReturnConnection(ConnectionName).DConnection.Connection.GETDTBY(D.TABLE_NAME, {Nothing, Nothing, TableName})

                SD.Schemas.Instance.BindingTableFiltered = DTReturn


                dvgReportResults.DataSource = SD.Schemas.Instance.BindingTableFiltered

            ElseIf SD.Schemas.Instance.ReturnConnection(ConnectionName).DConnection.Type = A.GV(V.AccessOLEDB) Then

                ' The ADOX catalog is opened over this connection, and the table's columns are
                ' read from it instead of from a data query.
                Dim cat As New ADOX.Catalog
                Dim pr As New DataTable


                cat.ActiveConnection = SD.Schemas.Instance.ReturnConnection(ConnectionName).DConnection.Connection
                Dim rP1 As DataColumn = pr.Columns.Add(A.GV(V.RawColumnName))
                Dim rP2 As DataColumn = pr.Columns.Add(A.GV(V.RawColumnDisplayName))
                Dim rP3 As DataColumn = pr.Columns.Add(A.GV(V.RawColumnDescription))
                Dim rP4 As DataColumn = pr.Columns.Add(A.GV(V.RawColumnColumnOrder))
                pr.Columns.Add(A.GV(V.RawColumnSortOrder))
                Dim rP5 As DataColumn = pr.Columns.Add(A.GV(V.RawColumnType))
                Dim rP6 As DataColumn = pr.Columns.Add(A.GV(V.RawColumnDefault))
                pr.Columns.Add(A.GV(V.RawColumnBrowsable))
                Dim rP7 As DataColumn = pr.Columns.Add(A.GV(V.RawColumnMaxLength))
                Dim rP8 As DataColumn = pr.Columns.Add(A.GV(V.RawColumnPrecision))
                Dim rP9 As DataColumn = pr.Columns.Add(A.GV(V.RawColumnFormat))
                pr.Columns.Add(A.GV(V.RawColumnFormatString))
                Dim rP10 As DataColumn = pr.Columns.Add(A.GV(V.RawColumnCategory))

                ' pr1 is the table that is finally bound. Its eight columns receive the values
                ' passed to AddRow for each ADOX column.
                Dim pr1 As New DataTable

                Dim p1 As DataColumn = pr1.Columns.Add(D.ColumnName)
                Dim p2 As DataColumn = pr1.Columns.Add(D.ColumnDISPLAYNAME)
                Dim p3 As DataColumn = pr1.Columns.Add(D.ColumnDESCRIPTION)
                Dim p4 As DataColumn = pr1.Columns.Add(D.ColumnCOLUMNORDER)
                Dim p5 As DataColumn = pr1.Columns.Add(D.ColumnTYPE)
                Dim p6 As DataColumn = pr1.Columns.Add(D.ColumnDEFAULT)
                Dim p7 As DataColumn = pr1.Columns.Add(D.ColumnMAXLENGTH)
                pr1.Columns.Add(D.ColumnPRECISION)

                ' Tables are scanned until one matches TableName, case-insensitively. If none
                ' matches, BindingTableFiltered and the grid keep whatever they held before.
                For Each XTable As ADOX.Table In cat.Tables

                    If XTable.Name = TableName Then

                        For Each XColumn As ADOX.Column In XTable.Columns

                            ' The ADOX type is passed as its enum name in text form, not as a
                            ' number.
                            AddRow(pr1, XColumn.Name, XColumn.DefinedSize, XColumn.NumericScale, "", XColumn.Precision, "", "", XColumn.Type.ToString)

                        Next

                        ' The rows are sorted through a DataView and copied with ToTable, so the
                        ' bound table holds them in sorted order.
                        Dim dv As New DataView(pr1)
                        dv.Sort = D.SortRawColumnIndex

                        pr1 = dv.ToTable

                        SD.Schemas.Instance.BindingTableFiltered = pr1
                        dvgReportResults.DataSource = SD.Schemas.Instance.BindingTableFiltered

                        Exit For

                    End If


                Next

            ElseIf SD.Schemas.Instance.ReturnConnection(ConnectionName).DConnection.Type = A.GV(V.Informix) Or SD.Schemas.Instance.ReturnConnection(ConnectionName).DConnection.Type = A.GV(V.Firebird) Or SD.Schemas.Instance.ReturnConnection(ConnectionName).DConnection.Type = A.GV(V.Jet4) Then

                DTReturn = SD.Schemas.Instance.ReturnConnection(ConnectionName).DConnection.Connection.GETDTBY(D.TABLE_NAME, {Nothing, Nothing, TableName})

                SD.Schemas.Instance.BindingTableFiltered = DTReturn


                dvgReportResults.DataSource = SD.Schemas.Instance.BindingTableFiltered

            ElseIf SD.Schemas.Instance.ReturnConnection(ConnectionName).DConnection.Type = A.GV(V.MSSQL) Then

                ' The query text is the table name wrapped between two language values.
                ' SqlDataAdapter.Fill opens a closed connection itself and closes it again
                ' afterwards.
                Dim Query = A.GV(V.TableNameFrom) & TableName & A.GV(V.ComplexBrackets)
                Dim Daa As SqlDataAdapter
                Dim da As New SqlDataAdapter
                da.SelectCommand = New SqlCommand(Query, SD.Schemas.Instance.ReturnConnection(ConnectionName).DConnection.Connection)
                Daa = da
                Daa.Fill(DTReturn)

                SD.Schemas.Instance.BindingTableFiltered = DTReturn
                dvgReportResults.DataSource = SD.Schemas.Instance.BindingTableFiltered

            ElseIf SD.Schemas.Instance.ReturnConnection(ConnectionName).DConnection.Type = A.GV(V.newadd) Then

                ' Double quotes are removed from the table name before it is used as the third
                ' restriction.
                DTReturn = SelectedSchema.DConnection.Connection.GETDTBY(D.TABLE_NAME, {Nothing, Nothing, TableName.Replace(A.GV(V.DoubleQuoteCharacter), A.GV(V.EmptyString))})

                SD.Schemas.Instance.BindingTableFiltered = DTReturn


                dvgReportResults.DataSource = SD.Schemas.Instance.BindingTableFiltered

            ElseIf SD.Schemas.Instance.ReturnConnection(ConnectionName).DConnection.ReturnType = A.GV(V.INTERFACE_FILE) Then


                ' File-class connections return JSON from ReturnTablerResults. Reading .Result
                ' blocks until that call finishes, and the JSON is then turned into a DataTable.
                ' Other file interfaces use a two-element restriction of schema and table.
                If SelectedSchema.DConnection.Type = A.GV(V.FileClass) Then

                    Dim result = ReturnTablerResults(SelectedSchema, D.TABLE_NAME, TableName, SchemaName)

                    DTReturn = Newtonsoft.Json.JsonConvert.DeserializeObject(Of DataTable)(result.Result)

                Else

                    DTReturn = SelectedSchema.DConnection.Connection.GETDTBY(D.TABLE_NAME, {SchemaName, TableName})

                End If

                SD.Schemas.Instance.BindingTableFiltered = DTReturn

                dvgReportResults.DataSource = SD.Schemas.Instance.BindingTableFiltered

            Else

                ' Non-PostgreSQL connections restrict by table name directly. PostgreSQL fetches
                ' every table and then keeps only the matching rows through a DataView RowFilter
                ' built around TableName.
                If SelectedSchema.DConnection.PostgreSQL = False Then

                    DTReturn = SelectedSchema.DConnection.Connection.GetDTBY(D.TABLE_NAME, {Nothing, Nothing, TableName})

                Else

                    DTReturn = SelectedSchema.DConnection.Connection.GetDTBY(D.TABLE_NAME, New String() {Nothing, Nothing, Nothing})

                    Dim tab As DataView = New DataView(DTReturn)
                    tab.RowFilter = A.GV(V.NameRowFilterPostgreSQL) & TableName & A.GV(V.ComplexBrackets)
                    DTReturn = tab.ToTable

                End If

                SD.Schemas.Instance.BindingTableFiltered = DTReturn
                dvgReportResults.DataSource = SD.Schemas.Instance.BindingTableFiltered

            End If

            ' Whichever branch ran, the navigation then moves to the details page.
            NavigationFrameMain.SelectedPage = NavPageDetails
            NavBarMain.SelectedItem = NavBarItemView

            ' LoadTable is called only after the grid has been bound.
            LoadTable()

            lblSelectedPage.Text = A.GV(V.Details)

            VariableTablesLayout()
            ' The Details navigation item is drawn in bold to mark it as the current page.
            nbiDetails.Appearance.Font = New Font(nbiDetails.Appearance.Font, FontStyle.Bold) ' NavBarItemDetails

            '*****************************************************************************************************************************************
            SD.Schemas.Instance.LoadingSchemas.Remove(SelectedSchema)

        Catch ex As Exception

            ' The schema is removed first here, so a failed fetch never leaves the connection
            ' registered, even if the steps below also fail. The error is then logged and shown in
            ' a message box.
            SD.Schemas.Instance.LoadingSchemas.Remove(SelectedSchema)

            CreateResult(CurrentTask, Ctl.View.ViewName, ILang.Translate(V.RunError) & ex.Message, False, ILang.Translate(V.Open), ILang.Translate(T.Information), 3080, SD.Schemas.Instance.ReturnConnection(SD.Schemas.Instance.SelectedConnection))
            Dim result As DialogResult = XtraMessageBox.Show(ILang.Translate(V.RunError) & ex.Message, ILang.Translate(T.Error))

        End Try

    End Sub


End Class
End Namespace
