' Creates and retypes links between tables, which are drawn on two panels. CallingControl and
' CallingControl2 hold the source and destination field controls: each control's Name is the field
' name, and its grandparent's Name is the table alias or view name. SetLink and SetVoVLink add a
' link to the active job's view. SetVoVALink adds a link to the shared ViewFormulas, first
' creating table entries for views from their report fields. The Type methods change the type of
' WorkingTableLink and repaint the panel. Option Compare Text makes the = and <> string tests
' below case-insensitive.
Option Compare Text

Imports System.Data.OleDb
Imports System.ComponentModel
Imports VDM.SpecialForms
Imports DevExpress.XtraCharts
Imports DevExpress.XtraPivotGrid
Imports DevExpress.XtraRichEdit
Imports DevExpress.XtraRichEdit.API.Native
Imports DevExpress.XtraEditors
Imports DevExpress.XtraEditors.Controls
Imports DevExpress.XtraTreeList
Imports DevExpress.XtraTreeList.Nodes
Imports DevExpress.XtraReports.UI
Imports DevExpress.XtraGrid
Imports DevExpress.XtraGrid.Views
Imports DevExpress.XtraBars.Docking
Imports DevExpress.Office.Utils
Imports DevExpress.LookAndFeel
Imports DevExpress.XtraBars
Imports DevExpress.XtraSpellChecker

Namespace VDM
Partial Public Class VDMMain
	Inherits DevExpress.XtraBars.Ribbon.RibbonForm

#Region "Declarations"
	''' <summary>
	''' Source field control for the next link, set before SetLink, SetVoVLink or SetVoVALink runs;
	''' Parent.Parent.Name is looked up as the source table alias.
	''' </summary>
	Dim CallingControl As Control
	''' <summary>
	''' Destination field control, read the same way as CallingControl.
	''' </summary>
	Dim CallingControl2 As Control

	''' <summary>
	''' Link whose type the Type methods change; if it is Nothing, the resulting exception is caught
	''' and ignored there.
	''' </summary>
	Dim WorkingTableLink As VDMTableLink

#End Region

    ''' <summary>
    ''' Adds an Inner link between the two calling controls' tables in the active view. When several
    ''' databases are enabled and more than one schema is listed, it also records both fields as
    ''' MDS-linked fields.
    ''' </summary>
    Private Sub SetVoVLink()
        Try
            ' FindTableByAlias returns Nothing for an unknown alias, so the property reads below
            ' then throw and control moves to the Catch.
            Dim SourceTable As VDMTable = FindTableByAlias(MyGlobals.ActiveJob.View, Me.CallingControl.Parent.Parent.Name)
            Dim DestinationTable As VDMTable = FindTableByAlias(MyGlobals.ActiveJob.View, Me.CallingControl2.Parent.Parent.Name)

            Dim TempTableLink As New VDMTableLink
            TempTableLink.SourceTable = SourceTable.TableAlias
            TempTableLink.DestinationTable = DestinationTable.TableAlias
            TempTableLink.SourceField = Me.CallingControl.Name
            TempTableLink.DestinationField = Me.CallingControl2.Name
            TempTableLink.Type = VDMTableLink.LinkTypeEnum.Inner

            ' The source table is listed in VDMSourceTables at most once, as judged by its
            ' Contains check, so repeated links from one table do not list it again.
            If Not MyGlobals.ActiveJob.View.VDMSourceTables.Contains(SourceTable) Then
                MyGlobals.ActiveJob.View.VDMSourceTables.Add(SourceTable)
            End If

            ' No duplicate check is made here, so linking the same pair twice stores two links.
            SourceTable.Links.Add(TempTableLink)

            ' Repaints the panel so the new link is drawn.
            Me.PanelLinking.Invalidate()

            If MyGlobals.App.MultipleDatabase Then
                ' The MDS field records are only kept when GetSchemaList returns more than one
                ' entry.
                Dim TempList As List(Of String) = GetSchemaList

                If TempList.Count > 1 Then

                    Dim TempField As New ReportField
                    Dim TempField2 As New ReportField

                    TempField.Field = Me.CallingControl.Name
                    TempField.Schema = SourceTable.TablePrefix

                    ' Strips the schema prefix from the table name. Example: TableName
                    ' "dbo.Orders" with prefix "dbo" gives ".Orders", and the leading dot is
                    ' removed next. Replace removes every occurrence of the prefix, not just the
                    ' leading one.
                    If SourceTable.TablePrefix <> "" Then
                        TempField.Table = SourceTable.TableName.Replace(SourceTable.TablePrefix, "")
                    Else
                        TempField.Table = SourceTable.TableName
                    End If

                    If TempField.Table.StartsWith(".") Then
                        ' Drops only the first character, the dot left behind by the prefix
                        ' removal.
                        TempField.Table = TempField.Table.Substring(1, TempField.Table.Length - 1)
                    End If

                    TempField.Connection = SourceTable.Connection

                    TempField2.Field = Me.CallingControl2.Name

                    TempField2.Schema = DestinationTable.TablePrefix

                    If DestinationTable.TablePrefix <> "" Then
                        TempField2.Table = DestinationTable.TableName.Replace(DestinationTable.TablePrefix, "")
                    Else
                        TempField2.Table = DestinationTable.TableName
                    End If

                    If TempField2.Table.StartsWith(".") Then
                        TempField2.Table = TempField2.Table.Substring(1, TempField2.Table.Length - 1)
                    End If

                    TempField2.Connection = DestinationTable.Connection

                    ' Both ends are tagged MDSLink whatever the VDMTableLink type is.
                    TempField.Type = ReportField.LinkType.MDSLink
                    TempField2.Type = ReportField.LinkType.MDSLink

                    ' Contains decides by ReportField equality whether an equal entry is already
                    ' present, which keeps the list free of repeats.
                    If Not MyGlobals.ActiveJob.View.MDSLinkedFields.Contains(TempField) Then
                        MyGlobals.ActiveJob.View.MDSLinkedFields.Add(TempField)
                    End If

                    If Not MyGlobals.ActiveJob.View.MDSLinkedFields.Contains(TempField2) Then
                        MyGlobals.ActiveJob.View.MDSLinkedFields.Add(TempField2)
                    End If
                End If
            End If

        Catch ex As Exception
            ' Logs the failure with code 3087 and shows it to the user, then repaints so a
            ' half-made link is redrawn from the stored state.
            MyGlobals.AddEvent(MyGlobals.EvFeedback, MyGlobals.ActiveJob.View.ViewName, MyGlobals.MessagesList.Item(50) & ex.Message, False, MyGlobals.MessagesList.Item(51), MyGlobals.Warning, 3087, MyGlobals.DataSource.ReturnConnection(MyGlobals.DataSource.SelectedConnection))
            Dim result As DialogResult = DevExpress.XtraEditors.XtraMessageBox.Show(MyGlobals.MessagesList.Item(50) & ex.Message, MyGlobals.MessagesList.Item(52))
            Me.PanelLinking.Invalidate()
        End Try



    End Sub
    ''' <summary>
    ''' Returns the first VoV job whose ViewName matches, case-insensitively, or Nothing when none
    ''' does.
    ''' </summary>
    Private Function FindViewInfo(ByVal TableName As String) As ViewInfo
        For Ct As Integer = 0 To MyGlobals.ViewFormulas.VoVJobs.Count - 1
            If TableName = MyGlobals.ViewFormulas.VoVJobs(Ct).ViewName Then
                Return MyGlobals.ViewFormulas.VoVJobs(Ct)
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Builds one VDMField per report field of the view, in the same order, so the view can be
    ''' treated as a table by SetVoVALink.
    ''' </summary>
    Private Function GetFieldsFromViewInfo(ByVal ViewInfo As ViewInfo) As List(Of VDMField)
        Dim TempFieldList As New List(Of VDMField)

        For Ct As Integer = 0 To ViewInfo.ReportFields.Count - 1
            ' Splits the dotted value. Example: "dbo.Orders.Id" gives table "dbo.Orders" and field
            ' "Id". "Orders.Id" gives table "Orders" and field "Id". A value with no dot leaves
            ' both empty. With four parts, "a.b.c.d" gives table "a.b" and field "c".
            Dim Tokens() As String = Split(ViewInfo.ReportFields(Ct).Value, ".")
            Dim TableName As String = ""
            Dim FieldName As String = ""
            If Tokens.Count > 2 Then
                TableName = Tokens(0) & "." & Tokens(1)
                FieldName = Tokens(2)
            ElseIf Tokens.Count > 1 Then
                TableName = Tokens(0)
                FieldName = Tokens(1)
            End If

            Dim TempListBoxItem As New DevExpress.XtraEditors.Controls.ImageListBoxItem
            TempListBoxItem.Value = ViewInfo.ReportFields(Ct).Value
            TempListBoxItem.Description = ViewInfo.ReportFields(Ct).Value

            Dim TempField As New VDMField
            ' Ordinary columns are found in the view's own tables by name, and the found field
            ' replaces the new VDMField.
            If TableName <> MyGlobals.FormulaPrefix & MyGlobals.Parameter And TableName <> MyGlobals.Stack Then
                TempField = GetFieldByName(FindTableByName(ViewInfo, TableName), FieldName)
            Else
                ' Parameter formulas get their data type from the loaded expression, which comes
                ' from the view itself when expressions are embedded. Otherwise it is read from
                ' the formula directory, under a folder for the connection's database and then the
                ' field name.
                If TableName = MyGlobals.FormulaPrefix & MyGlobals.Parameter Then
                    Dim Expression As VDMExpression
                    If ViewInfo.EmbedExpressions Then
                        Expression = LoadExpression(ViewInfo, FieldName)
                    Else
                        Expression = LoadSingleFormula(MyGlobals.App.DefaultFormulasDirectory & MyGlobals.DataSource.ReturnDatabase(GetViewInfoConnection(MyGlobals.ActiveJob.View, FieldName)) & "\" & FieldName & "\", FieldName)
                    End If
                    TempField.DataTypeIndex = DataTypeHelper.ToFieldDataType(Expression.DataType)
                    TempField.FieldName = FieldName

                Else
                    ' Stack entries have no source table and are typed as literal strings.
                    TempField.FieldName = FieldName
                    TempField.DataTypeIndex = VDMField.DataTypeEnum.LiteralString
                End If


            End If

            TempFieldList.Add(TempField)
        Next

        Return TempFieldList

    End Function

    ''' <summary>
    ''' Links two views held in ViewFormulas. A view with no table entry yet gets one, with name and
    ''' alias equal to the view name and fields from GetFieldsFromViewInfo, so later calls find it
    ''' by alias.
    ''' </summary>
    Private Sub SetVoVALink()
        Try
            Dim SourceViewInfo As ViewInfo = FindViewInfo(Me.CallingControl.Parent.Parent.Name)
            Dim DestinationViewInfo As ViewInfo = FindViewInfo(Me.CallingControl2.Parent.Parent.Name)

            Dim SourceTable As VDMTable = FindTableByAlias(MyGlobals.ViewFormulas, Me.CallingControl.Parent.Parent.Name)
            Dim DestinationTable As VDMTable = FindTableByAlias(MyGlobals.ViewFormulas, Me.CallingControl2.Parent.Parent.Name)

            If SourceTable Is Nothing Then
                SourceTable = New VDMTable
                SourceTable.TableName = Me.CallingControl.Parent.Parent.Name
                SourceTable.TableAlias = Me.CallingControl.Parent.Parent.Name

                ' If FindViewInfo found no view, this call throws before the table is added, and
                ' the Catch reports it.
                SourceTable.Fields = GetFieldsFromViewInfo(SourceViewInfo)

                MyGlobals.ViewFormulas.ReportTables.Add(SourceTable)
            End If

            If DestinationTable Is Nothing Then
                DestinationTable = New VDMTable
                DestinationTable.TableName = Me.CallingControl2.Parent.Parent.Name
                DestinationTable.TableAlias = Me.CallingControl2.Parent.Parent.Name

                DestinationTable.Fields = GetFieldsFromViewInfo(DestinationViewInfo)

                MyGlobals.ViewFormulas.ReportTables.Add(DestinationTable)
            End If



            ' The link always starts as Inner; its type is changed afterwards through
            ' WorkingTableLink.
            Dim TempTableLink As New VDMTableLink
            TempTableLink.SourceTable = SourceTable.TableAlias
            TempTableLink.DestinationTable = DestinationTable.TableAlias
            TempTableLink.SourceField = Me.CallingControl.Name
            TempTableLink.DestinationField = Me.CallingControl2.Name
            TempTableLink.Type = VDMTableLink.LinkTypeEnum.Inner

            ' Same single-listing rule as in SetVoVLink, applied to ViewFormulas.
            If Not MyGlobals.ViewFormulas.VDMSourceTables.Contains(SourceTable) Then
                MyGlobals.ViewFormulas.VDMSourceTables.Add(SourceTable)
            End If

            SourceTable.Links.Add(TempTableLink)

            ' Repaints the view-of-views panel so the new link is drawn.
            Me.PanelVoVs.Invalidate()

        Catch ex As Exception
            ' Logs with code 3088 and message 53, and shows the error to the user.
            MyGlobals.AddEvent(MyGlobals.EvFeedback, MyGlobals.ActiveJob.View.ViewName, MyGlobals.MessagesList.Item(50) & ex.Message, False, MyGlobals.MessagesList.Item(53), MyGlobals.Warning, 3088, MyGlobals.DataSource.ReturnConnection(MyGlobals.DataSource.SelectedConnection))
            Dim result As DialogResult = DevExpress.XtraEditors.XtraMessageBox.Show(MyGlobals.MessagesList.Item(50) & ex.Message, MyGlobals.MessagesList.Item(52))
            Me.PanelLinking.Invalidate()
        End Try

    End Sub
    ''' <summary>
    ''' Returns the first table whose TableName matches, case-insensitively, or Nothing.
    ''' </summary>
    Private Function FindTableByName(ByVal ViewInfo As ViewInfo, ByVal TableName As String) As VDMTable
        For Ct As Integer = 0 To ViewInfo.ReportTables.Count - 1
            If ViewInfo.ReportTables(Ct).TableName = TableName Then
                Return ViewInfo.ReportTables(Ct)
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Same search as FindTableByName but on TableAlias. Link creation uses it because the
    ''' controls' grandparent names are aliases.
    ''' </summary>
    Private Function FindTableByAlias(ByVal ViewInfo As ViewInfo, ByVal TableName As String) As VDMTable
        For Ct As Integer = 0 To ViewInfo.ReportTables.Count - 1
            If ViewInfo.ReportTables(Ct).TableAlias = TableName Then
                Return ViewInfo.ReportTables(Ct)
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Marks the working link as MDS master, repaints the linking panel and refreshes feedback.
    ''' Errors are ignored.
    ''' </summary>
    Private Sub Type1Link()

        Try
            Me.WorkingTableLink.Type = VDMTableLink.LinkTypeEnum.MDS_Master
            Me.PanelLinking.Invalidate()

            GlobalFeedback()


        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Marks the working link as MDS slave and repaints. Unlike Type1Link and the view-of-views
    ''' versions, it does not call GlobalFeedback.
    ''' </summary>
    Private Sub Type2Link()

        Try
            Me.WorkingTableLink.Type = VDMTableLink.LinkTypeEnum.MDS_Slave
            Me.PanelLinking.Invalidate()
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' View-of-views version of Type1Link; it repaints PanelVoVs instead of PanelLinking.
    ''' </summary>
    Private Sub Type1VoVLink()
        Try
            Me.WorkingTableLink.Type = VDMTableLink.LinkTypeEnum.MDS_Master
            Me.PanelVoVs.Invalidate()
            GlobalFeedback()

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' View-of-views version of Type2Link, which also calls GlobalFeedback.
    ''' </summary>
    Private Sub Type2VoVLink()

        Try
            Me.WorkingTableLink.Type = VDMTableLink.LinkTypeEnum.MDS_Slave
            Me.PanelVoVs.Invalidate()
            GlobalFeedback()

        Catch ex As Exception

        End Try

    End Sub


    ''' <summary>
    ''' Same steps as SetVoVLink except that the new link starts as MDS_Master instead of Inner.
    ''' Errors are logged with code 3089.
    ''' </summary>
    Private Sub SetLink()
        Try

            Dim SourceTable As VDMTable = FindTableByAlias(MyGlobals.ActiveJob.View, Me.CallingControl.Parent.Parent.Name)
            Dim DestinationTable As VDMTable = FindTableByAlias(MyGlobals.ActiveJob.View, Me.CallingControl2.Parent.Parent.Name)



            Dim TempTableLink As New VDMTableLink
            TempTableLink.SourceTable = SourceTable.TableAlias
            TempTableLink.DestinationTable = DestinationTable.TableAlias
            TempTableLink.SourceField = Me.CallingControl.Name
            TempTableLink.DestinationField = Me.CallingControl2.Name
            ' The MDS_Master start type is the only difference from SetVoVLink's link.
            TempTableLink.Type = VDMTableLink.LinkTypeEnum.MDS_Master

            If Not MyGlobals.ActiveJob.View.VDMSourceTables.Contains(SourceTable) Then
                MyGlobals.ActiveJob.View.VDMSourceTables.Add(SourceTable)
            End If

            SourceTable.Links.Add(TempTableLink)

            Me.PanelLinking.Invalidate()

            If MyGlobals.App.MultipleDatabase = True Then

                Dim TempList As List(Of String) = GetSchemaList

                If TempList.Count > 1 Then

                    Dim TempField As New ReportField
                    Dim TempField2 As New ReportField

                    TempField.Field = Me.CallingControl.Name
                    TempField.Schema = SourceTable.TablePrefix
                    If SourceTable.TablePrefix <> "" Then
                        TempField.Table = SourceTable.TableName.Replace(SourceTable.TablePrefix, "")
                    Else
                        TempField.Table = SourceTable.TableName
                    End If

                    If TempField.Table.StartsWith(".") Then
                        TempField.Table = TempField.Table.Substring(1, TempField.Table.Length - 1)
                    End If

                    TempField.Connection = SourceTable.Connection

                    TempField2.Field = Me.CallingControl2.Name
                    TempField2.Schema = DestinationTable.TablePrefix


                    If DestinationTable.TablePrefix <> "" Then
                        TempField2.Table = DestinationTable.TableName.Replace(DestinationTable.TablePrefix, "")
                    Else
                        TempField2.Table = DestinationTable.TableName
                    End If

                    If TempField2.Table.StartsWith(".") Then
                        TempField2.Table = TempField2.Table.Substring(1, TempField2.Table.Length - 1)

                    End If

                    TempField2.Connection = DestinationTable.Connection

                    TempField.Type = ReportField.LinkType.MDSLink
                    TempField2.Type = ReportField.LinkType.MDSLink

                    If Not MyGlobals.ActiveJob.View.MDSLinkedFields.Contains(TempField) Then
                        MyGlobals.ActiveJob.View.MDSLinkedFields.Add(TempField)
                    End If

                    If Not MyGlobals.ActiveJob.View.MDSLinkedFields.Contains(TempField2) Then

                        MyGlobals.ActiveJob.View.MDSLinkedFields.Add(TempField2)
                    End If
                End If



            End If

        Catch ex As Exception
            MyGlobals.AddEvent(MyGlobals.EvFeedback, MyGlobals.ActiveJob.View.ViewName, MyGlobals.MessagesList.Item(50) & ex.Message, False, MyGlobals.MessagesList.Item(54), MyGlobals.Warning, 3089, MyGlobals.DataSource.ReturnConnection(MyGlobals.DataSource.SelectedConnection))
            ' Shows the error text with the same caption as the other link methods.
            DevExpress.XtraEditors.XtraMessageBox.Show(MyGlobals.MessagesList.Item(50) & ex.Message, MyGlobals.MessagesList.Item(52))
            Me.PanelLinking.Invalidate()
        End Try



    End Sub

    ''' <summary>
    ''' Sets the H master type on the working link and repaints, without calling GlobalFeedback.
    ''' Errors are ignored.
    ''' </summary>
    Private Sub Type1HLink()

        Try
            Me.WorkingTableLink.Type = VDMTableLink.LinkTypeEnum.H_Master
            Me.PanelLinking.Invalidate()
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Sets the H slave type on the working link and repaints, without calling GlobalFeedback.
    ''' </summary>
    Private Sub Type2HLink()

        Try
            Me.WorkingTableLink.Type = VDMTableLink.LinkTypeEnum.H_Slave
            Me.PanelLinking.Invalidate()
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' View-of-views version of Type1HLink; it repaints PanelVoVs and refreshes feedback.
    ''' </summary>
    Private Sub Type1VoVHLink()

        Try
            Me.WorkingTableLink.Type = VDMTableLink.LinkTypeEnum.H_Master
            Me.PanelVoVs.Invalidate()
            GlobalFeedback()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' View-of-views version of Type2HLink; it repaints PanelVoVs and refreshes feedback.
    ''' </summary>
    Private Sub Type2VoVHLink()

        Try
            Me.WorkingTableLink.Type = VDMTableLink.LinkTypeEnum.H_Slave
            Me.PanelVoVs.Invalidate()
            GlobalFeedback()
        Catch ex As Exception

        End Try
    End Sub

End Class
End Namespace
