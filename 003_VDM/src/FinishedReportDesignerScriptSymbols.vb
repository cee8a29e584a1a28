' Checks that each script event binding on a report names a method declared in the report's script
' source, and returns one message per binding whose handler is absent. The source is parsed with
' Roslyn in the report's script language and stripped of its using or Imports directives. It is
' then wrapped in a synthetic class so its bare method declarations parse as class members, and
' their names are collected.
Option Compare Text

Imports Microsoft.CodeAnalysis
Imports Microsoft.CodeAnalysis.CSharp
Imports Microsoft.CodeAnalysis.CSharp.Syntax
Imports Microsoft.CodeAnalysis.VisualBasic
Imports Microsoft.CodeAnalysis.VisualBasic.Syntax
Imports DevExpress.XtraReports.UI

Friend NotInheritable Class FinishedReportDesignerScriptSymbols

    Friend Shared Function ValidateBindings(ByVal report As XtraReport) As List(Of String)
        Dim bindings = FinishedReportDesignerScripts.Bindings(report)
        Dim results As New List(Of String)
        ' With no bindings there is nothing to check, so the source is never parsed.
        If bindings.Count = 0 Then
            Return results
        End If

        Dim normalizedSource = If(report.ScriptsSource, "")
        Dim declaredMethods As HashSet(Of String)
        ' Under Option Compare Text these case labels match the enum name case-insensitively.
        Select Case report.ScriptLanguage.ToString()
            Case "CSharp"
                Dim compilation = DirectCast(CSharpSyntaxTree.ParseText(normalizedSource).GetRoot(), Global.Microsoft.CodeAnalysis.CSharp.Syntax.CompilationUnitSyntax)
                ' Directives are removed last-to-first so each removal leaves the offsets of
                ' earlier spans valid.
                For Each usingDirective In compilation.Usings.OrderByDescending(Function(item) item.SpanStart)
                    normalizedSource = normalizedSource.Remove(usingDirective.SpanStart, usingDirective.Span.Length)
                Next
                ' Top-level methods such as "void a() {}" become members of this class, so the
                ' names come from one class node.
                Dim wrapper = CSharpSyntaxTree.ParseText("class __BridgitScriptSymbols {" & vbCrLf & normalizedSource & vbCrLf & "}")
                Dim classDeclaration = wrapper.GetRoot().ChildNodes().OfType(Of ClassDeclarationSyntax)().Single()
                ' C# names are matched case-sensitively, while the Visual Basic branch ignores
                ' case to match that language.
                declaredMethods = New HashSet(Of String)(classDeclaration.Members.OfType(Of MethodDeclarationSyntax)().Select(Function(method) method.Identifier.ValueText), StringComparer.Ordinal)
            Case "VisualBasic"
                Dim compilation = DirectCast(VisualBasicSyntaxTree.ParseText(normalizedSource).GetRoot(), Global.Microsoft.CodeAnalysis.VisualBasic.Syntax.CompilationUnitSyntax)
                For Each importsStatement In compilation.Imports.OrderByDescending(Function(item) item.SpanStart)
                    normalizedSource = normalizedSource.Remove(importsStatement.SpanStart, importsStatement.Span.Length)
                Next
                Dim wrapper = VisualBasicSyntaxTree.ParseText("Class __BridgitScriptSymbols" & vbCrLf & normalizedSource & vbCrLf & "End Class")
                Dim classBlock = wrapper.GetRoot().ChildNodes().OfType(Of ClassBlockSyntax)().Single()
                declaredMethods = New HashSet(Of String)(classBlock.Members.OfType(Of MethodBlockSyntax)().Select(Function(method) method.SubOrFunctionStatement.Identifier.ValueText), StringComparer.OrdinalIgnoreCase)
            ' Any other script language skips validation and reports nothing.
            Case Else
                Return results
        End Select

        For Each binding In bindings
            ' Only the method name is compared, so a method with that name but any signature
            ' satisfies the binding.
            If Not declaredMethods.Contains(binding.handlerName) Then
                results.Add($"Script handler '{binding.handlerName}' for {binding.componentName}.{binding.eventName} is missing from the report's source. Restore the method or explicitly clear that event binding.")
            End If
        Next
        Return results
    End Function

End Class
