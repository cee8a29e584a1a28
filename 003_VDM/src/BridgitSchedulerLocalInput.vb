' Shows a modal Windows Forms dialog that collects execution parameter values and write-only
' secret settings on the local machine. It returns them as a JSON object with parameters and
' settings members. Requested names are validated before any UI is built: secret paths against the
' scheduler catalog for the scope, and parameter names against the metadata rows, whose first
' column is the name and second the type. Every requested item becomes a label, mode and value
' row, tracked in one list that is read back after Apply. The cancellation token closes the dialog
' and surfaces as an exception, while a user cancel returns a failure result.
Option Compare Text
Option Strict On
Option Explicit On
Imports System.Text.Json.Nodes

Friend NotInheritable Class BridgitSchedulerLocalInput
Friend Shared Function Collect(owner As System.Windows.Forms.Form,
                               metadata As (Source As BridgitSchedulerSource, Rows As List(Of String())),
                               scope As String,
                               args As JsonObject,
                               token As Threading.CancellationToken) As JsonObject
    Dim parameterNames = args("parameter_names").AsArray().Select(Function(item) CStr(item)).ToArray()
    Dim secretPaths = args("secret_paths").AsArray().Select(Function(item) CStr(item)).ToArray()
    ' A request with nothing to collect is rejected before any catalog or form work.
    If (parameterNames.Length + secretPaths.Length) = 0 Then Throw New ModelContextProtocol.McpException("Select parameter_names or write-only secret_paths to collect locally.")
    ' Under Option Compare Text this scope check ignores case, so "Execution" also passes.
    If parameterNames.Length > 0 AndAlso scope <> "execution" Then Throw New ModelContextProtocol.McpException("Local parameter values belong to execution scope.")
    Dim catalog As New VdmMcpSchedulerCatalog()
    For Each path In secretPaths
        Dim field As VdmMcpSchedulerField = Nothing
        ' Catalog keys take the form scope:path, e.g. "execution:Mail.Password", and the matched
        ' field must also be marked secret.
        If Not catalog.Fields.TryGetValue(scope & ":" & path, field) OrElse Not field.IsSecret Then Throw New ModelContextProtocol.McpException("Local secret input requires a discovered write-only native setting path.")
    Next

    Using dialog As New System.Windows.Forms.Form() With {.Text = "Bridgit — local job inputs", .Width = 700, .Height = 440, .StartPosition = System.Windows.Forms.FormStartPosition.CenterParent, .MinimizeBox = False, .MaximizeBox = False}
        Dim table As New System.Windows.Forms.TableLayoutPanel() With {.Dock = System.Windows.Forms.DockStyle.Fill, .ColumnCount = 3}
        table.AutoScroll = True : table.RowCount = 1
        With table
            .ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 32))
            .ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 23))
            .ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 45))
        End With
        Dim notice As New System.Windows.Forms.Label() With {.Text = "Values stay on this computer. IN/list values use a JSON array. Runtime date rules remain unresolved until the job runs. No lookup SQL runs here.", .Dock = System.Windows.Forms.DockStyle.Top, .Height = 55}
        Dim parameterControls As New List(Of (Name As String, Mode As System.Windows.Forms.ComboBox, Value As System.Windows.Forms.TextBox, Setting As Boolean))
        For Each requested In parameterNames
            ' Leading and trailing question marks are ignored on both sides, so a request for
            ' "?Region" matches a row named "Region?".
            Dim meta = metadata.Rows.FirstOrDefault(Function(item) item(0).Trim("?"c).Equals(requested.Trim("?"c), StringComparison.OrdinalIgnoreCase))
            If meta Is Nothing Then Throw New ModelContextProtocol.McpException("Choose actual parameter names from the execution metadata.")
            Dim mode As New System.Windows.Forms.ComboBox() With {.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList, .Dock = System.Windows.Forms.DockStyle.Top}
            mode.Items.AddRange(New Object() {"literal", "reserved", "saved_default"}) : mode.SelectedIndex = 0
            Dim value As New System.Windows.Forms.TextBox() With {.Dock = System.Windows.Forms.DockStyle.Top} : value.MaxLength = 16384
            table.Controls.Add(New System.Windows.Forms.Label() With {.Text = String.Concat(meta(0), " — ", meta(1)), .AutoSize = True})
            table.Controls.Add(mode) : table.Controls.Add(value)
            ' The name is stored without question marks; it becomes the result key and is matched
            ' again against the metadata after the dialog closes.
            parameterControls.Add((meta(0).Trim("?"c), mode, value, False))
        Next
        For Each secret In secretPaths
            Dim value As New System.Windows.Forms.TextBox() With {.Dock = System.Windows.Forms.DockStyle.Top, .UseSystemPasswordChar = True} : value.MaxLength = 8192
            table.Controls.Add(New System.Windows.Forms.Label() With {.Text = secret, .AutoSize = True}) : table.Controls.Add(New System.Windows.Forms.Label() With {.Text = "New value (empty clears)", .AutoSize = True}) : table.Controls.Add(value)
            ' Secret rows have no mode box, and Setting = True routes them into the settings
            ' object rather than parameters.
            parameterControls.Add((secret, Nothing, value, True))
        Next
        Dim buttons As New System.Windows.Forms.FlowLayoutPanel() With {.Dock = System.Windows.Forms.DockStyle.Bottom, .Height = 42, .FlowDirection = System.Windows.Forms.FlowDirection.RightToLeft}
        Dim apply As New System.Windows.Forms.Button() With {.Text = "Apply to draft", .DialogResult = System.Windows.Forms.DialogResult.OK, .AutoSize = True}
        Dim cancel As New System.Windows.Forms.Button() With {.Text = "Cancel", .DialogResult = System.Windows.Forms.DialogResult.Cancel}
        buttons.Controls.Add(apply) : buttons.Controls.Add(cancel)
        ' The Fill table is added first so the top notice and bottom buttons dock before it, and
        ' the table takes only the remaining space.
        dialog.Controls.Add(table) : dialog.Controls.Add(notice) : dialog.Controls.Add(buttons) : dialog.AcceptButton = apply : dialog.CancelButton = cancel
        ' Handles a token cancelled before the window handle exists, when the registration
        ' callback below skips closing.
        AddHandler dialog.Shown, Sub() If token.IsCancellationRequested Then dialog.Close()
        ' The callback can run on the cancelling thread, so Close is marshalled through
        ' BeginInvoke; the exception is ignored if the handle goes away between the check and the
        ' call.
        Using registration = token.Register(Sub()
                                               If dialog.IsHandleCreated AndAlso Not dialog.IsDisposed Then
                                                   Try
                                                       dialog.BeginInvoke(Sub() dialog.Close())
                                                   Catch ex As InvalidOperationException
                                                   End Try
                                               End If
                                           End Sub)
            ' If the token is already cancelled, Register runs the callback at once with no
            ' handle, so this stops before the dialog is shown.
            token.ThrowIfCancellationRequested()
            ' A dialog closed by the token also returns Cancel, so the token is checked first to
            ' raise OperationCanceledException instead of the user-cancel failure.
            If dialog.ShowDialog(owner) <> System.Windows.Forms.DialogResult.OK Then token.ThrowIfCancellationRequested() : Return BridgitSchedulerToolSession.Failure("local_input_canceled", "Local input was canceled; the draft was unchanged.")
        End Using
        token.ThrowIfCancellationRequested()
        Dim parameters As New JsonObject(), settings As New JsonObject()
        For Each requested In parameterControls
            If requested.Setting Then
                ' Raw text is kept as is, including an empty string, which the dialog labels as
                ' clearing the secret.
                settings(requested.Name) = requested.Value.Text
            Else
                Dim mode = CStr(requested.Mode.SelectedItem), value As JsonNode = Nothing
                If mode <> "saved_default" Then
                    ' Under Option Compare Text this name match ignores case, like the lookup used
                    ' to build the row.
                    Dim meta = metadata.Rows.Single(Function(item) item(0).Trim("?"c) = requested.Name)
                    ' Only literal values of IN types are parsed as JSON, e.g. ["A","B"] becomes a
                    ' two-element array, and malformed text throws from JsonNode.Parse. The type
                    ' match uses the array's default comparer, so it is case-sensitive.
                    value = If(mode = "literal" AndAlso {"IN", "IN No Parenthesis"}.Contains(meta(1)), JsonNode.Parse(requested.Value.Text), JsonValue.Create(requested.Value.Text))
                End If
                ' For saved_default the value stays Nothing, giving
                ' {"mode":"saved_default","value":null}.
                parameters(requested.Name) = New JsonObject() From {{"mode", mode}, {"value", value}}
            End If
        Next
        Return New JsonObject() From {{"parameters", parameters}, {"settings", settings}}
    End Using
End Function
End Class
