' Handles drops onto the report field list in one of two ways. When IsDragRecord is set, it
' reorders an item already in lstReportFields and makes the same move in the current view's
' ReportFields collection. Otherwise it reads the first selected node of the tvFiles tree and adds
' a whole table or a single field to the current view. Which one it adds depends on the node's
' level, the MultipleDatabase setting and whether the owning connection prefixes schema names.
' Before the add, it may switch or reopen the connection and load a file-based table definition,
' and any exception is reported through the main form's dialog. Option Compare Text makes every
' string = and <> here case-insensitive, so node names such as "File Systems" and cached file
' table names match regardless of case.
Option Compare Text

Imports DevExpress.Utils.Drawing.Animation
Imports U2.Data
Imports System.IO
Imports U2.Data.Client
Imports System.Drawing.Printing
Imports DevExpress.LookAndFeel
Imports DevExpress.XtraBars
Imports DevExpress.XtraBars.Ribbon
Imports DevExpress.XtraEditors
Imports System.Drawing
Imports System.Linq
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Data.Odbc
Imports Oracle.ManagedDataAccess.Client
Imports InterSystems.Data.CacheClient
Imports NAudio.Wave
Imports DevExpress.XtraTreeList
Imports Newtonsoft.Json
Imports System.Net.Http
Imports System.net.http.Headers
Imports DevExpress.XtraReports.Parameters
Imports DevExpress.XtraTreeList.Nodes
Imports DevExpress.XtraBars.Docking2010.Views
Imports InterSystems.Data.IRISClient
Imports System.IO.Compression
Imports VDM.DataModels
Imports CrystalDecisions.ReportAppServer.ClientDoc
Imports CrystalDecisions.Shared
Imports System.Web.Services
Imports System.Linq.Expressions

Namespace VDM
    Partial Public Class VDMMain
        Inherits DevExpress.XtraBars.Ribbon.RibbonForm

        ''' <summary>
        ''' Two shared flags steer this handler: IsDragRecord selects the internal reorder path, and
        ''' VDM.MainForm.IsDragging is cleared by most paths once their table or field has been
        ''' added.
        ''' </summary>
        Private Sub lstReportFields_DragDrop(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles lstReportFields.DragDrop
            '******************************************************************************
            'Execute the drag drop on the selected query field and destination table
            'records...
            '******************************************************************************
            Try
                ' The grid is refreshed here and again after a reorder, so it shows the list both
                ' before and after the move.
                RefreshECurrentQueryGrid()
                ' The drag text is converted implicitly to Integer and is used as an index only on
                ' the reorder path; text that is not numeric makes the conversion throw, and the
                ' Catch below reports it.
                Dim NodeIndex As Integer = e.Data.GetData(DataFormats.Text) 'get the node being dragged...
                ' IndexFromPoint needs client coordinates, so the screen point carried by e is
                ' converted first; the result is -1 when the drop point is not over an item, for
                ' example below the last entry.
                Dim RecordIndex As Integer = lstReportFields.IndexFromPoint(lstReportFields.PointToClient(New Point(e.X, e.Y)))

                If IsDragRecord = True Then
                    ' Only text payloads are moved; any other format skips the move but still
                    ' reaches the flag resets below.
                    If e.Data.GetDataPresent(DataFormats.Text) Then
                        Dim NewItemName As String  'find the current object on this index...
                        Dim FieldValue As Object
                        '--------------------------------------------------------------------------------------
                        'remove the fields node and insert the new node at the target position...
                        '--------------------------------------------------------------------------------------
                        If RecordIndex <> -1 Then
                            FieldValue = lstReportFields.Items(NodeIndex)
                            lstReportFields.Items.Remove(FieldValue)
                            lstReportFields.Items.Insert(RecordIndex, FieldValue)
                            ' Selecting the moved item makes it the SelectedItem read below to
                            ' find the matching report field.
                            lstReportFields.SetSelected(RecordIndex, True)

                        End If
                        '--------------------------------------------------------------------------------------
                        'find the source field object in the report fields collection and remove the from
                        'the current position and insert into the target Index...
                        '--------------------------------------------------------------------------------------
                        NewItemName = lstReportFields.SelectedItem.ToString
                        ' The same NodeIndex and RecordIndex used on the list box are applied to
                        ' ReportFields, so the move only lands on the right entry while that
                        ' collection stays in the same order as the list items. Exit For stops at
                        ' the first field whose Value matches, so a duplicated name moves once.
                        For GIndex As Integer = 0 To VDM.MainForm.VDMViewSource.View.ReportFields.Count - 1
                            If RecordIndex <> -1 AndAlso VDM.MainForm.VDMViewSource.View.ReportFields.Item(GIndex).Value = NewItemName Then
                                Dim FieldItem As ReportField = VDM.MainForm.VDMViewSource.View.ReportFields.Item(GIndex)
                                ' FieldItem is taken from the matching position but removed by
                                ' NodeIndex; these are the same entry only while the list and the
                                ' collection are aligned as described above.
                                VDM.MainForm.VDMViewSource.View.ReportFields.RemoveAt(NodeIndex)
                                VDM.MainForm.VDMViewSource.View.ReportFields.Insert(RecordIndex, FieldItem)
                                Exit For
                            End If
                        Next
                    End If
                    ' Clearing both flags ends the reorder, so the next drop takes the tree path
                    ' unless IsDragRecord is set again.
                    IsDragRecord = False
                    RefreshECurrentQueryGrid()
                    VDM.MainForm.IsDragging = False
                Else

                    'following line of code handles if the focused node is of a different type and you try to assign but when in a view
                    If tvFiles.FocusedNode.GetValue(0) <> FileTypes.View Then

                        ' FocussedNode becomes the first selected node rather than the focused
                        ' one, and the old value is kept in PreviousNode; every branch below reads
                        ' the dropped node through FocussedNode.
                        PreviousNode = FocussedNode
                        FocussedNode = tvFiles.Selection(0)

                        ' Keeps tvAdvQueryFiles focused on the node whose Database column matches
                        ' the focused tvFiles value, so both trees point at the same item.
                        tvAdvQueryFiles.FocusedNode = tvAdvQueryFiles.FindNodeByFieldValue("Database", tvFiles.FocusedNode.GetValue(0))

                        Dim IsTable As Integer

                        ' Despite its name, IsTable holds a level number. The branches compare it
                        ' with 0 to 3 and pass the same number to GetAncestorNode to reach the
                        ' node whose Database text names the connection.
                        IsTable = getNodeLevel(tvFiles.Selection(0), 0)


                        ' The view is fetched once so every branch works on the same object; it is
                        ' passed to several AddReportTable calls and receives every direct
                        ' ReportFields.Add.
                        Dim CurrentView = VDM.MainForm.VDMViewSource.ReturnView()

                        ' In multiple-database mode each table sits one level deeper, under its
                        ' connection node, so this branch handles levels 1 to 3 while the
                        ' single-database branch below handles levels 0 to 2.
                        If VDM.MainForm.AppSettings.MultipleDatabase = True Then
                            ' A level-1 node whose parent is "File Systems" is a data file treated
                            ' as a table; this test runs before the schema-prefix tests, so files
                            ' never reach them.
                            If IsTable = 1 AndAlso FocussedNode.ParentNode.GetValue(0) = "File Systems" Then
                                ' The active connection is switched only when it differs from the
                                ' node's connection, and ResetTVFilesImages runs only after such a
                                ' switch.
                                If VDM.MainForm.VDMDataSource.SelectedConnection <> GetAncestorNode(FocussedNode, 1).GetDisplayText("Database") Then
                                    Dim MyNodeDevice As TreeListNode = GetAncestorNode(FocussedNode, 1)
                                    VDM.MainForm.VDMDataSource.SetConnection(MyNodeDevice.GetDisplayText("Database"))
                                    ResetTVFilesImages()
                                End If
                                ' The parsed file table is cached in DataFileInfo on the File
                                ' Systems connection. It is reloaded only when none is held or the
                                ' held one has a different name, so repeated drops of the same
                                ' file reuse it.
                                Dim ConnectionSchema = VDM.MainForm.VDMDataSource.ReturnConnection("File Systems")
                                If ConnectionSchema.DataFileInfo Is Nothing Then
                                    Dim TempTable As DataModels.FileTable
                                    TempTable = GetFileTable(FocussedNode.GetValue(0))
                                    ConnectionSchema.DataFileInfo = TempTable
                                Else
                                    If ConnectionSchema.DataFileInfo.Name <> FocussedNode.GetValue(0) Then
                                        Dim TempTable As DataModels.FileTable
                                        TempTable = GetFileTable(FocussedNode.GetValue(0))
                                        ConnectionSchema.DataFileInfo = TempTable
                                    End If
                                End If
                                ' Child nodes mean the table's fields are already loaded, so the
                                ' table is added by name with the AddTableToList flags set.
                                ' Otherwise GetFields fills the node first, and the table is added
                                ' together with the current view.
                                If FocussedNode.Nodes.Count > 0 Then
                                    VDM.MainForm.VDMDataSource.AddTableToList = True
                                    VDM.MainForm.VDMDataSource.AddTableToListName = FocussedNode.GetValue(0)

                                    AddReportTable(FocussedNode.GetValue(0))

                                    VDM.MainForm.IsDragging = False
                                Else
                                    GetFields(VDM.MainForm.VDMDataSource.ReturnConnection(VDM.MainForm.VDMDataSource.SelectedConnection), FocussedNode, "", FocussedNode.GetValue(0))
                                    AddReportTable(FocussedNode.GetValue(0), True, CurrentView)
                                    VDM.MainForm.IsDragging = False
                                End If

                            ElseIf IsTable = 1 AndAlso VDM.MainForm.VDMDataSource.PrefixSchema(GetAncestorNode(FocussedNode, 1).GetDisplayText("Database")) = False Then

                                If VDM.MainForm.VDMDataSource.SelectedConnection <> GetAncestorNode(FocussedNode, 1).GetDisplayText("Database") Then
                                    Dim MyNodeDevice As TreeListNode = GetAncestorNode(FocussedNode, 1)
                                    VDM.MainForm.VDMDataSource.SetConnection(MyNodeDevice.GetDisplayText("Database"))
                                    ResetTVFilesImages()
                                End If


                                If FocussedNode.Nodes.Count > 0 Then
                                    VDM.MainForm.VDMDataSource.AddTableToList = True
                                    VDM.MainForm.VDMDataSource.AddTableToListName = FocussedNode.GetValue(0)
                                    AddReportTable(FocussedNode.GetValue(0))
                                    VDM.MainForm.IsDragging = False
                                Else
                                    GetFields(VDM.MainForm.VDMDataSource.ReturnConnection(VDM.MainForm.VDMDataSource.SelectedConnection), FocussedNode, "", FocussedNode.GetValue(0))
                                    AddReportTable(FocussedNode.GetValue(0), True, CurrentView)
                                    VDM.MainForm.IsDragging = False
                                End If
                            ElseIf IsTable = 2 AndAlso VDM.MainForm.VDMDataSource.PrefixSchema(GetAncestorNode(FocussedNode, 2).GetDisplayText("Database")) = False Then
                                ' A closed connection is reopened first. Unlike the level-1
                                ' branches, SetConnection runs here even when the connection is
                                ' already active.
                                If VDM.MainForm.VDMDataSource.Closed(GetAncestorNode(FocussedNode, 2).GetDisplayText("Database")) Then
                                    Dim ConnectionAdded As Boolean = VDM.MainForm.VDMDataSource.ReOpenConnection(GetAncestorNode(FocussedNode, 2).GetDisplayText("Database"))
                                End If
                                VDM.MainForm.VDMDataSource.SetConnection(GetAncestorNode(FocussedNode, 2).GetDisplayText("Database"))
                                If FocussedNode.ParentNode.GetValue(0) = FileTypes.View Then
                                    ' View columns are fetched with GetViewFields only while the
                                    ' view node has no children, and the view is always added as a
                                    ' whole table.
                                    If FocussedNode.Nodes.Count = 0 Then GetViewFields(tvFiles, VDM.MainForm.VDMDataSource.ReturnConnection(VDM.MainForm.VDMDataSource.SelectedConnection), FocussedNode, FocussedNode.ParentNode.GetValue(0), FocussedNode.GetValue(0))
                                    VDM.MainForm.VDMDataSource.AddTableToList = True
                                    VDM.MainForm.VDMDataSource.AddTableToListName = FocussedNode.GetValue(0)
                                    AddReportTable(FocussedNode.GetValue(0), True)
                                    VDM.MainForm.IsDragging = False

                                Else

                                    Dim mField As New ReportField
                                    ' The parent node's value decides the field kind: the
                                    ' ExpressionField, Column and Parameters group nodes build
                                    ' special fields that go straight into the view's
                                    ' ReportFields, and anything else is an ordinary table column.
                                    Select Case FocussedNode.ParentNode.GetValue(0)
                                        Case ReportElementType.ExpressionField
                                            mField.Field = FocussedNode.GetValue(0)
                                            mField.Table = FocussedNode.ParentNode.GetValue(0)
                                            mField.Connection = FocussedNode.ParentNode.ParentNode.GetValue(0)
                                            mField.Type = ReportElementType.ExpressionField
                                            CurrentView.ReportFields.Add(mField)
                                            mField.InsertToList(True, CurrentView)
                                            VDM.MainForm.IsDragging = False
                                        Case ReportElementType.Column
                                            ' Fields from the Column group carry only the field
                                            ' name and connection; no Table is set.
                                            mField.Field = FocussedNode.GetValue(0)
                                            mField.Connection = FocussedNode.ParentNode.ParentNode.GetValue(0)
                                            mField.Type = ReportElementType.Column
                                            CurrentView.ReportFields.Add(mField)
                                            mField.InsertToList(True, CurrentView)
                                            VDM.MainForm.IsDragging = False
                                        Case ReportElementType.Parameters
                                            mField.Field = FocussedNode.GetValue(0)
                                            mField.Table = ReportElementType.Parameters
                                            mField.Connection = FocussedNode.ParentNode.ParentNode.GetValue(0)
                                            ' Parameter nodes are backed by a formula file named
                                            ' after the field; for example, field Total with
                                            ' machine ID M1 reads DefaultFormulasDirectory &
                                            ' "M1\Total.Qsys". A missing file throws here, and an
                                            ' empty one throws at Formulas(0); the Catch reports
                                            ' both.
                                            Dim Formulas() As String = System.IO.File.ReadAllLines(VDM.MainForm.AppSettings.DefaultFormulasDirectory & ReturnCurrentMachineID() & "\" & mField.Field & ".Qsys")
                                            ' Only the first line of the file is used, with its
                                            ' Boolean function flag switched from False to True,
                                            ' and the field is stored as a Functions element
                                            ' rather than as Parameters.
                                            mField.CustomFunction = Formulas(0).Replace("[Function As Boolean, False]", "[Function As Boolean, True]")
                                            mField.Type = ReportElementType.Functions
                                            CurrentView.ReportFields.Add(mField)
                                            mField.InsertToList(True, CurrentView)
                                            VDM.MainForm.IsDragging = False
                                        Case Else
                                            ' An ordinary column first checks that the data source
                                            ' knows the connection named by the grandparent node.
                                            Dim ConnectionExists As Boolean = VDM.MainForm.VDMDataSource.Exists(FocussedNode.ParentNode.ParentNode.GetValue(0))
                                            If ConnectionExists Then
                                                ' For a file column, the parent file table is cached
                                                ' in DataFileInfo by the same name test used for a
                                                ' dropped file.
                                                If FocussedNode.ParentNode.ParentNode.GetValue(0) = "File Systems" Then
                                                    Dim ConnectionSchema = VDM.MainForm.VDMDataSource.ReturnConnection("File Systems")
                                                    If ConnectionSchema.DataFileInfo Is Nothing Then
                                                        Dim TempTable As DataModels.FileTable
                                                        TempTable = GetFileTable(FocussedNode.ParentNode.GetValue(0))
                                                        ConnectionSchema.DataFileInfo = TempTable
                                                    Else
                                                        If ConnectionSchema.DataFileInfo.Name <> FocussedNode.ParentNode.GetValue(0) Then
                                                            Dim TempTable As DataModels.FileTable
                                                            TempTable = GetFileTable(FocussedNode.ParentNode.GetValue(0))
                                                            ConnectionSchema.DataFileInfo = TempTable
                                                        End If
                                                    End If
                                                End If

                                                mField.Field = FocussedNode.GetValue(0)
                                                mField.Table = FocussedNode.ParentNode.GetValue(0)
                                                mField.Connection = FocussedNode.ParentNode.ParentNode.GetValue(0)
                                                mField.Type = ReportElementType.Column
                                                ' The AddTableToList flags name the column's table
                                                ' before mField.AddTable runs; ordinary columns go
                                                ' through AddTable rather than straight into
                                                ' ReportFields.
                                                VDM.MainForm.VDMDataSource.AddTableToList = True
                                                VDM.MainForm.VDMDataSource.AddTableToListName = mField.Table

                                                mField.AddTable(mField.Field)
                                                VDM.MainForm.IsDragging = False
                                            Else
                                                ' When the connection is unknown, only File Systems
                                                ' columns are still added; any other column leaves
                                                ' the view unchanged.
                                                If FocussedNode.ParentNode.ParentNode.GetValue(0) = "File Systems" Then
                                                    mField.Field = FocussedNode.GetValue(0)
                                                    mField.Table = FocussedNode.ParentNode.GetValue(0)
                                                    mField.Connection = FocussedNode.ParentNode.ParentNode.GetValue(0)
                                                    mField.Type = ReportElementType.Column
                                                    VDM.MainForm.VDMDataSource.AddTableToList = True
                                                    VDM.MainForm.VDMDataSource.AddTableToListName = mField.Table
                                                    mField.AddTable(mField.Field)
                                                    VDM.MainForm.IsDragging = False
                                                End If

                                            End If
                                    End Select

                                End If

                            ElseIf IsTable = 2 AndAlso VDM.MainForm.VDMDataSource.PrefixSchema(GetAncestorNode(FocussedNode, 2).GetDisplayText("Database")) Then
                                If VDM.MainForm.VDMDataSource.SelectedConnection <> GetAncestorNode(FocussedNode, 2).GetDisplayText("Database") Then
                                    Dim MyNodeDevice As TreeListNode = GetAncestorNode(FocussedNode, 2)
                                    VDM.MainForm.VDMDataSource.SetConnection(MyNodeDevice.GetDisplayText("Database"))
                                    ResetTVFilesImages()
                                End If
                                If FocussedNode.Nodes.Count > 0 Then
                                    VDM.MainForm.VDMDataSource.AddTableToList = True

                                    If FocussedNode.ParentNode.GetValue(0) = FileTypes.View Then
                                        VDM.MainForm.VDMDataSource.AddTableToListName = FocussedNode.GetValue(0)
                                        AddReportTable(FocussedNode.GetValue(0), True)
                                        VDM.MainForm.IsDragging = False
                                    Else
                                        VDM.MainForm.VDMDataSource.AddTableToListName = FocussedNode.ParentNode.GetValue(0) & "." & FocussedNode.GetValue(0)
                                        AddReportTable(FocussedNode.ParentNode.GetValue(0) & "." & FocussedNode.GetValue(0))
                                        VDM.MainForm.IsDragging = False
                                    End If
                                Else
                                    ' Views under a prefixed connection get the same load-once
                                    ' handling as the level-2 views above.
                                    If FocussedNode.ParentNode.GetValue(0) = FileTypes.View Then
                                        If FocussedNode.Nodes.Count = 0 Then GetViewFields(tvFiles, VDM.MainForm.VDMDataSource.ReturnConnection(VDM.MainForm.VDMDataSource.SelectedConnection), FocussedNode, FocussedNode.ParentNode.GetValue(0), FocussedNode.GetValue(0))
                                        VDM.MainForm.VDMDataSource.AddTableToList = True
                                        VDM.MainForm.VDMDataSource.AddTableToListName = FocussedNode.GetValue(0)
                                        AddReportTable(FocussedNode.GetValue(0), True)
                                        VDM.MainForm.IsDragging = False
                                    Else

                                        Dim mField As New ReportField
                                        Select Case FocussedNode.ParentNode.GetValue(0)
                                            Case ReportElementType.ExpressionField
                                                mField.Field = FocussedNode.GetValue(0)
                                                mField.Table = FocussedNode.ParentNode.GetValue(0)
                                                mField.Connection = FocussedNode.ParentNode.ParentNode.GetValue(0)
                                                mField.Type = ReportElementType.ExpressionField
                                                CurrentView.ReportFields.Add(mField)
                                                mField.InsertToList(True, CurrentView)
                                                VDM.MainForm.IsDragging = False
                                            Case ReportElementType.Column
                                                mField.Field = FocussedNode.GetValue(0)
                                                mField.Connection = FocussedNode.ParentNode.ParentNode.GetValue(0)
                                                mField.Type = ReportElementType.Column
                                                CurrentView.ReportFields.Add(mField)
                                                mField.InsertToList(True, CurrentView)
                                                VDM.MainForm.IsDragging = False
                                            Case ReportElementType.Parameters
                                                mField.Field = FocussedNode.GetValue(0)
                                                mField.Table = ReportElementType.Parameters
                                                mField.Connection = FocussedNode.ParentNode.ParentNode.GetValue(0)
                                                Dim Formulas() As String = System.IO.File.ReadAllLines(VDM.MainForm.AppSettings.DefaultFormulasDirectory & ReturnCurrentMachineID() & "\" & mField.Field & ".Qsys")
                                                mField.CustomFunction = Formulas(0).Replace("[Function As Boolean, False]", "[Function As Boolean, True]")
                                                mField.Type = ReportElementType.Functions
                                                CurrentView.ReportFields.Add(mField)
                                                mField.InsertToList(True, CurrentView)
                                                VDM.MainForm.IsDragging = False
                                            Case Else
                                                ' Here GetFields receives the schema name along with
                                                ' the table, and the qualified name is then added
                                                ' with the current view.
                                                GetFields(VDM.MainForm.VDMDataSource.ReturnConnection(VDM.MainForm.VDMDataSource.SelectedConnection), FocussedNode, FocussedNode.ParentNode.GetValue(0), FocussedNode.GetValue(0))
                                                AddReportTable(FocussedNode.ParentNode.GetValue(0) & "." & FocussedNode.GetValue(0), True, CurrentView)
                                                VDM.MainForm.IsDragging = False
                                        End Select
                                    End If
                                End If

                            ElseIf IsTable = 3 AndAlso VDM.MainForm.VDMDataSource.PrefixSchema(GetAncestorNode(FocussedNode, 3).GetDisplayText("Database")) = True Then

                                If VDM.MainForm.VDMDataSource.Closed(GetAncestorNode(FocussedNode, 3).GetDisplayText("Database")) Then
                                    Dim ConnectionAdded As Boolean = VDM.MainForm.VDMDataSource.ReOpenConnection(GetAncestorNode(FocussedNode, 3).GetDisplayText("Database"))
                                End If
                                VDM.MainForm.VDMDataSource.SetConnection(GetAncestorNode(FocussedNode, 3).GetDisplayText("Database"))
                                ' The connection is reopened and selected before this existence
                                ' test, so the test checks whether the data source knows the
                                ' great-grandparent's name.
                                Dim ConnectionExists As Boolean = VDM.MainForm.VDMDataSource.Exists(FocussedNode.ParentNode.ParentNode.ParentNode.GetValue(0))
                                If ConnectionExists Then
                                    Dim mField As New ReportField
                                    If FocussedNode.ParentNode.ParentNode.GetValue(0) = FileTypes.View Then
                                        mField.Field = FocussedNode.GetValue(0)
                                        mField.Table = FocussedNode.ParentNode.GetValue(0)
                                        mField.Schema = "Views"
                                        mField.Connection = FocussedNode.ParentNode.ParentNode.ParentNode.GetValue(0)
                                        mField.Type = ReportElementType.Column
                                        VDM.MainForm.VDMDataSource.AddTableToList = True
                                        VDM.MainForm.VDMDataSource.AddTableToListName = mField.Table
                                        mField.AddTable(mField.Field, True)
                                        VDM.MainForm.IsDragging = False
                                    Else
                                        mField.Field = FocussedNode.GetValue(0)
                                        mField.Schema = FocussedNode.ParentNode.ParentNode.GetValue(0)
                                        mField.Table = FocussedNode.ParentNode.GetValue(0)
                                        mField.Connection = FocussedNode.ParentNode.ParentNode.ParentNode.GetValue(0)
                                        mField.Type = ReportElementType.Column
                                        VDM.MainForm.VDMDataSource.AddTableToList = True
                                        VDM.MainForm.VDMDataSource.AddTableToListName = mField.Table
                                        mField.AddTable(mField.Field)
                                        VDM.MainForm.IsDragging = False
                                    End If

                                Else
                                    ' When that connection is unknown, a File Systems column is
                                    ' still added, with the grandparent as its connection.
                                    If FocussedNode.ParentNode.ParentNode.GetValue(0) = "File Systems" Then
                                        Dim mField As New ReportField
                                        mField.Field = FocussedNode.GetValue(0)
                                        mField.Table = FocussedNode.ParentNode.GetValue(0)
                                        mField.Connection = FocussedNode.ParentNode.ParentNode.GetValue(0)
                                        mField.Type = ReportElementType.Column
                                        VDM.MainForm.VDMDataSource.AddTableToList = True
                                        VDM.MainForm.VDMDataSource.AddTableToListName = mField.Table
                                        mField.AddTable(mField.Field)
                                        VDM.MainForm.IsDragging = False
                                    End If
                                End If
                            ElseIf IsTable = 3 AndAlso VDM.MainForm.VDMDataSource.PrefixSchema(GetAncestorNode(FocussedNode, 3).GetDisplayText("Database")) = False Then

                                If VDM.MainForm.VDMDataSource.Closed(GetAncestorNode(FocussedNode, 3).GetDisplayText("Database")) Then
                                    Dim ConnectionAdded As Boolean = VDM.MainForm.VDMDataSource.ReOpenConnection(GetAncestorNode(FocussedNode, 3).GetDisplayText("Database"))
                                End If
                                VDM.MainForm.VDMDataSource.SetConnection(GetAncestorNode(FocussedNode, 3).GetDisplayText("Database"))
                                Dim ConnectionExists As Boolean = VDM.MainForm.VDMDataSource.Exists(FocussedNode.ParentNode.ParentNode.ParentNode.GetValue(0))
                                If ConnectionExists Then
                                    Dim mField As New ReportField
                                    If FocussedNode.ParentNode.ParentNode.GetValue(0) = FileTypes.View Then
                                        mField.Field = FocussedNode.GetValue(0)
                                        mField.Table = FocussedNode.ParentNode.GetValue(0)
                                        mField.Schema = "Views"
                                        mField.Connection = FocussedNode.ParentNode.ParentNode.ParentNode.GetValue(0)
                                        mField.Type = ReportElementType.Column
                                        VDM.MainForm.VDMDataSource.AddTableToList = True
                                        VDM.MainForm.VDMDataSource.AddTableToListName = mField.Table
                                        mField.AddTable(mField.Field, True)
                                        VDM.MainForm.IsDragging = False
                                    Else
                                        mField.Field = FocussedNode.GetValue(0)
                                        mField.Schema = FocussedNode.ParentNode.ParentNode.GetValue(0)
                                        mField.Table = FocussedNode.ParentNode.GetValue(0)
                                        mField.Connection = FocussedNode.ParentNode.ParentNode.ParentNode.GetValue(0)
                                        mField.Type = ReportElementType.Column
                                        VDM.MainForm.VDMDataSource.AddTableToList = True
                                        VDM.MainForm.VDMDataSource.AddTableToListName = mField.Table
                                        mField.AddTable(mField.Field)
                                        VDM.MainForm.IsDragging = False
                                    End If

                                Else
                                    If FocussedNode.ParentNode.ParentNode.GetValue(0) = "File Systems" Then
                                        Dim mField As New ReportField
                                        mField.Field = FocussedNode.GetValue(0)
                                        mField.Table = FocussedNode.ParentNode.GetValue(0)
                                        mField.Connection = FocussedNode.ParentNode.ParentNode.GetValue(0)
                                        mField.Type = ReportElementType.Column
                                        VDM.MainForm.VDMDataSource.AddTableToList = True
                                        VDM.MainForm.VDMDataSource.AddTableToListName = mField.Table
                                        mField.AddTable(mField.Field)
                                        VDM.MainForm.IsDragging = False
                                    End If
                                End If
                            End If
                        Else

                            ' Single-database mode uses the selected connection for every node,
                            ' and PrefixSchema without an argument decides whether tables sit
                            ' under schema nodes.
                            If VDM.MainForm.VDMDataSource.PrefixSchema() Then
                                ' Here level 1 is a table under a schema node, added under its
                                ' schema.table name just as the multi-database level-2 tables are.
                                If IsTable = 1 Then
                                    If FocussedNode.Nodes.Count > 0 Then
                                        VDM.MainForm.VDMDataSource.AddTableToList = True
                                        VDM.MainForm.VDMDataSource.AddTableToListName = FocussedNode.ParentNode.GetValue(0) & "." & FocussedNode.GetValue(0)
                                        AddReportTable(FocussedNode.ParentNode.GetValue(0) & "." & FocussedNode.GetValue(0))
                                        VDM.MainForm.IsDragging = False
                                    Else
                                        GetFields(VDM.MainForm.VDMDataSource.ReturnConnection(VDM.MainForm.VDMDataSource.SelectedConnection), FocussedNode, FocussedNode.ParentNode.GetValue(0), FocussedNode.GetValue(0))
                                        AddReportTable(FocussedNode.ParentNode.GetValue(0) & "." & FocussedNode.GetValue(0), True, CurrentView)
                                        VDM.MainForm.IsDragging = False
                                    End If
                                ElseIf IsTable = 2 Then
                                    ' A field drop first adds its schema.table unless the parent
                                    ' is the ExpressionField group. It then adds the field itself
                                    ' with the selected connection, and this path leaves
                                    ' IsDragging unchanged.
                                    If FocussedNode.ParentNode.GetValue(0) <> ReportElementType.ExpressionField Then AddReportTable(FocussedNode.ParentNode.ParentNode.GetValue(0) & "." & FocussedNode.ParentNode.GetValue(0))
                                    Dim mField As New ReportField
                                    mField.Field = FocussedNode.GetValue(0)
                                    mField.Table = FocussedNode.ParentNode.GetValue(0)
                                    mField.Schema = FocussedNode.ParentNode.ParentNode.GetValue(0)
                                    mField.Type = ReportElementType.Column
                                    mField.Connection = VDM.MainForm.VDMDataSource.SelectedConnection
                                    CurrentView.ReportFields.Add(mField)
                                    mField.InsertToList(True, CurrentView)
                                End If
                            Else
                                ' Without schemas, level 0 is a table and level 1 is a field,
                                ' while level 2 only loads fields into the node and adds nothing
                                ' to the view.
                                If IsTable = 0 Then
                                    If FocussedNode.Nodes.Count > 0 Then
                                        ' A table whose fields are already loaded is added with
                                        ' the current view, and this path leaves IsDragging
                                        ' unchanged.
                                        AddReportTable(FocussedNode.GetValue(0), True, CurrentView)
                                    Else
                                        GetFields(VDM.MainForm.VDMDataSource.ReturnConnection(VDM.MainForm.VDMDataSource.SelectedConnection), FocussedNode, "", FocussedNode.GetValue(0))
                                        AddReportTable(FocussedNode.GetValue(0), True, CurrentView)
                                        VDM.MainForm.IsDragging = False
                                    End If
                                ElseIf IsTable = 1 Then
                                    ' The field's table is added by its bare name first, unless
                                    ' the parent is the ExpressionField group; the field is then
                                    ' stored with an empty schema.
                                    If FocussedNode.ParentNode.GetValue(0) <> ReportElementType.ExpressionField Then AddReportTable(FocussedNode.ParentNode.GetValue(0))
                                    Dim mField As New ReportField
                                    mField.Field = FocussedNode.GetValue(0)
                                    mField.Table = FocussedNode.ParentNode.GetValue(0)
                                    mField.Schema = ""
                                    mField.Type = ReportElementType.Column
                                    mField.Connection = VDM.MainForm.VDMDataSource.SelectedConnection
                                    CurrentView.ReportFields.Add(mField)
                                    mField.InsertToList(True, CurrentView)
                                ElseIf IsTable = 2 Then
                                    GetFields(VDM.MainForm.VDMDataSource.ReturnConnection(VDM.MainForm.VDMDataSource.SelectedConnection), FocussedNode, "", FocussedNode.GetValue(0))
                                End If
                            End If
                        End If
                    End If
                End If

            Catch ex As Exception
                ' An error from any branch, including file reads and implicit conversions, opens
                ' the main form's dialog with code 401, the current view's name and the selected
                ' connection.
                VDM.MainForm.ShowDialog(VDM.MainForm.MainWindow, VDM.MainForm.VDMViewSource.View.ViewName, "Error in e_DragDrop function: " & ex.Message, False, "e_DragDrop", BaseMainFormName, 401, VDM.MainForm.VDMDataSource.ReturnConnection(VDM.MainForm.VDMDataSource.SelectedConnection))
            End Try
            ' finishedDragging is cleared after the Try block, so it resets whether the drop
            ' succeeded or failed.
            finishedDragging = False
        End Sub

    End Class
End Namespace
