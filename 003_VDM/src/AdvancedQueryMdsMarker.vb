Imports System.Text.RegularExpressions

''' <summary>
''' Detects and strips the canonical advanced-query MDS marker. Centralizing the
''' syntax here keeps query execution and dashboard comparison rules aligned.
''' </summary>
Friend NotInheritable Class AdvancedQueryMdsMarker

    ''' <summary>
    ''' Matching is case-insensitive and tolerates whitespace inside the braces, so "{ mdsquery }"
    ''' counts as this marker too.
    ''' </summary>
    Friend Const Marker As String = "{MDSQuery}"

    Private Shared ReadOnly LeadingMarkerPattern As New Regex(
        "^\s*\{\s*MDSQuery\s*\}\s*",
        RegexOptions.IgnoreCase Or RegexOptions.CultureInvariant)
    Private Shared ReadOnly AnywhereMarkerPattern As New Regex(
        "\{\s*MDSQuery\s*\}",
        RegexOptions.IgnoreCase Or RegexOptions.CultureInvariant)
    ''' <summary>
    ''' The profile text may not contain braces, so the match ends at the first closing brace.
    ''' </summary>
    Private Shared ReadOnly LeadingProfileMarkerPattern As New Regex(
        "^\s*\{\s*(?:ConnectionProfile|ConPro|Connection)\s*:[^{}]*\}\s*",
        RegexOptions.IgnoreCase Or RegexOptions.CultureInvariant)
    ''' <summary>
    ''' One letter or underscore plus up to 115 more characters, so at most 116 characters in total.
    ''' </summary>
    Private Shared ReadOnly SourceNamePattern As New Regex(
        "^[A-Za-z_][A-Za-z0-9_]{0,115}$",
        RegexOptions.CultureInvariant)

    Private Sub New()
    End Sub

    '---------------------------------------------------------------------------
    ' Verifies that query starts with the exact MDS marker after optional
    ' whitespace. Any other opening token returns False so callers do not
    ' accidentally treat arbitrary {braces} as MDS.
    '---------------------------------------------------------------------------
    Friend Shared Function TryStrip(query As String, ByRef remainder As String) As Boolean

        ' A null query behaves like an empty one, so remainder is never Nothing after this call.
        Dim value As String = If(query, "")
        Dim match As Match = LeadingMarkerPattern.Match(value)
        If Not match.Success Then
            remainder = value
            Return False
        End If

        remainder = value.Substring(match.Length)
        Return True

    End Function

    Friend Shared Function IsValidSourceName(name As String) As Boolean
        Return Not String.IsNullOrEmpty(name) AndAlso SourceNamePattern.IsMatch(name)
    End Function

    '---------------------------------------------------------------------------
    ' Fast pre-filter: does the query contain the MDS marker anywhere at all?
    '---------------------------------------------------------------------------
    Friend Shared Function MayContain(query As String) As Boolean
        Return Not String.IsNullOrEmpty(query) AndAlso AnywhereMarkerPattern.IsMatch(query)
    End Function

    '---------------------------------------------------------------------------
    ' Does sql contain at least one splitter segment that leads with the MDS
    ' query marker, either directly or after a single connection-profile marker
    ' such as {ConnectionProfile:...}{MDSQuery}, {ConPro:...}{MDSQuery} or
    ' {Connection:...}{MDSQuery}? The marker must lead the segment -- only
    ' whitespace may precede it -- so a marker buried inside a regular SELECT
    ' does NOT count, even though the MayContain check above would be true.
    '---------------------------------------------------------------------------
    Friend Shared Function ContainsMdsSegment(sql As String, splitter As String) As Boolean
        ' MayContain is the looser test, so a False here is final and no splitting is needed.
        If Not MayContain(sql) Then Return False

        Dim segments() As String
        If String.IsNullOrEmpty(splitter) Then
            segments = {sql}
        Else
            segments = sql.Split({splitter}, StringSplitOptions.None)
        End If

        For Each segment In segments
            Dim remainder As String = Nothing
            If TryStrip(segment, remainder) OrElse
               TryStrip(LeadingProfileMarkerPattern.Replace(segment, "", 1), remainder) Then
                Return True
            End If
        Next

        Return False
    End Function

End Class
