' Adds database functions to the report builder's field, sort, filter, group and summary lists,
' tracks which file-tree nodes were clicked, and finds the formulas subfolder for the selected
' connection. Option Compare Text makes the string comparisons below case-insensitive.
Option Compare Text

Imports DevExpress.XtraEditors.Controls
Imports DevExpress.XtraTreeList
Imports DevExpress.XtraTreeList.Nodes

Namespace VDM
Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    ''' <summary>
    ''' Where the last mouse press landed in tvFiles.
    ''' </summary>
    Private hitPoint As Point
    ''' <summary>
    ''' The node that upNode held before the latest press, so the two fields keep the last two
    ''' clicked nodes.
    ''' </summary>
    Private downNode As TreeListNode
    Private upNode As TreeListNode

    ''' <summary>
    ''' Scans DFunctions for the first entry whose FullName matches, ignoring case, and adds it
    ''' without appending it to DFunctions again; no match does nothing.
    ''' </summary>
    Public Sub AddDBFunction(DBFunction As String, VoV As Boolean)
        For i As Integer = 0 To VDMFormulas.DFunctions.Count - 1
            If DBFunction = VDMFormulas.DFunctions(i).FullName Then
                AddObject(VDMFormulas.DFunctions(i), False, VoV)
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' With AddToContainer set, the function is appended to DFunctions even if it is already there.
    ''' VoV only keeps it out of lstReportFields; the sort, group and summary lists get its Name,
    ''' while the filter list gets its DBFunction.
    ''' </summary>
    Private Sub AddObject(ObjectToAdd As VDMFormulas.DFunction, AddToContainer As Boolean, Optional VoV As Boolean = False)
        If AddToContainer = True Then
            VDMFormulas.DFunctions.Add(ObjectToAdd)
        End If
        Dim ImageListBoxItem = New ImageListBoxItem With {
            .Value = ObjectToAdd.FullName,
            .Description = ObjectToAdd.FullName,
            .ImageIndex = 4
            }
        VDMLayout.InsertLayout(VDMLayout.LayoutViews.ReturnView, cmbSortFields, ObjectToAdd.Name, 0)
        If Not VoV = True Then
            Dim IIndex = lstReportFields.Items.Add(ImageListBoxItem)
        End If

        VDMLayout.InsertLayout(VDMLayout.LayoutViews.ReturnView, cmbFilterFields, ObjectToAdd.DBFunction, 0)
        VDMLayout.InsertLayout(VDMLayout.LayoutViews.ReturnView, cmbGroup, ObjectToAdd.Name, 0)
        VDMLayout.InsertLayout(VDMLayout.LayoutViews.ReturnView, CmbSummaryField, ObjectToAdd.Name, 0)
    End Sub

    Private Sub tvFiles_MouseDown(sender As Object, e As MouseEventArgs) Handles tvFiles.MouseDown

        Try
            hitPoint = e.Location
            Dim info As TreeListHitInfo = tvFiles.CalcHitInfo(New Point(e.X, e.Y))
            If Not info Is Nothing Then
                downNode = upNode
                upNode = info.Node
                tvFiles.SetFocusedNode(info.Node)
            Else
                ' That means there is no item got selected
            End If
        Catch ex As Exception
            ' A failed hit test still shifts the history, and clears the current node.
            downNode = upNode
            upNode = Nothing
        End Try

    End Sub

    ''' <summary>
    ''' Tries the folder named after the connection, then its DSN (only if non-empty), then its
    ''' database, returning the first that exists, or "" if none does. Each name is appended to the
    ''' setting with no separator added.
    ''' </summary>
    Private Function CreateFolder() As String
        Dim ret As String = ""
        Dim x As ConnectionSchema = VDMMDIMain.sCM.ReturnConnection(VDMMDIMain.sCM.SelectedConnection)
        If IO.Directory.Exists(My.Settings.DefaultFormulasDirectory & x.ConnectionName) Then
            ret = x.ConnectionName
        ElseIf IO.Directory.Exists(My.Settings.DefaultFormulasDirectory & x.DConnection.DSN) And Not x.DConnection.DSN = "" Then
            ret = x.DConnection.DSN
        ElseIf IO.Directory.Exists(My.Settings.DefaultFormulasDirectory & x.DConnection.Database) Then
            ' An empty database name makes the check above test the formulas directory itself,
            ' whose files are listed with no folder name, so no name is returned.
            If x.DConnection.Database = "" Then
                ret = ""
            Else
                ret = x.DConnection.Database
            End If
        End If
        Return ret
    End Function

End Class

End Namespace
