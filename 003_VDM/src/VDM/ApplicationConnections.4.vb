' Switches the main form between connection modes and fills its year tree. SetConnection reads the
' connection from AppConnections.SelectedConnection and sets the DeepSeeEngaged and IsAccess flags
' by its type string. It then shows or hides VDMMain controls by that type. For connections
' without DeepSee it also runs SetPreferences, SetBaseTable, the UDFS file load and AddPerYears,
' in that order. CheckConnection reads driver metadata to build a description string and set the
' PostgreSQL flag. Option Compare Text makes every "=" type comparison below case-insensitive.
Option Compare Text

Imports System.IO
Imports System.Text.RegularExpressions
Imports DevExpress.XtraTreeList.Nodes
Imports VDMLibrary.A
Imports VDMLibrary.A.FormsA
Imports VDMLibrary.A.ReportExecute
Imports VDMLibrary.A.ReportExecute.ReportExecute

Namespace VDM
Partial Public Class ApplicationConnections


    ''' <summary>
    ''' Written by SetConnection and SetToFirstConnection; the lookups in this file read
    ''' AppConnections.SelectedConnection instead.
    ''' </summary>
    Dim mSelectedConnection As String
    Dim mFirstConnection As String
    Public Property FirstConnection As String
        Get
            Return mFirstConnection
        End Get
        Set(value As String)
            mFirstConnection = value
        End Set
    End Property
    ''' <summary>
    ''' Copies FirstConnection into mSelectedConnection; an unset FirstConnection copies Nothing.
    ''' </summary>
    Public Sub SetToFirstConnection()

        'to set the report to the database which initiated user's 'Logon'
        mSelectedConnection = mFirstConnection

    End Sub

    ''' <summary>
    ''' Any exception, such as a provider that does not support GetSchema, is swallowed, so the
    ''' PostgreSQL flag and GlobalFunctionsCentral keep their previous values.
    ''' </summary>
    Private Sub CheckConnection()
        Try
            If AppConnections.ReturnConnection(AppConnections.SelectedConnection).DConnection.Type <> GetCommonTranslation(103277) Then
                ' "DataSourceInformation" is the standard ADO.NET schema collection; its single
                ' row holds the product name in column 1 and the version in column 2.
                Dim tab As DataTable = AppConnections.ReturnConnection(AppConnections.SelectedConnection).DConnection.Connection.GetSchema("DataSourceInformation")
                Dim ProductName As String = tab.Rows(0).Item(1)
                Dim ProductVersion As String = tab.Rows(0).Item(2)
                GlobalFunctionsCentral = GetCommonTranslation(3521) & ProductName & GetCommonTranslation(103475) & ProductVersion & GetCommonTranslation(3524)
                ' Only ever sets the flag to True; this method never clears it.
                If ProductName.ToUpper.Contains(GetCommonTranslation(103482)) Then
                    AppConnections.ReturnConnection(AppConnections.SelectedConnection).DConnection.PostgreSQL = True
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub

    Public Sub SetConnection(ByVal Name As String) 'Gets a specific database

        mSelectedConnection = Name
        ' The connection is looked up from AppConnections.SelectedConnection, not from the Name
        ' argument.
        Dim ConnectionToSet As ConnectionSchema = AppConnections.ReturnConnection(AppConnections.SelectedConnection)
        If ConnectionToSet IsNot Nothing Then
            ' Two connection types turn DeepSee mode on; every other type, and a missing
            ' connection, turns it off.
            If ConnectionToSet.DConnection.Type = GetCommonTranslation(103347) Then
                AppConnections.DeepSeeEngaged = True
            ElseIf ConnectionToSet.DConnection.Type = GetCommonTranslation(103388) Then
                AppConnections.DeepSeeEngaged = True
            Else
                AppConnections.DeepSeeEngaged = False
            End If
            If ConnectionToSet.DConnection.Type = GetCommonTranslation(110921) Then
                AppConnections.IsAccess = True
            Else
                AppConnections.IsAccess = False
            End If
            ' This type shows the description column; the caption depends on whether the
            ' connection is FACS.
            If ConnectionToSet.DConnection.Type = GetCommonTranslation(110757) Then
                If ConnectionToSet.ConnectionIsFACS Then
                    My.Forms.VDMMain.tvColumnDescription.Caption = "Reading FACS dictionary, click name + description to get name only."
                Else
                    My.Forms.VDMMain.tvColumnDescription.Caption = GetCommonTranslation(121963)
                End If
                My.Forms.VDMMain.tvColumnDescription.Visible = True
                My.Forms.VDMMain.tvFiles.OptionsView.ShowColumns = True
            Else
                My.Forms.VDMMain.tvColumnDescription.Visible = False
                My.Forms.VDMMain.tvFiles.OptionsView.ShowColumns = True
            End If
            ' Runs after the previous block, so for this type its caption and visibility are the
            ' ones that remain.
            If ConnectionToSet.DConnection.Type = GetCommonTranslation(103458) Then
                My.Forms.VDMMain.tvColumnDescription.Caption = GetCommonTranslation(12793)
                My.Forms.VDMMain.tvColumnDescription.Visible = True
                My.Forms.VDMMain.tvFiles.OptionsView.ShowColumns = True
            End If
            If ConnectionToSet.DConnection.Type = GetCommonTranslation(121986) Then
                My.Forms.VDMMain.ChkUseTableAlias.Enabled = False
            Else
                My.Forms.VDMMain.ChkUseTableAlias.Enabled = True
            End If
        Else
            AppConnections.DeepSeeEngaged = False
        End If

        ' Called even when the lookup returned Nothing, so SetCommandTables receives Nothing in
        ' that case.
        SetCommandTables(AppConnections.ReturnConnection(AppConnections.SelectedConnection), True)
        ' When no connection is found, the ribbon page and the defined-fields item keep their
        ' current state.
        If ConnectionToSet Is Nothing Then

        Else
            If ConnectionToSet.DConnection.Type = GetCommonTranslation(103503) Then
                My.Forms.VDMMain.QuaneVoRibbonPage.Visible = True
                My.Forms.VDMMain.PrepUDFS()
                My.Forms.VDMMain.BarSubDefinedFields.Visibility = DevExpress.XtraBars.BarItemVisibility.Always
                ' This second alias check uses ReturnType() rather than Type, and for this
                ' connection type its result overwrites the setting made above.
                If ConnectionToSet.DConnection.ReturnType() = GetCommonTranslation(121986) Then
                    My.Forms.VDMMain.ChkUseTableAlias.Enabled = False
                Else
                    My.Forms.VDMMain.ChkUseTableAlias.Enabled = True
                End If
            Else
                My.Forms.VDMMain.QuaneVoRibbonPage.Visible = False
                My.Forms.VDMMain.BarSubDefinedFields.Visibility = DevExpress.XtraBars.BarItemVisibility.Never
            End If
        End If


        ' DeepSee mode hides the field list and the linking, FSGS, view and summary items, and
        ' shows the cube controls; the other branch reverses each of these.
        If AppConnections.DeepSeeEngaged Then
            My.Forms.VDMMain.lstReportFields.Visible = False
            My.Forms.VDMMain.nbiLinking.Enabled = False
            My.Forms.VDMMain.nbiFSGS.Enabled = False
            My.Forms.VDMMain.nbiViewOfViews.Enabled = False
            My.Forms.VDMMain.nbiSummary.Enabled = False
            My.Forms.VDMMain.SplitContainerDeepSee.Visible = True
            My.Forms.VDMMain.TLMDXFields.Visible = True
            My.Forms.VDMMain.SetCubeSizes()
            My.Forms.VDMMain.BtnSendToPivotTab.Visible = True
            My.Forms.VDMMain.TxtNullValueText.Visible = True
            My.Forms.VDMMain.LblNullValueText.Visible = True
        Else
            My.Forms.VDMMain.lstReportFields.Visible = True
            My.Forms.VDMMain.nbiLinking.Enabled = True
            My.Forms.VDMMain.nbiFSGS.Enabled = True
            My.Forms.VDMMain.nbiViewOfViews.Enabled = True
            My.Forms.VDMMain.nbiSummary.Enabled = True
            My.Forms.VDMMain.SplitContainerDeepSee.Visible = False
            My.Forms.VDMMain.TLMDXFields.Visible = False
            My.Forms.VDMMain.BtnSendToPivotTab.Visible = False
            My.Forms.VDMMain.TxtNullValueText.Visible = False
            My.Forms.VDMMain.LblNullValueText.Visible = False
            ' Preferences, base table, UDFS and the year tree are refreshed only outside DeepSee
            ' mode.
            SetPreferences(AppConnections.ReturnConnection(AppConnections.SelectedConnection))
            SetBaseTable()
            Try
                ' The path is built by plain concatenation, so a directory "C:\Fmt\" and
                ' connection "Sales" give "C:\Fmt\SalesUDFS.txt".
                If System.IO.File.Exists(Directories.DefaultFormatDirectory & AppConnections.SelectedConnection & "UDFS.txt") Then
                    ' If the file does not exist, UDFS keeps whatever it held before.
                    UDFS = System.IO.File.ReadAllLines(Directories.DefaultFormatDirectory & AppConnections.SelectedConnection & "UDFS.txt")
                End If
            Catch ex As Exception
                ' A read failure resets UDFS to an empty array.
                UDFS = New String() {}
            End Try
            ' ConnectionToSet may be Nothing here; AddPerYears then only clears the tree.
            AddPerYears(ConnectionToSet)
        End If


    End Sub
    ''' <summary>
    ''' Fills TLNQL with one root node per year-named command folder, then calls
    ''' AddCommandFilesToTable to add that year's commands beneath it.
    ''' </summary>
    Private Sub AddPerYears(ByVal Schema As ConnectionSchema)

        My.Forms.VDMMain.TLNQL.Nodes.Clear()
        Dim FolderNode As TreeListNode = Nothing
        Dim FolderNode1 As TreeListNode = Nothing
        With My.Forms.VDMMain.TLNQL
            ' BeginUpdate and EndUpdate bracket the rebuild; EndUpdate sits after the Try block,
            ' so it runs even when an exception is reported.
            .BeginUpdate()
            Try
                If Schema IsNot Nothing AndAlso IO.Directory.Exists(Directories.CommandTablesDirectory & "\" & Schema.ConnectionName) Then
                    Dim Commands() As String = IO.Directory.GetFiles(Directories.CommandTablesDirectory & "\" & Schema.ConnectionName, "*.ini")
                    For i = 0 To Commands.Count - 1
                        ' Keeps only names of exactly four digits that do not start with 0:
                        ' "2023.ini" passes, while "0999.ini" and "2023a.ini" are skipped.
                        Dim regex As New Regex("^[1-9][0-9][0-9][0-9]$")
                        Dim IsMatch As Boolean = regex.IsMatch(Path.GetFileNameWithoutExtension(Commands(i)))
                        If Not IsMatch Then
                            Continue For
                        End If
                        ' The matching "<year>_CommandTable.txt" must exist; if it is missing, the
                        ' exception goes to the message box and the remaining years are not added.
                        Dim CT() As String = IO.File.ReadAllLines(Directories.CommandTablesDirectory & "\" & Schema.ConnectionName & "\" & Path.GetFileNameWithoutExtension(Commands(i)) & "_CommandTable.txt")
                        Dim FolderDescription As String = ""
                        For r = 0 To CT.Count - 1
                            ' Each line must split into at least two fields; a shorter line raises
                            ' an index error and ends the loop the same way.
                            Dim vals() As String = Split(CT(r), GetCommonTranslation(14727))
                            Dim type As String = vals(1)
                            ' If several lines match, the last one gives the description; if none
                            ' match, it stays empty.
                            If type = GetCommonTranslation(121963) Then
                                FolderDescription = vals(2)
                            End If
                        Next
                        ' FolderNode is never assigned, so each year node is appended at root
                        ' level.
                        FolderNode1 = My.Forms.VDMMain.TLNQL.AppendNode(New Object() {Path.GetFileNameWithoutExtension(Commands(i)), FolderDescription}, FolderNode)
                        AddCommandFilesToTable(My.Forms.VDMMain.TLNQL, AppConnections.ReturnConnection(AppConnections.SelectedConnection), FolderNode1, "", Path.GetFileNameWithoutExtension(Commands(i)))
                    Next
                End If
            Catch ex As Exception
                MsgBox(ex.Message)
            End Try
            .EndUpdate()
        End With

    End Sub

    ''' <summary>
    ''' Does nothing when Schema is Nothing; any exception leaves the controls as they were.
    ''' </summary>
    Private Sub SetPreferences(ByVal Schema As ConnectionSchema)
        Try
            If Schema IsNot Nothing Then
                ' The MM options ribbon is shown only when a product is selected, i.e. the string
                ' is not empty.
                If Not Schema.DConnection.SelectedProduct = "" Then

                    My.Forms.VDMMain.rbnMMOptions.Visible = True
                Else
                    My.Forms.VDMMain.rbnMMOptions.Visible = False
                End If
                ' Uses the same type test that shows the description column in SetConnection.
                If Schema.DConnection.Type = GetCommonTranslation(110757) Then
                    My.Forms.VDMMain.brlcCacheFunctions.Visibility = DevExpress.XtraBars.BarItemVisibility.Always
                Else
                    My.Forms.VDMMain.brlcCacheFunctions.Visibility = DevExpress.XtraBars.BarItemVisibility.Never
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub


End Class
End Namespace
