' Looks up connections in m_Connections by name and reads or replaces the four result tables each
' one carries: full, summary, and filtered forms of both. Overloads without a name act on the
' connection whose name equals m_SelectedConnection, so that field must be set before they are
' called. Overloads with a name act on the named connection instead. Option Compare Text makes
' every name comparison here case-insensitive. Setters store a copy of the given table, but
' getters return the stored table itself, so edits to a returned table show up in later reads.
Option Compare Text

Imports System.Net.Mail
Imports Microsoft.Identity.Client
Imports Newtonsoft.Json.Linq

Partial Public Class ApplicationConnections

#Region "Variables"

#End Region

#Region "Methods"

    ''' <summary>
    ''' Scans the open connections in order and stops at the first name match, ignoring case.
    ''' </summary>
    Public Function Exists(ByVal Name As String) As Boolean

        For Each C In m_Connections

            If C.ConnectionName = Name Then
                Return True
            End If

        Next

        Return False

    End Function

    ''' <summary>
    ''' Checks the saved profile names from GlobalVars.GetConnectionProfiles, not the open
    ''' connections, and fetches that list again on every call.
    ''' </summary>
    Public Function ProfileExists(ByVal Name As String) As Boolean

        Dim Profiles As ArrayList = GlobalVars.GetConnectionProfiles

        For Each P In Profiles
            If P = Name Then
                Return True
            End If
        Next

        Return False

    End Function

    ''' <summary>
    ''' Returns the first connection whose name matches, or Nothing, so callers must check the
    ''' result before using it.
    ''' </summary>
    Public Function ReturnConnection(ByVal Name As String) As ConnectionSchema

        For Each C In m_Connections

            If C.ConnectionName = Name Then
                Return C
            End If

        Next

        Return Nothing

    End Function

    ''' <summary>
    ''' Picks a display database for a connection. A non-empty DSN always wins. Otherwise a
    ''' connection named "Database Files" returns that name, and an empty Database field falls back
    ''' to the connection name. For example, a connection "Sales" with no DSN and no Database gives
    ''' "Sales", while one with Database "Orders" gives "Orders".
    ''' </summary>
    Public Function ReturnDatabase(ByVal Name As String) As String

        For Each C In m_Connections

            If C.ConnectionName = Name Then

                If C.DConnection.DSN <> "" Then

                    Return C.DConnection.DSN

                Else

                    If Name = "Database Files" Then Return "Database Files"

                    If C.DConnection.Database = "" Then
                        Return Name
                    Else
                        Return C.DConnection.Database
                    End If

                End If

            End If

        Next

        ' Only reached when no connection has this name.
        Return Nothing

    End Function

    ''' <summary>
    ''' DataTable.Copy copies both schema and rows, so later changes the caller makes to Table do
    ''' not reach the stored result. Only the first matching connection is updated, and nothing
    ''' happens if none matches.
    ''' </summary>
    Public Sub UpdateResults(ByVal Table As DataTable)

        For Each C In m_Connections
            If C.ConnectionName = m_SelectedConnection Then
                C.Result = Table.Copy
                Exit Sub
            End If
        Next

    End Sub

    Public Sub UpdateSummaryResults(ByVal Table As DataTable)

        For Each C In m_Connections
            If C.ConnectionName = m_SelectedConnection Then
                C.SummaryResult = Table.Copy
                Exit Sub
            End If
        Next

    End Sub

    Public Sub UpdateResultsFiltered(ByVal Table As DataTable)

        For Each C In m_Connections
            If C.ConnectionName = m_SelectedConnection Then
                C.ResultFiltered = Table.Copy
                Exit Sub
            End If
        Next

    End Sub

    Public Sub UpdateSummaryResultsFiltered(ByVal Table As DataTable)

        For Each C In m_Connections
            If C.ConnectionName = m_SelectedConnection Then
                C.SummaryResultFiltered = Table.Copy
                Exit Sub
            End If
        Next

    End Sub

    ''' <summary>
    ''' Same copy-and-store rule as the selected-connection overloads, but the target is chosen by
    ''' Name.
    ''' </summary>
    Public Sub UpdateResults(ByVal Table As DataTable, ByVal Name As String)

        For Each C In m_Connections
            If C.ConnectionName = Name Then
                C.Result = Table.Copy
                Exit Sub
            End If
        Next

    End Sub

    Public Sub UpdateSummaryResults(ByVal Table As DataTable, ByVal Name As String)

        For Each C In m_Connections
            If C.ConnectionName = Name Then
                C.SummaryResult = Table.Copy
                Exit Sub
            End If
        Next

    End Sub

    Public Sub UpdateResultsFiltered(ByVal Table As DataTable, ByVal Name As String)

        For Each C In m_Connections
            If C.ConnectionName = Name Then
                C.ResultFiltered = Table.Copy
                Exit Sub
            End If
        Next

    End Sub

    Public Sub UpdateSummaryResultsFiltered(ByVal Table As DataTable, ByVal Name As String)

        For Each C In m_Connections
            If C.ConnectionName = Name Then
                C.SummaryResultFiltered = Table.Copy
                Exit Sub
            End If
        Next

    End Sub

    ''' <summary>
    ''' Returns the matched connection's table without copying it. If no connection matches, a new
    ''' empty DataTable is returned rather than Nothing.
    ''' </summary>
    Public Function Results() As DataTable

        For Each C In m_Connections
            If C.ConnectionName = m_SelectedConnection Then
                Return C.Result
            End If
        Next

        Return New DataTable

    End Function

    Public Function ResultsFiltered() As DataTable

        For Each C In m_Connections
            If C.ConnectionName = m_SelectedConnection Then
                Return C.ResultFiltered
            End If
        Next

        Return New DataTable

    End Function

    Public Function Results(ByVal Name As String) As DataTable

        For Each C In m_Connections
            If C.ConnectionName = Name Then
                Return C.Result
            End If
        Next

        Return New DataTable

    End Function

    ''' <summary>
    ''' Unlike the update methods, this loop does not stop at the first match, so every connection
    ''' with this name gets a fresh empty table. Only Result is reset; the summary and filtered
    ''' tables keep their contents.
    ''' </summary>
    Public Sub NewResults(ByVal Name As String)

        For Each C In m_Connections
            If C.ConnectionName = Name Then
                C.Result = New DataTable
            End If
        Next

    End Sub

    Public Sub NewResults()

        For Each C In m_Connections
            If C.ConnectionName = m_SelectedConnection Then
                C.Result = New DataTable
            End If
        Next

    End Sub

    Public Function ResultsFiltered(ByVal Name As String) As DataTable

        For Each C In m_Connections
            If C.ConnectionName = Name Then
                Return C.ResultFiltered
            End If
        Next

        Return New DataTable

    End Function

    ''' <summary>
    ''' The summary getters follow the same pattern as Results: the stored table when a name
    ''' matches, otherwise an empty new table.
    ''' </summary>
    Public Function SummaryResults() As DataTable

        For Each C In m_Connections
            If C.ConnectionName = m_SelectedConnection Then
                Return C.SummaryResult
            End If
        Next

        Return New DataTable

    End Function

    Public Function SummaryResultsFiltered() As DataTable

        For Each C In m_Connections
            If C.ConnectionName = m_SelectedConnection Then
                Return C.SummaryResultFiltered
            End If
        Next

        Return New DataTable

    End Function

    Public Function SummaryResults(ByVal Name As String) As DataTable

        For Each C In m_Connections
            If C.ConnectionName = Name Then
                Return C.SummaryResult
            End If
        Next

        Return New DataTable

    End Function

    Public Function SummaryResultsFiltered(ByVal Name As String) As DataTable

        For Each C In m_Connections
            If C.ConnectionName = Name Then
                Return C.SummaryResultFiltered
            End If
        Next

        Return New DataTable

    End Function

#End Region

End Class
