' Applies startup connection arguments held in ConnectionArgs to the main form before the user
' works with it. A single argument only selects a screen. With two or more, the first names the
' connection and the second is a keyword that picks a mode. Each mode sets connection-type flags
' on VDMApp.ConnectionDB, fills the web login fields from the remaining arguments by position, and
' then adds, opens and selects the connection through ctlConnections. Option Compare Text makes
' every string "=", "<>" and Select Case comparison in this file case-insensitive, but
' String.Replace calls stay case-sensitive.
Option Compare Text

Imports DevExpress.XtraEditors
Imports DevExpress.XtraBars.Docking2010
Imports DevExpress.XtraGrid.Views.Grid
Imports DevExpress.XtraGrid.Columns
Imports DevExpress.Utils
Imports Oracle.ManagedDataAccess.Client
Imports DevExpress.DashboardCommon
Imports DevExpress.DashboardWin
Imports NAudio.Wave

Namespace VDM
Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    ''' <summary>
    ''' With no arguments the ribbon switches to the database page; otherwise the number of
    ''' arguments decides which later positions are read, so callers must pass them in the exact
    ''' order each mode expects.
    ''' </summary>
    Private Sub ApplyConnectionArguments()
        If ConnectionArgs.Count > 0 Then
            Dim _Message = TranslationProvider.Translate(355886) & ConnectionArgs.Count
            ' Shown before any argument is parsed, with message code 10002 and the argument count
            ' appended to the translated text, so it reports what was received rather than what
            ' succeeded.
            XtraMessageShowWithObjects(MessageOwner, "", _Message, False, "", TranslationProvider.Translate(12980), 10002, ctlConnections.ReturnConnection(ctlConnections.SelectedConnection))
            If ConnectionArgs.Count = 1 Then
                ' One argument is treated as a screen to open, not a connection, and only marks a
                ' connection as already chosen.
                SelectedConnection = True : SelectedScreen = ConnectionArgs(0)
            Else
                ' Only the first piece of the split is used as the connection name in every branch
                ' below; any further pieces are ignored.
                Dim _Arrconnection As String() = Split(ConnectionArgs(0), TranslationProvider.Translate(106616))
                ' ToUpper is redundant for matching because Option Compare Text already ignores
                ' case, so "abc" and "ABC" pick the same branch.
                Select Case ConnectionArgs(1).ToUpper
                    Case TranslationProvider.Translate(159415)
                        If _Arrconnection(0) <> "" Then
                            ' Order matters: the connection must be added to the list before it
                            ' can be opened, and is selected last so the selection points at an
                            ' existing entry.
                            ctlConnections.AddConnection(_Arrconnection(0)) : Dim _Connected As Boolean = ctlConnections.OpenConnection(_Arrconnection(0)) : ctlConnections.SetConnection(_Arrconnection(0))
                        Else
                            ' Everything after Then on this one line is conditional, so when the
                            ' tenant already has an SQL database nothing is added or selected and
                            ' the branch only sets the web fields below.
                            If Tenant.SQLDatabase = "" Then Dim _NewConnection As New ConnectionSchema : _NewConnection.ConnectionName = TranslationProvider.Translate(13583) : ctlConnections.AddConnection(_NewConnection) : ctlConnections.SetConnection(TranslationProvider.Translate(13583))
                        End If
                        WebLogin = True
                        ' Counts other than 3 or 4 leave WebDB and WebCompanies at their previous
                        ' values.
                        Select Case ConnectionArgs.Count
                            Case 3 : WebDB = ConnectionArgs(2)
                            Case 4 : WebDB = ConnectionArgs(2) : WebCompanies = Split(ConnectionArgs(3), TranslationProvider.Translate(18973))
                        End Select
                    Case TranslationProvider.Translate(263485)
                        ' The type description is set to the same translated keyword that matched
                        ' this case.
                        VDMApp.ConnectionDB.TypeDescription = TranslationProvider.Translate(263485) : WebLogin = True
                        ctlConnections.AddConnection(_Arrconnection(0)) : Dim _Connected As Boolean = ctlConnections.OpenConnection(_Arrconnection(0)) : ctlConnections.SetConnection(_Arrconnection(0))
                        Select Case ConnectionArgs.Count
                            Case 3 : WebDB = ConnectionArgs(2)
                            Case 4 : WebDB = ConnectionArgs(2) : WebCompanies = Split(ConnectionArgs(3), TranslationProvider.Translate(18973))
                        End Select
                    Case TranslationProvider.Translate(263492)
                        ' This mode only registers and opens the named connection; it sets no web
                        ' login fields.
                        ctlConnections.AddConnection(_Arrconnection(0)) : Dim _Connected As Boolean = ctlConnections.OpenConnection(_Arrconnection(0)) : ctlConnections.SetConnection(_Arrconnection(0))
                    Case TranslationProvider.Translate(263511)
                        ' WebAPI is set before the connection is opened at the end of this branch,
                        ' so the open already sees the flag.
                        VDMApp.ConnectionDB.TypeDescription = TranslationProvider.Translate(263511) : VDMApp.ConnectionDB.WebAPI = True : WebLogin = True
                        Select Case ConnectionArgs.Count
                            Case 4 : WebDB = ConnectionArgs(2) : WebUser = ConnectionArgs(3)
                            Case 5 : WebDB = ConnectionArgs(2) : WebUser = ConnectionArgs(3) : WebCompanies = Split(ConnectionArgs(4), TranslationProvider.Translate(18973))
                            ' The fifth argument packs three values joined by the Translate(14727)
                            ' separator, read in order as password, server and port; for 7
                            ' arguments the same packed value moves to the sixth position because
                            ' companies come first.
                            Case 6 : WebDB = ConnectionArgs(2) : WebUser = ConnectionArgs(3) : Dim _WebPass() As String = Split(ConnectionArgs(4), TranslationProvider.Translate(14727)) : WebPassword = _WebPass(0) : WebServer = _WebPass(1) : WebPort = _WebPass(2)
                            Case 7 : WebDB = ConnectionArgs(2) : WebUser = ConnectionArgs(3) : WebCompanies = Split(ConnectionArgs(4), TranslationProvider.Translate(18973)) : Dim _WebPass() As String = Split(ConnectionArgs(5), TranslationProvider.Translate(14727)) : WebPassword = _WebPass(0) : WebServer = _WebPass(1) : WebPort = _WebPass(2)
                        End Select
                        ctlConnections.AddConnection(_Arrconnection(0)) : Dim _Connected As Boolean = ctlConnections.OpenConnection(_Arrconnection(0)) : ctlConnections.SetConnection(_Arrconnection(0))
                    Case TranslationProvider.Translate(105834)
                        VDMApp.ConnectionDB.TypeDescription = TranslationProvider.Translate(105834) : WebLogin = True : VDMApp.ConnectionDB.WebExport = True
                        ' A second message, code 23, is raised as soon as export mode is
                        ' recognised, before its arguments are read.
                        XtraMessageShowWithObjects(MessageOwner, "", TranslationProvider.Translate(355937), False, "", TranslationProvider.Translate(12980), 23, ctlConnections.ReturnConnection(ctlConnections.SelectedConnection))
                        Select Case ConnectionArgs.Count
                            ' For 7 arguments the sixth position is not read; the view list comes
                            ' from the seventh.
                            Case 7 : WebDB = ConnectionArgs(2) : WebUser = ConnectionArgs(3) : Dim _WebPass() As String = Split(ConnectionArgs(4), TranslationProvider.Translate(14727)) : WebPassword = _WebPass(0) : WebServer = _WebPass(1) : WebPort = _WebPass(2)
                                Dim _SystemDBUser As Boolean
                                ' The flag passed to LoadDBViews is true only when the database
                                ' name equals the Translate(217107) text, compared without regard
                                ' to case.
                                If WebDB = TranslationProvider.Translate(217107) Then _SystemDBUser = True
                                LoadDBViews(Split(ConnectionArgs(6), TranslationProvider.Translate(14727)), _SystemDBUser)
                            Case 8 : WebDB = ConnectionArgs(2) : WebUser = ConnectionArgs(3) : WebCompanies = Split(ConnectionArgs(4), TranslationProvider.Translate(18973)) : Dim _WebPass() As String = Split(ConnectionArgs(5), TranslationProvider.Translate(14727)) : WebPassword = _WebPass(0) : WebServer = _WebPass(1) : WebPort = _WebPass(2)
                                Dim _SystemDBUser As Boolean
                                If WebDB = TranslationProvider.Translate(217107) Then _SystemDBUser = True
                                LoadDBViews(Split(ConnectionArgs(7), TranslationProvider.Translate(14727)), _SystemDBUser)
                                ' Parameter overrides are applied only for the 8-argument form,
                                ' and only to the first job in the scheduler queue.
                                If VDMApp.ConnectionDB.SchedulerQueue.Jobs.Count > 0 Then
                                    For i As Integer = 0 To VDMApp.ConnectionDB.SchedulerQueue.Jobs(0).Job.Parameters.Count - 1
                                        For d As Integer = 0 To WebCompanies.Count - 1
                                            ' Each company entry is split into a parameter name
                                            ' and a value; a job parameter matches when its name,
                                            ' with the Translate(14732) text removed, equals the
                                            ' entry's first part, so later matching entries
                                            ' overwrite earlier ones.
                                            Dim _ParameterComp() As String = Split(WebCompanies(d), TranslationProvider.Translate(14727))
                                            If _ParameterComp.Count > 0 Then
                                                ' Replace here is case-sensitive even though the
                                                ' equality test is not.
                                                If VDMApp.ConnectionDB.SchedulerQueue.Jobs(0).Job.Parameters(i).Name.Replace(TranslationProvider.Translate(14732), "") = _ParameterComp(0) Then
                                                    With VDMApp.ConnectionDB.SchedulerQueue.Jobs(0).Job.Parameters(i)
                                                        ' Three parameter types convert by data type; three
                                                        ' others take the raw value, and any other type is
                                                        ' left unchanged.
                                                        Select Case .Type
                                                            Case TranslationProvider.Translate(158879)
                                                                Select Case .DataType
                                                                    Case TranslationProvider.Translate(83606) : .Value = _ParameterComp(1)
                                                                    Case TranslationProvider.Translate(83673)
                                                                        ' With an identifier, existing copies are stripped
                                                                        ' and the value is wrapped once, so with an
                                                                        ' identifier of ' both ABC and 'ABC' become 'ABC';
                                                                        ' without one, the value is stored as passed.
                                                                        If .ObjectIdentifier <> "" Then .Value = .ObjectIdentifier & _ParameterComp(1).Replace(.ObjectIdentifier, "") & .ObjectIdentifier Else .Value = .ObjectIdentifier & _ParameterComp(1) & .ObjectIdentifier
                                                                    Case TranslationProvider.Translate(2865)
                                                                        If .ObjectIdentifier <> "" Then .Value = .ObjectIdentifier & _ParameterComp(1).Replace(.ObjectIdentifier, "") & .ObjectIdentifier Else .Value = .ObjectIdentifier & _ParameterComp(1) & .ObjectIdentifier
                                                                    Case Else : .Value = _ParameterComp(1)
                                                                End Select
                                                            Case TranslationProvider.Translate(18885)
                                                                Select Case .DataType
                                                                    Case TranslationProvider.Translate(83606) : .Value = _ParameterComp(1)
                                                                    Case TranslationProvider.Translate(83673)
                                                                        If .ObjectIdentifier <> "" Then .Value = .ObjectIdentifier & _ParameterComp(1).Replace(.ObjectIdentifier, "") & .ObjectIdentifier Else .Value = .ObjectIdentifier & _ParameterComp(1) & .ObjectIdentifier
                                                                    Case TranslationProvider.Translate(2865)
                                                                        If .ObjectIdentifier <> "" Then .Value = .ObjectIdentifier & _ParameterComp(1).Replace(.ObjectIdentifier, "") & .ObjectIdentifier Else .Value = .ObjectIdentifier & _ParameterComp(1) & .ObjectIdentifier
                                                                    Case Else : .Value = _ParameterComp(1)
                                                                End Select
                                                            Case TranslationProvider.Translate(158958)
                                                                Select Case .DataType
                                                                    Case TranslationProvider.Translate(83606) : .Value = _ParameterComp(1)
                                                                    Case TranslationProvider.Translate(83673)
                                                                        If .ObjectIdentifier <> "" Then .Value = .ObjectIdentifier & _ParameterComp(1).Replace(.ObjectIdentifier, "") & .ObjectIdentifier Else .Value = .ObjectIdentifier & _ParameterComp(1) & .ObjectIdentifier
                                                                    Case TranslationProvider.Translate(2865)
                                                                        If .ObjectIdentifier <> "" Then
                                                                            Dim _Date As Date
                                                                            ' An empty value skips CDate and leaves _Date at the
                                                                            ' default Date value, which is still formatted and
                                                                            ' stored below.
                                                                            If _ParameterComp(1) <> "" Then _Date = CDate(_ParameterComp(1).Replace(.ObjectIdentifier, ""))
                                                                            If Tenant.NLSDates Then
                                                                                ' With NLS dates the date is written with the fixed
                                                                                ' format string from Translate(15350); otherwise the
                                                                                ' implicit conversion on the next branch follows the
                                                                                ' current culture.
                                                                                .Value = .ObjectIdentifier & _Date.ToString(TranslationProvider.Translate(15350)) & .ObjectIdentifier
                                                                            Else
                                                                                .Value = .ObjectIdentifier & _Date & .ObjectIdentifier
                                                                            End If
                                                                        Else
                                                                            Dim _Date As Date
                                                                            If _ParameterComp(1) <> "" Then _Date = CDate(_ParameterComp(1))
                                                                            If Tenant.NLSDates Then
                                                                                .Value = .ObjectIdentifier & _Date.ToString(TranslationProvider.Translate(15350)) & .ObjectIdentifier
                                                                            Else
                                                                                .Value = .ObjectIdentifier & _Date & .ObjectIdentifier
                                                                            End If
                                                                        End If
                                                                    Case Else : .Value = _ParameterComp(1)
                                                                End Select
                                                            ' These three types bypass all data-type handling
                                                            ' and store the text exactly as given.
                                                            Case TranslationProvider.Translate(158903) : .Value = _ParameterComp(1)
                                                            Case TranslationProvider.Translate(157937) : .Value = _ParameterComp(1)
                                                            Case TranslationProvider.Translate(156627) : .Value = _ParameterComp(1)
                                                        End Select
                                                    End With
                                                End If
                                            End If
                                        Next
                                    Next
                                End If
                        End Select
                        ' The connection is opened only after the views are loaded and the job
                        ' parameters are overwritten.
                        ctlConnections.AddConnection(_Arrconnection(0)) : Dim _Connected As Boolean = ctlConnections.OpenConnection(_Arrconnection(0)) : ctlConnections.SetConnection(_Arrconnection(0))
                    Case TranslationProvider.Translate(356000)
                        VDMApp.ConnectionDB.TypeDescription = TranslationProvider.Translate(356000) : WebLogin = True
                        Select Case ConnectionArgs.Count
                            Case 7
                                Dim _Execution As New SchedulerExecution
                                ' Only the 7-argument form is read, with the same layout as the
                                ' 8-argument export form minus the view list; any other count
                                ' leaves the web fields untouched.
                                WebDB = ConnectionArgs(2) : WebUser = ConnectionArgs(3) : WebCompanies = Split(ConnectionArgs(4), TranslationProvider.Translate(18973)) : Dim _WebPass() As String = Split(ConnectionArgs(5), TranslationProvider.Translate(14727)) : WebPassword = _WebPass(0) : WebServer = _WebPass(1) : WebPort = _WebPass(2)
                        End Select
                        ctlConnections.AddConnection(_Arrconnection(0)) : Dim _Connected As Boolean = ctlConnections.OpenConnection(_Arrconnection(0)) : ctlConnections.SetConnection(_Arrconnection(0))
                    Case TranslationProvider.Translate(263526)
                        VDMApp.ConnectionDB.TypeDescription = TranslationProvider.Translate(263526)
                        ' Fewer than three arguments sets the type description but skips login and
                        ' opening the connection.
                        If ConnectionArgs.Count >= 3 Then
                            WebLogin = True
                            ' Here the connection is opened before WebDB is assigned, and the
                            ' database name is read from the fourth argument, not the third.
                            ctlConnections.AddConnection(_Arrconnection(0)) : Dim _Connected As Boolean = ctlConnections.OpenConnection(_Arrconnection(0)) : ctlConnections.SetConnection(_Arrconnection(0))
                            Select Case ConnectionArgs.Count
                                Case 4 : WebDB = ConnectionArgs(3)
                            End Select
                        End If
                    Case TranslationProvider.Translate(159425)
                        ' The stored description is a different translated string from the keyword
                        ' that matched, and no connection is added or opened for this mode.
                        VDMApp.ConnectionDB.TypeDescription = TranslationProvider.Translate(220406)
                End Select
            End If
        Else
            ' Without startup arguments the user is sent to the database page to pick a connection
            ' by hand.
            MainRibbon.SelectedPage = DatabaseRibbonPage
        End If
    End Sub

End Class
End Namespace
