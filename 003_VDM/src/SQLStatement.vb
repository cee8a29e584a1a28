' Shows a query and its summary in two rich-edit boxes. The caller sets QueryText and
' QuerySummaryText before the form loads. The Load handler then configures both editors and
' inserts each text at that editor's caret.
Imports DevExpress.XtraEditors
Imports DevExpress.XtraRichEdit.Services
Imports DevExpress.XtraRichEdit.API.Native

Public Class SQLStatement
    Public QueryText As String = ""
    Public QuerySummaryText As String = ""

    Private Sub SQLStatement_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Call InitializeRichedit()
        ' Both fields are read only here, so values assigned after Load are never displayed.
        txtSQLStatement.Document.InsertText(txtSQLStatement.Document.CaretPosition, QueryText)
        txtSQLStatementSummary.Document.InsertText(txtSQLStatementSummary.Document.CaretPosition, QuerySummaryText)
    End Sub


    ''' <summary>
    ''' Any exception from configuring either editor is caught and ignored, so the form still opens.
    ''' </summary>
    Public Sub InitializeRichedit()
        Try

            ' Configure txtSQLStatement
            SqlRichEditEditorConfigurator.ConfigureSqlEditor(txtSQLStatement, "", False, True, True)

            ' Configure txtSQLStatementSummary
            SqlRichEditEditorConfigurator.ConfigureSqlEditor(txtSQLStatementSummary, "", False, True, True)

        Catch ex As Exception

        End Try
    End Sub
End Class
