' Hosts a DevExpress dashboard designer for the current view. On load it skins the designer to
' match the application's active skin. It rebuilds a dashboard from the view's stored XML lines
' through a temporary file, attaches a data set chosen by the extension of the selected tree item,
' and then replaces dashboard parameters with the view's own. Closing the form reselects the view
' entry in the main navigation bar and disposes the designer. Option Compare Text makes the = and
' Select Case string tests in this file case-insensitive, and the extension, product-name and
' data-type checks depend on that.
Option Compare Text

Imports System.IO

Namespace PELLANIA
Partial Public Class Visualize
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    Friend WithEvents DashboardBarAndDockingController1 As DevExpress.DashboardWin.Native.DashboardBarAndDockingController
    Friend WithEvents DashboardDesigner1 As DevExpress.DashboardWin.DashboardDesigner
    Friend WithEvents ToggleTableCellsBottomLeftRotate270AlignmentItem1 As DevExpress.XtraRichEdit.UI.ToggleTableCellsBottomLeftRotate270AlignmentItem
    Friend WithEvents ChangeTableCellsHorizontalTextDirectionItem1 As DevExpress.XtraRichEdit.UI.ChangeTableCellsHorizontalTextDirectionItem
    Friend WithEvents ChangeTableCellsVerticalTextDirectionItem1 As DevExpress.XtraRichEdit.UI.ChangeTableCellsVerticalTextDirectionItem
    Friend WithEvents ChangeTableCellsRotateAll90TextDirectionItem1 As DevExpress.XtraRichEdit.UI.ChangeTableCellsRotateAll90TextDirectionItem
    Friend WithEvents ChangeTableCellsRotateAll270TextDirectionItem1 As DevExpress.XtraRichEdit.UI.ChangeTableCellsRotateAll270TextDirectionItem
    Friend WithEvents ChangeTableCellsRotateAsian270TextDirectionItem1 As DevExpress.XtraRichEdit.UI.ChangeTableCellsRotateAsian270TextDirectionItem
    Friend WithEvents PivotLayoutRibbonPageGroup1 As DevExpress.DashboardWin.Bars.PivotLayoutRibbonPageGroup
    Friend WithEvents IndicatorsRibbonPageGroup1 As DevExpress.DashboardWin.Bars.IndicatorsRibbonPageGroup

    ''' <summary>
    ''' Set True only when the stored dashboard XML loads without throwing; a view with no stored
    ''' dashboard, or a failed load, leaves it False.
    ''' </summary>
    Dim bDashboardOpen As Boolean
    Dim bChange As Boolean

    Private Sub Visualize_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        PELLANIAMain.NavBarMain.SelectedItem = PELLANIAMain.NavBarItemView
        ' The designer is disposed explicitly after the navigation bar is switched back.
        DashboardDesigner1.Dispose()
    End Sub

    Private Sub Visualize_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try
            bChange = False
            ' Counts each opening of the designer on the shared license object, before any step
            ' that could fail.
            gv.PELLANIALicense.VisualizeDesigner += 1

            DashboardBarAndDockingController1.LookAndFeel.Style = DevExpress.LookAndFeel.LookAndFeelStyle.Skin
            DashboardBarAndDockingController1.LookAndFeel.SkinName = DevExpress.LookAndFeel.UserLookAndFeel.Default.ActiveLookAndFeel.ActiveSkinName
            DashboardDesigner1.LookAndFeel.SetSkinStyle(CStr(DevExpress.LookAndFeel.LookAndFeelStyle.Skin))
            DashboardDesigner1.LookAndFeel.SkinName = DevExpress.LookAndFeel.UserLookAndFeel.Default.ActiveLookAndFeel.ActiveSkinName

            DashboardDesigner1.AllowInspectAggregatedData = True
            DashboardDesigner1.AllowInspectRawData = True
            DashboardDesigner1.AsyncMode = True
            ' Product names are matched case-insensitively; both named products get the same icon
            ' and any other name gets the default one.
            Select Case System.Windows.Forms.Application.ProductName
                Case "ZALDATRO Viewer"
                    Me.Icon = My.Resources.zaldatro_blue_white_Y37_icon
                Case "ZALDATRO Visualize"
                    Me.Icon = My.Resources.zaldatro_blue_white_Y37_icon
                Case Else
                    Me.Icon = My.Resources.VDMv7
            End Select

            DashboardDesigner1.DataSourceOptions.ObjectDataSourceLoadingBehavior = DevExpress.DataAccess.DocumentLoadingBehavior.LoadAsIs
            Dim dashboard As New DevExpress.DashboardCommon.Dashboard


                Dim mView As ViewInfo = gv.cMain.ReturnView
                If mView.Visualize.Count > 0 Then ' dashboard
                    ' The view keeps its dashboard as a list of XML lines, so they are written out
                    ' one per line to a file in AppData named with gv.Constring, because
                    ' LoadFromXml is given a path.
                    Dim tw As New StreamWriter(gs.AppData & "\DashboardWizard" & gv.Constring & ".txt")
                    For j As Integer = 0 To mView.Visualize.Count - 1
                        tw.WriteLine(mView.Visualize(j))
                    Next
                    tw.Close()
                    Try
                        ' The load runs inside InvokeTrusted so DevExpress deserialization
                        ' restrictions do not reject the stored layout; any exception is swallowed
                        ' and the empty dashboard created above is kept.
                        DevExpress.Utils.DeserializationSettings.InvokeTrusted(New Action(Sub()
                                                                                              dashboard.LoadFromXml(gs.AppData & "\DashboardWizard" & gv.Constring & ".txt")
                                                                                          End Sub))
                        bDashboardOpen = True
                    Catch ex As Exception

                    End Try

                    ' When no tree item is selected, the view name supplies the extension instead.
                    Dim sName As String = gv.treenav
                    If sName = "" Then sName = mView.ViewName
                    ' ToUpper followed by a comparison with ".sql" still matches because of Option
                    ' Compare Text. .sql and unknown extensions call AddDataSet(False, False);
                    ' .von calls AddDataSet(True, True) when VoVOption is "L" and AddDataSet(True,
                    ' False) otherwise.
                    If System.IO.Path.GetExtension(sName).ToUpper = ".sql" Then
                        dashboard = AddDataSet(False, False, dashboard)
                    ElseIf System.IO.Path.GetExtension(sName).ToUpper = ".von" Then
                        If mView.VoVOption = "L" Then
                            dashboard = AddDataSet(True, True, dashboard)
                        Else
                            dashboard = AddDataSet(True, False, dashboard)
                        End If
                    Else
                        dashboard = AddDataSet(False, False, dashboard)
                    End If
                    ' The temporary file is deleted only after the data set is attached; if
                    ' AddDataSet throws, the outer handler runs and the file stays in AppData.
                    Kill(gs.AppData & "\DashboardWizard" & gv.Constring & ".txt")

                Else
                    ' Without a stored dashboard the same extension mapping is applied, but only
                    ' to gv.treenav, with no fallback to the view name.
                    If System.IO.Path.GetExtension(gv.treenav).ToUpper = ".sql" Then
                        dashboard = AddDataSet(False, False, dashboard)
                    ElseIf System.IO.Path.GetExtension(gv.treenav).ToUpper = ".von" Then
                        If mView.VoVOption = "L" Then
                            dashboard = AddDataSet(True, True, dashboard)
                        Else
                            dashboard = AddDataSet(True, False, dashboard)
                        End If
                    Else
                        dashboard = AddDataSet(False, False, dashboard)
                    End If
                End If



                ' Walks backwards so that RemoveAt(i) shifts only indexes already visited; Exit
                ' For stops after the first match because entry i no longer exists.
                For i As Integer = dashboard.Parameters.Count - 1 To 0 Step -1
                    For k As Integer = 0 To mView.Parameters.Count - 1
                        ' View parameter names are normalised the same way as below, for example
                        ' "@p_Start+Date" becomes "Start Date" and "@p_Cust-No." becomes "CustNo",
                        ' so the case-insensitive match finds the stored copy.
                        Dim sPname As String = mView.Parameters(k).Name.Replace("@p_", "")
                        sPname = sPname.Replace("+", " ")
                        sPname = sPname.Replace(".", "")
                        sPname = sPname.Replace("-", "")
                        'avoid duplicates vs View
                        If dashboard.Parameters(i).Name = sPname Then
                            dashboard.Parameters.RemoveAt(i)
                            Exit For
                        End If
                    Next
                Next

                ' Every view parameter is then added fresh, so the view's current values replace
                ' any values saved in the dashboard XML.
                For i As Integer = 0 To mView.Parameters.Count - 1
                    Dim sP As ViewParameter = mView.Parameters(i) ' View Parameters
                    Dim pa As DevExpress.DashboardCommon.DashboardParameter = New DevExpress.DashboardCommon.DashboardParameter
                    Dim spName As String = sP.Name.Replace("@p_", "")
                    spName = spName.Replace("+", " ")
                    spName = spName.Replace(".", "")
                    spName = spName.Replace("-", "")
                    pa.Name = spName

                    Select Case sP.DataType
                        Case "MEMO"
                            pa.Type = GetType(String)
                            ' Removes the embedded quote marker and then trims trailing
                            ' apostrophes from the text value.
                            pa.Value = sP.Value.Replace("||CHR(39)||", "")
                            pa.Value = pa.Value.TrimEnd("'", "")
                        Case "VarChar"
                            pa.Type = GetType(String)
                            pa.Value = sP.Value.Replace("||CHR(39)||", "")
                            pa.Value = pa.Value.TrimEnd("'", "")
                        Case "DATE"
                            pa.Type = GetType(Date)
                            Try
                                ' An unparseable date is only logged; the parameter is still
                                ' added, typed as Date but with no value assigned.
                                Dim newDate As Date = CDate(sP.Value.Replace("||CHR(39)||", ""))
                                pa.Value = newDate
                            Catch ex As Exception
                                gv.logFehler(gv.Constring, gv.cMain.View.ViewName, "Error date parameter: " & ex.Message, False, "", "frmDashBoardWizard", 3315, gv.cConnect.ReturnConnection(gv.cConnect.SelectedConnection))
                            End Try
                        Case "FLOAT"
                            ' FLOAT and NUMBER receive the cleaned string as the value, with the
                            ' declared type set to Decimal or Integer.
                            pa.Type = GetType(Decimal)
                            pa.Value = sP.Value.Replace("||CHR(39)||", "")
                        Case "NUMBER"
                            pa.Type = GetType(Integer)
                            pa.Value = sP.Value.Replace("||CHR(39)||", "")
                    End Select
                    ' A data type that matches no case is still added, with its type and value
                    ' left at the DashboardParameter defaults.
                    dashboard.Parameters.Add(pa)
                Next
                ' The dashboard is assigned only after data set and parameters are in place; an
                ' earlier exception skips this, so the designer keeps its previous dashboard.
                DashboardDesigner1.Dashboard = dashboard


        Catch ex As Exception
            ' Any failure in the load sequence ends up here and is logged with code 3316 against
            ' the current view and the selected connection.
            gv.logFehler(gv.Constring, gv.cMain.View.ViewName, "Error load xlsx: " & ex.Message, False, "", "frmDashBoardWizard", 3316, gv.cConnect.ReturnConnection(gv.cConnect.SelectedConnection))

        End Try
    End Sub

End Class
End Namespace
