''' <summary>
''' Decides whether placeholder tokens are all matched by enabled parameter names, and lists any
''' that are not. Both inputs pass through the same normalization: whitespace and surrounding
''' question marks are trimmed, blanks are dropped, and duplicates are removed case-insensitively.
''' Membership checks are also case-insensitive.
''' </summary>
Friend Module ReportBuilderVdmParameterCoverage

    Friend Function NormalizeParameterName(value As String) As String
        ' Trims whitespace and then every leading and trailing question mark, so " ?id? " becomes
        ' "id" and a null value becomes empty.
        Return (If(value, "")).Trim().Trim("?"c)
    End Function

    Friend Function CoversAllPlaceholders(parameterTokens As IEnumerable(Of String),
                                           enabledParameterNames As IEnumerable(Of String)) As Boolean
        Dim requiredNames As List(Of String) = NormalizeParameterNameList(parameterTokens)
        ' With no usable tokens the result is False, so an empty placeholder list never counts as
        ' covered.
        If requiredNames.Count = 0 Then
            Return False
        End If

        Dim enabledSet As New HashSet(Of String)(NormalizeParameterNameList(enabledParameterNames), StringComparer.OrdinalIgnoreCase)
        Return requiredNames.All(Function(parameterName) enabledSet.Contains(parameterName))
    End Function

    ''' <summary>
    ''' Unlike CoversAllPlaceholders, no tokens simply gives an empty list; missing names keep their
    ''' first-seen order and spelling.
    ''' </summary>
    Friend Function FindMissingPlaceholders(parameterTokens As IEnumerable(Of String),
                                            enabledParameterNames As IEnumerable(Of String)) As List(Of String)
        Dim enabledSet As New HashSet(Of String)(NormalizeParameterNameList(enabledParameterNames), StringComparer.OrdinalIgnoreCase)
        Return NormalizeParameterNameList(parameterTokens).
            Where(Function(parameterName) Not enabledSet.Contains(parameterName)).
            ToList()
    End Function

    Private Function NormalizeParameterNameList(values As IEnumerable(Of String)) As List(Of String)
        Dim results As New List(Of String)()
        ' A null sequence is treated as empty; each new name is checked against the kept names, so
        ' the first spelling wins.
        For Each item As String In If(values, Enumerable.Empty(Of String)())
            Dim normalized As String = NormalizeParameterName(item)
            If String.IsNullOrWhiteSpace(normalized) Then
                Continue For
            End If

            If Not results.Any(Function(existing) String.Equals(existing, normalized, StringComparison.OrdinalIgnoreCase)) Then
                results.Add(normalized)
            End If
        Next

        Return results
    End Function

End Module
