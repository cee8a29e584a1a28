' Turns a double-click on a node of the tvFiles tree into a report column or table for the current
' view, and checks whether a table already appears in the view's table list. The handler measures
' the node's depth, then reads connection, schema, folder and table names from the node's
' ancestors. Which ancestor holds the connection depends on that depth and on whether several
' databases are enabled. Fields under Tables, Sub-Queries or User Defined go straight into the
' view's ReportFields, while other picks go through AddTable after myConn is given the table name.
' Under Option Compare Text, string matches here ignore case, so a folder labelled "tables"
' matches "Tables".
Option Compare Text

Imports System.IO

Namespace VDM
Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    ''' <summary>
    ''' Node picked by the most recent double-click; the handler reads its ancestors to fill in the
    ''' field.
    ''' </summary>
    Private LastNode As DevExpress.XtraTreeList.Nodes.TreeListNode
    ''' <summary>
    ''' Holds the node picked by the double-click before the latest one, because each double-click
    ''' shifts LastNode into it before LastNode is replaced.
    ''' </summary>
    Private CurrentNode As DevExpress.XtraTreeList.Nodes.TreeListNode

#Region "Tree View Events"


    Private Sub tvFiles_DoubleClick(sender As Object, e As EventArgs) Handles tvFiles.DoubleClick
        Try
            ' InThread is raised for the whole handler and lowered both at the normal end and in
            ' the Catch, so a thrown exception does not leave it set.
            myConn.InThread = True
            If Not tvFiles.Selection(0) Is Nothing Then

                Dim ThisView As ViewInfo
                ThisView = ViewController.ReturnView()
                ' Order matters: CurrentNode must take the old LastNode before LastNode is
                ' overwritten with the selection, or the previous pick is lost.
                CurrentNode = LastNode
                LastNode = tvFiles.Selection(0)

                Dim ValueToCheck As Integer

                ' The node's depth picks the branch below; with several databases, depth 2 reads
                ' connection, then folder or table, then field, and depth 3 puts a schema level
                ' between connection and table.
                ValueToCheck = FindNodeLevels(tvFiles.Selection(0), 0)

                PrepareFieldSelection()
                ' Field is filled only by a matching branch; if no branch matches, it is dropped
                ' and nothing is added to the view.
                Dim Field As New ReportField()

                'Insert Column into this list after, call listview update
                If AppSettings.MultipleDatabase = True Then
                    Select Case ValueToCheck
                        Case 2                                                                'Selected Node is a table.  Indent in the TreeView has (2) Levels
                            ' At depth 2 the grandparent is the connection name, and this branch
                            ' runs only when myConn knows it; the Else still accepts the
                            ' GetString(13583) connection.
                            If myConn.Exists(LastNode.ParentNode.ParentNode.GetValue(0)) = True Then
                                If myConn.PrefixSchema(LastNode.ParentNode.ParentNode.GetValue(0)) = True Then
                                    ' When this connection prefixes schemas, only the three named
                                    ' folders are handled; a node whose parent is a table name
                                    ' matches no case and adds nothing.
                                    Select Case LastNode.ParentNode.GetValue(0)
                                        Case "Tables"
                                            Field.Field = LastNode.GetValue(0)
                                            Field.Table = LastNode.ParentNode.GetValue(0)
                                            Field.Connection = LastNode.ParentNode.ParentNode.GetValue(0)
                                            Field.Type = "Database"

                                            ' Database, Sub-Query and Custom fields are added to
                                            ' the view's ReportFields and then inserted into the
                                            ' list with the same view, unlike Table fields, which
                                            ' go through AddTable.
                                            ThisView.ReportFields.Add(Field)
                                            Field.InsertToList(True, ThisView)
                                            ' Each branch that adds something clears ALIGN; when
                                            ' no branch matches, ALIGN keeps its value.
                                            ALIGN = False

                                        Case "Sub-Queries"                        'SELECTED A FIELD FROM EXISTING SQL STATEMENT
                                            Field.Field = LastNode.GetValue(0)
                                            Field.Connection = LastNode.ParentNode.ParentNode.GetValue(0)
                                            Field.Type = "Sub-Query"

                                            ThisView.ReportFields.Add(Field)
                                            Field.InsertToList(True, ThisView)
                                            ALIGN = False

                                        Case "User Defined"
                                            Field.Field = LastNode.GetValue(0)
                                            Field.Table = "User Defined"
                                            Field.Connection = LastNode.ParentNode.ParentNode.GetValue(0)
                                            Dim thislines() As String
                                            ' The formula is read from a text file named after the
                                            ' field in the current user's folder under the
                                            ' formulas directory, e.g. a field Margin reads
                                            ' DefaultFormulasDirectory & user & "\Margin.txt";
                                            ' only the first line is used, and a missing or empty
                                            ' file throws into the Catch.
                                            thislines = File.ReadAllLines(AppSettings.DefaultFormulasDirectory & DefaultUserName() & "\" & Field.Field & ".txt")
                                            ' Each "C:" in the formula becomes "C'", so "C:Price"
                                            ' becomes "C'Price".
                                            Field.CustomFunction = thislines(0).Replace("C:", "C'")
                                            Field.Type = "Custom"

                                            ThisView.ReportFields.Add(Field)                  'User Defined Field Was Selected'
                                            Field.InsertToList(True, ThisView)
                                            ALIGN = False
                                    End Select
                                Else
                                    Select Case LastNode.ParentNode.GetValue(0)
                                        Case "Tables"
                                            Field.Field = LastNode.GetValue(0)
                                            Field.Table = LastNode.ParentNode.GetValue(0)
                                            Field.Connection = LastNode.ParentNode.ParentNode.GetValue(0)
                                            Field.Type = "Database"

                                            ThisView.ReportFields.Add(Field)
                                            Field.InsertToList(True, ThisView)
                                            ALIGN = False

                                        Case "Sub-Queries"                        'SELECTED A FIELD FROM EXISTING SQL STATEMENT
                                            Field.Field = LastNode.GetValue(0)
                                            Field.Connection = LastNode.ParentNode.ParentNode.GetValue(0)
                                            Field.Type = "Sub-Query"

                                            ThisView.ReportFields.Add(Field)
                                            Field.InsertToList(True, ThisView)
                                            ALIGN = False

                                        Case "User Defined"
                                            Field.Field = LastNode.GetValue(0)
                                            Field.Table = "User Defined"
                                            Field.Connection = LastNode.ParentNode.ParentNode.GetValue(0)
                                            Dim thislines() As String
                                            thislines = File.ReadAllLines(AppSettings.DefaultFormulasDirectory & DefaultUserName() & "\" & Field.Field & ".txt")
                                            Field.CustomFunction = thislines(0).Replace("C:", "C'")
                                            Field.Type = "Custom"

                                            ThisView.ReportFields.Add(Field)                  'User Defined Field Was Selected'
                                            Field.InsertToList(True, ThisView)
                                            ALIGN = False

                                        Case Else
                                            ' Only the GetString(13583) connection needs file
                                            ' data: DataFileInfo is loaded through GetFileTable
                                            ' when empty, or reloaded when it names a different
                                            ' table, so repeated picks from the same table reuse
                                            ' what is already loaded.
                                            If LastNode.ParentNode.ParentNode.GetValue(0) = GetString(13583) Then
                                                Dim cnx As ConnectionSchema = myConn.ReturnConnection(GetString(13583))
                                                If cnx.DataFileInfo Is Nothing Then
                                                    Dim thisFileTable As FileTable = GetFileTable(LastNode.ParentNode.GetValue(0))

                                                    cnx.DataFileInfo = thisFileTable 'Table name
                                                Else
                                                    If cnx.DataFileInfo.Name <> LastNode.ParentNode.GetValue(0) Then
                                                        Dim thisFileTable As FileTable = GetFileTable(LastNode.ParentNode.GetValue(0))

                                                        cnx.DataFileInfo = thisFileTable 'Table name
                                                    End If
                                                End If
                                            End If
                                            ' Any other parent is taken as a table name, so the
                                            ' pick becomes a Table field whatever the connection.
                                            Field.Field = LastNode.GetValue(0)
                                            Field.Table = LastNode.ParentNode.GetValue(0)
                                            Field.Connection = LastNode.ParentNode.ParentNode.GetValue(0)
                                            Field.Type = "Table"

                                            ' The table name is handed to myConn through
                                            ' AddTableToList and AddTableToListName before
                                            ' AddTable runs; ReportFields is not touched on this
                                            ' path.
                                            myConn.AddTableToList = True
                                            myConn.AddTableToListName = Field.Table

                                            Field.AddTable(Field.Field)

                                            ALIGN = False
                                    End Select
                                End If

                            Else
                                ' When myConn does not know the grandparent connection, only the
                                ' GetString(13583) connection is still accepted, and only as a
                                ' Table field.
                                If LastNode.ParentNode.ParentNode.GetValue(0) = GetString(13583) Then
                                    Field.Field = LastNode.GetValue(0)
                                    Field.Table = LastNode.ParentNode.GetValue(0)
                                    Field.Connection = LastNode.ParentNode.ParentNode.GetValue(0)
                                    Field.Type = "Table"

                                    myConn.AddTableToList = True
                                    myConn.AddTableToListName = Field.Table

                                    Field.AddTable(Field.Field)

                                    ALIGN = False
                                End If
                            End If
                        Case 3
                            ' At depth 3 the connection is the great-grandparent and the
                            ' grandparent is the schema.
                            If myConn.Exists(LastNode.ParentNode.ParentNode.ParentNode.GetValue(0)) = True Then  'Selected Node is a table.  Indent in the TreeView has (3) Levels
                                ' A grandparent equal to GetString(160595) gets the fixed schema
                                ' GetString(357626); any other schema is used only when the
                                ' connection prefixes schemas.
                                If LastNode.ParentNode.ParentNode.GetValue(0) = GetString(160595) Then
                                    Field.Field = LastNode.GetValue(0)
                                    Field.Table = LastNode.ParentNode.GetValue(0)
                                    Field.Schema = GetString(357626)
                                    Field.Connection = LastNode.ParentNode.ParentNode.ParentNode.GetValue(0)
                                    Field.Type = "Table"

                                    myConn.AddTableToList = True
                                    myConn.AddTableToListName = Field.Table

                                    ' AddTable gets True only in this fixed-schema case; every
                                    ' other Table pick passes the field name alone.
                                    Field.AddTable(Field.Field, True)
                                    ALIGN = False
                                Else
                                    If myConn.PrefixSchema(LastNode.ParentNode.ParentNode.ParentNode.GetValue(0)) = True Then       'Folder is the Top Node
                                        Field.Field = LastNode.GetValue(0)
                                        Field.Table = LastNode.ParentNode.GetValue(0)
                                        Field.Schema = LastNode.ParentNode.ParentNode.GetValue(0)
                                        Field.Connection = LastNode.ParentNode.ParentNode.ParentNode.GetValue(0)
                                        Field.Type = "Table"

                                        myConn.AddTableToList = True
                                        myConn.AddTableToListName = Field.Table

                                        Field.AddTable(Field.Field)

                                        ALIGN = False
                                    End If
                                End If
                            End If
                    End Select

                Else
                    ' With a single database the connection is always myConn.SelectedConnection
                    ' and the tree has no connection level, so each depth is one less than in the
                    ' branch above.
                    Select Case ValueToCheck
                        Case 1
                            Select Case LastNode.ParentNode.GetValue(0)
                                Case "Tables"
                                    Field.Field = LastNode.GetValue(0)
                                    Field.Table = LastNode.ParentNode.GetValue(0)
                                    Field.Connection = myConn.SelectedConnection
                                    Field.Type = "Database"

                                    ThisView.ReportFields.Add(Field)
                                    Field.InsertToList(True, ThisView)
                                    ALIGN = False

                                Case "Sub-Queries"                        'SELECTED A FIELD FROM EXISTING SQL STATEMENT
                                    Field.Field = LastNode.GetValue(0)
                                    Field.Connection = myConn.SelectedConnection
                                    Field.Type = "Sub-Query"

                                    ThisView.ReportFields.Add(Field)
                                    Field.InsertToList(True, ThisView)
                                    ALIGN = False

                                Case "User Defined"
                                    Field.Field = LastNode.GetValue(0)
                                    Field.Table = "User Defined"
                                    Field.Connection = myConn.SelectedConnection
                                    Dim thislines() As String
                                    thislines = File.ReadAllLines(AppSettings.DefaultFormulasDirectory & DefaultUserName() & "\" & Field.Field & ".txt")
                                    Field.CustomFunction = thislines(0).Replace("C:", "C'")
                                    Field.Type = "Custom"

                                    ThisView.ReportFields.Add(Field)                  'User Defined Field Was Selected'
                                    Field.InsertToList(True, ThisView)
                                    ALIGN = False

                                Case Else
                                    ' A table-name parent at depth 1 is accepted only when schemas
                                    ' are not prefixed; with prefixing, tables sit one level
                                    ' deeper and are handled in Case 2.
                                    If Not myConn.PrefixSchema() = True Then       'Folder is the Top Node
                                        Field.Field = LastNode.GetValue(0)
                                        Field.Table = LastNode.ParentNode.GetValue(0)
                                        Field.Connection = myConn.SelectedConnection
                                        Field.Type = "Table"

                                        myConn.AddTableToList = True
                                        myConn.AddTableToListName = Field.Table

                                        Field.AddTable(Field.Field)
                                        ALIGN = False
                                    End If
                            End Select

                        Case 2                                                                'Selected Node is a table.  Indent in the TreeView has (2) Levels
                            ' Depth 2 is used only with prefixed schemas, where the grandparent
                            ' supplies the schema.
                            If myConn.PrefixSchema() = True Then       'Folder is the Top Node

                                Field.Field = LastNode.GetValue(0)
                                Field.Table = LastNode.ParentNode.GetValue(0)
                                Field.Schema = LastNode.ParentNode.ParentNode.GetValue(0)
                                Field.Connection = myConn.SelectedConnection
                                Field.Type = "Table"

                                myConn.AddTableToList = True
                                myConn.AddTableToListName = Field.Table

                                Field.AddTable(Field.Field)
                                ALIGN = False
                            End If
                    End Select

                End If

            End If

            myConn.InThread = False

        Catch ex As Exception
            myConn.InThread = False
            ' Errors from any branch, including a failed formula file read, are reported with code
            ' 403 against the selected connection, with the exception message appended to
            ' GetString(102878).
            Call DisplayError(ErrorPreType, ViewController.View.ViewName, GetString(102878) & ex.Message, False, GetString(357764), GetString(1749), 403, myConn.ReturnConnection(myConn.SelectedConnection))
        End Try
    End Sub

    ''' <summary>
    ''' Returns True when Table should count as already present in the current view, matching name
    ''' and connection when several databases are enabled and alias otherwise; when nothing matches
    ''' the function ends without a Return and gives False, the Boolean default.
    ''' </summary>
    Private Function EliminateIndirectDuplicates(ByVal Table As VDMTable) As Boolean
        Dim VDM As List(Of String)
        ' Connects first: to the single prefix connection when PrefixConnection gives exactly one,
        ' to the selected connection when it gives none, and to nothing when it gives two or more.
        VDM = PrefixConnection()

        If VDM.Count = 1 Then
            Connect(VDM(0))
        ElseIf VDM.Count = 0 Then
            Connect(myConn.SelectedConnection)
        End If

        If AppSettings.MultipleDatabase = True Then
            Dim DBTables As New List(Of VDMTable)

            ' A table with both the same TableName and the same Connection is a duplicate.
            For x As Integer = 0 To ViewController.View.ReportTables.Count - 1
                If ViewController.View.ReportTables(x).TableName = Table.TableName AndAlso ViewController.View.ReportTables(x).Connection = Table.Connection Then
                    Return True
                End If
            Next

            ' The same alias on another connection is not a duplicate by itself: the two-argument
            ' overload is called with i = 0, 1, 2 and so on until it returns True (if it succeeds
            ' on the third call, i ends at 2), and the scan then carries on; the same alias on the
            ' same connection is a duplicate.
            For y As Integer = 0 To ViewController.View.ReportTables.Count - 1
                If ViewController.View.ReportTables(y).TableAlias = Table.TableAlias Then
                    If ViewController.View.ReportTables(y).Connection <> Table.Connection Then
                        Dim i As Integer = 0
                        Do Until EliminateIndirectDuplicates(Table, i) = True
                            i += 1
                        Loop
                    Else
                        Return True
                    End If
                End If
            Next

        Else
            ' With one database only aliases are compared, so two tables sharing an alias count as
            ' duplicates even when their names differ.
            For z As Integer = 0 To ViewController.View.ReportTables.Count - 1
                If ViewController.View.ReportTables(z).TableAlias = Table.TableAlias Then
                    Return True
                End If
            Next
        End If

    End Function


#End Region

End Class
End Namespace
