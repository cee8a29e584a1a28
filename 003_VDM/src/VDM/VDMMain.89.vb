' Builds a filter criteria string from the TLFilter tree list by walking its top-level nodes and,
' recursively through getChildCriteria, their children, wrapping each node's texts from
' getNodeTexts in parentheses depending on whether the node is first, last, or has children. A
' node whose column 3 holds "B" changes how textless nodes are treated: at or after such a node, a
' textless node can discard the whole criteria or a whole child group. After assembly, any piece
' that reduces to a view parameter flagged VariableFilter makes the builder trim a dangling
' trailing connector before it. Option Compare Text makes the = string comparisons here (the "B"
' checks, parameter-name matching) case-insensitive; the EndsWith calls are not affected by it.
Option Compare Text

Imports System.Data.Common
Imports System.Data.OleDb
Imports System.Drawing.Imaging
Imports System.ServiceProcess
Imports DevExpress.Utils
Imports DevExpress.Utils.Extensions
Imports DevExpress.XtraEditors
Imports DevExpress.XtraGrid.Columns
Imports DevExpress.XtraGrid.Views.Base
Imports DevExpress.XtraGrid.Views.BandedGrid
Imports DevExpress.XtraGrid.Views.Grid
Imports DevExpress.XtraRichEdit.API.Native
Imports DevExpress.XtraSpellChecker
Imports DevExpress.XtraTreeList
Imports DevExpress.XtraTreeList.Nodes
Imports Oracle.ManagedDataAccess.Client
Imports System.Web
Imports Newtonsoft.Json
Imports DevExpress.XtraExport.Helpers
Imports DevExpress.XtraReports.UI
Imports DevExpress.XtraPrinting
Imports System.Linq.Dynamic

Namespace VDM
Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    ''' <summary>
    ''' Returns "" when the only node has no text, or when the last node has no text and it or an
    ''' earlier node is of type "B". Otherwise every piece is joined with a leading space, so a
    ''' non-empty result starts with a space; a single node with text "A" and no children gives "
    ''' (A)".
    ''' </summary>
    Private Function createCriteria1New(ByVal f1 As Boolean, ByVal f2 As Boolean, ByVal sourceSchema As ConnectionSchema, ByVal bDemoData As Boolean) As String
        Dim arrString As New List(Of String)
        Dim criteria As String
        Dim listPosNotValidChar As List(Of Integer)
        Dim continueNode As Boolean
        Dim i As Integer
        ' True once any earlier top-level node had type "B"; it is set only after a node is
        ' processed, so a node's own type is checked separately through selNodeType1.
        Dim temp As Boolean = False
        For i = 0 To TLFilter.Nodes.Count - 1
            Dim selNode1 = TLFilter.Nodes(i)
            Dim selNodeType1 As String = CStr(selNode1.GetValue(3))
            ' Nothing means the node yields no text. Index 0 is used in every branch; index 1 is
            ' needed whenever the node is not last or has a child group.
            Dim selNodeValue1 As List(Of String) = getNodeTexts(selNode1, f1, f2, sourceSchema, bDemoData)
            If Not selNodeValue1 Is Nothing Then
                ' The first node opens the outer parenthesis and the last node closes it; a node
                ' that is both does both in one piece.
                If i = 0 Then
                    If selNode1 Is TLFilter.Nodes.LastNode Then
                        If selNode1.Nodes.Count > 0 Then 'co value + co con
                            Dim arrChild1 = getChildCriteria(selNode1, f1, f2, sourceSchema, bDemoData)
                            ' A Nothing result means the children produced nothing usable, so the
                            ' node is written exactly as if it had no children.
                            If arrChild1 Is Nothing Then 'ko con
                                arrString.Add("(" & selNodeValue1(0) & ")")
                            Else 'co con
                                ' The child group's text from arrChild1(0) is placed after this
                                ' node's two texts inside three opening parentheses and closed
                                ' with Chr(38) and Chr(41).
                                arrString.Add("(((" & selNodeValue1(0) & Chr(32) & selNodeValue1(1) & Chr(32) & arrChild1(0) & Chr(38) & Chr(41))
                            End If
                        Else 'co value, ko con
                            arrString.Add("(" & selNodeValue1(0) & ")")
                        End If
                    Else
                        If selNode1.Nodes.Count > 0 Then 'co value + co con
                            Dim arrChild1 = getChildCriteria(selNode1, f1, f2, sourceSchema, bDemoData)
                            If arrChild1 Is Nothing Then 'ko con
                                arrString.Add("(" & selNodeValue1(0) & Chr(32) & selNodeValue1(1) & ")")
                            Else 'co con
                                ' For a node that is not last, arrChild1(1), the column-3 value of
                                ' the last child, is appended after the group.
                                arrString.Add("(((" & selNodeValue1(0) & Chr(32) & selNodeValue1(1) & Chr(32) & arrChild1(0) & Chr(38) & Chr(41) & Chr(32) & arrChild1(1) & ")")
                            End If
                        Else 'co value, ko con
                            arrString.Add("(" & selNodeValue1(0) & Chr(32) & selNodeValue1(1) & ")")
                        End If
                    End If
                Else
                    ' Later nodes add no opening parenthesis of their own; only the last one
                    ' closes it with ")".
                    If selNode1 Is TLFilter.Nodes.LastNode Then
                        If selNode1.Nodes.Count > 0 Then 'co value + co con
                            Dim arrChild1 = getChildCriteria(selNode1, f1, f2, sourceSchema, bDemoData)
                            If arrChild1 Is Nothing Then 'ko con
                                arrString.Add(selNodeValue1(0) & ")")
                            Else 'co con
                                arrString.Add("(" & selNodeValue1(0) & Chr(32) & selNodeValue1(1) & Chr(32) & arrChild1(0) & Chr(38) & Chr(41))
                            End If
                        Else 'co value, ko con
                            arrString.Add(selNodeValue1(0) & ")")
                        End If
                    Else
                        If selNode1.Nodes.Count > 0 Then 'co value + co con
                            Dim arrChild1 = getChildCriteria(selNode1, f1, f2, sourceSchema, bDemoData)
                            If arrChild1 Is Nothing Then 'ko con
                                arrString.Add(selNodeValue1(0) & Chr(32) & selNodeValue1(1) & ")")
                            Else 'co con
                                arrString.Add("(" & selNodeValue1(0) & Chr(32) & selNodeValue1(1) & Chr(32) & arrChild1(0) & Chr(38) & Chr(41) & Chr(32) & arrChild1(1) & ")")
                            End If
                        Else 'co value, ko con
                            arrString.Add(selNodeValue1(0) & Chr(32) & selNodeValue1(1) & ")")
                        End If
                    End If

                End If
            Else
                ' A textless node in last position discards the whole criteria, not just this
                ' node, when it or an earlier node is of type "B".
                If (selNodeType1 = "B" Or temp) And i = TLFilter.Nodes.Count - 1 Then 'node cuoi cung, du co hien thi hay ko
                    Return "" 'break out of function
                Else
                    ' A textless first node still adds a lone "(" so that later pieces keep their
                    ' opening parenthesis, unless it is the only node, in which case nothing can
                    ' be built.
                    If i = 0 Then
                        If selNode1 Is TLFilter.Nodes.LastNode Then
                            Return ""
                        Else
                            arrString.Add("(")
                        End If
                    End If
                End If
            End If
            ' Recorded after the node is handled so that later nodes see it.
            If selNodeType1 = "B" Then temp = True
        Next
        criteria = ""
        listPosNotValidChar = New List(Of Integer)
        Dim j, k As Integer
        ' Parentheses are stripped before the check so that a piece such as "(Name)" is compared
        ' as the bare parameter name.
        For j = 0 To arrString.Count - 1
            Dim tempstr As String
            tempstr = arrString(j).Replace(Chr(40), "") 'Remove "("
            tempstr = tempstr.Replace(Chr(41), "") 'Remove ")"
            If CheckInvalidSeparatorChar(tempstr) Then listPosNotValidChar.Add(j)
        Next
        ' The flagged branch is taken only if at least one piece matched a VariableFilter
        ' parameter; otherwise the pieces are simply joined.
        If listPosNotValidChar.Count > 0 Then
            For j = 0 To arrString.Count - 1
                Dim temp1 As Integer = 0
                continueNode = False
                ' Scans every flagged position, so a piece counts as flagged if its index appears
                ' anywhere in the list.
                For k = 0 To listPosNotValidChar.Count - 1
                    If listPosNotValidChar(k) = j Then
                        continueNode = True
                        temp1 = k
                    End If
                Next
                If continueNode Then
                    ' Before a flagged piece is appended, a trailing "Or (" drops the last 6
                    ' characters and a trailing "And (" the last 5, so no connector is left
                    ' hanging in front of it.
                    If criteria.EndsWith("Or " & Chr(40)) Then
                        criteria = criteria.Substring(0, criteria.Length - 6)
                    ElseIf criteria.EndsWith("And " & Chr(40)) Then
                        criteria = criteria.Substring(0, criteria.Length - 5)
                    End If
                    criteria = criteria & Chr(32) & arrString(j)
                Else
                    criteria = criteria & Chr(32) & arrString(j)
                End If
            Next
        Else
            For j = 0 To arrString.Count - 1
                criteria = criteria & Chr(32) & arrString(j)
            Next
        End If
        ' If the text still ends in a connector and an opening parenthesis, they are cut the same
        ' way and a ")" is added to close the outer group.
        If criteria.EndsWith("Or " & Chr(40)) Then
            criteria = criteria.Substring(0, criteria.Length - 6) & Chr(41)
        ElseIf criteria.EndsWith("And " & Chr(40)) Then
            criteria = criteria.Substring(0, criteria.Length - 5) & Chr(41)
        End If
        ' A criteria holding only " (" comes from a textless first node with nothing after it, and
        ' yields "".
        If criteria = " " & Chr(40) Then criteria = ""
        Return criteria
    End Function

    ''' <summary>
    ''' Returns a two-item list: the children's criteria text and the column-3 value of the last
    ''' child. Returns Nothing if no child produced text, or if any child without text is of type
    ''' "B" or follows a "B" sibling; unlike the top level, that applies at any position, not only
    ''' the last one.
    ''' </summary>
    Private Function getChildCriteria(ByVal selNode As TreeListNode, ByVal f1 As Boolean, ByVal f2 As Boolean, ByVal sourceSchema As ConnectionSchema, ByVal bDemoData As Boolean) As List(Of String)
        Dim arrString As New List(Of String)
        ' Set after a child of type "B" is processed; from then on any later textless sibling
        ' aborts the whole group.
        Dim haveChild As Boolean = False
        Dim lastTypeAdd As String = ""
        For x = 0 To selNode.Nodes.Count - 1
            Dim chiNode = selNode.Nodes(x)
            Dim chiNodeType As String = CStr(chiNode.GetValue(3))
            Dim chiNodeValue As List(Of String) = getNodeTexts(chiNode, f1, f2, sourceSchema, bDemoData)
            If Not chiNodeValue Is Nothing Then
                If x = 0 Then
                    If chiNode Is selNode.Nodes.LastNode Then
                        If chiNode.Nodes.Count > 0 Then 'co value + co con
                            ' Recursion follows the same rules one level down; a Nothing result
                            ' from a grandchild group makes the child fall back to its childless
                            ' form.
                            Dim arrChild1 = getChildCriteria(chiNode, f1, f2, sourceSchema, bDemoData)
                            If arrChild1 Is Nothing Then 'ko con
                                arrString.Add("(" & chiNodeValue(0) & ")")
                            Else 'co con
                                arrString.Add("(((" & chiNodeValue(0) & Chr(32) & chiNodeValue(1) & Chr(32) & arrChild1(0) & Chr(38) & Chr(41))
                            End If
                        Else 'co value, ko con
                            arrString.Add("(" & chiNodeValue(0) & ")")
                        End If
                    Else
                        If chiNode.Nodes.Count > 0 Then 'co value + co con
                            Dim arrChild1 = getChildCriteria(chiNode, f1, f2, sourceSchema, bDemoData)
                            If arrChild1 Is Nothing Then 'ko con
                                arrString.Add("(" & chiNodeValue(0) & Chr(32) & chiNodeValue(1) & ")")
                            Else 'co con
                                arrString.Add("(((" & chiNodeValue(0) & Chr(32) & chiNodeValue(1) & Chr(32) & arrChild1(0) & Chr(38) & Chr(41) & Chr(32) & arrChild1(1) & ")")
                            End If
                        Else 'co value, ko con
                            arrString.Add("(" & chiNodeValue(0) & Chr(32) & chiNodeValue(1) & ")")
                        End If
                    End If
                Else
                    If chiNode Is selNode.Nodes.LastNode Then
                        If chiNode.Nodes.Count > 0 Then 'co value + co con
                            Dim arrChild1 = getChildCriteria(chiNode, f1, f2, sourceSchema, bDemoData)
                            If arrChild1 Is Nothing Then 'ko con
                                arrString.Add(chiNodeValue(0) & ")")
                            Else 'co con
                                arrString.Add("(" & chiNodeValue(0) & Chr(32) & chiNodeValue(1) & Chr(32) & arrChild1(0) & Chr(38) & Chr(41))
                            End If
                        Else 'co value, ko con
                            arrString.Add(chiNodeValue(0) & ")")
                        End If
                    Else
                        If chiNode.Nodes.Count > 0 Then 'co value + co con
                            Dim arrChild1 = getChildCriteria(chiNode, f1, f2, sourceSchema, bDemoData)
                            If arrChild1 Is Nothing Then 'ko con
                                arrString.Add(chiNodeValue(0) & Chr(32) & chiNodeValue(1) & ")")
                            Else 'co con
                                arrString.Add("(" & chiNodeValue(0) & Chr(32) & chiNodeValue(1) & Chr(32) & arrChild1(0) & Chr(38) & Chr(41) & Chr(32) & arrChild1(1) & ")")
                            End If
                        Else 'co value, ko con
                            arrString.Add(chiNodeValue(0) & Chr(32) & chiNodeValue(1) & ")")
                        End If
                    End If

                End If
                ' Updated for every child handled, so after the loop it holds the type of the last
                ' child.
                lastTypeAdd = CStr(chiNode.GetValue(3))
            Else
                If chiNodeType = "B" Or haveChild Then
                    Return Nothing 'break out of function
                Else
                    ' A textless child leaves a placeholder only when it has no children: "(" if
                    ' it is first and not last, ")" if it is last and not first; otherwise it adds
                    ' nothing.
                    If x = 0 Then
                        If chiNode Is selNode.Nodes.LastNode Then
                        Else
                            If chiNode.Nodes.Count > 0 Then
                            Else
                                arrString.Add("(")
                            End If
                        End If
                    Else
                        If chiNode Is selNode.Nodes.LastNode Then
                            If chiNode.Nodes.Count > 0 Then
                            Else
                                arrString.Add(Chr(41))
                            End If
                        End If
                    End If
                End If
                lastTypeAdd = CStr(chiNode.GetValue(3))
            End If
            If chiNodeType = "B" Then haveChild = True
        Next
        Dim criteria As String = ""
        For j = 0 To arrString.Count - 1
            criteria = criteria & Chr(32) & arrString(j)
        Next
        ' Here a trailing "Or (" removes the last 8 characters and "And (" the last 7 before the
        ' closing ")" is added.
        If criteria.EndsWith("Or " & Chr(40)) Then
            criteria = criteria.Substring(0, criteria.Length - 8) & Chr(41)
        ElseIf criteria.EndsWith("And " & Chr(40)) Then
            criteria = criteria.Substring(0, criteria.Length - 7) & Chr(41)
        Else
            ' An empty text means no child added a piece, and a lone " (" means only a placeholder
            ' was added; both return Nothing so the caller uses the node's childless form.
            If criteria = "" Then
                Return Nothing
            ElseIf criteria = " " & Chr(40) Then
                Return Nothing
            ElseIf criteria.EndsWith("Or " & Chr(40)) Then
                criteria = criteria.Substring(0, criteria.Length - 6) & Chr(41)
            ElseIf criteria.EndsWith("And " & Chr(40)) Then
                criteria = criteria.Substring(0, criteria.Length - 5) & Chr(41)
            End If
        End If
        ' The caller places the second item after the closed child group, in the position where a
        ' non-last node's second text goes.
        Dim listReturn As New List(Of String) From {criteria, lastTypeAdd}
        Return listReturn
    End Function

    ''' <summary>
    ''' Counts exact matches of ch in value; for example, "((a)" with "(" gives 2, and an empty
    ''' string gives 0.
    ''' </summary>
    Public Function CountCharacter(value As String, ch As Char) As Integer
        Dim cnt As Integer = 0
        For Each c As Char In value
            If c = ch Then cnt += 1
        Next
        Return cnt
    End Function

    ''' <summary>
    ''' Returns True only when the text equals the name of a parameter in the current view whose
    ''' VariableFilter is set; the first parameter whose name matches decides the result. Because of
    ''' Option Compare Text, names match case-insensitively.
    ''' </summary>
    Private Function CheckInvalidSeparatorChar(ByVal value As String) As Boolean
        Try
            ' Any exception while reading the view or its parameters is swallowed, and the method
            ' then returns False, the same as when no name matches.
            Dim vi As ViewInfo = DataAccess.ReturnView()
            Dim i As Integer
            For i = 0 To vi.Parameters.Count - 1
                If value = vi.Parameters(i).Name Then
                    If vi.Parameters(i).VariableFilter Then
                        Return True
                    Else
                        Return False
                    End If
                End If
            Next
        Catch ex As Exception

        End Try
        Return False
    End Function

End Class
End Namespace
