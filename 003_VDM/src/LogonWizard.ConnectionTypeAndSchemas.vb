' Supports the connection steps of the logon wizard form: it builds a server address string,
' adapts the connection-type page's controls to the chosen platform, extracts distinct schema
' names from a metadata table, and loads them into the schema checked combo box. The platform name
' selects the behaviour in all three places, so the same strings (for example "SQL Client",
' "Snowflake", "InterSystems IRIS") must stay in step across the handler and GetSchemas. Option
' Compare Text makes the = and Select Case string comparisons below case-insensitive, though
' List.Contains still uses ordinary case-sensitive string equality.
Option Compare Text

Imports System.Data.OleDb
Imports System.Net.Mail
Imports DevExpress.XtraEditors
Imports DevExpress.XtraEditors.Repository
Imports DevExpress.XtraWizard
Imports Microsoft.Win32

Partial Public Class LogonWizard
    Inherits DevExpress.XtraEditors.XtraForm

    ''' <summary>
    ''' Joins server, instance and port, and picks the port separator by IsSql. For example, "db01",
    ''' "inst", "1433" with IsSql True gives "db01\inst, 1433", while "db01", "", "1972" with IsSql
    ''' False gives "db01:1972". The four branches cover every empty/non-empty pairing, so one of
    ''' them always assigns the result; a Nothing argument compares equal to "" under VB rules.
    ''' </summary>
    Private Function SetServerName(Server As String, Instance As String, Port As String, IsSql As Boolean)
        Dim ServerName As String = ""
        Dim Sep As String = ":"
        If IsSql = True Then
            Sep = ", "
        End If

        If Instance = "" And Port = "" Then
            ServerName = Server
        ElseIf Instance <> "" And Port <> "" Then
            ServerName = Server & "\" & Instance & Sep & Port
        ElseIf Instance <> "" And Port = "" Then
            ServerName = Server & "\" & Instance
        ElseIf Instance = "" And Port <> "" Then
            ServerName = Server & Sep & Port
        End If

        Return ServerName
    End Function

    ''' <summary>
    ''' Reacts only while the connection-type page is showing, so changes made elsewhere in the
    ''' wizard leave these controls alone.
    ''' </summary>
    Private Sub CmbConnectionType_SelectedValueChanged(sender As Object, e As EventArgs) Handles cmbConnectionType.SelectedValueChanged
        Try
            If WizardControl1.SelectedPage Is ConnectionTypePage Then
                ' Resets the shared controls to their default visibility first, so a branch below
                ' only has to hide or show what differs for its platform.
                CmbSchemas.Visible = True
                LblSelectedSchemas.Visible = True
                ChkSQLEncryptConnection.Visible = False
                ChkTrustServerCertificate.Visible = False
                LabelControl6.Visible = True
                LabelControl5.Visible = True
                txtPortSQLOracleCache.Visible = True
                ' Next stays disabled until some platform text is chosen.
                If cmbConnectionType.Text <> "" Then
                    WizardControl1.SelectedPage.AllowNext = True
                Else
                    WizardControl1.SelectedPage.AllowNext = False
                End If

                If cmbConnectionType.Text = "InterSystems Caché" Then
                    chkPrefix.Enabled = True
                    ' Caché and IRIS get 1972 pre-filled as their default port; the other branches
                    ' here either clear the port or leave it as it was.
                    txtPortSQLOracleCache.Text = "1972"
                    chkPrefix.Checked = True
                    BtnResolveHostIP.Visible = False
                    LabelControl6.Text = ":"
                ElseIf cmbConnectionType.Text = "InterSystems IRIS" Then
                    chkPrefix.Enabled = True
                    txtPortSQLOracleCache.Text = "1972"
                    chkPrefix.Checked = True
                    LabelControl6.Text = ":"
                ElseIf cmbConnectionType.Text = "MySQL" Then
                    chkPrefix.Checked = False
                    chkPrefix.Enabled = True
                    txtPortSQLOracleCache.Text = ""
                    BtnResolveHostIP.Visible = False
                    LabelControl6.Text = ":"
                ElseIf cmbConnectionType.Text = "Standard ODBC" Or cmbConnectionType.Text = "MS Access" Or cmbConnectionType.Text = "Snowflake" Then
                    chkPrefix.Enabled = True
                    chkPrefix.Checked = True
                    txtPortSQLOracleCache.Text = ""
                    BtnResolveHostIP.Visible = False
                    LabelControl6.Text = ":"

                    If cmbConnectionType.Text = "SQL Client" Then
                        LabelControl6.Text = ","
                        ChkSQLEncryptConnection.Visible = True
                        ChkTrustServerCertificate.Visible = True
                    End If
                ElseIf cmbConnectionType.Text = "SQL Client" Then
                    ' SQL Client hides the separate port box and its labels and instead shows the
                    ' encryption and certificate-trust options.
                    chkPrefix.Enabled = True
                    chkPrefix.Checked = True
                    txtPortSQLOracleCache.Text = ""
                    txtPortSQLOracleCache.Visible = False
                    BtnResolveHostIP.Visible = False
                    LabelControl6.Text = ":"
                    LabelControl6.Visible = False
                    LabelControl5.Visible = False
                    If cmbConnectionType.Text = "SQL Client" Then
                        LabelControl6.Text = ","
                        ChkSQLEncryptConnection.Visible = True
                        ChkTrustServerCertificate.Visible = True
                    End If

                ElseIf cmbConnectionType.Text = "Oracle" Then
                    chkPrefix.Enabled = True
                    chkPrefix.Checked = True
                ElseIf cmbConnectionType.Text = "Select Platform" Then
                    chkPrefix.Checked = False
                    chkPrefix.Enabled = False
                    txtPortSQLOracleCache.Text = ""
                    BtnResolveHostIP.Visible = False
                    LabelControl6.Text = ":"
                ElseIf cmbConnectionType.Text = "InterSystems DeepSee" Then
                    ' DeepSee, Datasent, IRIS BI and QuaneVo hide the schema picker, which matches
                    ' GetSchemas returning no schemas for DeepSee, IRIS BI and QuaneVo.
                    chkPrefix.Checked = False
                    chkPrefix.Enabled = False
                    CmbSchemas.Visible = False
                    LblSelectedSchemas.Visible = False
                    BtnResolveHostIP.Visible = False
                    LabelControl6.Text = ":"
                ElseIf cmbConnectionType.Text = "Datasent" Then
                    chkPrefix.Checked = False
                    chkPrefix.Enabled = False
                    CmbSchemas.Visible = False
                    LblSelectedSchemas.Visible = False
                    BtnResolveHostIP.Visible = False
                    LabelControl6.Text = ":"
                ElseIf cmbConnectionType.Text = "InterSystems IRIS BI" Then
                    chkPrefix.Checked = False
                    chkPrefix.Enabled = False
                    CmbSchemas.Visible = False
                    LblSelectedSchemas.Visible = False
                    BtnResolveHostIP.Visible = False
                    LabelControl6.Text = ":"
                ElseIf cmbConnectionType.Text = "QuaneVo" Then
                    chkPrefix.Checked = False
                    chkPrefix.Enabled = True
                    CmbSchemas.Visible = False
                    LblSelectedSchemas.Visible = False
                    BtnResolveHostIP.Visible = False
                    LabelControl6.Text = ":"
                ElseIf cmbConnectionType.Text = "Rocket U2" Then
                    chkPrefix.Enabled = True
                    chkPrefix.Checked = True
                    txtPortSQLOracleCache.Text = ""
                    BtnResolveHostIP.Visible = False
                    LabelControl6.Text = ":"
                Else
                    ' Any platform not named above keeps the prefix option enabled but unchecked,
                    ' and clears the port.
                    chkPrefix.Checked = False
                    chkPrefix.Enabled = True
                    txtPortSQLOracleCache.Text = ""
                    BtnResolveHostIP.Visible = False
                    LabelControl6.Text = ":"
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Collects distinct schema names from a metadata table, keeping them in first-seen order.
    ''' Which column holds the name depends on the platform: column 1 for SQL Client, the
    ''' InterSystems SQL platforms and the fallback case, and column 0 for Oracle, RevQ SaaS and
    ''' InterProse ACE. Each cell is converted to String when it is added.
    ''' </summary>
    Private Function GetSchemas(Table As DataTable, Type As String, Optional AvailableSchemas As List(Of String) = Nothing, Optional DSN As String = "") As List(Of String)
        Dim AvailableSchemasList As List(Of String) = New List(Of String)
        Select Case Type
            Case "SQL Client"
                ' Contains before Add removes duplicates, so a schema with many tables appears
                ' once. For example, rows (x, "dbo"), (x, "dbo"), (x, "sales") give {"dbo",
                ' "sales"}.
                For Each dr As DataRow In Table.Rows
                    If AvailableSchemasList.Contains(dr(1)) = False Then
                        AvailableSchemasList.Add(dr(1))
                    End If
                Next
            Case "Oracle"
                For Each dr As DataRow In Table.Rows
                    If AvailableSchemasList.Contains(dr(0)) = False Then
                        AvailableSchemasList.Add(dr(0))
                    End If
                Next
            Case "InterSystems Caché"
                For Each dr As DataRow In Table.Rows
                    If AvailableSchemasList.Contains(dr(1)) = False Then
                        AvailableSchemasList.Add(dr(1))
                    End If
                Next
            Case "InterSystems IRIS"
                For Each dr As DataRow In Table.Rows
                    If AvailableSchemasList.Contains(dr(1)) = False Then
                        AvailableSchemasList.Add(dr(1))
                    End If
                Next
            Case "InterSystems IRIS for Health"
                For Each dr As DataRow In Table.Rows
                    If AvailableSchemasList.Contains(dr(1)) = False Then
                        AvailableSchemasList.Add(dr(1))
                    End If
                Next
            Case "RevQ SaaS"
                For Each dr As DataRow In Table.Rows
                    If AvailableSchemasList.Contains(dr(0)) = False Then
                        AvailableSchemasList.Add(dr(0))
                    End If
                Next
            ' These cube-style platforms have no schemas, so an empty list is returned.
            Case "InterSystems DeepSee", "InterSystems IRIS BI", "QuaneVo"
            Case "Snowflake"
                For Each dr As DataRow In Table.Rows
                    ' For Snowflake, a name is kept only if it also appears in the caller's
                    ' AvailableSchemas, so the result is the intersection of the two lists in
                    ' table order.
                    If AvailableSchemasList.Contains(dr(1)) = False AndAlso AvailableSchemas.Contains(dr(1)) Then
                        AvailableSchemasList.Add(dr(1))
                    End If
                Next
            Case "InterProse ACE"
                For Each dr As DataRow In Table.Rows
                    ' For InterProse ACE, a row is kept only when its first column contains the
                    ' DSN text, compared in upper case so that case does not matter.
                    If AvailableSchemasList.Contains(dr(0)) = False AndAlso dr(0).ToString.ToUpper.Contains(DSN.ToUpper) Then
                        AvailableSchemasList.Add(dr(0))
                    End If
                Next
            Case Else
                For Each dr As DataRow In Table.Rows
                    If AvailableSchemasList.Contains(dr(1)) = False Then
                        AvailableSchemasList.Add(dr(1))
                    End If
                Next
        End Select

        Return AvailableSchemasList
    End Function

    ''' <summary>
    ''' Replaces the combo's items with Schemas and then re-checks the names in the CheckedSchemas
    ''' field. It does this by passing them to SetEditValue as one string joined with the same ";"
    ''' set as the separator character.
    ''' </summary>
    Private Sub SetSchemas(Schemas As List(Of String))
        CmbSchemas.Properties.Items.Clear()
        For Ind As Integer = 0 To Schemas.Count - 1
            CmbSchemas.Properties.Items.Add(Schemas(Ind))
        Next
        Dim Schema As String = ""
        ' The separator must match the join character used below, or the edit value would not
        ' split back into the individual item names.
        CmbSchemas.Properties.SeparatorChar = ";"c
        ' Builds a string without a trailing separator. For example, {"dbo", "sales"} becomes
        ' "dbo;sales", and an empty CheckedSchemas leaves the string empty.
        For C As Integer = 0 To CheckedSchemas.Count - 1
            If C = CheckedSchemas.Count - 1 Then
                Schema = Schema & CheckedSchemas(C)
            Else
                Schema = Schema & CheckedSchemas(C) & ";"
            End If
        Next

        CmbSchemas.SetEditValue(Schema)
    End Sub


End Class
