Imports System.IO
Imports System.Text.RegularExpressions

''' <summary>
''' Reads an example report from a .sql, .md or .txt file. The SQL is the first ```sql fenced block
''' when there is one, otherwise the whole file (for .sql) or the text from the first SELECT/WITH.
''' The name is the first Markdown heading or the file name; leading comment or prose lines become
''' the description. Files without SQL give Nothing.
''' </summary>
Friend NotInheritable Class ExampleReportFileParser

    Private Sub New()
    End Sub

    Public Shared Async Function ParseAsync(filePath As String) As Task(Of KnowledgeExampleReport)
        If String.IsNullOrWhiteSpace(filePath) OrElse Not File.Exists(filePath) Then Return Nothing
        Dim text As String
        Using reader As New StreamReader(filePath)
            text = Await reader.ReadToEndAsync().ConfigureAwait(False)
        End Using
        Return Parse(text, filePath)
    End Function

    Friend Shared Function Parse(text As String, filePath As String) As KnowledgeExampleReport
        text = If(text, "").Replace(vbCrLf, vbLf)
        Dim sql As String = ""
        Dim prose As String = text

        Dim fence = Regex.Match(text, "```\s*sql\s*\n(?<sql>.*?)```", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        If fence.Success Then
            sql = fence.Groups("sql").Value
            prose = text.Substring(0, fence.Index)
        ElseIf String.Equals(Path.GetExtension(filePath), ".sql", StringComparison.OrdinalIgnoreCase) Then
            sql = text
            prose = String.Join(vbLf, text.Split(ChrW(10)).TakeWhile(Function(line) line.TrimStart().StartsWith("--", StringComparison.Ordinal) OrElse line.Trim().Length = 0).
                                    Select(Function(line) line.Trim().TrimStart("-"c).Trim()))
        Else
            Dim start = Regex.Match(text, "^\s*(SELECT|WITH)\b", RegexOptions.IgnoreCase Or RegexOptions.Multiline)
            If start.Success Then
                sql = text.Substring(start.Index)
                prose = text.Substring(0, start.Index)
            End If
        End If

        sql = sql.Trim()
        If sql.Length = 0 Then Return Nothing

        Dim heading = Regex.Match(prose, "^\s*#+\s*(?<title>.+)$", RegexOptions.Multiline)
        Dim name = If(heading.Success, heading.Groups("title").Value.Trim(), Path.GetFileNameWithoutExtension(filePath))
        Dim description = Regex.Replace(If(heading.Success, prose.Remove(heading.Index, heading.Length), prose), "\s+", " ").Trim()

        Return New KnowledgeExampleReport With {
            .Name = name,
            .Description = description,
            .UserRequest = If(description.Length > 0, description, name),
            .SqlTemplate = sql,
            .SourceKind = "file",
            .SourceFilePath = filePath
        }
    End Function

End Class
