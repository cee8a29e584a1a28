' Creates and edits join links between tables on two design canvases. The single-view canvas
' repaints through PanelLinking and takes its tables from RunInfo.View. The view-of-views canvas
' repaints through PanelVoVs, and its tables stand for whole views held in CurrentVoVBuilder. Each
' create method resolves the grandparent names of StartControl and EndControl to tables, builds a
' VDMTableLink on the source table's Links, and lists that table once in VDMSourceTables. The
' update methods only rewrite SelectedLink.Type and then invalidate a panel, while
' LinkingJoinColor maps each Type string to a colour; Option Compare Text makes the = and <>
' string tests and Select Case here case-insensitive.
Option Compare Text

Imports DevExpress.XtraEditors
Imports DevExpress.XtraTreeList.Nodes
Imports DevExpress.XtraBars
Imports System.ComponentModel

Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm
    Implements IAdvancedQueryAutocompleteHost

    ''' <summary>
    ''' The VDMUpdate and VoVUpdate methods only read this field and overwrite its Type, so it must
    ''' already hold the link to change when any of them runs.
    ''' </summary>
    Dim SelectedLink As VDMTableLink
    ''' <summary>
    ''' Any Type outside the five listed strings falls to Case Else and gets black, the same as
    ''' "Equal". Matching is case-insensitive under Option Compare Text, so "left" also gets the
    ''' orange (255,150,0).
    ''' </summary>
    Private Function LinkingJoinColor(linkType As String) As Color
        Select Case linkType
            Case "Implicit" : Return Color.Green
            Case "Equal" : Return Color.Black
            Case "Left" : Return Color.FromArgb(255, 150, 0)
            Case "Right" : Return Color.Gray
            Case "Full" : Return Color.Purple
            Case Else : Return Color.Black
        End Select
    End Function
    ''' <summary>
    ''' Adds a "Right" link between two views on the view-of-views canvas. A view that is not yet a
    ''' table in CurrentVoVBuilder is first turned into one, so a join can bring new tables in. The
    ''' other VoV join methods repeat these steps and differ only in the Type they set and in their
    ''' log name and number.
    ''' </summary>
    Private Sub VoVJoinRightOuter()
        Try
            Dim SourceTable, DestinationTable As VDMTable

            ' Each control's grandparent is named after the view it shows, and that name keys both
            ' the VoV job lookup and the table lookup. Either report is Nothing when no VoV job
            ' has that name, which matters only if a table has to be created below.
            Dim SourceReport As ViewInfo = ReturnVDMViewFromVoV(StartControl.Parent.Parent.Name)
            Dim DestinationReport As ViewInfo = ReturnVDMViewFromVoV(EndControl.Parent.Parent.Name)

            ' The lookup matches alias or table name. A table created by an earlier join on the
            ' same view has both set to the view name, so it is found again here instead of being
            ' created a second time.
            SourceTable = ReturnVDMTableByAlias(CurrentVoVBuilder, StartControl.Parent.Parent.Name)
            DestinationTable = ReturnVDMTableByAlias(CurrentVoVBuilder, EndControl.Parent.Parent.Name)

            If SourceTable Is Nothing Then
                SourceTable = New VDMTable With {
                    .TableName = StartControl.Parent.Parent.Name,
                    .TableAlias = StartControl.Parent.Parent.Name
                }
                ' The new table's fields come from the view's report fields. If SourceReport is
                ' Nothing, AddViewFields throws and control jumps to the Catch before this table
                ' is added.
                SourceTable.Fields = AddViewFields(SourceReport)
                CurrentVoVBuilder.ReportTables.Add(SourceTable)
            End If

            ' The source table is already in ReportTables at this point, so a failure while
            ' building the destination leaves that table in place with no link.
            If DestinationTable Is Nothing Then
                DestinationTable = New VDMTable With {
                    .TableName = EndControl.Parent.Parent.Name,
                    .TableAlias = EndControl.Parent.Parent.Name
                }
                DestinationTable.Fields = AddViewFields(DestinationReport)
                CurrentVoVBuilder.ReportTables.Add(DestinationTable)
            End If

            ' The link stores table aliases as strings and uses the control names as field names;
            ' the start control is always the source side.
            Dim NewLink As New VDMTableLink With {
                .SourceTable = SourceTable.TableAlias,
                .DestinationTable = DestinationTable.TableAlias,
                .SourceField = StartControl.Name,
                .DestinationField = EndControl.Name,
                .Type = "Right"
            }

            ' A table is listed in VDMSourceTables once, however many links it owns; a second join
            ' from the same table adds only the link.
            If CurrentVoVBuilder.VDMSourceTables.Contains(SourceTable) = False Then
                CurrentVoVBuilder.VDMSourceTables.Add(SourceTable)
            End If

            ' The link is stored only on the source table's Links; the destination table keeps no
            ' reference to it.
            SourceTable.Links.Add(NewLink)

            ' ChangesMade runs only on success; an exception skips both the repaint and this call.
            PanelVoVs.Invalidate()

            ChangesMade()
        Catch ex As Exception
            ' Each join method logs a warning under its own name and number (3083 here) together
            ' with the selected connection, then shows the error to the user.
            WriteLog(ProcessID, RunInfo.View.ViewName, "Error linking the tables. " + ex.Message, False, "VoVJoinRightOuter", "Warning", 3083, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
            XtraMessageBox.Show("Error linking the tables. " + ex.Message, "Linking Error")
            PanelLinking.Invalidate()
        End Try
    End Sub
    ''' <summary>
    ''' Same steps as VoVJoinRightOuter, with Type "Left" and log number 3084.
    ''' </summary>
    Private Sub VoVJoinLeftOuter()
        Try
            Dim SourceTable, DestinationTable As VDMTable

            Dim SourceReport As ViewInfo = ReturnVDMViewFromVoV(StartControl.Parent.Parent.Name)
            Dim DestinationReport As ViewInfo = ReturnVDMViewFromVoV(EndControl.Parent.Parent.Name)

            SourceTable = ReturnVDMTableByAlias(CurrentVoVBuilder, StartControl.Parent.Parent.Name)
            DestinationTable = ReturnVDMTableByAlias(CurrentVoVBuilder, EndControl.Parent.Parent.Name)

            If SourceTable Is Nothing Then
                SourceTable = New VDMTable With {
                    .TableName = StartControl.Parent.Parent.Name,
                    .TableAlias = StartControl.Parent.Parent.Name
                }
                SourceTable.Fields = AddViewFields(SourceReport)
                CurrentVoVBuilder.ReportTables.Add(SourceTable)
            End If

            If DestinationTable Is Nothing Then
                DestinationTable = New VDMTable With {
                    .TableName = EndControl.Parent.Parent.Name,
                    .TableAlias = EndControl.Parent.Parent.Name
                }
                DestinationTable.Fields = AddViewFields(DestinationReport)
                CurrentVoVBuilder.ReportTables.Add(DestinationTable)
            End If

            Dim NewLink As New VDMTableLink With {
                .SourceTable = SourceTable.TableAlias,
                .DestinationTable = DestinationTable.TableAlias,
                .SourceField = StartControl.Name,
                .DestinationField = EndControl.Name,
                .Type = "Left"
            }

            If CurrentVoVBuilder.VDMSourceTables.Contains(SourceTable) = False Then
                CurrentVoVBuilder.VDMSourceTables.Add(SourceTable)
            End If

            SourceTable.Links.Add(NewLink)

            PanelVoVs.Invalidate()

            ChangesMade()
        Catch ex As Exception
            WriteLog(ProcessID, RunInfo.View.ViewName, "Error linking the tables. " + ex.Message, False, "VoVJoinLeftOuter", "Warning", 3084, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
            XtraMessageBox.Show("Error linking the tables. " + ex.Message, "Linking Error")
            PanelLinking.Invalidate()
        End Try
    End Sub
    ''' <summary>
    ''' Same steps as VoVJoinRightOuter, with Type "Full" and log number 3085.
    ''' </summary>
    Private Sub VoVJoinFullOuter()
        Try
            Dim SourceTable, DestinationTable As VDMTable

            Dim SourceReport As ViewInfo = ReturnVDMViewFromVoV(StartControl.Parent.Parent.Name)
            Dim DestinationReport As ViewInfo = ReturnVDMViewFromVoV(EndControl.Parent.Parent.Name)

            SourceTable = ReturnVDMTableByAlias(CurrentVoVBuilder, StartControl.Parent.Parent.Name)
            DestinationTable = ReturnVDMTableByAlias(CurrentVoVBuilder, EndControl.Parent.Parent.Name)

            If SourceTable Is Nothing Then
                SourceTable = New VDMTable With {
                    .TableName = StartControl.Parent.Parent.Name,
                    .TableAlias = StartControl.Parent.Parent.Name
                }
                SourceTable.Fields = AddViewFields(SourceReport)
                CurrentVoVBuilder.ReportTables.Add(SourceTable)
            End If

            If DestinationTable Is Nothing Then
                DestinationTable = New VDMTable With {
                    .TableName = EndControl.Parent.Parent.Name,
                    .TableAlias = EndControl.Parent.Parent.Name
                }
                DestinationTable.Fields = AddViewFields(DestinationReport)
                CurrentVoVBuilder.ReportTables.Add(DestinationTable)
            End If

            Dim NewLink As New VDMTableLink With {
                .SourceTable = SourceTable.TableAlias,
                .DestinationTable = DestinationTable.TableAlias,
                .SourceField = StartControl.Name,
                .DestinationField = EndControl.Name,
                .Type = "Full"
            }

            If CurrentVoVBuilder.VDMSourceTables.Contains(SourceTable) = False Then
                CurrentVoVBuilder.VDMSourceTables.Add(SourceTable)
            End If

            SourceTable.Links.Add(NewLink)

            PanelVoVs.Invalidate()

            ChangesMade()
        Catch ex As Exception
            WriteLog(ProcessID, RunInfo.View.ViewName, "Error linking the tables. " + ex.Message, False, "VoVJoinFullOuter", "Warning", 3085, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
            XtraMessageBox.Show("Error linking the tables. " + ex.Message, "Linking Error")
            PanelLinking.Invalidate()
        End Try
    End Sub
    ''' <summary>
    ''' Same steps, creating an explicit "Equal" link with log number 3086; VoVJoinEqual differs by
    ''' creating "Implicit".
    ''' </summary>
    Private Sub VoVJoinEqualExplicit()
        Try
            Dim SourceTable, DestinationTable As VDMTable

            Dim SourceReport As ViewInfo = ReturnVDMViewFromVoV(StartControl.Parent.Parent.Name)
            Dim DestinationReport As ViewInfo = ReturnVDMViewFromVoV(EndControl.Parent.Parent.Name)

            SourceTable = ReturnVDMTableByAlias(CurrentVoVBuilder, StartControl.Parent.Parent.Name)
            DestinationTable = ReturnVDMTableByAlias(CurrentVoVBuilder, EndControl.Parent.Parent.Name)

            If SourceTable Is Nothing Then
                SourceTable = New VDMTable With {
                    .TableName = StartControl.Parent.Parent.Name,
                    .TableAlias = StartControl.Parent.Parent.Name
                }
                SourceTable.Fields = AddViewFields(SourceReport)
                CurrentVoVBuilder.ReportTables.Add(SourceTable)
            End If

            If DestinationTable Is Nothing Then
                DestinationTable = New VDMTable With {
                    .TableName = EndControl.Parent.Parent.Name,
                    .TableAlias = EndControl.Parent.Parent.Name
                }
                DestinationTable.Fields = AddViewFields(DestinationReport)
                CurrentVoVBuilder.ReportTables.Add(DestinationTable)
            End If

            Dim NewLink As New VDMTableLink With {
                .SourceTable = SourceTable.TableAlias,
                .DestinationTable = DestinationTable.TableAlias,
                .SourceField = StartControl.Name,
                .DestinationField = EndControl.Name,
                .Type = "Equal"
            }

            If CurrentVoVBuilder.VDMSourceTables.Contains(SourceTable) = False Then
                CurrentVoVBuilder.VDMSourceTables.Add(SourceTable)
            End If

            SourceTable.Links.Add(NewLink)

            PanelVoVs.Invalidate()

            ChangesMade()
        Catch ex As Exception
            WriteLog(ProcessID, RunInfo.View.ViewName, "Error linking the tables. " + ex.Message, False, "VoVJoinEqualExplicit", "Warning", 3086, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
            XtraMessageBox.Show("Error linking the tables. " + ex.Message, "Linking Error")
            PanelLinking.Invalidate()
        End Try
    End Sub
    ''' <summary>
    ''' Switches SelectedLink to "Implicit" and repaints PanelLinking, without calling ChangesMade.
    ''' If SelectedLink is Nothing, the assignment throws and the empty Catch leaves everything
    ''' unchanged without a message.
    ''' </summary>
    Private Sub VDMUpdateJoinImplicit()
        Try
            SelectedLink.Type = "Implicit"

            PanelLinking.Invalidate()
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' The view-of-views counterpart: after the type change it repaints PanelVoVs and calls
    ''' ChangesMade.
    ''' </summary>
    Private Sub VoVUpdateJoinImplicit()
        Try
            SelectedLink.Type = "Implicit"

            PanelVoVs.Invalidate()

            ChangesMade()
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Creates an "Implicit" link between two tables that must already exist in RunInfo.View,
    ''' because unlike the VoV methods this one never creates tables. A name that matches no table
    ''' leaves SourceTable or DestinationTable as Nothing, and reading its TableAlias throws into
    ''' the Catch before anything is added.
    ''' </summary>
    Private Sub VDMJoinEqual()
        Try
            Dim SourceTable As VDMTable = ReturnVDMTableByAlias(RunInfo.View, StartControl.Parent.Parent.Name)
            Dim DestinationTable As VDMTable = ReturnVDMTableByAlias(RunInfo.View, EndControl.Parent.Parent.Name)

            Dim NewLink As New VDMTableLink With {
                .SourceTable = SourceTable.TableAlias,
                .DestinationTable = DestinationTable.TableAlias,
                .SourceField = StartControl.Name,
                .DestinationField = EndControl.Name,
                .Type = "Implicit"
            }

            If RunInfo.View.VDMSourceTables.Contains(SourceTable) = False Then
                RunInfo.View.VDMSourceTables.Add(SourceTable)
            End If

            SourceTable.Links.Add(NewLink)

            ' The link is already stored at this point, so it stays even if the linked-field
            ' bookkeeping below fails, because the Catch does not remove it.
            PanelLinking.Invalidate()

            ' Linked fields are recorded only when multiple databases are enabled and the view
            ' uses more than one connection; with a single connection nothing is added to
            ' MDSLinkedFields.
            If VDMSettings.MultipleDatabase Then
                If RetrieveReportConnections().Count > 1 Then
                    ' Dim with As New and two names creates two separate ReportField instances,
                    ' one for each side of the join.
                    Dim LinkedField, LinkedField2 As New ReportField

                    LinkedField.Field = StartControl.Name
                    ' Schema keeps the raw TablePrefix, while Table gets the bare name. For
                    ' example, prefix "hr" with name "HR.Staff" is not stripped, because the
                    ' ordinal StartsWith is case-sensitive even under Option Compare Text, so
                    ' Table stays "HR.Staff".
                    LinkedField.Schema = SourceTable.TablePrefix
                    If SourceTable.TablePrefix <> "" AndAlso SourceTable.TableName.StartsWith(SourceTable.TablePrefix, StringComparison.Ordinal) Then
                        ' Only a leading prefix is removed (case-sensitive). For example, prefix
                        ' "dbo" with name "dbo.Orders" gives ".Orders", which the next step trims
                        ' to "Orders"; a name not starting with the prefix is kept whole.
                        LinkedField.Table = SourceTable.TableName.Substring(SourceTable.TablePrefix.Length)
                    Else
                        LinkedField.Table = SourceTable.TableName
                    End If
                    ' This also runs when no prefix was removed, so a name stored as ".Orders"
                    ' becomes "Orders"; only a single leading dot is dropped.
                    If LinkedField.Table.StartsWith(".") Then
                        LinkedField.Table = LinkedField.Table.Substring(1, LinkedField.Table.Length - 1)
                    End If
                    LinkedField.Connection = SourceTable.Connection

                    ' The destination side goes through the same prefix and dot stripping, using
                    ' its own table's prefix and connection.
                    LinkedField2.Field = EndControl.Name
                    LinkedField2.Schema = DestinationTable.TablePrefix
                    If DestinationTable.TablePrefix <> "" AndAlso DestinationTable.TableName.StartsWith(DestinationTable.TablePrefix, StringComparison.Ordinal) Then
                        LinkedField2.Table = DestinationTable.TableName.Substring(DestinationTable.TablePrefix.Length)
                    Else
                        LinkedField2.Table = DestinationTable.TableName
                    End If
                    If LinkedField2.Table.StartsWith(".") Then
                        LinkedField2.Table = LinkedField2.Table.Substring(1, LinkedField2.Table.Length - 1)
                    End If
                    LinkedField2.Connection = DestinationTable.Connection

                    LinkedField.Type = "Data Field"
                    LinkedField2.Type = "Data Field"

                    ' Each side is checked on its own under ReportField's equality, so one field
                    ' can be added while the other is already listed.
                    If RunInfo.View.MDSLinkedFields.Contains(LinkedField) = False Then
                        RunInfo.View.MDSLinkedFields.Add(LinkedField)
                    End If

                    If RunInfo.View.MDSLinkedFields.Contains(LinkedField2) = False Then
                        RunInfo.View.MDSLinkedFields.Add(LinkedField2)
                    End If
                End If
            End If
        Catch ex As Exception
            ' Log number 3087 identifies this method; the error is then shown and PanelLinking
            ' repainted.
            WriteLog(ProcessID, RunInfo.View.ViewName, "Error linking the tables. " + ex.Message, False, "VDMJoinEqual", "Warning", 3087, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
            XtraMessageBox.Show("Error linking the tables. " + ex.Message, "Linking Error")
            PanelLinking.Invalidate()
        End Try
    End Sub
    ''' <summary>
    ''' Returns the first VoV job whose ViewName equals ReportName, compared case-insensitively
    ''' under Option Compare Text, or Nothing when none matches.
    ''' </summary>
    Private Function ReturnVDMViewFromVoV(ReportName As String) As ViewInfo
        For x = 0 To CurrentVoVBuilder.VoVJobs.Count - 1
            If ReportName = CurrentVoVBuilder.VoVJobs(x).ViewName Then
                Return CurrentVoVBuilder.VoVJobs(x)
            End If
        Next
        Return Nothing
    End Function
    ''' <summary>
    ''' Builds one VDMField for each entry of Report.ReportFields by splitting its Value on dots and
    ''' looking up metadata for the resulting table and field names.
    ''' </summary>
    Private Function AddViewFields(Report As ViewInfo) As List(Of VDMField)
        Dim ReturnedFields As New List(Of VDMField)

        For x = 0 To Report.ReportFields.Count - 1
            Dim Items() As String = Split(Report.ReportFields(x).Value, ".")
            Dim TableName As String = ""
            Dim FieldName As String = ""
            ' With three or more parts, the first two form the table: "dbo.Orders.Total" gives
            ' table "dbo.Orders" and field "Total", and any parts after the third are ignored.
            ' "Orders.Total" gives "Orders" and "Total", and a value with no dot leaves both names
            ' empty.
            If Items.Count > 2 Then
                TableName = Items(0) & "." & Items(1)
                FieldName = Items(2)
            ElseIf Items.Count > 1 Then
                TableName = Items(0)
                FieldName = Items(1)
            End If

            Dim newField As New DevExpress.XtraEditors.Controls.ImageListBoxItem

            newField.Value = Report.ReportFields(x).Value
            newField.Description = Report.ReportFields(x).Value

            Dim SearchedField As New VDMField

            ' A plain table field is looked up in the report's own tables. The "@VDMEX" tag marks
            ' an expression, whose DataType goes through ReturnImageFromDatatype to set
            ' DataTypeIndex. The "@VDM" tag gets a fixed index of 4. These tag tests are
            ' case-insensitive under Option Compare Text.
            If TableName <> "@VDMEX" And TableName <> "@VDM" Then
                ' SearchedField is replaced by whatever ReturnVDMField returns, so the New
                ' VDMField above serves only the two tag branches.
                SearchedField = ReturnVDMField(ReturnVDMTable(Report, TableName), FieldName)
            ElseIf TableName = "@VDMEX" Then
                Dim CurrentFormula As VDMExpression
                ' An embedded expression is read from the view itself. Otherwise it is loaded from
                ' DefaultFormulasDirectory plus the database name plus "\" plus FieldName plus
                ' ".vdmex". That database belongs to the expression's connection as resolved
                ' against RunInfo.View, not against Report.
                If Report.EmbedExpressions Then
                    CurrentFormula = GlobalVars.ReadExpressionFromView(Report, FieldName)
                Else
                    CurrentFormula = ReadExpression(GlobalVars.VDMSettings.DefaultFormulasDirectory + GlobalVars.AppConnections.ReturnDatabase((GlobalVars.GetExpressionsConnection(RunInfo.View, FieldName))) + "\" + FieldName + ".vdmex", FieldName)
                End If
                SearchedField.DataTypeIndex = SmartFilteringProcessing.ReturnImageFromDatatype(CurrentFormula.DataType)
                SearchedField.FieldName = FieldName
            Else
                SearchedField.FieldName = FieldName
                SearchedField.DataTypeIndex = 4
            End If

            ' Every report field adds exactly one entry, so the result has the same count and
            ' order as Report.ReportFields.
            ReturnedFields.Add(SearchedField)
        Next

        Return ReturnedFields
    End Function
    ''' <summary>
    ''' Same steps as VoVJoinRightOuter, but the new link's Type is "Implicit", the same type
    ''' VDMJoinEqual creates on the single-view canvas; log number 3088.
    ''' </summary>
    Private Sub VoVJoinEqual()
        Try
            Dim SourceTable As VDMTable
            Dim DestinationTable As VDMTable

            Dim SourceReport As ViewInfo = ReturnVDMViewFromVoV(StartControl.Parent.Parent.Name)
            Dim DestinationReport As ViewInfo = ReturnVDMViewFromVoV(EndControl.Parent.Parent.Name)

            SourceTable = ReturnVDMTableByAlias(CurrentVoVBuilder, StartControl.Parent.Parent.Name)
            DestinationTable = ReturnVDMTableByAlias(CurrentVoVBuilder, EndControl.Parent.Parent.Name)

            If SourceTable Is Nothing Then
                SourceTable = New VDMTable With {
                    .TableName = StartControl.Parent.Parent.Name,
                    .TableAlias = StartControl.Parent.Parent.Name
                }
                SourceTable.Fields = AddViewFields(SourceReport)
                CurrentVoVBuilder.ReportTables.Add(SourceTable)
            End If

            If DestinationTable Is Nothing Then
                DestinationTable = New VDMTable With {
                    .TableName = EndControl.Parent.Parent.Name,
                    .TableAlias = EndControl.Parent.Parent.Name
                }
                DestinationTable.Fields = AddViewFields(DestinationReport)
                CurrentVoVBuilder.ReportTables.Add(DestinationTable)
            End If

            Dim NewLink As New VDMTableLink With {
                .SourceTable = SourceTable.TableAlias,
                .DestinationTable = DestinationTable.TableAlias,
                .SourceField = StartControl.Name,
                .DestinationField = EndControl.Name,
                .Type = "Implicit"
            }

            If CurrentVoVBuilder.VDMSourceTables.Contains(SourceTable) = False Then
                CurrentVoVBuilder.VDMSourceTables.Add(SourceTable)
            End If

            SourceTable.Links.Add(NewLink)

            PanelVoVs.Invalidate()

            ChangesMade()
        Catch ex As Exception
            WriteLog(ProcessID, RunInfo.View.ViewName, "Error linking the tables. " + ex.Message, False, "VoVJoinEqual", "Warning", 3088, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
            XtraMessageBox.Show("Error linking the tables. " + ex.Message, "Linking Error")
            PanelLinking.Invalidate()
        End Try
    End Sub
    ''' <summary>
    ''' Finds a table by name only, after passing both sides through IdentifierLookupName so they
    ''' are compared in the same form; the first match wins, and Nothing is returned when none
    ''' matches.
    ''' </summary>
    Private Function ReturnVDMTable(Report As ViewInfo, TableName As String) As VDMTable
        Dim LookupName = IdentifierLookupName(TableName)

        For x = 0 To Report.ReportTables.Count - 1
            If IdentifierLookupName(Report.ReportTables(x).TableName) = LookupName Then
                Return Report.ReportTables(x)
            End If
        Next
        Return Nothing
    End Function
    ''' <summary>
    ''' Same search, but a table matches on either its alias or its name. The first table in
    ''' ReportTables order wins, so an earlier table whose name equals a later table's alias is the
    ''' one returned.
    ''' </summary>
    Private Function ReturnVDMTableByAlias(Report As ViewInfo, TableName As String) As VDMTable
        Dim LookupName = IdentifierLookupName(TableName)

        For x = 0 To Report.ReportTables.Count - 1
            If IdentifierLookupName(Report.ReportTables(x).TableAlias) = LookupName OrElse IdentifierLookupName(Report.ReportTables(x).TableName) = LookupName Then
                Return Report.ReportTables(x)
            End If
        Next
        Return Nothing
    End Function
    ''' <summary>
    ''' Switches SelectedLink to "Equal"; of the VDMUpdate methods, this is the only one that also
    ''' calls ChangesMade.
    ''' </summary>
    Private Sub VDMUpdateJoinEqual()
        Try
            SelectedLink.Type = "Equal"

            PanelLinking.Invalidate()

            ChangesMade()
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Sets "Full" and repaints PanelLinking only, with no ChangesMade call.
    ''' </summary>
    Private Sub VDMUpdateJoinFull()
        Try
            SelectedLink.Type = "Full"

            PanelLinking.Invalidate()
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Like every VoVUpdate method, this repaints PanelVoVs and then calls ChangesMade after the
    ''' type change.
    ''' </summary>
    Private Sub VoVUpdateJoinEqual()
        Try
            SelectedLink.Type = "Equal"

            PanelVoVs.Invalidate()

            ChangesMade()
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Same as VoVUpdateJoinEqual, with "Full".
    ''' </summary>
    Private Sub VoVUpdateJoinFull()
        Try
            SelectedLink.Type = "Full"

            PanelVoVs.Invalidate()

            ChangesMade()
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Like VDMJoinEqual, but the link Type is "Equal" where VDMJoinEqual sets "Implicit"; log
    ''' number 3089.
    ''' </summary>
    Private Sub VDMJoinEqualExplicit()
        Try
            Dim SourceTable As VDMTable = ReturnVDMTableByAlias(RunInfo.View, StartControl.Parent.Parent.Name)
            Dim DestinationTable As VDMTable = ReturnVDMTableByAlias(RunInfo.View, EndControl.Parent.Parent.Name)

            Dim NewLink As New VDMTableLink With {
                .SourceTable = SourceTable.TableAlias,
                .DestinationTable = DestinationTable.TableAlias,
                .SourceField = StartControl.Name,
                .DestinationField = EndControl.Name,
                .Type = "Equal"
            }

            If RunInfo.View.VDMSourceTables.Contains(SourceTable) = False Then
                RunInfo.View.VDMSourceTables.Add(SourceTable)
            End If

            SourceTable.Links.Add(NewLink)

            PanelLinking.Invalidate()

            If VDMSettings.MultipleDatabase Then
                If RetrieveReportConnections().Count > 1 Then
                    Dim LinkedField, LinkedField2 As New ReportField

                    LinkedField.Field = StartControl.Name
                    LinkedField.Schema = SourceTable.TablePrefix
                    ' Same prefix stripping as in VDMJoinEqual. Only a leading prefix is removed,
                    ' and one leading dot is then dropped.
                    If SourceTable.TablePrefix <> "" AndAlso SourceTable.TableName.StartsWith(SourceTable.TablePrefix, StringComparison.Ordinal) Then
                        LinkedField.Table = SourceTable.TableName.Substring(SourceTable.TablePrefix.Length)
                    Else
                        LinkedField.Table = SourceTable.TableName
                    End If
                    If LinkedField.Table.StartsWith(".") Then
                        LinkedField.Table = LinkedField.Table.Substring(1, LinkedField.Table.Length - 1)
                    End If
                    LinkedField.Connection = SourceTable.Connection

                    LinkedField2.Field = EndControl.Name
                    LinkedField2.Schema = DestinationTable.TablePrefix
                    If DestinationTable.TablePrefix <> "" AndAlso DestinationTable.TableName.StartsWith(DestinationTable.TablePrefix, StringComparison.Ordinal) Then
                        LinkedField2.Table = DestinationTable.TableName.Substring(DestinationTable.TablePrefix.Length)
                    Else
                        LinkedField2.Table = DestinationTable.TableName
                    End If
                    If LinkedField2.Table.StartsWith(".") Then
                        LinkedField2.Table = LinkedField2.Table.Substring(1, LinkedField2.Table.Length - 1)
                    End If
                    LinkedField2.Connection = DestinationTable.Connection

                    LinkedField.Type = "Data Field"
                    LinkedField2.Type = "Data Field"

                    If RunInfo.View.MDSLinkedFields.Contains(LinkedField) = False Then
                        RunInfo.View.MDSLinkedFields.Add(LinkedField)
                    End If

                    If RunInfo.View.MDSLinkedFields.Contains(LinkedField2) = False Then
                        RunInfo.View.MDSLinkedFields.Add(LinkedField2)
                    End If
                End If
            End If
        Catch ex As Exception
            WriteLog(ProcessID, RunInfo.View.ViewName, "Error linking the tables. " + ex.Message, False, "VDMJoinEqualExplicit", "Warning", 3089, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
            XtraMessageBox.Show("Error linking the tables. " + ex.Message, "Linking Error")
            PanelLinking.Invalidate()
        End Try
    End Sub

    ''' <summary>
    ''' Sets "Left" on SelectedLink and repaints PanelLinking without ChangesMade;
    ''' VDMUpdateRightJoin below does the same with "Right".
    ''' </summary>
    Private Sub VDMUpdateLeftJoin()
        Try
            SelectedLink.Type = "Left"

            PanelLinking.Invalidate()
        Catch ex As Exception

        End Try
    End Sub
    Private Sub VDMUpdateRightJoin()
        Try
            SelectedLink.Type = "Right"

            PanelLinking.Invalidate()
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Sets "Left" and, like the other VoVUpdate methods, calls ChangesMade after the repaint.
    ''' </summary>
    Private Sub VoVUpdateLeftJoin()
        Try
            SelectedLink.Type = "Left"

            PanelVoVs.Invalidate()

            ChangesMade()
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Same as VoVUpdateLeftJoin, with "Right".
    ''' </summary>
    Private Sub VoVUpdateRightJoin()
        Try
            SelectedLink.Type = "Right"

            PanelVoVs.Invalidate()

            ChangesMade()
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Like VDMJoinEqual, but creates a "Left" link. Its Catch only writes the log entry, under the
    ''' name "JoinLeftOuter" and number 3090, with no message box and no repaint.
    ''' </summary>
    Private Sub VDMJoinLeftOuter()
        Try
            Dim SourceTable As VDMTable = ReturnVDMTableByAlias(RunInfo.View, StartControl.Parent.Parent.Name)
            Dim DestinationTable As VDMTable = ReturnVDMTableByAlias(RunInfo.View, EndControl.Parent.Parent.Name)

            Dim NewLink As New VDMTableLink With {
                .SourceTable = SourceTable.TableAlias,
                .DestinationTable = DestinationTable.TableAlias,
                .SourceField = StartControl.Name,
                .DestinationField = EndControl.Name,
                .Type = "Left"
            }

            If RunInfo.View.VDMSourceTables.Contains(SourceTable) = False Then
                RunInfo.View.VDMSourceTables.Add(SourceTable)
            End If

            SourceTable.Links.Add(NewLink)

            PanelLinking.Invalidate()

            ' Linked fields for multiple databases are recorded exactly as in VDMJoinEqual, under
            ' the same two conditions.
            If VDMSettings.MultipleDatabase Then
                If RetrieveReportConnections().Count > 1 Then
                    Dim LinkedField, LinkedField2 As New ReportField

                    LinkedField.Field = StartControl.Name
                    LinkedField.Schema = SourceTable.TablePrefix
                    If SourceTable.TablePrefix <> "" AndAlso SourceTable.TableName.StartsWith(SourceTable.TablePrefix, StringComparison.Ordinal) Then
                        LinkedField.Table = SourceTable.TableName.Substring(SourceTable.TablePrefix.Length)
                    Else
                        LinkedField.Table = SourceTable.TableName
                    End If
                    If LinkedField.Table.StartsWith(".") Then
                        LinkedField.Table = LinkedField.Table.Substring(1, LinkedField.Table.Length - 1)
                    End If
                    LinkedField.Connection = SourceTable.Connection

                    LinkedField2.Field = EndControl.Name
                    LinkedField2.Schema = DestinationTable.TablePrefix
                    If DestinationTable.TablePrefix <> "" AndAlso DestinationTable.TableName.StartsWith(DestinationTable.TablePrefix, StringComparison.Ordinal) Then
                        LinkedField2.Table = DestinationTable.TableName.Substring(DestinationTable.TablePrefix.Length)
                    Else
                        LinkedField2.Table = DestinationTable.TableName
                    End If
                    If LinkedField2.Table.StartsWith(".") Then
                        LinkedField2.Table = LinkedField2.Table.Substring(1, LinkedField2.Table.Length - 1)
                    End If
                    LinkedField2.Connection = DestinationTable.Connection

                    LinkedField.Type = "Data Field"
                    LinkedField2.Type = "Data Field"

                    If RunInfo.View.MDSLinkedFields.Contains(LinkedField) = False Then
                        RunInfo.View.MDSLinkedFields.Add(LinkedField)
                    End If

                    If RunInfo.View.MDSLinkedFields.Contains(LinkedField2) = False Then
                        RunInfo.View.MDSLinkedFields.Add(LinkedField2)
                    End If
                End If
            End If
        Catch ex As Exception
            WriteLog(ProcessID, RunInfo.View.ViewName, "Error linking the tables. " + ex.Message, False, "JoinLeftOuter", "Warning", 3090, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
        End Try
    End Sub

End Class
