' Framework members that the files call and net48 lacks, with the behaviour they have in modern .NET.
' Calls on a type name (Convert.ToHexString, Path.GetRelativePath, ...) go through Net48 in place;
' instance calls find the extension methods of Net48Extensions without a change.

Friend NotInheritable Class Net48

    ' Convert.ToHexString: upper-case hex, two digits a byte.
    Public Shared Function ToHexString(bytes As Byte()) As String
        ' Bytes 10 and 255 give "0A-FF", so dropping the dashes leaves "0AFF".
        Return BitConverter.ToString(bytes).Replace("-", "")
    End Function

    ' Convert.FromHexString
    Public Shared Function FromHexString(hex As String) As Byte()
        ' Odd lengths fail at once; otherwise pairs are read, "0aFF" giving 10 and 255 in either
        ' letter case, and a non-hex pair throws FormatException.
        If hex.Length Mod 2 <> 0 Then Throw New FormatException("The input is not a valid hex string as its length is not a multiple of 2.")
        Dim result(hex.Length \ 2 - 1) As Byte
        For i = 0 To result.Length - 1
            result(i) = System.Convert.ToByte(hex.Substring(i * 2, 2), 16)
        Next
        Return result
    End Function

    ' SHA256.HashData
    Public Shared Function HashData(source As Byte()) As Byte()
        ' A new SHA256 object is made per call and disposed after it, so callers share no hashing
        ' state; the stream overload reads from the current position to the end.
        Using sha = Security.Cryptography.SHA256.Create()
            Return sha.ComputeHash(source)
        End Using
    End Function

    Public Shared Function HashData(source As IO.Stream) As Byte()
        Using sha = Security.Cryptography.SHA256.Create()
            Return sha.ComputeHash(source)
        End Using
    End Function

    ' RandomNumberGenerator.GetBytes(count)
    Public Shared Function GetBytes(count As Integer) As Byte()
        Dim result(count - 1) As Byte
        Using rng = Security.Cryptography.RandomNumberGenerator.Create()
            rng.GetBytes(result)
        End Using
        Return result
    End Function

    ' Path.GetRelativePath
    Public Shared Function GetRelativePath(relativeTo As String, path As String) As String
        ' Both paths are made absolute, stripped of trailing separators and split on either
        ' separator.
        Dim fromParts = IO.Path.GetFullPath(relativeTo).TrimEnd(IO.Path.DirectorySeparatorChar, IO.Path.AltDirectorySeparatorChar).Split(IO.Path.DirectorySeparatorChar, IO.Path.AltDirectorySeparatorChar)
        Dim toParts = IO.Path.GetFullPath(path).TrimEnd(IO.Path.DirectorySeparatorChar, IO.Path.AltDirectorySeparatorChar).Split(IO.Path.DirectorySeparatorChar, IO.Path.AltDirectorySeparatorChar)
        ' A \ separator means Windows, where parts compare case-insensitively; elsewhere they
        ' compare exactly.
        Dim comparison = If(IO.Path.DirectorySeparatorChar = "\"c, StringComparison.OrdinalIgnoreCase, StringComparison.Ordinal)
        Dim common = 0
        ' From C:\a\b to C:\a\c\d, "C:" and "a" match, so common is 2.
        While common < fromParts.Length AndAlso common < toParts.Length AndAlso String.Equals(fromParts(common), toParts(common), comparison)
            common += 1
        End While
        ' No shared first part, as with paths on two drives, leaves no relative form, so the
        ' absolute target is returned.
        If common = 0 Then Return IO.Path.GetFullPath(path)
        ' One ".." per unmatched part of the start, then the rest of the target: 3 - 2 gives one
        ' "..", then c and d, so ..\c\d; equal paths give ".".
        Dim parts = Enumerable.Repeat("..", fromParts.Length - common).Concat(toParts.Skip(common)).ToArray()
        Return If(parts.Length = 0, ".", String.Join(IO.Path.DirectorySeparatorChar, parts))
    End Function

    ' Path.IsPathFullyQualified
    Public Shared Function IsPathFullyQualified(path As String) As Boolean
        If path Is Nothing Then Throw New ArgumentNullException(NameOf(path))
        If IO.Path.DirectorySeparatorChar = "/"c Then Return path.StartsWith("/", StringComparison.Ordinal)
        ' A leading separator counts only when doubled or followed by ?, so \\server\share
        ' qualifies but \x, relative to the current drive, does not; on / systems only a leading
        ' slash counts.
        If path.Length >= 2 AndAlso (path(0) = "\"c OrElse path(0) = "/"c) Then Return path(1) = "\"c OrElse path(1) = "/"c OrElse path(1) = "?"c
        ' C:\x qualifies; C:x, relative to that drive's current folder, does not.
        Return path.Length >= 3 AndAlso Char.IsLetter(path(0)) AndAlso path(1) = ":"c AndAlso (path(2) = "\"c OrElse path(2) = "/"c)
    End Function

    ' Path.TrimEndingDirectorySeparator: keeps a root such as "/" or "C:\".
    Public Shared Function TrimEndingDirectorySeparator(path As String) As String
        ' A path no longer than its root is returned as it is, so C:\ and / keep their separator;
        ' after that only one trailing separator is removed, so C:\data\\ keeps one.
        If String.IsNullOrEmpty(path) OrElse path.Length <= If(IO.Path.GetPathRoot(path), "").Length Then Return path
        If path.EndsWith(IO.Path.DirectorySeparatorChar) OrElse path.EndsWith(IO.Path.AltDirectorySeparatorChar) Then Return path.Substring(0, path.Length - 1)
        Return path
    End Function

    ' Double.IsFinite and Single.IsFinite
    Public Shared Function IsFinite(value As Double) As Boolean
        Return Not Double.IsNaN(value) AndAlso Not Double.IsInfinity(value)
    End Function

    ' Math.Clamp
    Public Shared Function Clamp(Of T As IComparable(Of T))(value As T, min As T, max As T) As T
        ' Bounds are checked first, so Clamp(5, 10, 0) throws; Clamp(15, 0, 10) returns 10 and
        ' Clamp(-3, 0, 10) returns 0.
        If min.CompareTo(max) > 0 Then Throw New ArgumentException($"'{min}' cannot be greater than {max}.")
        If value.CompareTo(min) < 0 Then Return min
        If value.CompareTo(max) > 0 Then Return max
        Return value
    End Function

    ' Enum.GetValues(Of T)
    Public Shared Function GetValues(Of T As Structure)() As T()
        ' GetValues returns an array typed as the enum, so DirectCast succeeds; a structure that
        ' is not an enum makes it throw ArgumentException.
        Return DirectCast([Enum].GetValues(GetType(T)), T())
    End Function

    ' Char.IsAsciiLetterOrDigit
    Public Shared Function IsAsciiLetterOrDigit(c As Char) As Boolean
        ' Only the ASCII ranges pass, so é returns False where Char.IsLetterOrDigit returns True.
        Return (c >= "A"c AndAlso c <= "Z"c) OrElse (c >= "a"c AndAlso c <= "z"c) OrElse (c >= "0"c AndAlso c <= "9"c)
    End Function

    ' IO.File.Move(source, destination, overwrite)
    Public Shared Sub Move(sourceFileName As String, destFileName As String, overwrite As Boolean)
        ' Without overwrite, an existing destination makes File.Move throw IOException; with it,
        ' the destination is deleted as a separate step before the move.
        If overwrite AndAlso IO.File.Exists(destFileName) Then IO.File.Delete(destFileName)
        IO.File.Move(sourceFileName, destFileName)
    End Sub

    ' IO.File.ReadAllTextAsync and its kin
    Public Shared Function ReadAllTextAsync(path As String, Optional cancellationToken As Threading.CancellationToken = Nothing) As Task(Of String)
        ' The token can only stop the task before it starts; a read already running completes. The
        ' four methods below behave the same.
        Return Task.Run(Function() IO.File.ReadAllText(path), cancellationToken)
    End Function

    Public Shared Function ReadAllLinesAsync(path As String, Optional cancellationToken As Threading.CancellationToken = Nothing) As Task(Of String())
        Return Task.Run(Function() IO.File.ReadAllLines(path), cancellationToken)
    End Function

    Public Shared Function ReadAllBytesAsync(path As String, Optional cancellationToken As Threading.CancellationToken = Nothing) As Task(Of Byte())
        Return Task.Run(Function() IO.File.ReadAllBytes(path), cancellationToken)
    End Function

    Public Shared Function WriteAllTextAsync(path As String, contents As String, Optional cancellationToken As Threading.CancellationToken = Nothing) As Task
        Return Task.Run(Sub() IO.File.WriteAllText(path, contents), cancellationToken)
    End Function

    Public Shared Function WriteAllBytesAsync(path As String, bytes As Byte(), Optional cancellationToken As Threading.CancellationToken = Nothing) As Task
        Return Task.Run(Sub() IO.File.WriteAllBytes(path, bytes), cancellationToken)
    End Function

    ' IO.Directory.EnumerateFiles with EnumerationOptions
    Public Shared Function EnumerateFiles(path As String, searchPattern As String, options As IO.EnumerationOptions) As IEnumerable(Of String)
        ' A stack makes the walk depth-first, with a folder's children visited in reverse of
        ' GetDirectories order; every result is gathered before returning.
        Dim pending As New Stack(Of String)({path})
        Dim found As New List(Of String)
        While pending.Count > 0
            Dim folder = pending.Pop()
            ' With IgnoreInaccessible, a denied folder is skipped and the walk goes on; other
            ' exceptions, and denials when it is False, reach the caller.
            Try
                ' searchPattern filters files only; a file carrying any attribute in
                ' AttributesToSkip is dropped.
                found.AddRange(IO.Directory.GetFiles(folder, searchPattern).Where(Function(f) (IO.File.GetAttributes(f) And options.AttributesToSkip) = 0))
                If options.RecurseSubdirectories Then
                    For Each child In IO.Directory.GetDirectories(folder)
                        ' A skipped folder is not descended, so its whole subtree is left out.
                        If (IO.File.GetAttributes(child) And options.AttributesToSkip) = 0 Then pending.Push(child)
                    Next
                End If
            Catch ex As Exception When options.IgnoreInaccessible AndAlso (TypeOf ex Is UnauthorizedAccessException OrElse TypeOf ex Is Security.SecurityException)
            End Try
        End While
        Return found
    End Function

    ' Application.SetHighDpiMode: net48 takes DPI awareness from the application's manifest or
    ' configuration, not from a call, so nothing is set here.
    Public Shared Function SetHighDpiMode(highDpiMode As HighDpiMode) As Boolean
        Return False
    End Function

    ' TimeZoneInfo.TryConvertIanaIdToWindowsId: net48 has no IANA table; Mono finds zones by
    ' their IANA id, so the id is kept as it is.
    Public Shared Function TryConvertIanaIdToWindowsId(ianaId As String, ByRef windowsId As String) As Boolean
        windowsId = Nothing
        Return False
    End Function

    ' Control.DeviceDpi: mono's Windows Forms lacks it, and a method that reads it directly can't
    ' even start there; 0 then, which the callers take as "no DPI known".
    Public Shared Function DeviceDpi(control As Windows.Forms.Control) As Integer
        Try
            Return ReadDeviceDpi(control)
        Catch ex As MissingMethodException
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' NoInlining keeps the DeviceDpi access in its own method, so the MissingMethodException rises
    ''' when ReadDeviceDpi is compiled, inside DeviceDpi's Try rather than before it.
    ''' </summary>
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.NoInlining)>
    Private Shared Function ReadDeviceDpi(control As Windows.Forms.Control) As Integer
        Return control.DeviceDpi
    End Function

End Class

Namespace Compat

' Imported by the project, so a name that the program or its other imports define comes first.
Friend Module Net48Extensions

    <Runtime.CompilerServices.Extension>
    Public Function Contains(s As String, value As String, comparisonType As StringComparison) As Boolean
        Return s.IndexOf(value, comparisonType) >= 0
    End Function

    <Runtime.CompilerServices.Extension>
    Public Function Contains(s As String, value As Char, comparisonType As StringComparison) As Boolean
        Return s.IndexOf(value.ToString(), comparisonType) >= 0
    End Function

    <Runtime.CompilerServices.Extension>
    Public Function ReadAsStreamAsync(content As Net.Http.HttpContent, cancellationToken As Threading.CancellationToken) As Task(Of IO.Stream)
        ' The token is not passed on, so canceling it does not stop the read; LoadIntoBufferAsync
        ' below ignores its token the same way.
        Return content.ReadAsStreamAsync()
    End Function

    <Runtime.CompilerServices.Extension>
    Public Sub ReadExactly(stream As IO.Stream, buffer As Byte())
        stream.ReadExactly(buffer, 0, buffer.Length)
    End Sub

    <Runtime.CompilerServices.Extension>
    Public Sub ReadExactly(stream As IO.Stream, buffer As Byte(), offset As Integer, count As Integer)
        While count > 0
            ' Read may return fewer bytes than asked, so the loop advances until count is met; a
            ' return of 0 means the stream ended early, and bytes already read stay in the buffer.
            Dim read = stream.Read(buffer, offset, count)
            If read = 0 Then Throw New IO.EndOfStreamException()
            offset += read
            count -= read
        End While
    End Sub

    <Runtime.CompilerServices.Extension>
    Public Sub Write(stream As IO.Stream, buffer As Byte())
        stream.Write(buffer, 0, buffer.Length)
    End Sub

    <Runtime.CompilerServices.Extension>
    Public Function ReadAsync(stream As IO.Stream, buffer As Memory(Of Byte), cancellationToken As Threading.CancellationToken) As ValueTask(Of Integer)
        Dim segment As ArraySegment(Of Byte) = Nothing
        ' Only Memory backed by a managed array can be handed to the array-based ReadAsync.
        If Not Runtime.InteropServices.MemoryMarshal.TryGetArray(Of Byte)(buffer, segment) Then Throw New NotSupportedException()
        Return New ValueTask(Of Integer)(stream.ReadAsync(segment.Array, segment.Offset, segment.Count, cancellationToken))
    End Function

    <Runtime.CompilerServices.Extension>
    Public Function CopyToAsync(source As IO.Stream, destination As IO.Stream, cancellationToken As Threading.CancellationToken) As Task
        ' 81920 bytes is the default buffer size of Stream.CopyToAsync.
        Return source.CopyToAsync(destination, 81920, cancellationToken)
    End Function

    <Runtime.CompilerServices.Extension>
    Public Function ReadAsStringAsync(content As Net.Http.HttpContent, cancellationToken As Threading.CancellationToken) As Task(Of String)
        ' The token is checked once, before the read starts.
        cancellationToken.ThrowIfCancellationRequested()
        Return content.ReadAsStringAsync()
    End Function

    ' Removes the entry only while the key still maps to this value.
    <Runtime.CompilerServices.Extension>
    Public Function TryRemove(Of TKey, TValue)(dictionary As Concurrent.ConcurrentDictionary(Of TKey, TValue), item As KeyValuePair(Of TKey, TValue)) As Boolean
        ' Through ICollection, the pair is removed only if the key exists and its value is equal
        ' under the default comparer; otherwise False is returned.
        Return DirectCast(dictionary, ICollection(Of KeyValuePair(Of TKey, TValue))).Remove(item)
    End Function

    <Runtime.CompilerServices.Extension>
    Public Function LoadIntoBufferAsync(content As Net.Http.HttpContent, maxBufferSize As Long, cancellationToken As Threading.CancellationToken) As Task
        Return content.LoadIntoBufferAsync(maxBufferSize)
    End Function

    <Runtime.CompilerServices.Extension>
    Public Function WaitForExitAsync(process As Process, Optional cancellationToken As Threading.CancellationToken = Nothing) As Task
        Return Task.Run(Sub()
                            ' Polls every 100 ms, so cancellation is noticed within about that
                            ' interval; it ends the wait with a canceled task but leaves the
                            ' process running.
                            While Not process.WaitForExit(100)
                                cancellationToken.ThrowIfCancellationRequested()
                            End While
                        End Sub, cancellationToken)
    End Function

    <Runtime.CompilerServices.Extension>
    Public Function Wait(task As Task, timeout As TimeSpan, cancellationToken As Threading.CancellationToken) As Boolean
        ' InfiniteTimeSpan casts to -1, an endless wait; a span above Integer.MaxValue ms, about
        ' 24.8 days, throws OverflowException.
        Return task.Wait(CInt(timeout.TotalMilliseconds), cancellationToken)
    End Function

    <Runtime.CompilerServices.Extension>
    Public Async Function WaitAsync(task As Task, timeout As TimeSpan) As Task
        ' If the delay finishes first, TimeoutException is thrown while the task keeps running;
        ' otherwise awaiting the task rethrows any failure it had.
        If Await Threading.Tasks.Task.WhenAny(task, Threading.Tasks.Task.Delay(timeout)).ConfigureAwait(False) IsNot task Then Throw New TimeoutException()
        Await task.ConfigureAwait(False)
    End Function

    <Runtime.CompilerServices.Extension>
    Public Async Function WaitAsync(task As Task, cancellationToken As Threading.CancellationToken) As Task
        Dim cancelled As New TaskCompletionSource(Of Boolean)()
        Using cancellationToken.Register(Sub() cancelled.TrySetCanceled())
            ' WhenAny returns the first task to finish, and awaiting it rethrows:
            ' TaskCanceledException when the token won, otherwise the original task's own outcome;
            ' the registration is disposed afterwards.
            Await (Await Threading.Tasks.Task.WhenAny(task, cancelled.Task).ConfigureAwait(False)).ConfigureAwait(False)
        End Using
    End Function

    ' Task(Of T).WaitAsync keeps the result type (the untyped one above would hand back a Task
    ' that a Task(Of T) caller cannot cast).
    <Runtime.CompilerServices.Extension>
    Public Async Function WaitAsync(Of T)(task As Task(Of T), cancellationToken As Threading.CancellationToken) As Task(Of T)
        Await DirectCast(task, Task).WaitAsync(cancellationToken).ConfigureAwait(False)
        ' The task has finished by now, so this only takes its value or rethrows its exception.
        Return Await task.ConfigureAwait(False)
    End Function

    <Runtime.CompilerServices.Extension>
    Public Function TryAdd(Of TKey, TValue)(dictionary As IDictionary(Of TKey, TValue), key As TKey, value As TValue) As Boolean
        ' Check and add are two steps, not one atomic operation; types with their own TryAdd, such
        ' as ConcurrentDictionary, keep calling it, since instance members win over extensions.
        If dictionary.ContainsKey(key) Then Return False
        dictionary.Add(key, value)
        Return True
    End Function

    <Runtime.CompilerServices.Extension>
    Public Function GetValueOrDefault(Of TKey, TValue)(dictionary As IDictionary(Of TKey, TValue), key As TKey, Optional defaultValue As TValue = Nothing) As TValue
        Dim value As TValue = Nothing
        ' defaultValue applies only to a missing key; a present key holding Nothing returns
        ' Nothing.
        Return If(dictionary.TryGetValue(key, value), value, defaultValue)
    End Function

    <Runtime.CompilerServices.Extension>
    Public Function Remove(Of TKey, TValue)(dictionary As IDictionary(Of TKey, TValue), key As TKey, ByRef value As TValue) As Boolean
        If Not dictionary.TryGetValue(key, value) Then Return False
        Return dictionary.Remove(key)
    End Function

    <Runtime.CompilerServices.Extension>
    Public Function TakeLast(Of T)(source As IEnumerable(Of T), count As Integer) As IEnumerable(Of T)
        ' The source is buffered whole; 5 items with count 2 skip 3, and a count of 0 or less
        ' skips them all.
        Dim items = source.ToList()
        Return items.Skip(Math.Max(0, items.Count - count))
    End Function

    <Runtime.CompilerServices.Extension>
    Public Function Order(Of T)(source As IEnumerable(Of T)) As IOrderedEnumerable(Of T)
        Return source.OrderBy(Function(item) item)
    End Function

    ' DbException.SqlState and IsTransient: the provider's own value where its exception has one.
    <Runtime.CompilerServices.Extension>
    Public Function SqlState(exception As Data.Common.DbException) As String
        ' Reflection reads a public SqlState property of the actual exception type; no such
        ' property, or a value that is not a String, yields Nothing.
        Return TryCast(exception.GetType().GetProperty("SqlState")?.GetValue(exception), String)
    End Function

    <Runtime.CompilerServices.Extension>
    Public Function IsTransient(exception As Data.Common.DbException) As Boolean
        ' Only a property returning Boolean True counts; a missing property gives False.
        Return Equals(exception.GetType().GetProperty("IsTransient")?.GetValue(exception), True)
    End Function

    ' HttpRequestException.StatusCode: net48 puts the status only in the message of
    ' EnsureSuccessStatusCode ("... does not indicate success: 404 (Not Found).").
    <Runtime.CompilerServices.Extension>
    Public Function StatusCode(exception As Net.Http.HttpRequestException) As Net.HttpStatusCode?
        Dim match = Text.RegularExpressions.Regex.Match(If(exception.Message, ""), "success: (\d{3})")
        ' The three digits after "success: " become the code; a message worded otherwise, such as
        ' a localized one, gives Nothing.
        If match.Success Then Return CType(Integer.Parse(match.Groups(1).Value), Net.HttpStatusCode)
        Return Nothing
    End Function

End Module

End Namespace

Namespace System.Windows.Forms
    Public Enum HighDpiMode
        PerMonitorV2 = 3
    End Enum
End Namespace

Namespace System.IO
    Public Class EnumerationOptions
        Public Property RecurseSubdirectories As Boolean
        ''' <summary>
        ''' Defaults skip hidden and system entries, ignore denials and do not recurse.
        ''' </summary>
        Public Property AttributesToSkip As FileAttributes = FileAttributes.Hidden Or FileAttributes.System
        Public Property IgnoreInaccessible As Boolean = True
    End Class
End Namespace

Namespace System.Net.Http
    ' PooledConnectionLifetime is kept; net48's handler pools connections through ServicePointManager.
    Public Class SocketsHttpHandler
        Inherits HttpClientHandler
        ''' <summary>
        ''' The value is only stored; nothing in this class reads it.
        ''' </summary>
        Public Property PooledConnectionLifetime As TimeSpan = Threading.Timeout.InfiniteTimeSpan
    End Class
End Namespace

Namespace System.Collections.Generic
    Public NotInheritable Class ReferenceEqualityComparer
        Implements IEqualityComparer(Of Object), IEqualityComparer
        Public Shared ReadOnly Property Instance As New ReferenceEqualityComparer()
        Public Shadows Function Equals(x As Object, y As Object) As Boolean Implements IEqualityComparer(Of Object).Equals, IEqualityComparer.Equals
            ' Two Nothing references are equal; distinct objects are unequal even if their own
            ' Equals says otherwise.
            Return x Is y
        End Function
        Public Shadows Function GetHashCode(obj As Object) As Integer Implements IEqualityComparer(Of Object).GetHashCode, IEqualityComparer.GetHashCode
            ' The identity hash ignores GetHashCode overrides, matching the Is test above; Nothing
            ' hashes to 0.
            Return Runtime.CompilerServices.RuntimeHelpers.GetHashCode(obj)
        End Function
    End Class
End Namespace

Namespace System.Security.Cryptography
    Public NotInheritable Class CryptographicOperations
        ' Compares every byte, so the time taken does not tell where the first difference is.
        Public Shared Function FixedTimeEquals(left As Byte(), right As Byte()) As Boolean
            ' Unequal lengths return at once, so only equal-length inputs get the full scan.
            If left.Length <> right.Length Then Return False
            Dim difference = 0
            For i = 0 To left.Length - 1
                ' OR keeps the result nonzero once any byte differs: &H0F against &H0E adds 1, and
                ' later equal bytes cannot clear it.
                difference = difference Or (left(i) Xor right(i))
            Next
            Return difference = 0
        End Function
    End Class
End Namespace
