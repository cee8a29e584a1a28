' Runs the natural-language query panel and some view toggles of the main ribbon form. A send
' click checks the selected table nodes and the input length, then builds a prompt from the
' checked table names and the user's text. It asks a completions endpoint once for a table count
' through GetNQLTableNumber. After a word filter it asks once more for the query text, which it
' cleans with string and regex rewrites before showing. A count above 1 makes the user confirm
' first. Typing in the editor checks the NLQ box and Enter clicks the send button. Option Compare
' Text makes = and Select Case string comparisons here ignore case.
Option Compare Text

Imports DevExpress.XtraEditors
Imports DevExpress.XtraBars
Imports Newtonsoft.Json
Imports System.ComponentModel
Imports DevExpress.XtraTreeList.Nodes
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Text.RegularExpressions

Namespace VDM
Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    ''' <summary>
    ''' Set to True on a Shift key press in RichEditNQL_KeyDown and read there to keep Enter from
    ''' sending; this code only ever sets it to True.
    ''' </summary>
    Private shiftSelectedFirst As Boolean

    ''' <summary>
    ''' Asks for a single token at temperature 0 with up to 10 log-probabilities, and returns the _0
    ''' value of the first choice's first top_logprobs entry, converted with CInt, as the number of
    ''' matching tables. A non-success status and any exception (network, JSON or CInt on
    ''' non-numeric text) all fall through to the final Return 2.
    ''' </summary>
    Private Function GetNQLTableNumber(ByVal Name As String) As Integer

        Try

            Dim cli As System.Net.Http.HttpClient = New System.Net.Http.HttpClient()

            ' The base URL from settings must end with a slash so that the concatenation forms a
            ' path; BtnSendNQL_Click posts to the same path.
            Dim Base_URL As String = GlobalVars.VDMSettings.Bridgit_ApiBaseUrl & "v1/engines/davinci-search-query/completions"

            Dim stop_arr As List(Of String) = New List(Of String)

            stop_arr.Add("END")
            stop_arr.Add(vbCrLf)

            ' Name already carries the caller's own NLQRequest and tableName labels, so both
            ' labels appear twice in the text sent. A max_tokens of 1 with logprobs limits the
            ' answer to one token and its ranked alternatives.
            Dim cfp As NQLContentFilterParameter = New NQLContentFilterParameter With {.model = VDMConfig.Engine,
                                                                                       .prompt = "NLQRequest: " & Name & " tableName:",
                                                                                       .temperature = 0,
                                                                                       .user = System.Environment.MachineName & VDMConfig.CompanyID,
                                                                                       .max_tokens = 1,
                                                                                       .top_p = 0,
                                                                                       .logprobs = 10}



            Dim json As String = JsonConvert.SerializeObject(cfp, Formatting.Indented)
            Dim data As StringContent = New StringContent(JsonConvert.SerializeObject(cfp, Formatting.Indented), System.Text.Encoding.UTF8, "application/json")

            cli.DefaultRequestHeaders.Add("X-OpenAI-Client-User-Agent", "application/json")
            ' The headers go on this new client's defaults, so they apply only to this request.
            cli.DefaultRequestHeaders.Authorization = New AuthenticationHeaderValue("Bearer", VDMConfig.APIKey)
            logtable(VDM_LOG, "", "querying open ai for NQL Table: " & Name, False, "", "OpenAIQuery", 11005, VDMConnections.ReturnConnection(VDMConnections.SelectedConnection))

            ' Runs synchronously on the calling thread, so a click handler waits here until the
            ' reply arrives.
            Dim Result As HttpResponseMessage = cli.PostAsync(Base_URL, data).GetAwaiter().GetResult()

            Dim result_txt As String = Result.Content.ReadAsStringAsync().GetAwaiter().GetResult()

            If Result.IsSuccessStatusCode Then
                Dim ResultObject As NQLContentFilterResult = JsonConvert.DeserializeObject(Of NQLContentFilterResult)(Result.Content.ReadAsStringAsync().GetAwaiter().GetResult())
                If ResultObject.choices.Count > 0 Then
                    logtable(VDM_LOG, "", "Open AI Response: " & ResultObject.choices(0).text, False, "", "OpenAIQuery", 11006, VDMConnections.ReturnConnection(VDMConnections.SelectedConnection))

                    ' Only the first top_logprobs entry is read; a missing entry or a non-integer
                    ' value throws, ends in the Catch and gives 2.
                    Return CInt(ResultObject.choices(0).logprobs.top_logprobs(0)._0.ToString)

                Else
                    ' With no choices the whole response body goes through CInt, which works only
                    ' if the body is a bare integer; otherwise the Catch leads to 2.
                    Return CInt(Result.Content.ReadAsStringAsync().GetAwaiter().GetResult())
                End If


            End If

        Catch ex As Exception

        End Try

        ' Fallback for every failure and for a non-success status; the send handler treats it as
        ' more than one table and asks the user.
        Return 2

    End Function

    Private Sub BtnSendNQL_Click(sender As Object, e As EventArgs) Handles BtnSendNQL.Click


        Dim BottomSplash As DevExpress.XtraSplashScreen.IOverlaySplashScreenHandle = Nothing
        Dim MessagePrefix As String = "An error has occurred when sending the query to the NLQ system.  Please check your input and try again.  If you continue to receive this message, please check the Valroren logs to determine the error"
        Dim hasSplash As Boolean = False

        Try
            Try

                ' The checked tree nodes are the tables the prompt is built from, so none means
                ' there is nothing to ask about.
                If TLNQL.GetAllCheckedNodes.Count = 0 Then

                    XtraMessageBox.Show("No tables have been found in the query text.  Please check your input and try again", "No Tables Found")

                ElseIf RichEditNQL.Text.Length > 1000 Then

                    ' The 1000-character limit applies to the editor text alone, before the FROM
                    ' clauses and labels are added.
                    Dim DialogResult As System.Windows.Forms.DialogResult = XtraMessageBox.Show("Your NQL statement is longer than the 1000 character limit.  Please try again ", "NQL Statement Too Long")

                Else


                    Dim TFC As Integer
                    Dim splashShown As Boolean = False
                    'Show a form to the user during your processing.
                    BottomSplash = ShowSplash()
                    Dim NQLText As String = ""

                    Dim selectedItemNodes As List(Of TreeListNode) = TLNQL.GetAllCheckedNodes()

                    For Each TreeNode As TreeListNode In selectedItemNodes
                        Dim rowtext As String
                        ' Each checked node adds "FROM ", CTPrefix, its cleaned first-column value
                        ' with double quotes removed and a closing double quote, with no
                        ' separator. Nodes A and B give FROM <prefix>A"FROM <prefix>B".
                        rowtext = "FROM " & VDMConfig.CTPrefix & RemoveSpecialCharacters(TreeNode.GetValue(0)).Replace("""", "") & """"
                        NQLText = NQLText & rowtext
                    Next

                    ' The prompt ends with an open "tableName:  " label for the model to continue.
                    NQLText = NQLText & "NLQRequest:  " & RichEditNQL.Text & vbCrLf & "tableName:  "
                    ' The count is fetched before the word filter runs, so this first request goes
                    ' out even when the filter then rejects the text.
                    TFC = GetNQLTableNumber(NQLText)

                    Dim WordFilter As BadWordsFilter = New BadWordsFilter
                    ' The filter checks the whole prompt, so table names can trip it as well as
                    ' the user's text.
                    Dim ProfaneCheck As BadWordReturn = WordFilter.IsProfane(NQLText)

                    If ProfaneCheck.Detected Then

                        ' The restricted word is logged and shown to the user, and no query
                        ' request is sent.
                        logtable(VDM_LOG, "", "Your request contains the restricted word '" & ProfaneCheck.Value & "'.  Please rephrase your request and try again.", False, "", "BadWordsFilter", 11004, VDMConnections.ReturnConnection(VDMConnections.SelectedConnection))
                        Dim ProfaneResult As System.Windows.Forms.DialogResult = XtraMessageBox.Show("Your request contains the restricted word '" & ProfaneCheck.Value & "'.  Please rephrase your request and try again.", "Restricted Content")

                    Else

                        Dim cli As System.Net.Http.HttpClient = New System.Net.Http.HttpClient()

                        Dim Base_URL As String = GlobalVars.VDMSettings.Bridgit_ApiBaseUrl & "v1/engines/davinci-search-query/completions"
                        Dim stop_arr As List(Of String) = New List(Of String)

                        stop_arr.Add("END")
                        stop_arr.Add(vbCrLf)

                        ' Unlike the count request, every sampling setting here comes from
                        ' VDMConfig and the stop list of "END" and CRLF is sent.
                        Dim cfp As NQLParameter = New NQLParameter With {.model = VDMConfig.Engine,
                                                                         .prompt = NQLText,
                                                                         .temperature = VDMConfig.Temperature,
                                                                         .user = System.Environment.MachineName & VDMConfig.CompanyID,
                                                                         .max_tokens = VDMConfig.Max_tokens,
                                                                         .top_p = VDMConfig.Top_p,
                                                                         .best_of = VDMConfig.Best_of,
                                                                         .n = VDMConfig.N,
                                                                         .frequency_penalty = VDMConfig.Frequency_penalty,
                                                                         .presence_penalty = VDMConfig.Presence_penalty,
                                                                         ._stop = stop_arr}

                        Dim json As String = JsonConvert.SerializeObject(cfp, Formatting.Indented)

                        Dim data As StringContent = New StringContent(JsonConvert.SerializeObject(cfp, Formatting.Indented), System.Text.Encoding.UTF8, "application/json")

                        cli.DefaultRequestHeaders.Add("X-OpenAI-Client-User-Agent", "application/json")
                        cli.DefaultRequestHeaders.Authorization = New AuthenticationHeaderValue("Bearer", VDMConfig.APIKey)
                        logtable(VDM_LOG, "", "querying open ai for NQL :" & NQLText, False, "", "OpenAIQuery", 11001, VDMConnections.ReturnConnection(VDMConnections.SelectedConnection))

                        Dim Result As HttpResponseMessage = cli.PostAsync(Base_URL, data).GetAwaiter().GetResult()

                        If (Result.IsSuccessStatusCode = True) Then
                            Dim ResultObject As NQLResult = JsonConvert.DeserializeObject(Of NQLResult)(Result.Content.ReadAsStringAsync().GetAwaiter().GetResult())

                            ' The log reads choices(0) before the Count check below, so an empty
                            ' choices list raises here and ends in the outer Catch.
                            logtable(VDM_LOG, "", "Open AI Response: " & ResultObject.choices(0).text, False, "", "OpenAIQuery", 11002, VDMConnections.ReturnConnection(VDMConnections.SelectedConnection))

                            If ResultObject.choices.Count > 0 Then

                                ' Splitting on "<" lets a reply that mentions SQL keep only its
                                ' part before the first "<".
                                Dim tmp__Text() As String = (ResultObject.choices(0).text.Split("<"))

                                ' String.Contains is ordinal and case-sensitive, so Option Compare
                                ' Text does not affect it. A reply " * FROM t -- SQL<end>" becomes
                                ' " * FROM t -- SQL", and any "SELECT" in it turns into a double
                                ' quote.
                                Dim ChosenTmpText = If(ResultObject.choices(0).text.Contains("SQL"), tmp__Text(0).Replace("SELECT", """"), ResultObject.choices(0).text)
                                ' Removes every case-sensitive "json" substring, including one
                                ' inside a name.
                                ChosenTmpText = ChosenTmpText.Replace("json", "")

                                ' The reply is treated as the continuation of a SELECT, so " *
                                ' FROM t" becomes "SELECT * FROM t".
                                Dim Nqlresult_FinalText As String = "SELECT" & ChosenTmpText

                                If Nqlresult_FinalText.Contains("table 2") Then

                                    ' VB Split with its default binary compare cuts at each "FROM"
                                    ' and only the text before the first one is kept, so "SELECT a
                                    ' FROM table 2" becomes "SELECT a ".
                                    Dim SplitText() = Split(Nqlresult_FinalText, "FROM")

                                    Nqlresult_FinalText = SplitText(0)

                                End If

                                ' The pattern takes exactly four characters after "=". For `
                                ' relation_type = "abcd"` only ` relation_type = "ab` is replaced,
                                ' which gives `relation_type = abcd"`.
                                Dim matches As MatchCollection = Regex.Matches(Nqlresult_FinalText, " relation_type =(...\w)", RegexOptions.IgnoreCase)

                                For Each Match As Match In matches

                                    ' A Match's Captures holds only the whole match here, so this
                                    ' inner loop runs once per match.
                                    For Each cap As Capture In Match.Captures

                                        ' A match with no double quote (an unquoted value) is
                                        ' left as it is. For ` relation_type = "ab` the split gives
                                        ' "ab", and the match becomes "relation_type = ab" without
                                        ' its leading space.
                                        Dim tmpSQLText() As String = cap.Value.Split("""")
                                        If tmpSQLText.Length < 2 Then Continue For
                                        Dim RelTypeInText As String = tmpSQLText(1)

                                        RelTypeInText = RelTypeInText.Replace("ï»¿", "")

                                        RelTypeInText = "relation_type = " & RelTypeInText

                                        ' String.Replace rewrites every occurrence of the matched
                                        ' text, so identical matches are all handled on the first
                                        ' pass.
                                        Nqlresult_FinalText = (Nqlresult_FinalText.Replace(cap.Value, RelTypeInText))

                                    Next

                                Next

                                ' Same shape as above, but the value sits behind a single quote.
                                ' For ` column_id = '12` the split gives "12".
                                matches = Regex.Matches(Nqlresult_FinalText, " column_id =(...\w)", RegexOptions.IgnoreCase)

                                For Each Match As Match In matches

                                    For Each cap As Capture In Match.Captures

                                        Dim tmpSQLText() As String = cap.Value.Split("'")
                                        If tmpSQLText.Length < 2 Then Continue For
                                        Dim RelTypeInText As String = tmpSQLText(1)

                                        RelTypeInText = RelTypeInText.Replace("ï»¿", "")

                                        RelTypeInText = "column_id = " & RelTypeInText

                                        Nqlresult_FinalText = (Nqlresult_FinalText.Replace(cap.Value, RelTypeInText))

                                    Next

                                Next

                                ' The result is shown by default, and only an explicit "No" below
                                ' hides it.
                                Dim ShowRes As Boolean = True

                                ' A failed count also returns 2 and so brings up this question
                                ' too.
                                If TFC > 1 Then
                                    ' Closed before the modal dialog so it does not cover it;
                                    ' hasSplash then tells the Finally block not to close it
                                    ' again.
                                    CloseSplash(BottomSplash)
                                    hasSplash = True

                                    Dim MyYNMessageBox As VDMYesNoMessageBox = New VDMYesNoMessageBox
                                    MyYNMessageBox.LabelControl1.Text = "There are more than one table, view, or database object that match your text request.  Would you still like to use AI to determine a relevant answer?"
                                    MyYNMessageBox.YesNoType = "Do you wish to Continue"

                                    Dim dlgResult As DialogResult = MyYNMessageBox.ShowDialog()
                                    Dim UserResponse As String = MyYNMessageBox.Response

                                    ' Under Option Compare Text these cases ignore case, and any
                                    ' other response leaves ShowRes True.
                                    Select Case UserResponse

                                        Case "Yes"
                                            ShowRes = True
                                        Case "No"

                                            ShowRes = False
                                    End Select

                                End If


                                If ShowRes = True Then
                                    RichEditNQLResult.Text = Nqlresult_FinalText
                                Else
                                    ' Answering "No" clears the result box so an older result is
                                    ' not left showing.
                                    RichEditNQLResult.Text = ""
                                End If

                            End If

                        Else

                            ' Only the status code is logged; the result box keeps its old text
                            ' and the user gets no message.
                            logtable(VDM_LOG, "", "Open AI Response: " & Result.StatusCode.ToString, False, "", "OpenAIError", 11003, VDMConnections.ReturnConnection(VDMConnections.SelectedConnection))
                        End If
                    End If
                End If

            Finally
                ' hasSplash is True only when the splash was already closed before the
                ' confirmation dialog.
                If Not hasSplash Then
                    CloseSplash(BottomSplash)
                End If
            End Try

        Catch ex As Exception
            ' Any exception from the requests, parsing or dialogs is swallowed here after the
            ' splash is closed, and the user sees no error.
            CloseSplash(BottomSplash)
        End Try


    End Sub

    Private Sub tvAdvQueryFiles_Click(sender As Object, e As EventArgs) Handles tvAdvQueryFiles.Click

    End Sub

    ''' <summary>
    ''' Rebuilds the grid's descriptor list in its original order and swaps only the "Columns"
    ''' descriptor, matched without regard to case, for a PropertyDescriptorWrapper around it.
    ''' </summary>
    Private Sub ParameterGrid_CustomPropertyDescriptors(ByVal sender As Object, ByVal e As DevExpress.XtraVerticalGrid.Events.CustomPropertyDescriptorsEventArgs) Handles ParameterGrid.CustomPropertyDescriptors
        Dim properties As PropertyDescriptorCollection = e.Properties
        Dim newProperties As New List(Of PropertyDescriptor)()

        For Each prop As PropertyDescriptor In properties
            If prop.Name = "Columns" Then
                ' Wrap and modify the property descriptor for "Columns"
                Dim wrapped As New PropertyDescriptorWrapper(prop)
                newProperties.Add(wrapped)
            Else
                newProperties.Add(prop)
            End If
        Next

        ' Set the modified properties
        Dim modifiedProperties As New PropertyDescriptorCollection(newProperties.ToArray())
        ' The grid uses the wrapped descriptor only once this new collection is assigned back.
        e.Properties = modifiedProperties
    End Sub

    Private Sub ParameterGrid_CellValueChanging(sender As Object, e As DevExpress.XtraVerticalGrid.Events.CellValueChangedEventArgs) Handles ParameterGrid.CellValueChanging

    End Sub

    ''' <summary>
    ''' Both branches clear the detail and summary grids held by the view and turn advanced query
    ''' off, so neither mode keeps the previous grids.
    ''' </summary>
    Private Sub ChkUseNLQQuery_CheckedChanged(sender As Object, e As EventArgs) Handles ChkUseNLQQuery.CheckedChanged
        If ChkUseNLQQuery.Checked = True Then
            EventCntrlr.View.DVGDetails = Nothing
            EventCntrlr.View.DVGSummary = Nothing
            UseAdvQuery = False
            EventCntrlr.View.UseNLQ = True

            TxtUseNLQ.Visibility = BarItemVisibility.Always

            ' Turning NLQ on unchecks the advanced-query box so both modes are never selected
            ' together, and Update and Refresh repaint it at once.
            chkUseAdvancedQuery.SuspendLayout()
            chkUseAdvancedQuery.Checked = False
            chkUseAdvancedQuery.ResumeLayout()

            chkUseAdvancedQuery.Update()
            chkUseAdvancedQuery.Refresh()
        Else
            EventCntrlr.View.DVGDetails = Nothing
            EventCntrlr.View.DVGSummary = Nothing
            UseAdvQuery = False
            EventCntrlr.View.UseNLQ = False
            TxtUseNLQ.Visibility = BarItemVisibility.Never
        End If
    End Sub

    Private Sub RichEditNQL_KeyDown(sender As Object, e As KeyEventArgs) Handles RichEditNQL.KeyDown
        ' Any key in the editor switches NLQ mode on, which runs ChkUseNLQQuery_CheckedChanged.
        If Not ChkUseNLQQuery.Checked Then
            ChkUseNLQQuery.Checked = True
        End If
        If e.KeyCode = Keys.ShiftKey Then
            shiftSelectedFirst = True
        End If
        ' Enter sends through BtnSendNQL's click handler only while shiftSelectedFirst is False.
        ' This handler sets it on Shift and never clears it, so after the first Shift press Enter
        ' stops sending from here.
        If e.KeyCode = Keys.Enter AndAlso Not shiftSelectedFirst Then
            BtnSendNQL.PerformClick()
        End If
    End Sub

    ''' <summary>
    ''' The view flag always follows the checkbox, but the combo's visibility changes only while the
    ''' Details page is showing. Turning transposing off resets the combo to "Detail" before hiding
    ''' it.
    ''' </summary>
    Private Sub ChkTransposeDetail_CheckedChanged(sender As Object, e As ItemClickEventArgs) Handles ChkTransposeDetail.CheckedChanged
        EventCntrlr.View.TransposeDetail = ChkTransposeDetail.Checked
        If NavigationFrameMain.SelectedPage Is NavPageDetails Then
            If EventCntrlr.View.TransposeDetail = True Then
                CmbTransposedDetails.Visible = True
            Else
                CmbTransposedDetails.SelectedItem = "Detail"
                CmbTransposedDetails.Visible = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same rule for the Summary page: turning transposing off resets its combo to "Summary" before
    ''' hiding it.
    ''' </summary>
    Private Sub ChkTransposeSummary_CheckedChanged(sender As Object, e As ItemClickEventArgs) Handles ChkTransposeSummary.CheckedChanged
        EventCntrlr.View.TransposeSummary = ChkTransposeSummary.Checked
        If NavigationFrameMain.SelectedPage Is NavPageSummary Then
            If EventCntrlr.View.TransposeSummary = True Then
                CmbTransposedSummary.Visible = True
            Else
                CmbTransposedSummary.SelectedItem = "Summary"
                CmbTransposedSummary.Visible = False
            End If
        End If
    End Sub
End Class
End Namespace
