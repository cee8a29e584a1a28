' Loads a saved view definition back into the main VDM form, and reads the version stamped in a
' view file. PopulateFormFromView copies the view's options onto VDMMain controls and restores the
' filter, grouping, summary and sorting trees from their XML streams. It then collects @DBF fields
' into ViewDBFunctions and hands the table XML to PopulateTables and the fields to
' RepopulateFields before the statement is rebuilt. While a view loads, the shared flags
' ProcessingVoVSingleView and ViewOpening are held True, and both are cleared on success and on
' failure. Option Compare Text makes the =, <> and Select Case string tests below
' case-insensitive, while .NET methods such as StartsWith, Contains and Replace stay
' case-sensitive.
Option Compare Text

Imports System.IO
Imports System.Net.Mail
Imports CoreWCF.Security
Imports DevExpress
Imports DevExpress.Data
Imports DevExpress.Data.XtraReports.Native
Imports DevExpress.PivotGrid.PivotTable
Imports DevExpress.XtraBars
Imports DevExpress.XtraEditors
Imports DevExpress.XtraEditors.Filtering
Imports DevExpress.XtraEditors.Filtering.Templates
Imports DevExpress.XtraEditors.Repository
Imports DevExpress.XtraGrid
Imports DevExpress.XtraGrid.Columns
Imports DevExpress.XtraGrid.Views.Grid
Imports Microsoft.Data.SqlClient

Partial Module CustomView

    ''' <summary>
    ''' Turns one legacy linking text into a link between two tables through ReturnVDMTable,
    ''' SetVDMTablePrefix and AddVDMLink. Text that starts with a join keyword is first rebuilt from
    ''' its ON clause, so the table names come from the qualified columns in the ON comparison, not
    ''' from the text after JOIN. Text with no join keyword is handled as an implicit 'a.col =
    ''' b.col' equality.
    ''' </summary>
    Private Sub AddLegacyTableInfo(ByVal Report As ViewInfo, ByVal LinkingStatement As String)

        Dim Table1 As VDMTable
        Dim Table2 As VDMTable
        Dim Statement As String

        ' Parentheses are removed before any splitting so that wrapped text such as '(a.x = b.y)'
        ' splits cleanly.
        LinkingStatement = LinkingStatement.Replace("(", "")
        LinkingStatement = LinkingStatement.Replace(")", "")

        ' Replace is case-sensitive, so only an upper-case 'FROM ' is removed.
        LinkingStatement = LinkingStatement.Replace("FROM ", "")

        If LinkingStatement.StartsWith("INNER JOIN ") Then

            ' Example: 'INNER JOIN dbo.Orders ON dbo.Customers.ID = dbo.Orders.CustID' gives the
            ' ON sides 'dbo.Customers.ID' and 'dbo.Orders.CustID', which are rebuilt as
            ' 'dbo.Customers INNER JOIN dbo.Orders ON ID = CustID'. The link condition therefore
            ' loses its table qualifiers.
            Dim SplitValue = Split(Split(LinkingStatement, " ON ", , CompareMethod.Text)(1), " = ", , CompareMethod.Text)
            Dim AValue1 = Split(SplitValue(0), ".", , CompareMethod.Text)

            ' More than two dot parts on the left side is read as schema.table.column, so the
            ' first two parts form the table name; otherwise it is read as table.column. The right
            ' side is split and indexed with the same shape.
            If AValue1.Count > 2 Then
                Dim TableName = AValue1(0) & "." & AValue1(1)
                Dim AValue2 = Split(SplitValue(1), ".", , CompareMethod.Text)
                Dim AValue3 = AValue2(0) & "." & AValue2(1)
                LinkingStatement = TableName & " INNER JOIN " & AValue3 & " ON " & AValue1(2) & " = " & AValue2(2)
            Else
                Dim TableName = AValue1(0)
                Dim AValue2 = Split(SplitValue(1), ".", , CompareMethod.Text)
                Dim AValue3 = AValue2(0)
                LinkingStatement = TableName & " INNER JOIN " & AValue3 & " ON " & AValue1(1) & " = " & AValue2(1)
            End If

        ElseIf LinkingStatement.StartsWith("LEFT JOIN ") Then

            ' Same rebuild as the INNER JOIN branch, keeping LEFT as the join word.
            Dim SplitValue = Split(Split(LinkingStatement, " ON ", , CompareMethod.Text)(1), " = ", , CompareMethod.Text)
            Dim AValue1 = Split(SplitValue(0), ".", , CompareMethod.Text)

            If AValue1.Count > 2 Then
                Dim TableName = AValue1(0) & "." & AValue1(1)
                Dim AValue2 = Split(SplitValue(1), ".", , CompareMethod.Text)
                Dim AValue3 = AValue2(0) & "." & AValue2(1)
                LinkingStatement = TableName & " LEFT JOIN " & AValue3 & " ON " & AValue1(2) & " = " & AValue2(2)
            Else
                Dim TableName = AValue1(0)
                Dim AValue2 = Split(SplitValue(1), ".", , CompareMethod.Text)
                Dim AValue3 = AValue2(0)
                LinkingStatement = TableName & " LEFT JOIN " & AValue3 & " ON " & AValue1(1) & " = " & AValue2(1)
            End If

        ElseIf LinkingStatement.StartsWith("RIGHT JOIN ") Then

            ' Same rebuild as the INNER JOIN branch, keeping RIGHT as the join word.
            Dim SplitValue = Split(Split(LinkingStatement, " ON ", , CompareMethod.Text)(1), " = ", , CompareMethod.Text)
            Dim AValue1 = Split(SplitValue(0), ".", , CompareMethod.Text)

            If AValue1.Count > 2 Then
                Dim TableName = AValue1(0) & "." & AValue1(1)
                Dim AValue2 = Split(SplitValue(1), ".", , CompareMethod.Text)
                Dim AValue3 = AValue2(0) & "." & AValue2(1)
                LinkingStatement = TableName & " RIGHT JOIN " & AValue3 & " ON " & AValue1(2) & " = " & AValue2(2)
            Else
                Dim TableName = AValue1(0)
                Dim AValue2 = Split(SplitValue(1), ".", , CompareMethod.Text)
                Dim AValue3 = AValue2(0)
                LinkingStatement = TableName & " RIGHT JOIN " & AValue3 & " ON " & AValue1(1) & " = " & AValue2(1)
            End If

        End If

        Statement = ""

        ' Only the first join keyword found produces a link, checked in INNER, LEFT, RIGHT order,
        ' and each branch exits. Contains is case-sensitive, which matches the upper-case keywords
        ' written by the rebuild. Continuing the example, Table1 is dbo.Customers, Table2 is
        ' dbo.Orders, and the link has condition 'ID = CustID' and type 'Equal'.
        If LinkingStatement.Contains(" INNER JOIN ") Then
            Dim JoinSplit = Split(LinkingStatement, " INNER JOIN ", , CompareMethod.Text)
            Table1 = ReturnVDMTable(Report, JoinSplit(0))
            Dim JoinSplit2 = Split(JoinSplit(1), " ON ", , CompareMethod.Text)
            Table2 = ReturnVDMTable(Report, JoinSplit2(0))
            Statement = JoinSplit2(1)
            SetVDMTablePrefix(Table1)
            SetVDMTablePrefix(Table2)
            AddVDMLink(Report, Table1, Table2, Statement, "Equal")
            Exit Sub
        End If

        If LinkingStatement.Contains(" LEFT JOIN ") Then
            Dim JoinSplit = Split(LinkingStatement, " LEFT JOIN ", , CompareMethod.Text)
            Table1 = ReturnVDMTable(Report, JoinSplit(0))
            Dim JoinSplit2 = Split(JoinSplit(1), " ON ", , CompareMethod.Text)
            Table2 = ReturnVDMTable(Report, JoinSplit2(0))
            Statement = JoinSplit2(1)
            SetVDMTablePrefix(Table1)
            SetVDMTablePrefix(Table2)
            AddVDMLink(Report, Table1, Table2, Statement, "Left")
            Exit Sub
        End If

        If LinkingStatement.Contains(" RIGHT JOIN ") Then
            Dim JoinSplit = Split(LinkingStatement, " RIGHT JOIN ", , CompareMethod.Text)
            Table1 = ReturnVDMTable(Report, JoinSplit(0))
            Dim JoinSplit2 = Split(JoinSplit(1), " ON ", , CompareMethod.Text)
            Table2 = ReturnVDMTable(Report, JoinSplit2(0))
            Statement = JoinSplit2(1)
            SetVDMTablePrefix(Table1)
            SetVDMTablePrefix(Table2)
            AddVDMLink(Report, Table1, Table2, Statement, "Right")
            Exit Sub
        End If

        Dim StatementNoParentheses = LinkingStatement.Replace("(", "")
        StatementNoParentheses = StatementNoParentheses.Replace(")", "")

        ' With no join keyword the text is treated as a single equality. For 'Customers.ID =
        ' Orders.CustID', Table1 is Customers and Table2 is Orders, and the whole qualified
        ' equality goes to AddVDMLink as an 'Implicit' link.
        Dim AndSplit = Split(StatementNoParentheses, " = ", , CompareMethod.Text)

        Dim SplitA = Split(AndSplit(0), ".", , CompareMethod.Text)

        Dim StatementArray = Split(AndSplit(0), ".", , CompareMethod.Text)

        ' Three or more parts on the left are read as schema.table.column, so 'dbo.A.x = dbo.B.y'
        ' links dbo.A to dbo.B.
        If StatementArray.Count > 2 Then
            Dim TableName1 = StatementArray(0) & "." & StatementArray(1)
            Dim SplitB = Split(AndSplit(1), ".", , CompareMethod.Text)
            Dim TableName2 = SplitB(0) & "." & SplitB(1)

            Table1 = ReturnVDMTable(Report, TableName1)
            Table2 = ReturnVDMTable(Report, TableName2)
            Statement = SplitB(1)
            SetVDMTablePrefix(Table1)
            SetVDMTablePrefix(Table2)
            AddVDMLink(Report, Table1, Table2, StatementNoParentheses, "Implicit")
            Exit Sub
        End If

        Table1 = ReturnVDMTable(Report, SplitA(0))

        Dim SplitC = Split(AndSplit(1), ".", , CompareMethod.Text)
        Table2 = ReturnVDMTable(Report, SplitC(0))
        Statement = SplitC(1)
        SetVDMTablePrefix(Table1)
        SetVDMTablePrefix(Table2)
        AddVDMLink(Report, Table1, Table2, StatementNoParentheses, "Implicit")

    End Sub
    ''' <summary>
    ''' Adds one field to the filter-field dropdown, using the field name as both the stored value
    ''' and the displayed text.
    ''' </summary>
    Private Sub AddFieldToFilter(ByVal Field As String)

        Dim ImageComboBoxItem1 As New DevExpress.XtraEditors.Controls.ImageComboBoxItem
        ImageComboBoxItem1.Value = Field
        ImageComboBoxItem1.Description = ImageComboBoxItem1.Value
        VDMMain.cmbFilterFields.Items.Add(ImageComboBoxItem1)

    End Sub
    ''' <summary>
    ''' Pushes the stored options of a ViewInfo onto VDMMain, then rebuilds tables, fields and the
    ''' generated statement from it. VoV decides whether the detail and summary memory streams are
    ''' applied, and it is passed inverted to RepopulateFields. Any exception ends the load, clears
    ''' both flags and is logged with code 3185 rather than rethrown, so callers get no error
    ''' signal.
    ''' </summary>
    Public Sub PopulateFormFromView(ByVal Report As ViewInfo, ByVal VoV As Boolean)
        Try
            Dim TheConnection As ConnectionSchema = AppConnections.ReturnConnection(AppConnections.SelectedConnection)
            ' This flag and ViewOpening are cleared at the end of the Try, and by the Catch after an
            ' exception.
            ProcessingVoVSingleView = True
            ' The trees are emptied first so the view's XML replaces, rather than adds to, what
            ' the previous view left; grouping is reset through ResetTLGroup instead.
            VDMMain.TLFilter.Nodes.Clear()
            VDMMain.ResetTLGroup(False)
            VDMMain.TLSummary.Nodes.Clear()
            VDMMain.TLSorting.Nodes.Clear()
            HasMasterDeskTable = False
            ViewOpening = True
            ' A fresh list holds the @DBF fields collected below, so functions from a previously
            ' opened view do not carry over.
            ViewDBFunctions = New List(Of DBF)
            VDMMain.txtFilterStatement.Text = Report.AdvancedFiltering
            ' Only a True option changes these controls; a False option leaves the checkbox and
            ' menu item as they already were.
            If Report.AdvancedFilteringOption = True Then
                VDMMain.ImpliedANDToolStripMenuItem.Checked = False
                VDMMain.txtFilterStatement.BringToFront()
                VDMMain.chkAdvFiltering.Checked = True
            End If
            VDMMain.chkClientSideGrouping.Checked = Report.CSGrouping
            If Report.CSGrouping = True Then
                VDMMain.tssClientSideGrouping.Caption = "CSG Enabled"
            Else
                VDMMain.tssClientSideGrouping.Caption = "CSG Disabled"
            End If
            VDMMain.chkReplaceNumericNulls.Checked = Report.ReplaceNumericNulls
            VDMMain.chkClientSideSorting.Checked = Report.CSSorting
            If Report.CSSorting = True Then
                VDMMain.tssClientSideSorting.Caption = "CSS Enabled"
            Else
                VDMMain.tssClientSideSorting.Caption = "CSS Disabled"
            End If

            VDMMapProperty.CityLocation = Report.CityLocation
            VDMMapProperty.ShowDetail = Report.ShowDetail
            VDMMapProperty.StateLocation = Report.StateLocation
            VDMMapProperty.Value = Report.Value

            ' AppendText adds to the editor's existing document rather than replacing it.
            VDMMain.txtSQLAdvancedDetails.Document.AppendText(Report.AdvancedDetails)
            If Report.UseAdvancedQuery = True Then
                VDMMain.chkUseAdvancedQuery.Checked = True
                VDMMain.SearchType = "Advanced"
                VDMMain.txtAdvancedQueryEnabled.Visibility = BarItemVisibility.Always
            Else
                VDMMain.chkUseAdvancedQuery.Checked = False
                VDMMain.SearchType = "Standard"
                VDMMain.txtAdvancedQueryEnabled.Visibility = BarItemVisibility.OnlyInCustomizing
            End If

            If VDMMain.ChkAutoDetectAceDataTypes IsNot Nothing Then
                VDMMain.ChkAutoDetectAceDataTypes.Checked = Report.AutoDetectAceDataTypes
                VDMMain.UpdateAceDataTypeOptionVisibility()
            End If

            VDMMain.TxtNotes.Text = Report.VDMNotes

            If Report.SummaryOnlyView = True Then
                ' PerformClick runs the menu item's own Click handler instead of setting the state
                ' here.
                VDMMain.SummaryOnlyViewToolStripMenuItem.PerformClick()
            End If

            If Report.SelectDistinct = True Then
                VDMMain.chkSelectDistinct.Checked = True
            Else
                VDMMain.chkSelectDistinct.Checked = False
            End If

            If VoV = True Then
                VDMMain.ApplyDetailMemStream(Report)
            End If
            If VoV = True Then
                VDMMain.ApplySummaryMemStream(Report)
            End If
            VDMMain.chkUseSummaryData.Checked = Report.SummaryPivotTable
            VDMMain.chkEmbedExpressions.Checked = Report.EmbedExpressions
            VDMMain.chkExpandableExcelGroups.Checked = Report.ExpandableGroups
            'Setup dropdowns and controls
            VDMMain.SetDefaultControl(Report)

            ' Each stream is rewound because it may already have been read to its end, and a
            ' stream with zero Capacity is not imported.
            Report.FilterInfo.Position = 0
            If Report.FilterInfo.Capacity > 0 Then
                VDMMain.TLFilter.ImportFromXml(Report.FilterInfo)
            End If
            Report.GroupInfo.Position = 0
            If Report.GroupInfo.Capacity > 0 Then
                VDMMain.TLGrouping.ImportFromXml(Report.GroupInfo)
            End If
            Report.SummaryInfo.Position = 0
            If Report.SummaryInfo.Capacity > 0 Then
                VDMMain.TLSummary.ImportFromXml(Report.SummaryInfo)
            End If
            Report.SortingInfo.Position = 0
            If Report.SortingInfo.Capacity > 0 Then
                VDMMain.TLSorting.ImportFromXml(Report.SortingInfo)
            End If
            Dim DS As New DataSet
            ' A missing or unreadable table XML is ignored, leaving DS empty, and PopulateTables
            ' still runs with it.
            Try
                Report.TableInfo.Position = 0
                DS.ReadXml(Report.TableInfo)
            Catch ex As Exception

            End Try


            For A As Integer = 0 To Report.ReportFields.Count - 1
                ' InStr with CompareMethod.Text already ignores case, so any casing of '@DBF'
                ' anywhere in the value marks a database-function field.
                If InStr(Report.ReportFields(A).Value.ToUpper, "@DBF", CompareMethod.Text) <> 0 Then
                    Dim FieldName, DBFName As String
                    Dim Index As Integer
                    FieldName = ""
                    DBFName = ""
                    ' The four checks cover every casing of ' As '. When none is found, Index
                    ' stays 0, which makes DBFName empty and FieldName the value minus its first
                    ' four characters.
                    If Report.ReportFields(A).Value.Contains(" As ") Then
                        Index = Report.ReportFields(A).Value.IndexOf(" As ")
                    ElseIf Report.ReportFields(A).Value.Contains(" as ") Then
                        Index = Report.ReportFields(A).Value.IndexOf(" as ")
                    ElseIf Report.ReportFields(A).Value.Contains(" AS ") Then
                        Index = Report.ReportFields(A).Value.IndexOf(" AS ")
                    ElseIf Report.ReportFields(A).Value.Contains(" aS ") Then
                        Index = Report.ReportFields(A).Value.IndexOf(" aS ")
                    End If

                    ' Example: for '@DBF SUM(x) As Total', IndexOf returns 11 (0-based), and
                    ' Mid(…, 1, 11) gives '@DBF SUM(x)'. The 1-based start Index + 5 = 16 skips
                    ' the four characters of ' As ', which gives 'Total'.
                    DBFName = Mid(Report.ReportFields(A).Value, 1, Index)

                    FieldName = Mid(Report.ReportFields(A).Value, Index + 5, Report.ReportFields(A).Value.Length)

                    Dim DBFRecord As New GlobalVars.DBF
                    ' The record keeps the function without its '@DBF ' prefix ('SUM(x)'), the
                    ' prefixed text as AlternateName, and the full expression rebuilt with a
                    ' normalised ' As '.
                    DBFRecord.DBFunction = DBFName.Replace("@DBF ", "")
                    DBFRecord.Name = FieldName
                    DBFRecord.AlternateName = DBFName
                    DBFRecord.FullName = DBFName & " As " & FieldName
                    ViewDBFunctions.Add(DBFRecord)
                End If

            Next

            ' Tables are built from the XML read above before the fields are repopulated;
            ' RepopulateFields gets True only for a non-VoV load.
            PopulateTables(Report, DS)

            If VoV = True Then
                RepopulateFields(Report, False)
            Else
                RepopulateFields(Report, True)
            End If

            Select Case Report.DateGroupingOptions
                Case "Month"

                Case "Year"


                Case "Decile"


            End Select
            ProcessingVoVSingleView = False
            ' When no connection is selected, LastTableNames keeps its previous value.
            If TheConnection IsNot Nothing Then
                LastTableNames = TheConnection.StrTableName
            End If


            ' The map is flagged for refresh only when the locations its type needs are set: a
            ' 'US' map needs a state and a value, and a 'State' map also needs a city. A Nothing
            ' string compares equal to "" here, so unset properties count as empty.
            Select Case VDMMapProperty.MapType
                Case "US"

                    If VDMMapProperty.StateLocation <> "" And VDMMapProperty.Value <> "" Then
                        RefreshVDMMap = True
                    End If
                Case "State"

                    If VDMMapProperty.StateLocation <> "" And VDMMapProperty.CityLocation <> "" And VDMMapProperty.Value <> "" Then
                        RefreshVDMMap = True
                    End If
            End Select

            AddViewExpressionsGroup(Report)

            ' The statement is built only after tables, fields and expressions are in place. If
            ' the filter tree is still empty afterwards, it is reset to its default.
            VDMMain.SetAndCreateStatement()

            If VDMMain.TLFilter.Nodes.Count = 0 Then
                VDMMain.ResetTLFilter(False)
            End If
            ViewOpening = False
        Catch ex As Exception
            ProcessingVoVSingleView = False
            ViewOpening = False
            WriteLog(ProcessID, RunInfo.View.ViewName, "Unable to load View." & ex.Message, False, "", "Error", 3185, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
        End Try

    End Sub
    ''' <summary>
    ''' Returns the version from the first line whose '!!'-separated parts have 'Version' second;
    ''' for example, 'x!!Version!!2.5' gives 2.5. Any failure, such as a missing file, a failed
    ''' decryption or a version text that Version cannot parse (one with a single number, for
    ''' instance), falls through to New Version, which is 0.0.
    ''' </summary>
    Public Function GetViewVersion(ByVal FileName As String) As Version

        Try
            Dim I As Integer
            Dim ExportBuffer As New ArrayList
            ' Encrypted files are recognised by extension only. Reading one also sets
            ' EncryptedView and calls VDMMain.DisableContentsEncrypted, so merely asking for the
            ' version changes application state.
            If Path.GetExtension(FileName).ToUpper = ".VDME" Or Path.GetExtension(FileName).ToUpper = ".VDMVE" Then
                Dim Encryption As New FileEncrypt()
                Dim CompanyKey = Encryption.CreateKey(VDMSettings.CompanyID)   ' Unique key for each company
                Dim CompanyIV = Encryption.CreateIV(VDMSettings.CompanyID)     ' Unique IV for each company

                ExportBuffer = Encryption.DecryptFile(FileName, CompanyKey, CompanyIV)
                EncryptedView = True
                VDMMain.DisableContentsEncrypted()

                For Each se In ExportBuffer
                    Dim AItem = Split(se, "!!")
                    If AItem.Count > 2 Then
                        ' Under Option Compare Text this test ignores case, so 'version' matches
                        ' too; only the third part is parsed, and any later parts are ignored.
                        If AItem(1) = "Version" Then
                            Return New Version(AItem(2))
                        End If
                    End If
                Next
            Else
                ' A plain file is read whole and copied into the same buffer before the same scan.
                Dim Lines() As String
                Lines = File.ReadAllLines(FileName)
                For Each Line As String In Lines
                    ExportBuffer.Add(Line)
                Next

                For I = 0 To Lines.Length - 1
                    Dim AItem = Split(ExportBuffer(I), "!!")
                    If AItem.Count > 2 Then
                        If AItem(1) = "Version" Then
                            Return New Version(AItem(2))
                        End If
                    End If
                Next

            End If
        Catch ex As Exception

        End Try
        Return New Version

    End Function


End Module
