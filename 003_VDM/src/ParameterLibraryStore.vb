' Reads and writes a JSON parameter library file with optimistic concurrency. Read returns the
' normalized document plus a revision string made from the raw file bytes, or "missing" when no
' file exists. Commit writes only if the revision on disk still equals the one the caller read.
' Both paths run Normalize, which validates category paths and parameter names, lists every
' ancestor of each category, and gives every category a parameter list, so callers must Read first
' and pass that revision back.
Option Compare Text

Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports System.Threading
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

''' <summary>
''' Pairs a normalized document with the revision of the bytes it came from; Commit needs that
''' revision.
''' </summary>
Friend NotInheritable Class ParameterLibrarySnapshot
    Friend Property Document As JObject
    Friend Property Revision As String
End Class

Friend NotInheritable Class ParameterLibraryStore
    ''' <summary>
    ''' 8 MiB, or 8388608 bytes, checked both when reading the file and before writing it.
    ''' </summary>
    Private Const MaximumBytes As Integer = 8 * 1024 * 1024
    Friend Shared Function Read(root As String) As ParameterLibrarySnapshot
        Dim filePath = ResolvePath(root)
        ' A missing file leaves bytes as Nothing, which selects the default document and the
        ' revision "missing".
        Dim bytes = If(File.Exists(filePath), ReadBytes(filePath), Nothing)
        Dim document As JObject
        If bytes Is Nothing Then
            document = New JObject() From {{"Categories", New JArray("Default")}, {"Parameters", New JObject() From {{"Default", New JArray()}}}}
        Else
            Using stream = New MemoryStream(bytes)
                Using textReader = New StreamReader(stream, Encoding.UTF8, True)
                    ' DateParseHandling.None keeps date-like strings as plain strings so they are
                    ' written back unchanged; MaxDepth caps nesting.
                    Using reader = New JsonTextReader(textReader) With {.DateParseHandling = DateParseHandling.None, .MaxDepth = 64}
                        ' A repeated property name throws instead of letting the later value
                        ' silently win.
                        document = JObject.Load(reader, New JsonLoadSettings() With {.DuplicatePropertyNameHandling = DuplicatePropertyNameHandling.Error})
                        ' Any token after the root object means the file holds more than one JSON
                        ' value, which is rejected.
                        If reader.Read() Then Throw New InvalidDataException("Parameter library contains trailing JSON content.")
                    End Using
                End Using
            End Using
        End If
        Normalize(document)
        ' The revision comes from the raw bytes, not the normalized document, so Commit compares
        ' exactly what is on disk.
        Return New ParameterLibrarySnapshot With {.Document = document, .Revision = Revision(bytes)}
    End Function

    Friend Shared Function Commit(root As String, document As JObject, expectedRevision As String) As String
        Dim filePath = ResolvePath(root)
        ' "missing" is a non-empty revision, so committing a brand-new library after reading a
        ' missing file is allowed.
        If String.IsNullOrEmpty(expectedRevision) Then Throw New InvalidOperationException("Read the parameter library first and supply its revision before saving.")

        ' Normalizing a deep clone leaves the caller's document untouched.
        Dim copy = CType(document.DeepClone(), JObject)
        Normalize(copy)
        Dim encoding = New UTF8Encoding(False)
        Dim content = encoding.GetBytes(copy.ToString(Formatting.Indented))
        If content.Length > MaximumBytes Then Throw New InvalidDataException("Parameter library exceeds the supported 8 MiB size.")

        Directory.CreateDirectory(Path.GetDirectoryName(filePath))
        ' The lock file is opened with FileShare.None, so a second Commit fails to open it until
        ' this block ends; this serializes the revision check and the write.
        Using fileLock = New FileStream(filePath & ".lock", FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.None)
            ' Re-reads under the lock; a change since the caller's Read, including the file
            ' appearing or disappearing, makes the revisions differ.
            If Not StringComparer.Ordinal.Equals(Read(root).Revision, expectedRevision) Then
                Throw New InvalidOperationException("The parameter library changed. Refresh it and retry the intended edit; newer content was not overwritten.")
            End If
            ' The temporary file sits in the target's directory, so the replace or move stays on
            ' one volume; the GUID keeps names unique.
            Dim temp = Path.Combine(Path.GetDirectoryName(filePath), ".parameter-library-" & Guid.NewGuid().ToString("N") & ".tmp")
            Try
                File.WriteAllBytes(temp, content)
                If File.Exists(filePath) Then File.Replace(temp, filePath, Nothing) Else Net48.Move(temp, filePath, False)
            Finally
                ' After a successful replace or move the temporary file is gone; this only removes
                ' it when writing or swapping failed.
                If File.Exists(temp) Then File.Delete(temp)
            End Try
        End Using
        ' The file now holds exactly these bytes, so this equals what Read would return and can be
        ' used for the next Commit.
        Return Revision(content)
    End Function

    Private Shared Function ReadBytes(path As String) As Byte()
        Using stream = New FileStream(path, FileMode.Open, FileAccess.Read, FileShare.ReadWrite Or FileShare.Delete)
            ' Checking the length first keeps the CInt conversion and allocation within the size
            ' cap.
            If stream.Length > MaximumBytes Then Throw New InvalidDataException("Parameter library exceeds the supported 8 MiB size.")
            Dim bytes(CInt(stream.Length) - 1) As Byte
            stream.ReadExactly(bytes)
            Return bytes
        End Using
    End Function

    Private Shared Function Revision(bytes As Byte()) As String
        Return If(bytes Is Nothing, "missing", Net48.ToHexString(Net48.HashData(bytes)))
    End Function

    Private Shared Function ResolvePath(root As String) As String
        If String.IsNullOrWhiteSpace(root) Then Throw New InvalidOperationException("Configure VDM's Parameters directory first.")
        Return Path.Combine(Path.GetFullPath(root), "parameter-library.json")
    End Function

    Friend Shared Function CategoryPath(value As String) As String
        ' Empty and whitespace-only segments are dropped, e.g. " A \\ B " becomes "A\B".
        Dim parts = (If(value, "")).Split("\"c).Select(Function(part) part.Trim()).Where(Function(part) part <> "").ToArray()
        Dim result = String.Join("\", parts)
        If result.Length = 0 OrElse result.Length > 512 OrElse parts.Length > 32 OrElse parts.Any(Function(part) part.Length > 120 OrElse part.IndexOfAny(New Char() {ChrW(0), ChrW(13), ChrW(10)}) >= 0) Then
            Throw New InvalidDataException("Category paths require 1-32 nonempty backslash-separated names, each up to 120 characters (512 total).")
        End If
        Return result
    End Function

    Friend Shared Function ParameterName(value As String) As String
        ' Surrounding question marks are trimmed, e.g. " ?Start? " becomes "Start"; a ? left
        ' inside the name is rejected.
        Dim result = (If(value, "")).Trim().Trim("?"c).Trim()
        If result.Length = 0 OrElse result.Length > 120 OrElse result.IndexOfAny(New Char() {"?"c, ChrW(0), ChrW(13), ChrW(10)}) >= 0 Then
            Throw New InvalidDataException("A library parameter needs a name of 1-120 characters without embedded ? delimiters or line breaks.")
        End If
        Return result
    End Function

    Private Shared Sub Normalize(document As JObject)
        If document Is Nothing Then Throw New InvalidDataException("Invalid parameter library JSON.")
        ' Absent or null collections become empty; any other non-array or non-object value fails
        ' the check below.
        If document("Categories") Is Nothing OrElse document("Categories").Type = JTokenType.Null Then document("Categories") = New JArray()
        If document("Parameters") Is Nothing OrElse document("Parameters").Type = JTokenType.Null Then document("Parameters") = New JObject()
        Dim categories = TryCast(document("Categories"), JArray)
        Dim parameters = TryCast(document("Parameters"), JObject)
        If categories Is Nothing OrElse parameters Is Nothing Then Throw New InvalidDataException("Parameter library needs Categories and Parameters collections.")

        ' Case-insensitive, so "default" and "Default" collapse into whichever spelling was added
        ' first.
        Dim names = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim cleanCategories = New JArray()
        ' Registers every prefix in order, e.g. "A\B\C" adds "A", "A\B", "A\B\C", so parents
        ' always precede children.
        Dim add = Sub(name As String)
                      Dim segments = CategoryPath(name).Split("\"c)
                      For index = 1 To segments.Length
                          Dim part = String.Join("\", segments.Take(index))
                          If names.Add(part) Then cleanCategories.Add(part)
                      Next
                  End Sub
        add("Default")
        For Each category As JToken In categories
            If category.Type <> JTokenType.String Then Throw New InvalidDataException("Invalid category name in library.")
            add(CType(category, String))
        Next
        Dim cleanParameters = New JObject()
        Dim parameterNames = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        ' Each key is normalized, so two keys differing only in case or spacing throw as
        ' duplicates.
        For Each p In parameters.Properties().ToArray()
            Dim path = CategoryPath(p.Name)
            If Not parameterNames.Add(path) Then Throw New InvalidDataException("Duplicate category paths in parameter library.")
            Dim list = TryCast(p.Value, JArray)
            If list Is Nothing Then Throw New InvalidDataException("Invalid parameter list in library.")
            Dim itemNames = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            For Each token As JToken In list
                Dim item = TryCast(token, JObject)
                ' Names must be unique only within one category; the stored Name text is kept as
                ' written, the normalized form serves only for the check.
                If item Is Nothing OrElse item("Name") Is Nothing OrElse item("Name").Type <> JTokenType.String OrElse Not itemNames.Add(ParameterName(CType(item("Name"), String))) Then Throw New InvalidDataException("Invalid or duplicate parameter names in library.")
            Next
            add(path)
            cleanParameters.Add(path, list.DeepClone())
        Next
        For Each category As JToken In cleanCategories
            ' Categories with no parameter list get an empty one, matched case-insensitively.
            If cleanParameters.Property(CType(category, String), StringComparison.OrdinalIgnoreCase) Is Nothing Then cleanParameters.Add(CType(category, String), New JArray())
        Next
        document("Categories") = cleanCategories
        document("Parameters") = cleanParameters
    End Sub
End Class
