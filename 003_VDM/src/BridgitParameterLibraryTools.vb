' Declares the JSON tool schemas for a saved parameter library, validates call arguments against
' those schemas, and runs browse or edit operations on the library. Execute first calls
' ValidateArguments, which re-reads Definitions to check field sets, types, ranges, per-operation
' field rules and path/name syntax. Execute then reads a store snapshot and either pages its
' metadata, or checks the caller's expected revision, edits the snapshot document in memory and
' commits it against the revision it read. The document keeps a "Categories" array of path strings
' beside a "Parameters" object keyed by those same paths, and every edit updates both together.
Option Compare Text
Option Strict On
Option Explicit On

Imports Newtonsoft.Json.Linq
Imports Newtonsoft.Json
Imports System.Linq
Imports System.Text.Json.Nodes

''' <summary>Editable-copy definitions and tool-surface checks for shared parameter LIBRARY tools.</summary>
Friend NotInheritable Class BridgitParameterLibraryTools
    ''' <summary>Native parameter-library metadata maintenance tools.</summary>
    Friend Shared Function Definitions() As JsonArray
        ' Each call parses the literal again, so a caller that edits the returned array does not
        ' change later calls. Every declared property is listed as required, and optional inputs
        ' use a ["string","null"] type union instead.
        Return System.Text.Json.Nodes.JsonNode.Parse(
            "[
          {""type"":""function"",""name"":""browse_parameter_library"",""description"":""Read saved parameter-library metadata and its revision. category=null lists categories and counts; an exact category lists parameter names, native kinds, types and descriptions. Page until next_offset is null. No values, defaults, static choices or SQL execution. Does not modify the view or library."",""strict"":true,""parameters"":{""type"":""object"",""properties"":{""category"":{""type"":[""string"",""null""]},""offset"":{""type"":""integer"",""minimum"":0},""limit"":{""type"":""integer"",""minimum"":1,""maximum"":100}},""required"":[""category"",""offset"",""limit""],""additionalProperties"":false}},
          {""type"":""function"",""name"":""save_view_parameter_to_library"",""description"":""Copy an exact current view parameter's complete native definition into the saved shared parameter library. Read view context and browse library first for their separate revisions. category is a native backslash-separated category path. library_name=null keeps the source name. create_category=true creates missing parent/category names only when requested. overwrite=true replaces an existing same-name entry only with explicit user intent; false rejects collisions. Copy stays local, preserving advanced settings/defaults/static choices; runtime selections are cleared. Does not execute any SQL, save/change the active view, or copy referenced parameters/variable-filter definitions."",""strict"":true,""parameters"":{""type"":""object"",""properties"":{""expected_library_revision"":{""type"":""string""},""expected_view_revision"":{""type"":""string""},""view_parameter_name"":{""type"":""string""},""category"":{""type"":""string""},""library_name"":{""type"":[""string"",""null""]},""create_category"":{""type"":""boolean""},""overwrite"":{""type"":""boolean""}},""required"":[""expected_library_revision"",""expected_view_revision"",""view_parameter_name"",""category"",""library_name"",""create_category"",""overwrite""],""additionalProperties"":false}},
          {""type"":""function"",""name"":""manage_parameter_library"",""description"":""Explicitly create/rename/remove a native parameter-library category or remove one saved parameter. Read library revision first. name is required only for remove_parameter; new_category only for rename_category; otherwise use null. recursive=true is allowed only for remove_category when the user explicitly requests deleting its contained parameters/subcategories. Default root cannot be removed/renamed. These are saved library edits, independent of active-view definitions; no SQL execution."",""strict"":true,""parameters"":{""type"":""object"",""properties"":{""expected_library_revision"":{""type"":""string""},""operation"":{""type"":""string"",""enum"":[""create_category"",""rename_category"",""remove_category"",""remove_parameter""]},""category"":{""type"":""string""},""name"":{""type"":[""string"",""null""]},""new_category"":{""type"":[""string"",""null""]},""recursive"":{""type"":""boolean""}},""required"":[""expected_library_revision"",""operation"",""category"",""name"",""new_category"",""recursive""],""additionalProperties"":false}}
        ]").AsArray()
    End Function

    ''' <summary>Validates the exact strict envelope before browse/mutation execution.</summary>
    Friend Shared Function ValidateArguments(tool As String, args As JsonObject) As JsonObject
        ' The parsed declarations are the single source of the field names, JSON types and integer
        ' bounds checked below.
        Dim declarations = Definitions()
        ' Option Compare Text makes this string "=" case-insensitive, so a tool name that differs
        ' only in case still finds its declaration.
        Dim definition = declarations.FirstOrDefault(Function(item) CStr(item("name")) = tool)
        If definition Is Nothing Then Return Fail("invalid_tool", "Use a registered parameter-library tool.")
        Dim props = definition("parameters")("properties").AsObject()
        ' Equal counts plus every declared key being present rules out both missing and extra
        ' keys. A key holding JSON null still counts as present, so null must be sent explicitly;
        ' omitting library_name fails even though null would be accepted.
        If args Is Nothing OrElse args.Count <> props.Count OrElse props.Any(Function(prop) Not args.ContainsKey(prop.Key)) Then _
            Return Fail("invalid_arguments", "Supply exactly the declared library fields; use null for inapplicable fields.")
        ' Null-compatible JSON unions are shared by every declaration; primitive field types come from the schema.
        For Each prop In props
            ' A JSON null argument comes back as Nothing, which is how the null-union test below
            ' recognises it.
            Dim value = args(prop.Key), declaredType = prop.Value("type")
            ' Null is skipped only for union types that list "null"; a null in a plain "string"
            ' field goes on to the string check and fails there.
            If value Is Nothing AndAlso TypeOf declaredType Is JsonArray AndAlso CType(declaredType, JsonArray).Any(
                Function(item) CStr(item) = "null") Then Continue For
            Dim text As String = Nothing
            ' Every union declared here is string-or-null, so a non-null union value must also
            ' pass the string check.
            If (TypeOf declaredType Is JsonArray OrElse CStr(declaredType) = "string") AndAlso
               Not BridgitNativeParameterDefinition.TryString(value, text) Then _
                Return Fail("invalid_arguments", prop.Key & " must be a string or declared null.")
            If TypeOf declaredType Is JsonValue AndAlso CStr(declaredType) = "boolean" AndAlso
               Not (TypeOf value Is JsonValue AndAlso CType(value, JsonValue).TryGetValue(Of Boolean)(Nothing)) Then _
                Return Fail("invalid_arguments", prop.Key & " must be Boolean.")
            ' Only browse_parameter_library declares integers, which is why the message names
            ' offset and limit. For example, limit 101 exceeds the maximum of 100 and offset -1 is
            ' below the minimum of 0; both are rejected.
            If TypeOf declaredType Is JsonValue AndAlso CStr(declaredType) = "integer" AndAlso
               (Not (TypeOf value Is JsonValue AndAlso CType(value, JsonValue).TryGetValue(Of Integer)(Nothing)) OrElse
                CInt(value) < CInt(prop.Value("minimum")) OrElse
                (prop.Value("maximum") IsNot Nothing AndAlso CInt(value) > CInt(prop.Value("maximum")))) Then _
                Return Fail("invalid_arguments", "Use offset >= 0 and limit 1-100.")
        Next
        ' manage_parameter_library uses string null unions so the application can distinguish fields that are
        ' inapplicable to the selected operation.
        If tool = "manage_parameter_library" Then
            ' The enum check below is repeated because the loop above checks only JSON types, not
            ' enum membership.
            Dim operation = CStr(args("operation"))
            ' Each Boolean "<>" acts as an exclusive-or. name must be non-null exactly for
            ' remove_parameter, and new_category exactly for rename_category. For example,
            ' rename_category with name "X" gives False <> True and fails. recursive=true is
            ' rejected for any operation except remove_category.
            If Not {"create_category", "rename_category", "remove_category", "remove_parameter"}.Contains(operation) OrElse
               (operation = "remove_parameter") <> (args("name") IsNot Nothing) OrElse
               (operation = "rename_category") <> (args("new_category") IsNot Nothing) OrElse
               (CBool(args("recursive")) AndAlso operation <> "remove_category") _
               Then Return Fail("invalid_arguments", "Use the declared operation with only its applicable name/new_category/recursive fields.")
        End If
        ' Category paths are native backslash paths, and parameter names/new names carry no delimiter characters.
        Try
            ' These store calls are made only for their InvalidDataException on bad syntax; their
            ' canonical results are discarded here and recomputed in Execute. Other exception
            ' types are not caught at this point.
            If args("category") IsNot Nothing Then Call ParameterLibraryStore.CategoryPath(CStr(args("category")))
            If tool = "save_view_parameter_to_library" Then
                Call ParameterLibraryStore.ParameterName(CStr(args("view_parameter_name")))
                If args("library_name") IsNot Nothing Then Call ParameterLibraryStore.ParameterName(CStr(args("library_name")))
            ElseIf tool = "manage_parameter_library" Then
                If args("name") IsNot Nothing Then Call ParameterLibraryStore.ParameterName(CStr(args("name")))
                If args("new_category") IsNot Nothing Then Call ParameterLibraryStore.CategoryPath(CStr(args("new_category")))
            End If
        Catch ex As IO.InvalidDataException
            Return Fail("invalid_arguments", "Use nonempty native category paths and parameter names, without line breaks or embedded parameter delimiters. " &
                "Category paths use backslash-separated names.")
        End Try
        ' Nothing signals success; Execute returns any non-Nothing result unchanged as the
        ' failure.
        Return Nothing
    End Function

    ''' <summary>Executes native saved-library browsing/metadata maintenance while using its separate optimistic token.</summary>
    Friend Shared Function Execute(root As String, tool As String, args As JsonObject,
                                   Optional source As ViewParameter = Nothing,
                                   Optional cancellationToken As System.Threading.CancellationToken = Nothing) As JsonObject
        ' Cancellation is checked before validation, after reading and just before committing. It
        ' is never checked after Commit, so a saved change is always reported.
        cancellationToken.ThrowIfCancellationRequested()
        Dim validation = ValidateArguments(tool, args)
        If validation IsNot Nothing Then Return validation
        Try
            ' The snapshot supplies a mutable Document and the Revision it was read at. Edits
            ' below touch only that Document until Commit persists it.
            Dim snapshot = ParameterLibraryStore.Read(root)
            cancellationToken.ThrowIfCancellationRequested()
            ' The snapshot document is assumed to hold these two members with these JSON shapes.
            Dim categories = CType(snapshot.Document("Categories"), JArray)
            Dim parameters = CType(snapshot.Document("Parameters"), JObject)

            ' Browsing is metadata-only: no Statement, runtime Value, static choice or query capability is returned.
            If tool = "browse_parameter_library" Then
                ' Validation has already enforced offset >= 0 and limit 1-100.
                Dim offset = CInt(args("offset")), limit = CInt(args("limit"))
                Dim items = New JsonArray(), browseCategory As String = Nothing
                If args("category") Is Nothing Then
                    ' Category names are sorted case-insensitively so page boundaries stay stable
                    ' between calls. Each count is the length of that category's array under
                    ' Parameters.
                    For Each name In categories.Values(Of String)().OrderBy(Function(item) item, StringComparer.OrdinalIgnoreCase)
                        items.Add(New JsonObject From {{"category", CType(name, JsonNode)}, {"parameter_count", CType(parameters(name), JArray).Count}})
                    Next
                Else
                    ' FindCategory canonicalises the request, and the stored spelling it returns
                    ' is the one echoed back in the response.
                    browseCategory = FindCategory(categories, CStr(args("category")))
                    If browseCategory Is Nothing Then Return Fail("category_not_found", "Browse categories and select an exact category path.")
                    For Each entry In CType(parameters(browseCategory), JArray).OfType(Of JObject)() _
                            .OrderBy(Function(item) CStr(item("Name")), StringComparer.OrdinalIgnoreCase)
                        ' Only Name, Type, DataType and Description are projected. Statements,
                        ' values, defaults and static choices never leave the store through
                        ' browsing.
                        items.Add(New JsonObject From {{"name", ParameterLibraryStore.ParameterName(CStr(entry("Name")))},
                            {"kind", CStr(entry("Type"))}, {"data_type", CStr(entry("DataType"))}, {"description", CStr(entry("Description"))}})
                    Next
                End If
                Dim page = New JsonArray()
                ' A JsonNode can have only one parent, and these items already belong to items, so
                ' each one is cloned before being added to the page.
                For Each item In items.Skip(offset).Take(limit) : page.Add(item.DeepClone()) : Next
                ' CLng keeps the comparison from overflowing for offsets near Integer.MaxValue,
                ' and the Integer sum is computed only once it is known to be below the total. For
                ' example, with 250 items and limit 100, offset 100 yields next_offset 200, while
                ' offset 200 yields null because 300 is not below 250.
                Return New JsonObject From {
                    {"library_revision", snapshot.Revision}, {"category", browseCategory}, {"total", items.Count},
                    {"next_offset", If(offset + CLng(limit) < items.Count, JsonValue.Create(offset + limit), Nothing)},
                    {"items", page}, {"contains_parameter_values", False}}
            End If

            ' Every mutating call must quote the revision it browsed. Under Option Compare Text
            ' this "<>" compares the revisions case-insensitively.
            If CStr(args("expected_library_revision")) <> snapshot.Revision Then _
                Return Fail("stale_library", "The saved library changed. Browse it again and review the intended edit; newer content was not overwritten.")
            ' Category spelling is normalised once here, and category is Nothing when no stored
            ' path matches it.
            Dim canonicalCategory = ParameterLibraryStore.CategoryPath(CStr(args("category")))
            Dim category As String = FindCategory(categories, canonicalCategory)
            Dim action As String = Nothing, parameterName As String = Nothing
            If tool = "save_view_parameter_to_library" Then
                ' Copy the live native definition exactly, but never persist the instance-specific current value,
                ' list values or previous-variable item.
                If source Is Nothing _
                   Then Return Fail("source_parameter_unavailable", "Read the current view context and select an exact unique source parameter.")
                ' A missing category is created only when create_category is true; otherwise the
                ' call fails before any edit.
                If category Is Nothing Then
                    If Not CBool(args("create_category")) Then Return Fail("category_not_found", "Choose an existing category or request creating it.")
                    ' EnsureCategory also adds each missing ancestor path, each with an empty
                    ' parameter array.
                    category = EnsureCategory(snapshot.Document, canonicalCategory)
                End If
                ' A null library_name reuses the source parameter's name. Either way the name is
                ' normalised through ParameterName before the collision check.
                parameterName = ParameterLibraryStore.ParameterName(If(args("library_name") Is Nothing, source.Name, CStr(args("library_name"))))
                ' Collision lookup is case-insensitive and limited to the target category, so the
                ' same name may exist in other categories.
                Dim entries = CType(parameters(category), JArray), existing = FindParameter(entries, parameterName)
                If existing IsNot Nothing AndAlso Not CBool(args("overwrite")) _
                   Then Return Fail("parameter_exists", "That saved parameter exists. Overwrite only when the user explicitly requests replacement; otherwise choose another name/category.")
                ' Referenced parameters and named variable-filter definitions are view-owned dependencies, not library SQL.
                Dim portable = source.Clone()
                ' The stored Name is wrapped in question marks. FindParameter and browsing pass
                ' stored names back through ParameterName before comparing or returning them.
                portable.Name = "?" & parameterName & "?" : portable.Value = "" : portable.PreviousVariableItem = ""
                ' Saving an editable copy must never make live selections persist. Scalar/list runtime values are
                ' therefore cleared, while native choices, defaults, lookup filters and other definitions remain.
                portable.INTempList = New List(Of String)
                ' Newtonsoft serialises the cloned ViewParameter's properties into the JSON entry
                ' that gets stored.
                Dim copy = JObject.FromObject(portable)
                ' New names are appended, so the category's array keeps insertion order; only
                ' browsing sorts by name.
                If existing Is Nothing Then
                    entries.Add(copy) : action = "Saved"
                Else
                    ' Replacement is the native "save this copy with this name" action. Overlay the complete exact
                    ' definition so an advanced native property not exposed by a partial editor cannot be reduced or
                    ' lost, while preserving the selected name/category and only the portable runtime state above.
                    Dim replacement = CType(existing.DeepClone(), JObject)
                    ' Properties of the new copy overwrite same-named ones on a clone of the old
                    ' entry. An old property that the serialised copy lacks survives. Each value
                    ' is cloned because a JToken can belong to only one parent.
                    For Each item In copy.Properties() : replacement(item.Name) = item.Value.DeepClone() : Next
                    ' Replace swaps the token in place, so the entry keeps its position in the
                    ' category array.
                    existing.Replace(replacement) : action = "Replaced"
                End If
            Else
                ' Validation guarantees operation is one of the four enum values, so Case Else
                ' covers rename_category, remove_category and remove_parameter.
                Select Case CStr(args("operation"))
                    Case "create_category"
                        ' An existing category is reported without committing, so the returned
                        ' revision equals the one the caller sent.
                        If category IsNot Nothing Then
                            Return New JsonObject From {{"status", "category_exists"}, {"library_revision", snapshot.Revision},
                                {"summary", "The parameter-library category already exists. No saved definitions changed."}}
                        End If
                        category = EnsureCategory(snapshot.Document, canonicalCategory) : action = "Created category"
                    Case Else
                        ' Rename and both removals need the category to exist already.
                        If category Is Nothing Then Return Fail("category_not_found", "Browse the saved category paths before editing.")
                        If CStr(args("operation")) = "remove_parameter" Then
                            parameterName = ParameterLibraryStore.ParameterName(CStr(args("name")))
                            ' The lookup searches only the named category's array.
                            Dim parameterItem = FindParameter(CType(parameters(category), JArray), parameterName)
                            If parameterItem Is Nothing _
                               Then Return Fail("parameter_not_found", "Browse this category and select an exact saved parameter name.")
                            ' Removing the entry from its parent array is enough; the category
                            ' itself stays, even if it is now empty.
                            parameterItem.Remove() : action = "Removed"
                        Else
                            ' Category rename/remove is one native subtree operation: remove_category deletes children,
                            ' rename_category relocates the same subtree and never merges into an existing category.
                            If String.Equals(category, "Default", StringComparison.OrdinalIgnoreCase) _
                               Then Return Fail("protected_category",
                                    "The native Default root category cannot be removed or renamed.")
                            ' The subtree contains the category itself plus every path under it.
                            ' The "\" suffix keeps "A" from matching "AB" while still matching
                            ' "A\B".
                            Dim childCategories = categories.Values(Of String)().Where(
                                Function(name) name.Equals(category, StringComparison.OrdinalIgnoreCase) OrElse
                                name.StartsWith(category & "\", StringComparison.OrdinalIgnoreCase)).ToArray()
                            If CStr(args("operation")) = "remove_category" Then
                                ' The subtree always contains the category itself, so a length
                                ' above 1 means a subcategory exists. Either that or direct
                                ' parameters requires recursive=true.
                                If Not CBool(args("recursive")) AndAlso
                                   (childCategories.Length > 1 OrElse CType(parameters(category), JArray).Count > 0) _
                                   Then Return Fail("category_not_empty",
                                       "Removal includes saved parameters/subcategories. Continue only if the user explicitly requests that scope, with recursive=true.")
                                ' Every subtree key is removed from Parameters, including keys for
                                ' nested categories.
                                For Each item In childCategories : parameters.Property(item, StringComparison.OrdinalIgnoreCase).Remove() : Next
                                ' The category list is rebuilt without the subtree, keeping the
                                ' order of the remaining paths.
                                snapshot.Document("Categories") = New JArray(categories.Values(Of String)().Where(Function(item) Not childCategories.Contains(item, StringComparer.OrdinalIgnoreCase)))
                                action = "Removed category"
                            Else
                                Dim newCategory = ParameterLibraryStore.CategoryPath(CStr(args("new_category")))
                                ' Moving a category onto itself or into its own subtree would make
                                ' the path mapping below overlap its sources, so both are
                                ' rejected. For example, "A" to "A\B" fails.
                                If newCategory.Equals(category, StringComparison.OrdinalIgnoreCase) OrElse
                                   newCategory.StartsWith(category & "\", StringComparison.OrdinalIgnoreCase) _
                                   Then Return Fail("invalid_destination",
                                       "Use a different category path outside the existing subtree.")
                                ' Each subtree path keeps its suffix below the renamed root. With
                                ' category "A" and new_category "X\Y", "A\B" maps to "X\Y\B".
                                Dim renamed = childCategories.ToDictionary(Function(name) name,
                                    Function(name) newCategory & name.Substring(category.Length), StringComparer.OrdinalIgnoreCase)
                                ' Any destination collision aborts before anything has changed, so
                                ' categories are never merged.
                                If renamed.Values.Any(Function(name) FindCategory(categories, name) IsNot Nothing) _
                                   Then Return Fail("category_exists",
                                       "The destination collides with an existing category; categories were not merged.")
                                ' ToArray forces the parameter arrays to be cloned before their
                                ' keys are removed on the next line.
                                Dim movedParameters = childCategories.Select(Function(path) New KeyValuePair(Of String, JToken)(renamed(path), parameters(path).DeepClone())).ToArray()
                                For Each item In childCategories : parameters.Property(item, StringComparison.OrdinalIgnoreCase).Remove() : Next
                                For Each moved In movedParameters : parameters.Add(moved.Key, moved.Value) : Next
                                ' Each renamed path keeps its original position in the category
                                ' list.
                                snapshot.Document("Categories") = New JArray(categories.Values(Of String)().Select(
                                    Function(path) If(renamed.ContainsKey(path), renamed(path), path)))
                                ' category now reports the destination root in the result and
                                ' summary.
                                category = newCategory : action = "Renamed category"
                            End If
                        End If
                End Select
            End If
            ' This is the last cancellation point; after Commit the edit is persisted and reported
            ' as saved.
            cancellationToken.ThrowIfCancellationRequested()
            ' Commit receives the revision this snapshot was read at, for optimistic concurrency,
            ' and returns the new revision for the caller's next edit.
            Dim newRevision = ParameterLibraryStore.Commit(root, snapshot.Document, snapshot.Revision)
            ' parameterName is Nothing for category operations, which selects the shorter summary
            ' wording.
            Return New JsonObject From {{"status", "library_saved"}, {"library_revision", newRevision}, {"category", category},
                {"name", parameterName}, {"library_saved", True}, {"view_changed", False}, {"sql_executed", False},
                {"summary", action & If(parameterName Is Nothing, " ", " parameter ?" & parameterName & "? in ") & category &
                    ". The parameter library is saved; the active view was not changed and no SQL was executed."},
                {"dependency_note", "Saving a parameter does not copy referenced parameters, named variable-filter Statements or provider-specific objects. " &
                    "These remain native dependencies, not library SQL execution."}}
        Catch ex As InvalidOperationException
            ' Store concurrency and location failures surface as InvalidOperationException and are
            ' reported as a stale library, asking the caller to browse again.
            Return Fail("stale_library", "The library revision changed or its location is unavailable. Browse it again before retrying.")
        Catch ex As IO.IOException
            ' Read, save, access, JSON and argument failures below all map to the same
            ' library_unavailable result.
            Return Fail("library_unavailable", "The library could not be read or atomically saved. Existing files were not replaced by a fallback; inspect its current revision before retrying.")
        Catch ex As UnauthorizedAccessException
            Return Fail("library_unavailable", "The library could not be read or atomically saved. Existing files were not replaced by a fallback; inspect its current revision before retrying.")
        Catch ex As JsonException
            Return Fail("library_unavailable", "The library could not be read or atomically saved. Existing files were not replaced by a fallback; inspect its current revision before retrying.")
        Catch ex As ArgumentException
            Return Fail("library_unavailable", "The library could not be read or atomically saved. Existing files were not replaced by a fallback; inspect its current revision before retrying.")
        End Try
    End Function

    ''' <summary>
    ''' Returns the stored spelling of the first case-insensitive match, or Nothing. Canonicalising
    ''' can throw InvalidDataException for malformed paths.
    ''' </summary>
    Private Shared Function FindCategory(categories As JArray, path As String) As String
        Dim canonical = ParameterLibraryStore.CategoryPath(path)
        Return categories.Values(Of String)().FirstOrDefault(Function(name) name.Equals(canonical, StringComparison.OrdinalIgnoreCase))
    End Function

    ''' <summary>
    ''' Walks the canonical path one segment at a time, reusing the stored spelling of each existing
    ''' prefix and adding any missing one. For example, with only "a" stored, "A\B\C" adds "a\B" and
    ''' "a\B\C" and returns "a\B\C".
    ''' </summary>
    Private Shared Function EnsureCategory(document As JObject, path As String) As String
        Dim categories = CType(document("Categories"), JArray)
        Dim parameters = CType(document("Parameters"), JObject)
        Dim current = ""
        For Each part In ParameterLibraryStore.CategoryPath(path).Split("\"c)
            Dim candidate = If(current = "", part, current & "\" & part)
            current = FindCategory(categories, candidate)
            If current Is Nothing Then current = candidate : categories.Add(current) : parameters.Add(current, New JArray())
        Next
        Return current
    End Function

    ''' <summary>
    ''' Returns the first object entry whose normalised Name matches case-insensitively; entries
    ''' that are not objects are skipped.
    ''' </summary>
    Private Shared Function FindParameter(entries As JArray, name As String) As JObject
        Return entries.OfType(Of JObject)().FirstOrDefault(
            Function(item) ParameterLibraryStore.ParameterName(CStr(item("Name"))).Equals(name, StringComparison.OrdinalIgnoreCase))
    End Function

    ''' <summary>
    ''' Every failure result in this class is built by BridgitViewParameterToolSession.Failure, so
    ''' all failures share one shape.
    ''' </summary>
    Private Shared Function Fail(code As String, action As String) As JsonObject
        Return BridgitViewParameterToolSession.Failure(code, action)
    End Function
End Class
