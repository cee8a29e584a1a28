' Runs a wizard parameter's default query to build the list of values offered for that field, with
' helpers that find wizard pages and show a busy overlay. RunQuery chooses the connection (for a
' VoV, the one paired with the view of the job that owns the parameter), expands reserved words,
' logs the query, fetches rows and returns the first column as strings. The tested field carries
' over between calls, so the query delay and its connection handling apply only once an earlier
' call has fetched data. Option Compare Text makes the string comparisons here case-insensitive.
Option Compare Text
Imports DevExpress.Utils
Namespace VDM
Partial Public Class SchedulerWizard
    Inherits DevExpress.XtraEditors.XtraForm

    Friend WithEvents WizardControl1 As DevExpress.XtraWizard.WizardControl
    Private tested As Boolean


    ''' <summary>
    ''' Finds the page whose Name is "WizardPage" plus Index, so Index 3 matches "WizardPage3"; when
    ''' none matches, a new page is returned that has not been added to the control.
    ''' </summary>
    Private Function GetOrAddPage(ByVal Index As Integer) As DevExpress.XtraWizard.WizardPage
        Dim I As Integer
        For I = 0 To WizardControl1.Pages.Count - 1
            If TypeOf (WizardControl1.Pages(I)) Is DevExpress.XtraWizard.WizardPage Then
                Dim Page As DevExpress.XtraWizard.WizardPage = CType(WizardControl1.Pages(I), DevExpress.XtraWizard.WizardPage)
                If Page.Name = "WizardPage" & Index Then
                    Return Page
                End If
            End If
        Next
        Return New DevExpress.XtraWizard.WizardPage
    End Function
    Private Function ShowWaitScreen() As DevExpress.XtraSplashScreen.IOverlaySplashScreenHandle
        Dim handle As DevExpress.XtraSplashScreen.IOverlaySplashScreenHandle = DevExpress.XtraSplashScreen.SplashScreenManager.ShowOverlayForm(Me)
        Return handle
    End Function
    Private Sub CloseWaitScreen(ByVal handle As DevExpress.XtraSplashScreen.IOverlaySplashScreenHandle)
        If handle IsNot Nothing Then
            DevExpress.XtraSplashScreen.SplashScreenManager.CloseOverlayForm(handle)
        End If
    End Sub
    ''' <summary>
    ''' Any error inside is logged and swallowed, so the caller gets the values gathered so far,
    ''' usually an empty list; the outer Finally closes the overlay in every case.
    ''' </summary>
    Private Function RunQuery(ByVal item As ViewParameter) As List(Of String)
        Dim handle As DevExpress.XtraSplashScreen.IOverlaySplashScreenHandle = Nothing

        Dim retList As New List(Of String)
        Try
            handle = ShowWaitScreen()
            Try
                If cs.IsVoV Then
                    'set the connection for the related job
                    For i As Integer = 0 To cs.VoV.VoVJobs.Count - 1
                        For j As Integer = 0 To cs.VoV.VoVJobs(i).Parameters.Count - 1
                            If cs.VoV.VoVJobs(i).Parameters(j).Name = item.Name Then
                                For kp As Integer = 0 To cs.VoV.ViewConnectionList.Count - 1
                                    ' Each entry has the form "viewfile*connection": token 0 is
                                    ' compared with the job's view file name and token 1 names the
                                    ' connection to select, adding and opening it first if it is
                                    ' unknown.
                                    Dim TokenOf As String() = Split(cs.VoV.ViewConnectionList(kp), "*", -1, CompareMethod.Text)
                                    If TokenOf(0) = System.IO.Path.GetFileName(cs.VoV.VoVJobs(i).ViewName) Then
                                        If Cn.Exists(TokenOf(1)) = True Then
                                            Cn.SetConnection(TokenOf(1))
                                        Else
                                            Cn.AddConnection(TokenOf(1))
                                            Cn.OpenConnection(TokenOf(1))
                                            Cn.SetConnection(TokenOf(1))
                                        End If
                                        Exit For
                                    End If
                                Next
                                ' Only the first parameter with this name in a job is used, but
                                ' later jobs are still scanned, so the last matching job decides
                                ' the selected connection.
                                Exit For
                            End If
                        Next
                    Next

                End If
                Dim tmpcn As ConnectionSchema = Cn.ReturnConnection(Cn.SelectedConnection)
                Dim retQuery As String = item.DefaultValue

                Dim rw As New ReservedWordsClass
                For i As Integer = 0 To rw.ReservedWords.Count - 1
                    ' The match is repeated because each replacement rewrites retQuery; the loop
                    ' ends only once the reserved word no longer appears.
                    Do While System.Text.RegularExpressions.Regex.Match(retQuery, rw.ReservedWords(i), System.Text.RegularExpressions.RegexOptions.IgnoreCase) IsNot System.Text.RegularExpressions.Match.Empty
                        Dim e1 As System.Text.RegularExpressions.Match = System.Text.RegularExpressions.Regex.Match(retQuery, rw.ReservedWords(i), System.Text.RegularExpressions.RegexOptions.IgnoreCase)
                        If e1.Success Then
                            retQuery = qh.ReplaceWholeWord(rw.ReservedWords(i), e1.Value, item, retQuery, True)
                        End If
                    Loop
                Next
                retQuery = VDMmain.UpdateParameterQuery(retQuery)
                Dim append As String = "Field Query= " & retQuery
                ' When the view is flagged for redaction, the logged text replaces the query.
                If cs.View.RedactQuery Then append = "Field Query= REDACTED"

                insertActivity(LogId, cs.View.ViewName, append, False, "", System.Reflection.MethodInfo.GetCurrentMethod.Name(), 27273, tmpcn)
                Dim wt As New DataTable


                ' QueryDelay is in seconds. The connection is reopened if closed, listed in
                ' ConnectionsInSearch while filling, then disposed and removed from that list even
                ' if the fill fails.
                If MainOpt.QueryDelay > 0 AndAlso tested = True Then
                    System.Threading.Thread.Sleep(MainOpt.QueryDelay * 1000)
                    If Cn.Closed(tmpcn.ConnectionName) Then
                        Dim reopened As Boolean = Cn.ReOpenConnection(tmpcn.ConnectionName)
                        Cn.ConnectionsInSearch.Add(tmpcn)
                    End If
                    Try
                        tmpcn.FillDetail(wt, retQuery)
                    Finally
                        tmpcn.DConnection.Connection.Dispose()
                        Dim removed As Boolean = Cn.ConnectionsInSearch.Remove(tmpcn)
                    End Try
                    insertActivity(LogId, cs.View.ViewName, "Closing Connection " & tmpcn.ConnectionName, False, "", System.Reflection.MethodInfo.GetCurrentMethod.Name(), 27893, tmpcn)
                Else
                    tmpcn.FillDetail(wt, retQuery)
                End If

                ' If the fill left no columns, the connection's Result table is copied instead.
                If wt.Columns.Count = 0 Then wt = tmpcn.Result.Copy
                tested = True

                ' The first column is renamed so the sort can name it; a query with its own ORDER
                ' BY keeps its order.
                wt.Columns(0).ColumnName = "Result"
                If item.DefaultValue.ToUpper.Contains("ORDER BY") Then
                Else
                    wt.DefaultView.Sort = "Result asc"
                End If
                ' ToTable turns the sorted view into a table whose rows follow that order.
                wt = wt.DefaultView.ToTable

                For Each r As DataRow In wt.Rows
                    retList.Add(r(0).ToString)
                Next
            Catch ex As Exception
                insertActivity(LogId, cs.View.ViewName, "Running query error " & ex.Message, False, "", System.Reflection.MethodInfo.GetCurrentMethod.Name(), 28893, Cn.ReturnConnection(Cn.SelectedConnection))
            End Try
        Finally
            CloseWaitScreen(handle)
        End Try
        Return retList
    End Function
End Class
End Namespace
