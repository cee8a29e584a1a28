' Reacts to a connection-type choice on the logon wizard's connection-type page by showing,
' hiding, enabling and presetting the controls that type uses, and by allowing the Next step only
' once a type is chosen. Two helpers support the schema picker: GetSchemaList reduces a schema
' DataTable to distinct names, taking the column that matches the connection type, and
' FillSchemasCombo loads those names into CmbSchemas and re-checks the entries in CheckedSchemas.
' Option Compare Text makes every "=" and "<>" string test and the Select Case on the type string
' ignore case, so "oracle" and "ORACLE" pick the same branch.
Option Compare Text

Imports DevExpress.Spreadsheet.Commands
Imports DevExpress.XtraEditors.Filtering.Templates
Imports DevExpress.XtraReports.UI

Namespace VDM
Partial Public Class LogonWizard
    Inherits DevExpress.XtraEditors.XtraForm

    ''' <summary>
    ''' Label for CmbSchemas; the type handler always shows or hides the two together.
    ''' </summary>
    Friend WithEvents LblSelectedSchemas As DevExpress.XtraEditors.LabelControl

    ''' <summary>
    ''' Any exception is caught and discarded, so a failure partway through leaves the controls in
    ''' whatever mixed state had been reached.
    ''' </summary>
    Private Sub cmbConnectionType_SelectedValueChanged(sender As Object, e As EventArgs) Handles cmbConnectionType.SelectedValueChanged
        Try
            ' Changes made while another wizard page is showing are ignored, so the controls keep
            ' their last setup until the user returns to this page.
            If Me.WizardControl1.SelectedPage Is Me.ConnectionTypePage Then

                ' Select Case True with a single Case True always runs its body; the real choice
                ' is made by the ElseIf chain below.
                Select Case True

                    Case True
                        ' These baseline settings run first so each branch below only has to
                        ' override what differs. Any branch that sets nothing for a control keeps
                        ' this value.
                        CmbSchemas.Visible = True
                        LblSelectedSchemas.Visible = True
                        ChkSQLEncryptConnection.Visible = False
                        ChkTrustServerCertificate.Visible = False
                        LabelControl6.Visible = True
                        LabelControl5.Visible = True
                        txtPortSQLOracleCache.Visible = True
                        ' Next is allowed for any nonempty text, including text that matches none
                        ' of the named types; that text falls through to the final Else defaults.
                        If cmbConnectionType.Text <> "" Then
                            Me.WizardControl1.SelectedPage.AllowNext = True
                        Else
                            Me.WizardControl1.SelectedPage.AllowNext = False
                        End If
                        If cmbConnectionType.Text = ConnectionType.Oracle Then
                            chkPrefix.Enabled = True
                            ' Oracle is the only type that presets the port box with a value.
                            ' Every other branch that touches it clears it.
                            txtPortSQLOracleCache.Text = OraclePortDefaultValue
                            chkPrefix.Checked = True
                            ChkUseDataServiceConnector.Visible = False
                            TxtDataServiceConnector.Visible = False
                            TxtDataServiceAPIKey.Visible = False
                            LblDataServiceAPIKey.Visible = False
                            BtnResolveHostIP.Visible = False
                            LabelControl6.Text = Me.PrefixText

                        ElseIf cmbConnectionType.Text = ConnectionType.Db2 Then
                            chkPrefix.Enabled = True
                            ' Db2 starts with an empty port box.
                            txtPortSQLOracleCache.Text = ""
                            chkPrefix.Checked = True
                            ' Db2 and Cache are the only types that show the data-service
                            ' connector fields. Db2 leaves BtnResolveHostIP as it was.
                            ChkUseDataServiceConnector.Visible = True
                            TxtDataServiceConnector.Visible = True
                            TxtDataServiceAPIKey.Visible = True
                            LblDataServiceAPIKey.Visible = True


                            LabelControl6.Text = Me.PrefixText
                        ElseIf cmbConnectionType.Text = ConnectionType.Cache Then
                            ' Cache starts with the prefix unchecked but still lets the user turn
                            ' it on.
                            chkPrefix.Checked = False
                            chkPrefix.Enabled = True
                            txtPortSQLOracleCache.Text = ""
                            ChkUseDataServiceConnector.Visible = True
                            TxtDataServiceConnector.Visible = True
                            TxtDataServiceAPIKey.Visible = True
                            LblDataServiceAPIKey.Visible = True
                            BtnResolveHostIP.Visible = False

                            LabelControl6.Text = Me.PrefixText
                        ElseIf cmbConnectionType.Text = ConnectionType.SQLOracleCache Or cmbConnectionType.Text = ConnectionType.SQLOracleCache2 Or cmbConnectionType.Text = ConnectionType.IRIS Then

                            chkPrefix.Enabled = True
                            chkPrefix.Checked = True
                            txtPortSQLOracleCache.Text = ""
                            ChkUseDataServiceConnector.Visible = False
                            TxtDataServiceConnector.Visible = False
                            TxtDataServiceAPIKey.Visible = False
                            LblDataServiceAPIKey.Visible = False
                            BtnResolveHostIP.Visible = False

                            LabelControl6.Text = Me.PrefixText
                            ' The nested test only changes anything when the selected text also
                            ' equals the SQL value. It then relabels the field as "Instance" and
                            ' shows the two SQL encryption options that the baseline hid.
                            If cmbConnectionType.Text = ConnectionType.SQL Then
                                LabelControl6.Text = "Instance"
                                ChkSQLEncryptConnection.Visible = True
                                ChkTrustServerCertificate.Visible = True
                            End If

                        ElseIf cmbConnectionType.Text = ConnectionType.SQL Then


                            chkPrefix.Enabled = True
                            chkPrefix.Checked = True
                            txtPortSQLOracleCache.Text = ""
                            ' For SQL the port box and both of its labels are hidden. The later
                            ' "Instance" text is set on LabelControl6 but is not visible while it
                            ' stays hidden.
                            txtPortSQLOracleCache.Visible = False
                            ChkUseDataServiceConnector.Visible = False
                            TxtDataServiceConnector.Visible = False
                            TxtDataServiceAPIKey.Visible = False
                            LblDataServiceAPIKey.Visible = False
                            BtnResolveHostIP.Visible = False
                            LabelControl6.Text = Me.PrefixText
                            LabelControl6.Visible = False
                            LabelControl5.Visible = False
                            If cmbConnectionType.Text = ConnectionType.SQL Then
                                LabelControl6.Text = "Instance"
                                ChkSQLEncryptConnection.Visible = True
                                ChkTrustServerCertificate.Visible = True
                            End If

                        ElseIf cmbConnectionType.Text = ConnectionType.Spark Then
                            ' Spark leaves LabelControl6's text and BtnResolveHostIP as they were
                            ' set by the previous selection.
                            chkPrefix.Enabled = True
                            chkPrefix.Checked = True
                            txtPortSQLOracleCache.Text = ""
                            ChkUseDataServiceConnector.Visible = False
                            TxtDataServiceConnector.Visible = False
                            TxtDataServiceAPIKey.Visible = False
                            LblDataServiceAPIKey.Visible = False


                        ElseIf cmbConnectionType.Text = ConnectionType.MongoDB Then
                            chkPrefix.Checked = False
                            ' MongoDB forces the prefix off and disables the checkbox so it cannot
                            ' be turned back on.
                            chkPrefix.Enabled = False
                            txtPortSQLOracleCache.Text = ""
                            ChkUseDataServiceConnector.Visible = False
                            TxtDataServiceConnector.Visible = False
                            TxtDataServiceAPIKey.Visible = False
                            LblDataServiceAPIKey.Visible = False
                            BtnResolveHostIP.Visible = False
                            LabelControl6.Text = PrefixText

                        ElseIf cmbConnectionType.Text = ConnectionType.Teradata Then
                            chkPrefix.Checked = False
                            chkPrefix.Enabled = False
                            ' Teradata, Greenplum, DuckDB and MySql hide the schema picker. These
                            ' four branches also leave the port box text untouched, so a value
                            ' typed for an earlier type carries over.
                            CmbSchemas.Visible = False
                            LblSelectedSchemas.Visible = False

                            ChkUseDataServiceConnector.Visible = False
                            TxtDataServiceConnector.Visible = False
                            TxtDataServiceAPIKey.Visible = False
                            LblDataServiceAPIKey.Visible = False
                            BtnResolveHostIP.Visible = False
                            LabelControl6.Text = Me.PrefixText
                        ElseIf cmbConnectionType.Text = ConnectionType.Greenplum Then


                            chkPrefix.Checked = False
                            chkPrefix.Enabled = False
                            CmbSchemas.Visible = False
                            LblSelectedSchemas.Visible = False
                            ChkUseDataServiceConnector.Visible = False
                            TxtDataServiceConnector.Visible = False
                            TxtDataServiceAPIKey.Visible = False
                            LblDataServiceAPIKey.Visible = False
                            BtnResolveHostIP.Visible = False
                            LabelControl6.Text = Me.PrefixText
                        ElseIf cmbConnectionType.Text = ConnectionType.DuckDB Then
                            chkPrefix.Checked = False
                            chkPrefix.Enabled = False
                            CmbSchemas.Visible = False
                            LblSelectedSchemas.Visible = False
                            ChkUseDataServiceConnector.Visible = False
                            TxtDataServiceConnector.Visible = False
                            TxtDataServiceAPIKey.Visible = False
                            LblDataServiceAPIKey.Visible = False
                            BtnResolveHostIP.Visible = False
                            LabelControl6.Text = Me.PrefixText

                        ElseIf cmbConnectionType.Text = ConnectionType.MySql Then
                            chkPrefix.Checked = False
                            ' Unlike the other three types without schemas, MySql leaves the
                            ' prefix checkbox enabled.
                            chkPrefix.Enabled = True
                            CmbSchemas.Visible = False
                            LblSelectedSchemas.Visible = False
                            ChkUseDataServiceConnector.Visible = False
                            TxtDataServiceConnector.Visible = False
                            TxtDataServiceAPIKey.Visible = False
                            LblDataServiceAPIKey.Visible = False
                            BtnResolveHostIP.Visible = False
                            LabelControl6.Text = Me.PrefixText

                        ElseIf cmbConnectionType.Text = ConnectionType.Vertica Then
                            chkPrefix.Enabled = True
                            chkPrefix.Checked = True
                            txtPortSQLOracleCache.Text = ""
                            ChkUseDataServiceConnector.Visible = False
                            TxtDataServiceConnector.Visible = False
                            TxtDataServiceAPIKey.Visible = False
                            LblDataServiceAPIKey.Visible = False
                            BtnResolveHostIP.Visible = False
                            LabelControl6.Text = Me.PrefixText
                        Else
                            ' Defaults for any other type text: the prefix is off but can be
                            ' changed, the port is cleared, and the connector fields are hidden.
                            chkPrefix.Checked = False
                            chkPrefix.Enabled = True
                            txtPortSQLOracleCache.Text = ""
                            ChkUseDataServiceConnector.Visible = False
                            TxtDataServiceConnector.Visible = False
                            TxtDataServiceAPIKey.Visible = False
                            LblDataServiceAPIKey.Visible = False
                            BtnResolveHostIP.Visible = False
                            LabelControl6.Text = Me.PrefixText

                        End If
                End Select

            End If

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' The ConnectionType parameter hides the type of the same name, which is why each Case
    ''' qualifies it as LogonWizard.ConnectionType. The function value starts as an empty list and
    ''' is returned as built. Each loop keeps only the first copy of a name, in row order; for
    ''' example, rows with schema values A, B, A give [A, B].
    ''' </summary>
    Private Function GetSchemaList(ByVal D As DataTable, ByVal ConnectionType As String, Optional ByVal SelectedSchemas As List(Of String) = Nothing, Optional ByVal StartsWith As String = "") As List(Of String)
        GetSchemaList = New List(Of String)
        Select Case ConnectionType
            ' SQL, Oracle, Db2, Informix and the Case Else types read the schema from column 1,
            ' while Spark, Snowflake and PostgreSQL read column 0.
            Case LogonWizard.ConnectionType.SQL
                For Each r1 As DataRow In D.Rows
                    If Not GetSchemaList.Contains(r1.Item(1)) Then
                        GetSchemaList.Add(r1.Item(1))
                    End If
                Next
                Exit Function
            Case LogonWizard.ConnectionType.Spark
                For Each r1 As DataRow In D.Rows
                    If Not GetSchemaList.Contains(r1.Item(0)) Then
                        GetSchemaList.Add(r1.Item(0))
                    End If
                Next
                Exit Function
            Case LogonWizard.ConnectionType.Oracle
                For Each r1 As DataRow In D.Rows
                    If Not GetSchemaList.Contains(r1.Item(1)) Then
                        GetSchemaList.Add(r1.Item(1))
                    End If
                Next
                Exit Function
            Case LogonWizard.ConnectionType.Db2
                For Each R1 As DataRow In D.Rows
                    If Not GetSchemaList.Contains(R1.Item(1)) Then GetSchemaList.Add(R1.Item(1))
                Next
                Exit Function
            Case LogonWizard.ConnectionType.Informix
                For Each R1 As DataRow In D.Rows
                    If Not GetSchemaList.Contains(R1.Item(1)) Then GetSchemaList.Add(R1.Item(1))
                Next
                Exit Function
            Case LogonWizard.ConnectionType.Snowflake
                For Each R1 As DataRow In D.Rows
                    If Not GetSchemaList.Contains(R1.Item(0)) Then GetSchemaList.Add(R1.Item(0))
                Next
                Exit Function
            ' This Case has an empty body, so for Teradata, DuckDB and MySql the Select ends here
            ' and the empty list is returned. This matches the handler hiding the schema picker
            ' for those types.
            Case LogonWizard.ConnectionType.Teradata, LogonWizard.ConnectionType.DuckDB, LogonWizard.ConnectionType.MySql
            Case LogonWizard.ConnectionType.IRIS
                For Each r1 As DataRow In D.Rows
                    If Not GetSchemaList.Contains(r1.Item(1)) Then
                        ' IRIS keeps only names already present in SelectedSchemas. That parameter
                        ' defaults to Nothing, so callers must pass a list for IRIS.
                        If SelectedSchemas.Contains(r1.Item(1)) Then
                            GetSchemaList.Add(r1.Item(1))
                        End If
                    End If
                Next
                Exit Function
            Case LogonWizard.ConnectionType.PostgreSQL
                For Each R1 As DataRow In D.Rows
                    If Not GetSchemaList.Contains(R1.Item(0)) Then
                        ' Despite the parameter name, this is a case-insensitive substring match:
                        ' StartsWith "pub" keeps both "public" and "my_pub". The empty default
                        ' matches every name, so nothing is filtered.
                        If R1.Item(0).ToString.ToUpper.Contains(StartsWith.ToUpper) Then GetSchemaList.Add(R1.Item(0))
                    End If
                Next
                Exit Function
            Case Else
                For Each R1 As DataRow In D.Rows
                    If Not GetSchemaList.Contains(R1.Item(1)) Then GetSchemaList.Add(R1.Item(1))
                Next
                Exit Function
        End Select
    End Function


    ''' <summary>
    ''' Rebuilds the picker items from SchemaList, then restores the checks from the CheckedSchemas
    ''' member, not from the list passed in.
    ''' </summary>
    Private Sub FillSchemasCombo(ByVal SchemaList As List(Of String))
        ' Clearing first keeps names from an earlier load from piling up alongside the new ones.
        CmbSchemas.Properties.Items.Clear()
        For l As Integer = 0 To SchemaList.Count - 1
            CmbSchemas.Properties.Items.Add(SchemaList(l))
        Next
        Dim val As String = ""
        ' The separator is set before SetEditValue so the joined string below is split on ";" into
        ' individual checked items.
        CmbSchemas.Properties.SeparatorChar = ";"c
        For l As Integer = 0 To CheckedSchemas.Count - 1
            ' A ";" follows every entry except the last, so CheckedSchemas {"A", "B"} becomes
            ' "A;B". An empty CheckedSchemas gives "", leaving nothing checked.
            If l = CheckedSchemas.Count - 1 Then
                val &= CheckedSchemas(l)
            Else
                val &= CheckedSchemas(l) & ";"
            End If
        Next

        ' The edit value determines which loaded items show as checked; only names that were added
        ' as items above can appear that way.
        CmbSchemas.SetEditValue(val)
    End Sub

End Class
End Namespace
