' Supports the report designer form: adding a table, linking historical tables into the report
' view, keeping table aliases unique, checking profile file names, setting date tokens in filters,
' and turning the sorting, grouping and summary tree lists into statement text. Option Compare
' Text makes the = and <> string comparisons in this file case-insensitive, so table aliases that
' differ only in case count as equal. Most methods read or change shared state: frmReport.View and
' the connection that cefCore has selected. The group and summary builders also replace
' GroupingInfoList and SummaryInfoList as a side effect, each time they run.
Option Compare Text

Imports System.IO
Imports System.Text.RegularExpressions
Imports DevExpress.Utils.Extensions
Imports DevExpress.XtraTreeList.Nodes
Imports DevExpress.XtraEditors
Imports DevExpress.XtraScheduler.Commands

Namespace VDM
Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

#Region "History"



    ''' <summary>
    ''' This is an Async Sub, so callers cannot await it. The click handler that starts it carries
    ''' on to FocusTree while the connection check is still running. The check passes True as its
    ''' last argument.
    ''' </summary>
    Private Async Sub CheckConnectionForTableAsync(Con As ConnectionSchema, Attempts As Integer, Message As String, Table As String)

        Dim status As Boolean

        status = Await CheckConnectionInUseAsync(Con, Attempts, Message, True)

    End Sub

    'Check is connection is in Use -exclusively by trying to connect in several attempts or indefinitelly while message is displayed so user can try and unlock shared connection.
    Public Function CheckConnectionInUseAsync(Con As ConnectionSchema, Attempts As Integer, Message As String, Tables As Boolean) As Task(Of Boolean)

        ' Task.Run moves CheckConnectionInUse, with its repeated attempts, to a thread-pool
        ' thread. The caller gets a Task(Of Boolean) instead of blocking the UI thread.
        Return Task.Run(Function() CheckConnectionInUse(Con, Attempts, Message, Tables))

    End Function

    ''' <summary>
    ''' Shows the AddTable dialog modally. When the dialog returns a table name, the handler checks
    ''' the selected connection with five attempts and a localized lock message. Any exception is
    ''' caught and ignored.
    ''' </summary>
    Private Sub btnAddTable_Click(sender As Object, e As EventArgs) Handles btnAddTable.Click

        Dim f As New AddTable
        Dim fr = f.ShowDialog

        Try

            If f.Table <> "" Then

                Dim Con = cefCore.ReturnConnection(cefCore.SelectedConnection)

                CheckConnectionForTableAsync(Con, 5, rm.GetString("msgConnectionLockedAddTable"), f.Table)


            End If

            FocusTree()

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Attaches the selected connection's historical links to the report for table td, in both
    ''' directions. It pairs td with each table already in the report.
    ''' </summary>
    Private Sub AddHistoricTables(td As VDMTable)
        Try

            Dim c = cefCore.ReturnConnection(cefCore.SelectedConnection)

            For i As Integer = 0 To frmReport.View.ReportTables.Count - 1


                For l As Integer = 0 To c.HistoricalLinks.Count - 1

                    ' First case: an existing report table is the link's source and td is its
                    ' destination. The existing table becomes a source table and takes ownership
                    ' of the link.
                    If frmReport.View.ReportTables(i).TableAlias = c.HistoricalLinks(l).SourceTable And td.TableAlias = c.HistoricalLinks(l).DestinationTable Then

                        If Not frmReport.View.VDMSourceTables.Contains(frmReport.View.ReportTables(i)) Then frmReport.View.VDMSourceTables.Add(frmReport.View.ReportTables(i))

                        ' The Contains checks keep tables and links from being added twice. Linked
                        ' fields are added only when a link is newly attached, so calling this
                        ' again for the same table adds no duplicate fields.
                        If Not frmReport.View.ReportTables(i).Links.Contains(c.HistoricalLinks(l)) Then

                            frmReport.View.ReportTables(i).Links.Add(c.HistoricalLinks(l))
                            Dim ts = WalkTablesWithRelationships(True)

                            ' Linked fields are recorded only when the relationship walk returns
                            ' more than one table.
                            If ts.Count > 1 Then

                                Dim mds As VDMTable = ReturnVDMTable(frmReport.View, c.HistoricalLinks(l).SourceTable)
                                Dim r As New ReportField
                                r.Field = c.HistoricalLinks(l).SourceField
                                r.Schema = mds.TablePrefix

                                ' Removes the prefix from the table name, then drops a leading
                                ' dot. For example, prefix dbo and name dbo.Orders give .Orders,
                                ' which becomes Orders.
                                If mds.TablePrefix <> "" Then
                                    r.Table = mds.TableName.Replace(mds.TablePrefix, "")
                                Else
                                    r.Table = mds.TableName
                                End If

                                If r.Table.StartsWith(".") Then
                                    r.Table = r.Table.Substring(1, r.Table.Length - 1)
                                End If
                                r.Connection = mds.Connection

                                frmReport.View.MDSLinkedFields.Add(r)


                                Dim mdt As VDMTable = ReturnVDMTable(frmReport.View, c.HistoricalLinks(l).DestinationTable)
                                Dim rd As New ReportField
                                rd.Field = c.HistoricalLinks(l).DestinationField
                                rd.Schema = mdt.TablePrefix
                                If mdt.TablePrefix <> "" Then
                                    rd.Table = mdt.TableName.Replace(mdt.TablePrefix, "")
                                Else
                                    rd.Table = mdt.TableName
                                End If
                                If rd.Table.StartsWith(".") Then
                                    rd.Table = rd.Table.Substring(1, rd.Table.Length - 1)
                                End If
                                rd.Connection = mdt.Connection

                                frmReport.View.MDSLinkedFields.Add(rd)

                            End If

                        End If

                    End If

                    ' Second case: td is the link's source and the existing report table is its
                    ' destination. Here td is the one added to the source tables and given the
                    ' link.
                    If frmReport.View.ReportTables(i).TableAlias = c.HistoricalLinks(l).DestinationTable And td.TableAlias = c.HistoricalLinks(l).SourceTable Then

                        If Not frmReport.View.VDMSourceTables.Contains(td) Then
                            frmReport.View.VDMSourceTables.Add(td)
                        End If

                        If Not td.Links.Contains(c.HistoricalLinks(l)) Then
                            td.Links.Add(c.HistoricalLinks(l))


                            Dim ts = WalkTablesWithRelationships(True)

                            If ts.Count > 1 Then

                                Dim mds As VDMTable = ReturnVDMTable(frmReport.View, c.HistoricalLinks(l).SourceTable)
                                Dim r As New ReportField
                                r.Field = c.HistoricalLinks(l).SourceField
                                r.Schema = mds.TablePrefix
                                ' Unlike the first case, the table name is stored as it stands,
                                ' with no prefix or dot removed.
                                r.Table = mds.TableName
                                r.Connection = mds.Connection
                                frmReport.View.MDSLinkedFields.Add(r)

                                Dim mdt As VDMTable = ReturnVDMTable(frmReport.View, c.HistoricalLinks(l).DestinationTable)
                                Dim rd As New ReportField
                                rd.Field = c.HistoricalLinks(l).DestinationField
                                rd.Schema = mdt.TablePrefix
                                rd.Table = mdt.TableName
                                rd.Connection = mdt.Connection
                                frmReport.View.MDSLinkedFields.Add(rd)

                            End If

                        End If

                    End If

                Next

            Next

        Catch ex As Exception

        End Try


    End Sub

    ''' <summary>
    ''' Returns whether tdc's alias, or its numbered form, is unused among the report tables. With
    ''' counter 0, it checks the plain alias and never changes it.
    ''' </summary>
    Private Function CanAddTable(tdc As VDMTable, alias_counter As Integer) As Boolean

        Dim l As Boolean = True

        If alias_counter = 0 Then


            For i As Integer = 0 To frmReport.View.ReportTables.Count - 1

                If frmReport.View.ReportTables(i).TableAlias = tdc.TableAlias Then
                    l = False
                End If

            Next

        Else

            ' With a nonzero counter, it tests the alias with the counter appended. For example,
            ' Orders with counter 2 is tested as Orders2.
            For i As Integer = 0 To frmReport.View.ReportTables.Count - 1

                If frmReport.View.ReportTables(i).TableAlias = tdc.TableAlias & Constants.vbNullString & alias_counter Then
                    l = False
                End If

            Next

            If l Then

                ' Side effect: when the numbered alias is free, tdc is renamed to it, so the
                ' caller's table object carries the new alias.
                tdc.TableAlias = tdc.TableAlias & Constants.vbNullString & alias_counter

            End If

        End If

        Return l

    End Function
#End Region

#Region "Building Relationships"


    ''' <summary>
    ''' Rejects profile file names whose base name, without its extension, still contains a dot. For
    ''' example, my.profile.xml has the base name my.profile and is refused. Setting e.Cancel keeps
    ''' the save dialog open.
    ''' </summary>
    Private Sub sfdProfile_FileOk(sender As Object, e As System.ComponentModel.CancelEventArgs)

        Dim fn As String = System.IO.Path.GetFileNameWithoutExtension(sfdProfile.FileName)

        If fn.Contains(Constants.vbNullString & ".") Then
            Dim f = DevExpress.XtraEditors.XtraMessageBox.Show(rm.GetString("msgDotName"))
            e.Cancel = True
            Exit Sub

        End If

    End Sub


#End Region

#Region "Filter Panel"

    Private Sub btnAtFirstDayThisMonth_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnAtFirstDayThisMonth.ItemClick

        Try

            ' Writes a named date token into the third column of the focused filter node, then
            ' returns focus to the tree. The three handlers below do the same with other tokens.
            TLFilter.FocusedNode.SetValue(TLFilter.Columns(2), "FirstDayOfCurrentMonth")
            TLFilter.Focus()

        Catch ex As Exception

        End Try

    End Sub

    Private Sub btnAtLastDayThisMonth_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnAtLastDayThisMonth.ItemClick

        Try

            TLFilter.FocusedNode.SetValue(TLFilter.Columns(2), "LastDayOfCurrentMonth")
            TLFilter.Focus()


        Catch ex As Exception

        End Try

    End Sub

    Private Sub btnAtLastDayXMonthsAgo_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnAtLastDayXMonthsAgo.ItemClick

        Try
            TLFilter.FocusedNode.SetValue(TLFilter.Columns(2), "FirstDayOfPreviousMonth")
            TLFilter.Focus()


        Catch ex As Exception

        End Try

    End Sub

    Private Sub btnAtLastDayXMonthsOut_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnAtLastDayXMonthsOut.ItemClick

        Try

            TLFilter.FocusedNode.SetValue(TLFilter.Columns(2), "LastDayOfPreviousMonth")
            TLFilter.Focus()
        Catch ex As Exception

        End Try


    End Sub

#End Region

#Region "Sort/Group/Summary Statement Builder"

    ''' <summary>
    ''' Reads each sorting node's field from column 0 and its direction from column 1. Nodes with no
    ''' field are skipped.
    ''' </summary>
    Private Function CreateSortingStatement(Con As ConnectionSchema, NeedsAlias As Boolean) As String

        Dim st As String = ""

        For i As Integer = 0 To TLSorting.Nodes.Count - 1

            Dim n = TLSorting.Nodes(i)

            If n.GetValue(0) <> "" Then 'Has a Value

                ' With aliases, the field is resolved through the report view and written as
                ' [Connection].[Field] followed by a space and the direction.
                If NeedsAlias Then

                    Dim f As New ReportField
                    f = f.GetField(frmReport.View, n.GetValue(0))
                    st = st & "[" & f.Connection & "].[" & f.Field & "]" & vbNullString & " " & n.GetValue(1)

                Else

                    st = st & "[" & n.GetValue(0) & "]" & vbNullString & n.GetValue(1)

                End If

            End If

        Next

        Return st

    End Function

    ''' <summary>
    ''' Builds sort text for one connection's query. With aliases, each resolved field is written as
    ''' [Connection].[Field] followed by a comma.
    ''' </summary>
    Private Function CreateSortingSectionCommand(Con As ConnectionSchema, NeedsAlias As Boolean) As String

        Dim st As String = ""

        For i As Integer = 0 To TLSorting.Nodes.Count - 1

            Dim n = TLSorting.Nodes(i)

            If n.GetValue(0) <> "" Then 'Has a Value

                Dim f As New ReportField
                f = f.GetField(frmReport.View, n.GetValue(0))

                If NeedsAlias Then

                    st = st & "[" & f.Connection & "].[" & f.Field & "]" & vbNullString & " " & ", "

                Else


                    ' Without aliases, only fields that belong to connection Con are kept. Their
                    ' qualifiers are removed by ReturnFilterField.
                    If f.Connection = Con.ConnectionName Then
                        st = st & "[" & ReturnFilterField(n.GetValue(0)) & "]" & vbNullString & n.GetValue(1)
                    End If

                End If


            End If

        Next

        Return st

    End Function

    ''' <summary>
    ''' String.Contains is an ordinal check and is not affected by Option Compare Text, so only an
    ''' uppercase AS leaves the expression unchanged.
    ''' </summary>
    Private Function ReturnFilterField(f As String) As String

        If f.Contains("AS") Then

            Return f

        Else

            ' When schemas are prefixed, the field is the third dot-separated part, or the second
            ' if there are fewer than three parts. For example, dbo.Orders.Amount gives Amount.
            If cefCore.PrefixSchema Then

                Dim a() As String = Split(f, ".", , CompareMethod.Text)
                If a.Count < 3 Then
                    Return a(1)
                Else
                    Return a(2)
                End If

            Else

                ' Without schema prefixes, Orders.Amount gives Amount. A name with no dot comes
                ' back as it is.
                Dim a() As String = Split(f, ".", , CompareMethod.Text)
                If a.Count > 1 Then
                    Return a(1)
                Else
                    Return a(0)
                End If
            End If

        End If

    End Function

    'Create Grouping Statement
    Public Function CreateGroupStatement() As String

        Dim st As String = ""

        ' The list is rebuilt from scratch on each call, so repeated builds do not pile up
        ' entries.
        GroupingInfoList = New List(Of GroupingInfo)

        For i As Integer = 0 To TLGrouping.Nodes.Count - 1

            Dim n = TLGrouping.Nodes(i)

            If n.GetValue(0) <> "" Then 'Has a Value

                ' Columns 0, 1 and 2 hold the grouped value, the chosen option and the returned
                ' name. Only the values go into the returned text, one per line.
                Dim g As GroupingInfo = New GroupingInfo With {.Value = n.GetValue(0), .SelectedOption = n.GetValue(1), .ReturnedName = n.GetValue(2)}
                GroupingInfoList.Add(g)

                st = st & g.Value & vbCrLf


            End If

        Next

        Return st

    End Function

    'Create Summary Statement
    Public Function CreateSummaryStatement() As String

        Dim st As String = ""

        ' Like the grouping list, the summary list is replaced on each call.
        SummaryInfoList = New List(Of SummaryInfo)

        For i As Integer = 0 To TLSummary.Nodes.Count - 1

            Dim n = TLSummary.Nodes(i)

            If n.GetValue(0) <> "" Then 'Has a Value

                Dim g As SummaryInfo = New SummaryInfo With {.Value = n.GetValue(0), .SelectedFunction = n.GetValue(1), .ReturnedName = n.GetValue(2)}
                SummaryInfoList.Add(g)
                ' With no returned name, both the column name and the line take the function form.
                ' For example, sum on Amount gives SUM(Amount). With the returned name Total, the
                ' line is SUM(Amount) As Total and the column name is Total.
                If g.ReturnedName = "" Then

                    g.ColumnName = g.SelectedFunction.ToUpper & "(" & g.Value & ")"
                    st = st & g.SelectedFunction.ToUpper & "(" & g.Value & ")" & vbCrLf

                Else

                    g.ColumnName = g.ReturnedName
                    st = st & g.SelectedFunction.ToUpper & "(" & g.Value & ") As " & g.ReturnedName & vbCrLf

                End If


            End If

        Next

        Return st

    End Function

    'Optimize Filter Builder
    Private Function OptimizeSelections(view As ViewInfo) As String

        Dim st As String = ""

        For i As Integer = 0 To view.ReportFields.Count - 1

            ' Fields whose Type matches the localized select-filter text are written as quoted
            ' values.
            If view.ReportFields(i).Type = rm.GetString("msgSelectFilter") Then

                ' The trailing comma is left off only for the field in the last position of
                ' ReportFields. Its position among the select-filter fields alone does not matter.
                If i = view.ReportFields.Count - 1 Then

                    st = st & "'" & view.ReportFields(i).Value() & "'"

                Else

                    st = st & "'" & view.ReportFields(i).Value() & "'" & ", "

                End If

            Else


                ' Every other field is written after an opening bracket, using Value(True, True).
                If i = view.ReportFields.Count - 1 Then

                    st = st & "[" & view.ReportFields(i).Value(True, True)

                Else
                    st = st & "[" & view.ReportFields(i).Value(True, True) & vbNullString

                End If

            End If


        Next

        Return st

    End Function

#End Region
End Class
End Namespace
