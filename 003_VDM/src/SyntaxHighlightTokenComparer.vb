Imports DevExpress.XtraRichEdit.API.Native

''' <summary>
''' Class used to sort SyntaxHighlightToken objects for code completion
''' </summary>
Public Class SyntaxHighlightTokenComparer
    Implements Generic.IComparer(Of SyntaxHighlightToken)

    ''' <summary>
    ''' Compare the starting indexes of two tokens
    ''' </summary>
    ''' <param name="x">token 1</param>
    ''' <param name="y">token 2</param>
    ''' <returns>larger if token1 is further down in document, negative if smaller, 0 if same</returns>
    Public Function Compare(x As SyntaxHighlightToken, y As SyntaxHighlightToken) As Integer Implements IComparer(Of SyntaxHighlightToken).Compare
        ' Callers should rely only on the sign of the result. Tokens with equal starts compare as
        ' 0, so an unstable sort may leave them in any order.
        Return x.Start - y.Start
    End Function
End Class
