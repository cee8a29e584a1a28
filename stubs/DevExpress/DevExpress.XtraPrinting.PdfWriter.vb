' Stands in for DevExpress DevExpress.XtraPrinting's PDF export: writes a plain text PDF (rows as lines, one page per 40 rows) and reads such files back.
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions

Namespace DevExpress.XtraPrinting
    Public NotInheritable Class PdfWriter
        Public Const RowsPerPage As Integer = 40

        Private Shared Function Escape(s As String) As String
            Dim sb As New StringBuilder()
            For Each ch In s
                If ch = "\"c OrElse ch = "("c OrElse ch = ")"c Then sb.Append("\"c)
                sb.Append(If(AscW(ch) > 255 OrElse AscW(ch) < 32, "?"c, ch))
            Next
            Return sb.ToString()
        End Function

        ''' <summary>Writes a table as a PDF: each page has the column captions, then up to RowsPerPage rows, tab-joined.</summary>
        Public Shared Sub Write(t As DataTable, path As String, title As String)
            Dim head = String.Join("  ", t.Columns.Cast(Of DataColumn)().Select(Function(c) c.Caption))
            Dim rows = t.Rows.Cast(Of DataRow)().Where(Function(r) r.RowState <> DataRowState.Deleted).
                Select(Function(r) String.Join("  ", r.ItemArray.Select(Function(v) If(v Is Nothing OrElse TypeOf v Is DBNull, "", Convert.ToString(v))))).ToList()
            Dim pages As New List(Of List(Of String))
            For i = 0 To Math.Max(0, rows.Count - 1) Step RowsPerPage
                Dim p As New List(Of String) From {head}
                p.AddRange(rows.Skip(i).Take(RowsPerPage))
                pages.Add(p)
            Next
            Dim enc = Encoding.GetEncoding(28591)
            Dim objs As New List(Of String)
            objs.Add("<< /Type /Catalog /Pages 2 0 R >>")
            objs.Add("<< /Type /Pages /Kids [" & String.Join(" ", Enumerable.Range(0, pages.Count).Select(Function(i) (4 + 2 * i) & " 0 R")) & "] /Count " & pages.Count & " >>")
            objs.Add("<< /Type /Font /Subtype /Type1 /BaseFont /Helvetica /Encoding /WinAnsiEncoding >>")
            For i = 0 To pages.Count - 1
                Dim content = "BT /F1 9 Tf 11 TL 40 800 Td " & String.Concat(pages(i).Select(Function(l) "(" & Escape(l) & ") Tj T* ")) & "ET"
                objs.Add("<< /Type /Page /Parent 2 0 R /MediaBox [0 0 612 842] /Resources << /Font << /F1 3 0 R >> >> /Contents " & (5 + 2 * i) & " 0 R >>")
                objs.Add("<< /Length " & enc.GetByteCount(content) & " >>" & vbLf & "stream" & vbLf & content & vbLf & "endstream")
            Next
            Dim sb As New StringBuilder("%PDF-1.4" & vbLf)
            Dim offsets As New List(Of Integer)
            For i = 0 To objs.Count - 1
                offsets.Add(enc.GetByteCount(sb.ToString()))
                sb.Append((i + 1) & " 0 obj" & vbLf & objs(i) & vbLf & "endobj" & vbLf)
            Next
            Dim xref = enc.GetByteCount(sb.ToString())
            sb.Append("xref" & vbLf & "0 " & (objs.Count + 1) & vbLf & "0000000000 65535 f " & vbLf)
            For Each o In offsets
                sb.Append(o.ToString("0000000000") & " 00000 n " & vbLf)
            Next
            sb.Append("trailer" & vbLf & "<< /Size " & (objs.Count + 1) & " /Root 1 0 R /Info << /Title (" & Escape(If(title, "")) & ") >> >>" & vbLf & "startxref" & vbLf & xref & vbLf & "%%EOF" & vbLf)
            File.WriteAllBytes(path, enc.GetBytes(sb.ToString()))
        End Sub

        ''' <summary>The text of each page of a PDF held as Latin-1 text: the strings shown in each uncompressed content stream.</summary>
        Public Shared Function ReadPages(pdf As String) As List(Of String)
            Dim count = Regex.Matches(pdf, "/Type\s*/Page(?![a-zA-Z])").Count
            Dim texts = Regex.Matches(pdf, "stream\r?\n(.*?)\r?\nendstream", RegexOptions.Singleline).Cast(Of Match)().
                Select(Function(m) m.Groups(1).Value).Where(Function(s) s.Contains("BT")).
                Select(Function(s) String.Join(vbLf, Regex.Matches(s, "\(((?:\\.|[^\\)])*)\)\s*Tj").Cast(Of Match)().
                    Select(Function(m) Regex.Replace(m.Groups(1).Value, "\\(.)", "$1")))).ToList()
            Dim pages As New List(Of String)
            For i = 0 To count - 1
                pages.Add(If(i < texts.Count, texts(i), ""))
            Next
            Return pages
        End Function
    End Class
End Namespace
