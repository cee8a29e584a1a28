' The SQL editors of 003's main window, typed into one key at a time as a person types.
Public Class SqlEditorTests
    Implements IDisposable

    Private ReadOnly main As VDMMain

    Public Sub New()
        GlobalVars.VDMSettings = New Settings()
        GlobalVars.RunInfo = New CurrentInfo()
        main = New VDMMain()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        main.Dispose()
    End Sub

    ' Each typed character lands where the caret is and the caret moves past it, while the syntax highlighting
    ' recolours the text after each key.
    <Fact>
    Public Sub TextTypedIntoTheAdvancedQueryEditorComesOutWhole()
        Const typed = "SELECT o.id AS OrderID, c.region AS Region FROM orders o JOIN customers c ON c.id = o.customer_id"
        main.InitializeRichedit()
        Dim editor = main.txtSQLAdvancedDetails
        ' The size it has on the Adv Query page (the window is not shown here).
        editor.Dock = DockStyle.None
        editor.Size = New Drawing.Size(480, 600)
        Dim handle = editor.Handle
        Dim keyPress = GetType(Control).GetMethod("OnKeyPress", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        For Each c In typed
            keyPress.Invoke(editor, {New KeyPressEventArgs(c)})
        Next
        Assert.Equal(typed, editor.Document.Text)
    End Sub
    ' Filter Equal (and its siblings) names the picked result column as the field list holds it: "city" becomes "customers.city".
    <Fact>
    Public Sub FilterEqualNamesThePickedColumnAsTheFieldListHoldsIt()
        main.lstReportFields.Items.Add(New DevExpress.XtraEditors.Controls.ImageListBoxItem With {.Value = "customers.city"})
        Dim column = GetType(VDMMain).GetField("SelectedColumnName", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        column.SetValue(main, "city")
        GetType(VDMMain).GetMethod("BtnFilterEqual_ItemClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(main, {main.btnFilterEqual, Nothing})
        Assert.Equal("customers.city", column.GetValue(main))
    End Sub

    ' The editor's Format lays a statement out again without changing it: a national string N'...' keeps its prefix
    ' glued to the quote (with a space between, N would be read as a column and the literal as its alias).
    <Fact>
    Public Sub FormatKeepsAPrefixedStringLiteralWhole()
        Dim formatter = GetType(VDMMain).Assembly.GetType("SqlDisplayFormatter")
        Dim formatted = CStr(formatter.GetMethod("FormatForEditor").Invoke(Nothing, {"SELECT N'Berlin' AS city FROM customers"}))
        Assert.Contains("N'Berlin' AS city", formatted)
    End Sub

End Class
