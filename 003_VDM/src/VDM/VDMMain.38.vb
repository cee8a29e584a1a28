' Helpers on the main ribbon form that load settings and derive report data. Email profiles are
' read from .ini files, and connection settings arrive one field per call; values are decrypted
' before they are stored in an EmailProfile or in the shared goLogonSettings. Report formulas are
' evaluated once per group of rows in the current view's filtered table, written back as new
' columns, and then the grid is rebound. Because of Option Compare Text, string comparisons made
' with = and Select Case in this file ignore case.
Option Compare Text
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports System
Imports System.IO
Imports System.Collections
Imports DevExpress.XtraTreeList
Imports DevExpress.XtraGrid
Imports DevExpress.XtraGrid.Columns
Imports DevExpress.XtraGrid.Views
Imports DevExpress.XtraGrid.Views.Base
Imports DevExpress.XtraGrid.Views.Grid
Imports DevExpress.XtraEditors
Imports DevExpress.XtraBars
Imports DevExpress.XtraRichEdit
Imports DevExpress.XtraPrinting
Imports DevExpress.XtraReports.UI
Imports DevExpress.XtraReports.Parameters
Imports DevExpress.XtraWizard
Imports System.Threading
Imports DevExpress.XtraScheduler
Imports DevExpress.DataAccess.Sql
Imports DevExpress.DataAccess.ConnectionParameters
Imports System.Net.Mail
Imports System.Security.Cryptography.X509Certificates
Imports System.Net.Security
Imports Microsoft.VisualBasic.Logging
Imports DevExpress.XtraCharts.Native
Imports System.Data.SqlClient
Imports System.ComponentModel

Namespace VDM
Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

#Region " Global Functions "

    ''' <summary>
    ''' Reads ProfilesDirectory\&lt;ProfileName&gt;.ini and fills an EmailProfile. Each line is
    ''' split on "=", and the key is taken from the second field and the encrypted value from the
    ''' third. For example, a line "x=Port=abc" gives the key "Port" and the cipher "abc". If the
    ''' file is missing, or a line has too few "=" signs, the exception is swallowed and the profile
    ''' is returned with only the fields set so far.
    ''' </summary>
    Public Function GetEmailProfile(ByVal ProfileName As String) As EmailProfile

        Dim EmailInfo As New EmailProfile

        Try

            ProfileName = ProfileName + ".ini"
            Dim FileData() As String = System.IO.File.ReadAllLines(goAdmin.ProfilesDirectory & "\" & ProfileName)
            For i = 0 To FileData.Count - 1
                Dim CurrentValue() As String = Split(FileData(i), "=")
                ' Key matching ignores case because of Option Compare Text, and unknown keys are
                ' skipped.
                Select Case CurrentValue(1)
                    Case "MailServer"
                        EmailInfo.MailServer = CStr(DecryptData(CurrentValue(2), "PROFILE_KEY_PLACEHOLDER"))
                    Case "Port"
                        EmailInfo.Port = CStr(DecryptData(CurrentValue(2), "PROFILE_KEY_PLACEHOLDER"))
                    Case "UserName"
                        EmailInfo.UserName = CStr(DecryptData(CurrentValue(2), "PROFILE_KEY_PLACEHOLDER"))
                    Case "Password"
                        EmailInfo.Password = CStr(DecryptData(CurrentValue(2), "PROFILE_KEY_PLACEHOLDER"))
                    Case "Recipient"
                        EmailInfo.Recipient = CStr(DecryptData(CurrentValue(2), "PROFILE_KEY_PLACEHOLDER"))
                    Case "From"
                        EmailInfo.From = CStr(DecryptData(CurrentValue(2), "PROFILE_KEY_PLACEHOLDER"))
                    Case "SSL"
                        ' CBool throws if the decrypted text is not a Boolean, which ends parsing
                        ' through the Catch.
                        EmailInfo.SSL = CBool(DecryptData(CurrentValue(2), "PROFILE_KEY_PLACEHOLDER"))
                End Select
            Next

            Return EmailInfo

        Catch ex As Exception
            Return EmailInfo
        End Try
    End Function

    ''' <summary>
    ''' Sets every job in the view-of-views to the view-of-views Parameters collection. The outer
    ''' loop repeats this work once per parameter, so when there are no parameters, no job is
    ''' touched.
    ''' </summary>
    Private Sub AssignParameterToJob()

        For i = 0 To goViewInfoDefinition.VoV.Parameters.Count - 1
            Dim CurrentParameter As ViewParameter = goViewInfoDefinition.VoV.Parameters(i)
            For j = 0 To goViewInfoDefinition.VoV.VoVJobs.Count - 1
                Dim CurrentViewInfo As ViewInfo = goViewInfoDefinition.VoV.VoVJobs(j)
                CurrentViewInfo.Parameters = goViewInfoDefinition.VoV.Parameters
                CurrentViewInfo.Parameters = goViewInfoDefinition.VoV.Parameters
            Next
        Next
    End Sub

    ''' <summary>
    ''' For each entry in goReportFormulas, item 0 holds the names of the classifier columns and
    ''' item 1 names a column in the formula table. The distinct classifier values in
    ''' BindingTableFiltered define the groups. One result is computed per group and written into a
    ''' new string column named ReportFormulas&lt;i&gt; on every row of that group. Entries with a
    ''' classifier count other than 1 or 2 add no column.
    ''' </summary>
    Private Sub ReportFormulas()

        For i = 0 To goReportFormulas.Count - 1

            Dim Parameters As ArrayList = goReportFormulas(i), CategroyList As New ArrayList, CurrentClassifier As String()
            CurrentClassifier = CType(Parameters(0), String())

            Select Case (CurrentClassifier.Count())

                Case 1

                    ' Builds the distinct list of values in insertion order, so index k of
                    ' CategroyList matches index k of FilteredTables below. For example, rows with
                    ' Region A, B, A give [A, B].
                    For Each Row As DataRow In goCurrentViewInfo.BindingTableFiltered.Rows

                        If Not CategroyList.Contains((Row.Item(CurrentClassifier(0)))) Then

                            CategroyList.Add((Row.Item(CurrentClassifier(0))))

                        End If

                    Next

                    Dim FilterTable As New DataView(goCurrentViewInfo.BindingTableFiltered)
                    Dim FilteredTables As New ArrayList

                    For k = 0 To CategroyList.Count - 1

                        Dim Filter As String = ""
                        ' Only the text before any ";" in the value is used to build the filter.
                        Dim CurrentFilterValue As String() = Split(CStr(CategroyList(k)), ";")
                        Filter = "[" & CurrentClassifier(0) & "] " & CType(CurrentFilterValue(0), String) & ""
                        FilterTable.RowFilter = Filter

                        ' ToTable copies only the rows that pass the filter, so Compute runs over
                        ' this one group.
                        Dim Table As DataTable = FilterTable.ToTable()

                        ' The string "True" converts to Boolean True.
                        Table.Columns(Parameters.Item(1)).ReadOnly = "True"

                        FilteredTables.Add(Table.Compute("FormulaExpression", String.Empty))

                    Next

                    ' Records the ordinal of each classifier column so that rows can be read by
                    ' position below.
                    Dim ColumnToReplace As New ArrayList
                    For j = 0 To CurrentClassifier.Count - 1

                        For k = 0 To goCurrentViewInfo.BindingTableFiltered.Columns.Count - 1
                            If CurrentClassifier(j) = goCurrentViewInfo.BindingTableFiltered.Columns(k).ColumnName Then
                                ColumnToReplace.Add(k)
                                Exit For
                            End If
                        Next

                    Next

                    Dim NewColumn As DataColumn = goCurrentViewInfo.BindingTableFiltered.Columns.Add("ReportFormulas" & CStr(i), Type.GetType("System.String"))
                    For Each Row As DataRow In goCurrentViewInfo.BindingTableFiltered.Rows

                        ' Finds the row's group by value and copies that group's computed result.
                        ' For example, a row with Region B receives FilteredTables(1).
                        For n = 0 To CategroyList.Count - 1
                            Dim CurrentFilterValue As String() = Split(CStr(CategroyList(n)), ";")

                            If Row(ColumnToReplace.Item(0)) = CurrentFilterValue(0) Then
                                Row("ReportFormulas" & CStr(i)) = FilteredTables(n)
                                Exit For
                            End If
                        Next

                    Next

                Case 2

                    For Each Row As DataRow In goCurrentViewInfo.BindingTableFiltered.Rows
                        ' For two classifiers, each group key is the two values joined by ";". For
                        ' example, Region A and Type X give "A;X", which is split back into its
                        ' parts for the filter and the match.
                        If Not CategroyList.Contains((Row.Item(CurrentClassifier(0)) & ";" & Row.Item(CurrentClassifier(1)))) Then
                            CategroyList.Add((Row.Item(CurrentClassifier(0)) & ";" & Row.Item(CurrentClassifier(1))))
                        End If

                    Next

                    Dim FilterTable As New DataView(goCurrentViewInfo.BindingTableFiltered)
                    Dim FilteredTables As New ArrayList

                    For k = 0 To CategroyList.Count - 1

                        Dim Filter As String = ""
                        Dim CurrentFilterValue As String() = Split(CStr(CategroyList(k)), ";")
                        ' The filter requires both classifier columns to match their parts of the
                        ' key.
                        Filter = "[" & CurrentClassifier(0) & "] " & CType(CurrentFilterValue(0), String) & " And [" & CurrentClassifier(1) & "] " & CType(CurrentFilterValue(1), String) & ""
                        FilterTable.RowFilter = Filter

                        Dim Table As DataTable = FilterTable.ToTable()

                        Table.Columns(Parameters.Item(1)).ReadOnly = "True"

                        FilteredTables.Add(Table.Compute("FormulaExpression", String.Empty))

                    Next

                    Dim ColumnToReplace As New ArrayList
                    For j = 0 To CurrentClassifier.Count - 1

                        For k = 0 To goCurrentViewInfo.BindingTableFiltered.Columns.Count - 1
                            If CurrentClassifier(j) = goCurrentViewInfo.BindingTableFiltered.Columns(k).ColumnName Then
                                ColumnToReplace.Add(k)
                                Exit For
                            End If
                        Next

                    Next

                    goCurrentViewInfo.BindingTableFiltered.Columns.Add("ReportFormulas" & CStr(i), Type.GetType("System.String"))
                    For Each Row As DataRow In goCurrentViewInfo.BindingTableFiltered.Rows

                        For n = 0 To CategroyList.Count - 1
                            Dim CurrentFilterValue As String() = Split(CStr(CategroyList(n)), ";")


                            ' A row belongs to the group only when both columns equal the two
                            ' parts of the key.
                            If Row(ColumnToReplace.Item(0)) = CurrentFilterValue(0) And Row(ColumnToReplace.Item(1)) = CurrentFilterValue(1) Then
                                Row("ReportFormulas" & CStr(i)) = FilteredTables(n)
                                Exit For
                            End If
                        Next

                    Next
            End Select
        Next
        ' Rebinds the grid so that the added ReportFormulas columns are shown.
        dvgReportResults.DataSource = goCurrentViewInfo.BindingTableFiltered
    End Sub

    ''' <summary>
    ''' With a persistent connection, only the heartbeat timer runs; otherwise, only the
    ''' idle-timeout timer runs. Turning a timer off and then back on restarts its interval instead
    ''' of leaving it partway through a count.
    ''' </summary>
    Public Sub EnableTimers()

        If goAdmin.PersistentConnection = True Then
            TmrHeartbeat.Enabled = False
            TmrHeartbeat.Enabled = True
            TmrIdleTimeout.Enabled = False
        Else
            TmrIdleTimeout.Enabled = False
            TmrIdleTimeout.Enabled = True
            TmrHeartbeat.Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' Decrypts a single value with a Simple3Des built from Password. No exception is caught here,
    ''' so a bad cipher text fails in the caller.
    ''' </summary>
    Public Function DecodeItem(ByVal CipherText As String, ByVal Password As String) As String

        Dim S3Des As New Simple3Des(Password)
        Dim PlainText As String = CType(S3Des.DecryptData(CipherText), String)

        Return PlainText

    End Function

    ''' <summary>
    ''' Stores one connection setting, chosen by VariableName, into goLogonSettings, so callers
    ''' invoke this once per setting. The three Boolean settings are read as plain text with CBool
    ''' and are not decrypted. Any failure sets gbDataBaseProblem instead of throwing. An
    ''' unrecognised name changes nothing.
    ''' </summary>
    Public Sub ConnectionProfileDecoding(ByVal CipherText As String, ByVal Password As String, ByVal VariableName As String)

        Dim S3Des As New Simple3Des(Password)

        Try

            Select Case VariableName
                Case "LoginServer"
                    Dim CurrentValue As String = CStr(S3Des.DecryptData(CipherText))
                    goLogonSettings.LoginServer = CurrentValue
                Case "LoginDatabase"
                    Dim CurrentValue As String = CStr(S3Des.DecryptData(CipherText))
                    goLogonSettings.LoginDatabase = CurrentValue
                Case "LoginUserName"
                    Dim CurrentValue As String = CStr(S3Des.DecryptData(CipherText))
                    goLogonSettings.LoginUserName = CurrentValue
                Case "LoginPassword"
                    Dim CurrentValue As String = CStr(S3Des.DecryptData(CipherText))
                    goLogonSettings.LoginPassword = CurrentValue
                Case "LoginTrustedConnection"
                    goLogonSettings.LoginTrustedConnection = CBool(CipherText)
                Case "LoginConnectionType"
                    Dim CurrentValue As String = CStr(S3Des.DecryptData(CipherText))
                    goLogonSettings.LoginConnectionType = CurrentValue
                Case "LoginDSN"
                    Dim CurrentValue As String = CStr(S3Des.DecryptData(CipherText))
                    goLogonSettings.LoginDSN = CurrentValue
                Case "LoginSelectProduct"
                    Dim CurrentValue As String = CStr(S3Des.DecryptData(CipherText))
                    goLogonSettings.LoginSelectProduct = CurrentValue
                Case "LoginPrefixSchema"
                    goLogonSettings.LoginPrefixSchema = CBool(CipherText)
                Case "LoginQuickLogon"
                    goLogonSettings.LoginQuickLogon = CBool(CipherText)
            End Select

        Catch ex As Exception
            gbDataBaseProblem = True
        End Try

    End Sub

    ''' <summary>
    ''' Returns the first job whose ViewName matches, ignoring case. If none matches, it returns a
    ''' new empty ViewInfo, so callers never receive Nothing.
    ''' </summary>
    Private Function GetJobInfo(ByVal ReportName As String) As ViewInfo
        For i = 0 To goViewInfoDefinition.VoV.VoVJobs.Count - 1
            If goViewInfoDefinition.VoV.VoVJobs(i).ViewName = ReportName Then
                Return goViewInfoDefinition.VoV.VoVJobs(i)
            End If
        Next
        Return New ViewInfo()
    End Function


#End Region

End Class
End Namespace
