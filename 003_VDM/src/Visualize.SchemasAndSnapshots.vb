' Captures a field-level schema of each named dashboard data source, normalizes the field names
' that designer operations bind, and takes and restores whole-dashboard snapshots so that an edit
' can be rolled back. Schema capture starts at CaptureVisualizeDesignerDataSourceSchemas, which
' hands each object data source's live value to CaptureObjectDataSourceSchema and then adds its
' calculated fields. ResolveVisualizeDesignerDataSourceSchema and ResolveSchemaField look names up
' against that map without regard to case. A snapshot from CaptureVisualizeDesignerSnapshot holds
' the dashboard XML, selection, tab pages, object data source bindings and a revision string.
' RestoreVisualizeDesignerSnapshot reloads a snapshot into the same Dashboard instance and
' compares that revision to decide whether the rollback succeeded.
Option Compare Text

Imports DevExpress.Utils
Imports DevExpress.XtraBars.Ribbon
Imports DevExpress.DashboardCommon.ViewerData
Imports DevExpress.DashboardCommon
Imports DevExpress.DashboardCommon.Export
Imports DevExpress.DashboardExport
Imports DevExpress.DataAccess
Imports DevExpress.DataAccess.Excel
Imports DevExpress.DashboardWin
Imports DevExpress.DashboardWeb
Imports DevExpress.XtraCharts
Imports DevExpress.XtraPivotGrid
Imports DevExpress.XtraGrid.Views.Base
Imports DevExpress.XtraGrid.Views.Grid
Imports DevExpress.XtraGrid.Views.BandedGrid
Imports DevExpress.Web
Imports DevExpress.XtraEditors.Controls
Imports DevExpress.Charts.Model
Imports System.ComponentModel
Imports System.Collections.Generic
Imports System.Data
Imports System.Data.OleDb
Imports System.Data.DataTable
Imports System.Linq
Imports System.Text
Imports System.IO
Imports DevExpress.XtraReports.UI
Imports DevExpress.XtraCharts.Native
Imports System
Imports System.Net.Mail
Imports DevExpress.XtraEditors
Imports DevExpress.XtraRichEdit
Imports System.Drawing.Printing
Imports System.Runtime.InteropServices
Imports DevExpress.DashboardCommon.DataProcessing
Imports DevExpress.DashboardCommon.Native
Imports DevExpress.DataAccess.ObjectBinding
Imports DevExpress.XtraPrinting.Native.ExportOptionsPropertiesNames
Imports DevExpress.DashboardCommon.Printing
Imports System.Drawing.Imaging
Imports DevExpress.AIIntegration
Imports DevExpress.XtraReports.Serialization
Imports DevExpress.XtraGrid.Design
Imports DevExpress.XtraGrid.Views.Grid.ViewInfo
Imports DevExpress.XtraPivotGrid.Native
Imports DevExpress.XtraRichEdit.Commands
Imports Microsoft.Office.Interop
Imports DevExpress.DashboardCommon.Localization
Imports System.Net.Security
Imports System.Diagnostics.Eventing.Reader
Imports DevExpress.XtraGrid.Columns
Imports DevExpress.LookAndFeel
Imports DevExpress.Pdf.Native
Imports DevExpress.Data.PivotGrid

Partial Public Class Visualize
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm
    Implements IVisualizeDesignerPreviewHost, IVisualizeDesignerRequestPublicationHost, IVisualizeDesignerProgressHost, IVisualizeDesignerBridgitHost, IVisualizeDesignerCancellableHost

    ''' <summary>
    ''' Builds a map from trimmed data source name to schema, ignoring case. Unnamed sources are
    ''' skipped, and two names that differ only in case or surrounding spaces share one entry, with
    ''' the later source winning. Only object data sources get fields and a row count; other kinds
    ''' get a schema with just DataSource and Name set.
    ''' </summary>
    Private Function CaptureVisualizeDesignerDataSourceSchemas(ByVal dashboard As Dashboard) As Dictionary(Of String, VisualizeDesignerDataSourceSchema)
        Dim schemas As New Dictionary(Of String, VisualizeDesignerDataSourceSchema)(StringComparer.OrdinalIgnoreCase)
        ' A null dashboard yields an empty map rather than an exception, so a lookup through
        ' ResolveVisualizeDesignerDataSourceSchema reports the source as unavailable.
        If dashboard Is Nothing Then
            Return schemas
        End If

        For Each dataSource As IDashboardDataSource In dashboard.DataSources
            Dim sourceName As String = If(dataSource IsNot Nothing, If(dataSource.Name, ""), "").Trim()
            If String.IsNullOrWhiteSpace(sourceName) Then
                Continue For
            End If

            Dim schema As New VisualizeDesignerDataSourceSchema() With {
                .DataSource = dataSource,
                .Name = sourceName
            }
            Dim objectDataSource As DashboardObjectDataSource = TryCast(dataSource, DashboardObjectDataSource)
            If objectDataSource IsNot Nothing Then
                CaptureObjectDataSourceSchema(objectDataSource.DataSource, schema)
                ' Calculated fields are written after the underlying data's fields, so a
                ' calculated field whose name matches an existing key replaces that key's type.
                For Each calcField As DevExpress.DashboardCommon.CalculatedField In objectDataSource.CalculatedFields
                    If calcField Is Nothing OrElse String.IsNullOrWhiteSpace(calcField.Name) Then
                        Continue For
                    End If

                    schema.Fields(calcField.Name) = ResolveVisualizeDesignerCalculatedFieldType(calcField.DataType)
                Next
            End If

            schemas(sourceName) = schema
        Next

        Return schemas
    End Function
    ''' <summary>
    ''' Fills the schema according to the shape of the live object: DataTable, DataView, DataSet, or
    ''' otherwise the object's own properties. Each branch returns, so only the first matching shape
    ''' applies. RowCount is set only by the three data shapes.
    ''' </summary>
    Private Shared Sub CaptureObjectDataSourceSchema(ByVal value As Object, ByVal schema As VisualizeDesignerDataSourceSchema)
        If value Is Nothing OrElse schema Is Nothing Then
            Return
        End If

        Dim table As DataTable = TryCast(value, DataTable)
        If table IsNot Nothing Then
            schema.RowCount = table.Rows.Count
            For Each column As DataColumn In table.Columns
                schema.Fields(column.ColumnName) = column.DataType
            Next
            Return
        End If

        Dim view As DataView = TryCast(value, DataView)
        If view IsNot Nothing Then
            ' A view reports its own filtered row count but lists the columns of its underlying
            ' table, because a view has no columns of its own.
            schema.RowCount = view.Count
            For Each column As DataColumn In view.Table.Columns
                schema.Fields(column.ColumnName) = column.DataType
            Next
            Return
        End If

        Dim dataSetValue As DataSet = TryCast(value, DataSet)
        If dataSetValue IsNot Nothing Then
            ' Row count is the total across all tables, so tables of 3 and 5 rows give 8. Field
            ' keys take the form "Table.Column", so same-named columns in different tables stay
            ' separate.
            schema.RowCount = dataSetValue.Tables.Cast(Of DataTable)().Sum(Function(item) item.Rows.Count)
            For Each tableItem As DataTable In dataSetValue.Tables
                For Each column As DataColumn In tableItem.Columns
                    schema.Fields(tableItem.TableName & "." & column.ColumnName) = column.DataType
                Next
            Next
            Return
        End If

        ' Fallback that lists the properties of the object passed in, not of items it may contain,
        ' and leaves RowCount untouched.
        For Each descriptor As PropertyDescriptor In TypeDescriptor.GetProperties(value)
            If descriptor Is Nothing OrElse String.IsNullOrWhiteSpace(descriptor.Name) Then
                Continue For
            End If
            schema.Fields(descriptor.Name) = descriptor.PropertyType
        Next
    End Sub
    ''' <summary>
    ''' Maps the calculated field's type text, trimmed and lower-cased, to a CLR type. Every integer
    ''' spelling widens to Long, and null or unrecognized text becomes Object. For example, "Int32"
    ''' maps to Long and "Text" maps to Object.
    ''' </summary>
    Private Shared Function ResolveVisualizeDesignerCalculatedFieldType(ByVal dataType As Object) As Type
        Dim dataTypeText As String = If(dataType IsNot Nothing, dataType.ToString(), "")
        Select Case dataTypeText.Trim().ToLowerInvariant()
            Case "string"
                Return GetType(String)
            Case "integer", "int32", "int64"
                Return GetType(Long)
            Case "float", "double"
                Return GetType(Double)
            Case "decimal"
                Return GetType(Decimal)
            Case "datetime", "date"
                Return GetType(Date)
            Case "boolean", "bool"
                Return GetType(Boolean)
            Case Else
                Return GetType(Object)
        End Select
    End Function
    ''' <summary>
    ''' Recaptures every schema on each call, so the result reflects the dashboard as it is now. The
    ''' lookup trims the name and ignores case, and a missing source throws with the name exactly as
    ''' requested.
    ''' </summary>
    Private Function ResolveVisualizeDesignerDataSourceSchema(ByVal dashboard As Dashboard, ByVal sourceName As String) As VisualizeDesignerDataSourceSchema
        Dim schemas As Dictionary(Of String, VisualizeDesignerDataSourceSchema) = CaptureVisualizeDesignerDataSourceSchemas(dashboard)

        Dim schema As VisualizeDesignerDataSourceSchema = Nothing
        If Not schemas.TryGetValue((If(sourceName, "")).Trim(), schema) OrElse schema Is Nothing Then
            Throw New InvalidOperationException(String.Format("Data source `{0}` is unavailable.", sourceName))
        End If

        Return schema
    End Function
    ''' <summary>
    ''' Returns the schema's own spelling of a field when a key matches ignoring case, so " sales "
    ''' resolves to "Sales" if that key exists. Otherwise it returns the trimmed input. With no
    ''' schema it returns the input untrimmed, with null turned into an empty string.
    ''' </summary>
    Private Shared Function ResolveSchemaField(ByVal schema As VisualizeDesignerDataSourceSchema, ByVal field As String) As String
        If schema Is Nothing Then
            Return If(field, "")
        End If

        Dim normalizedField As String = (If(field, "")).Trim()
        For Each candidate As String In schema.Fields.Keys
            If String.Equals(candidate, normalizedField, StringComparison.OrdinalIgnoreCase) Then
                Return candidate
            End If
        Next

        Return normalizedField
    End Function
    Private Shared Function NormalizeFieldList(ByVal fields As IEnumerable(Of String)) As List(Of String)
        ' Trims each name, drops null or blank entries and removes case-insensitive duplicates,
        ' keeping the first spelling in its original order. A null list gives an empty list.
        Return (If(fields, Enumerable.Empty(Of String)())).Select(Function(field) (If(field, "")).Trim()).Where(Function(field) Not String.IsNullOrWhiteSpace(field)).Distinct(StringComparer.OrdinalIgnoreCase).ToList()
    End Function
    ''' <summary>
    ''' Collects every field an operation binds: first the list roles, then the single-field roles.
    ''' The final pass drops the null or blank single fields and removes duplicates across roles, so
    ''' a field used both as a dimension and as a tooltip appears once.
    ''' </summary>
    Private Shared Function EnumerateVisualizeDesignerBindingFields(ByVal operation As VisualizeDesignerOperation) As IEnumerable(Of String)
        If operation Is Nothing Then
            Return Enumerable.Empty(Of String)()
        End If

        Dim fields As New List(Of String)()
        fields.AddRange(NormalizeFieldList(operation.dimensionFields))
        fields.AddRange(NormalizeFieldList(operation.measureFields))
        fields.AddRange(NormalizeFieldList(operation.rowDimensionFields))
        fields.AddRange(NormalizeFieldList(operation.columnDimensionFields))
        fields.AddRange(NormalizeFieldList(operation.seriesDimensionFields))
        fields.AddRange(NormalizeFieldList(operation.tooltipDimensionFields))
        fields.AddRange(NormalizeFieldList(operation.tooltipMeasureFields))
        fields.AddRange(NormalizeFieldList(operation.targetMeasureFields))
        fields.AddRange(New String() {
            operation.latitudeField,
            operation.longitudeField,
            operation.attributeField,
            operation.imageField,
            operation.imageAltTextField,
            operation.xMeasureField,
            operation.yMeasureField,
            operation.weightMeasureField,
            operation.colorMeasureField
        })

        Return fields.Select(Function(field) (If(field, "")).Trim()).Where(Function(field) Not String.IsNullOrWhiteSpace(field)).Distinct(StringComparer.OrdinalIgnoreCase).ToList()
    End Function
    ''' <summary>
    ''' Same collection as EnumerateVisualizeDesignerBindingFields, restricted to measure roles, so
    ''' a field bound only as a dimension is left out.
    ''' </summary>
    Private Shared Function EnumerateVisualizeDesignerMeasureBindingFields(ByVal operation As VisualizeDesignerOperation) As IEnumerable(Of String)
        If operation Is Nothing Then
            Return Enumerable.Empty(Of String)()
        End If

        Dim fields As New List(Of String)()
        fields.AddRange(NormalizeFieldList(operation.measureFields))
        fields.AddRange(NormalizeFieldList(operation.tooltipMeasureFields))
        fields.AddRange(NormalizeFieldList(operation.targetMeasureFields))
        fields.AddRange(New String() {
            operation.xMeasureField,
            operation.yMeasureField,
            operation.weightMeasureField,
            operation.colorMeasureField
        })

        Return fields.Select(Function(field) (If(field, "")).Trim()).Where(Function(field) Not String.IsNullOrWhiteSpace(field)).Distinct(StringComparer.OrdinalIgnoreCase).ToList()
    End Function
    ''' <summary>
    ''' Parses the summary type name without regard to case. Null or unparseable text falls back to
    ''' Sum.
    ''' </summary>
    Private Shared Function ParseSummaryType(ByVal value As String) As DevExpress.DashboardCommon.SummaryType
        Dim parsedType As DevExpress.DashboardCommon.SummaryType
        If [Enum].TryParse(Of DevExpress.DashboardCommon.SummaryType)(If(value, "Sum"), True, parsedType) Then
            Return parsedType
        End If

        Return DevExpress.DashboardCommon.SummaryType.Sum
    End Function
    Private Shared Function IsNumericFieldType(ByVal fieldType As Type) As Boolean
        If fieldType Is Nothing Then
            Return False
        End If

        ' Unwraps Nullable, so Integer? counts as numeric just as Integer does.
        Dim normalizedType As Type = Nullable.GetUnderlyingType(fieldType)
        If normalizedType IsNot Nothing Then
            fieldType = normalizedType
        End If

        ' Only integer and floating or decimal type codes qualify; Boolean, Char, String and Date
        ' do not. An enum type reports its underlying integer type code, so enums count as numeric
        ' too.
        Select Case Type.GetTypeCode(fieldType)
            Case TypeCode.Byte, TypeCode.SByte, TypeCode.Int16, TypeCode.UInt16, TypeCode.Int32, TypeCode.UInt32, TypeCode.Int64, TypeCode.UInt64, TypeCode.Single, TypeCode.Double, TypeCode.Decimal
                Return True
            Case Else
                Return False
        End Select
    End Function
    ''' <summary>
    ''' Gives the short type name with any Nullable wrapper removed, so Integer? reports "Int32". A
    ''' null type gives "unknown".
    ''' </summary>
    Private Shared Function GetFriendlyFieldType(ByVal fieldType As Type) As String
        If fieldType Is Nothing Then
            Return "unknown"
        End If

        Dim normalizedType As Type = Nullable.GetUnderlyingType(fieldType)
        If normalizedType IsNot Nothing Then
            fieldType = normalizedType
        End If

        Return fieldType.Name
    End Function
    Private Shared Function GetFieldRoleHint(ByVal fieldType As Type) As String
        If fieldType Is Nothing Then
            Return "dimension candidate"
        End If

        Dim normalizedType As Type = Nullable.GetUnderlyingType(fieldType)
        If normalizedType IsNot Nothing Then
            fieldType = normalizedType
        End If

        ' Time types are tested before numeric ones; TimeSpan's type code is Object, so it reaches
        ' the time hint only through this check.
        If fieldType Is GetType(Date) OrElse fieldType Is GetType(DateTimeOffset) OrElse fieldType Is GetType(TimeSpan) Then
            Return "time dimension candidate"
        End If

        If IsNumericFieldType(fieldType) Then
            Return "measure or numeric dimension candidate"
        End If

        Return "dimension candidate"
    End Function
    ''' <summary>
    ''' Keeps only letters, digits and underscores, falls back to "dashboardItem" when nothing
    ''' remains, and prefixes "item" when the result starts with a digit. For example, "2024 Sales!"
    ''' becomes "2024Sales" and then "item2024Sales".
    ''' </summary>
    Private Shared Function NormalizeDashboardComponentName(ByVal value As String) As String
        Dim normalized As String = If(value, "").Trim()
        Dim sb As New StringBuilder()
        For Each ch As Char In normalized
            If Char.IsLetterOrDigit(ch) OrElse ch = "_"c Then
                sb.Append(ch)
            End If
        Next

        Dim result As String = sb.ToString()
        If String.IsNullOrWhiteSpace(result) Then
            result = "dashboardItem"
        End If
        If Char.IsDigit(result(0)) Then
            result = "item" & result
        End If

        Return result
    End Function
    ''' <summary>
    ''' Tries the normalized base name and then appends 2, 3 and so on until no object has that name
    ''' ignoring case, giving "Sales", "Sales2", "Sales3". excludedItem lets an item being renamed
    ''' keep its current name. Every attempt rescans all dashboard objects.
    ''' </summary>
    Private Shared Function CreateUniqueDashboardComponentName(ByVal dashboard As Dashboard, ByVal requestedName As String, Optional ByVal excludedItem As DashboardItem = Nothing) As String
        Dim baseName As String = NormalizeDashboardComponentName(requestedName)
        Dim candidate As String = baseName
        Dim suffix As Integer = 2
        While EnumerateVisualizeDesignerDashboardObjects(dashboard).Any(Function(item) item IsNot Nothing AndAlso Not Object.ReferenceEquals(item, excludedItem) AndAlso String.Equals(If(item.ComponentName, ""), candidate, StringComparison.OrdinalIgnoreCase))
            candidate = baseName & CStr(suffix)
            suffix += 1
        End While

        Return candidate
    End Function
    ''' <summary>
    ''' Uses the trimmed title if it has text, otherwise the trimmed item name, otherwise "Dashboard
    ''' Item". An item name made only of spaces yields an empty string.
    ''' </summary>
    Private Shared Function ResolveDashboardItemTitle(ByVal operation As VisualizeDesignerOperation) As String
        Dim title As String = If(operation?.title, "").Trim()
        If Not String.IsNullOrWhiteSpace(title) Then
            Return title
        End If

        Return If(operation?.itemName, "Dashboard Item").Trim()
    End Function
    Private Shared Function FindVisualizeDesignerDashboardItem(ByVal dashboard As Dashboard, ByVal itemName As String) As DashboardItem
        Dim sourceName As String = (If(itemName, "")).Trim()
        If dashboard Is Nothing OrElse String.IsNullOrWhiteSpace(sourceName) Then
            Return Nothing
        End If

        Dim normalizedSourceName As String = NormalizeDashboardComponentName(sourceName)
        ' Matches the component name either as given (trimmed) or in normalized form, both
        ' ignoring case, so "Sales Chart" also finds "SalesChart". The first match in enumeration
        ' order wins.
        Return EnumerateVisualizeDesignerDashboardObjects(dashboard).FirstOrDefault(Function(item) item IsNot Nothing AndAlso (String.Equals(If(item.ComponentName, ""), sourceName, StringComparison.OrdinalIgnoreCase) OrElse String.Equals(If(item.ComponentName, ""), normalizedSourceName, StringComparison.OrdinalIgnoreCase)))
    End Function
    ''' <summary>
    ''' The dashboard must not be null, since its XML is saved unconditionally. The runtime state is
    ''' saved only when this dashboard is the one the designer shows. The revision is derived from
    ''' the sanitized XML plus the object count, and RestoreVisualizeDesignerSnapshot later compares
    ''' against it.
    ''' </summary>
    Private Function CaptureVisualizeDesignerSnapshot(ByVal dashboard As Dashboard) As VisualizeDesignerDashboardSnapshot
        Dim snapshot As New VisualizeDesignerDashboardSnapshot() With {
            .DashboardReference = dashboard,
            .SelectedItemName = If(DashboardDesigner1?.SelectedDashboardItem?.ComponentName, "")
        }

        If Object.ReferenceEquals(DashboardDesigner1?.Dashboard, dashboard) Then
            snapshot.RuntimeState = DashboardDesigner1.GetDashboardState().SaveToXml()
        End If

        Using stream As New MemoryStream()
            dashboard.SaveToXml(stream)
            snapshot.Xml = stream.ToArray()
        End Using

        snapshot.Revision = DashboardStateRevision.FromDashboardXml(VisualizeDesignerBridgitGuidance.SanitizeDashboardXmlForModel(Encoding.UTF8.GetString(snapshot.Xml)), dashboard, EnumerateVisualizeDesignerDashboardObjects(dashboard).Count()).Revision

        For Each tabContainer In dashboard.Items.Cast(Of DashboardItem)().OfType(Of TabContainerDashboardItem)()
            ' Failures reading a tab container's selected page are swallowed, so one container
            ' cannot abort the whole snapshot.
            Try
                snapshot.SelectedTabPages(tabContainer.ComponentName) = If(DashboardDesigner1.GetSelectedTabPage(tabContainer.ComponentName), "")
            Catch
            End Try
        Next

        ' Re-parses the saved XML to pull out each object data source's serialized DataSource
        ' element. Matching is on the exact, case-sensitive Name attribute, and a source without a
        ' match stores an empty string.
        Dim rootElement As XDocument
        Using stream As New MemoryStream(snapshot.Xml, False)
            rootElement = XDocument.Load(stream, System.Xml.Linq.LoadOptions.None)
        End Using

        For Each dataSource As IDashboardDataSource In dashboard.DataSources
            Dim objectDataSource As DashboardObjectDataSource = TryCast(dataSource, DashboardObjectDataSource)
            If objectDataSource Is Nothing Then
                Continue For
            End If

            Dim dataSourceElement As XElement = rootElement.Descendants() _
                .FirstOrDefault(Function(element) String.Equals(element.Name.LocalName, "ObjectDataSource", StringComparison.Ordinal) _
                    AndAlso String.Equals(element.Attribute("Name")?.Value, objectDataSource.Name, StringComparison.Ordinal))
            Dim dataSourceXml As XElement = If(dataSourceElement Is Nothing, Nothing, dataSourceElement.Elements().FirstOrDefault(Function(element) String.Equals(element.Name.LocalName, "DataSource", StringComparison.Ordinal)))

            ' Each binding keeps both the live object and its serialized XML, and both are passed
            ' back in when the snapshot is loaded again.
            snapshot.DataSourceBindings.Add(New VisualizeDesignerDataSourceBinding() With {
                .Name = If(objectDataSource.Name, ""),
                .Value = objectDataSource.DataSource,
                .SerializedDataSourceXml = If(dataSourceXml?.ToString(System.Xml.Linq.SaveOptions.DisableFormatting), "")
            })
        Next

        Return snapshot
    End Function
    ''' <summary>
    ''' Builds a separate Dashboard from a snapshot without touching the designer. The XML is
    ''' normalized and prepared with the bindings before loading, and the live data objects are
    ''' reattached afterwards. An empty snapshot throws.
    ''' </summary>
    Private Function CreateDetachedVisualizeDesignerDashboard(ByVal snapshot As VisualizeDesignerDashboardSnapshot) As Dashboard
        If snapshot Is Nothing OrElse snapshot.Xml Is Nothing OrElse snapshot.Xml.Length = 0 Then
            Throw New InvalidOperationException("A non-empty dashboard snapshot is required.")
        End If

        Dim bytes As Byte() = PrepareVisualizeDesignerDashboardXmlForLoad(NormalizeVisualizeDesignerDashboardXml(Encoding.UTF8.GetString(snapshot.Xml)), snapshot.DataSourceBindings)
        Dim result As New Dashboard()
        Using stream As New MemoryStream(bytes, False)
            DeserializationSettings.InvokeTrusted(
                Sub()
                    result.LoadFromXml(stream)
                End Sub)
        End Using

        RestoreVisualizeDesignerDataSourceBindings(result, snapshot.DataSourceBindings)
        Return result
    End Function
    ''' <summary>
    ''' Reloads into the same instance, so references to it held elsewhere stay valid. When the
    ''' designer shows this dashboard, a blank placeholder is displayed during the load. The Finally
    ''' block puts the original back even if loading throws, so the designer is never left on the
    ''' placeholder.
    ''' </summary>
    Private Sub LoadVisualizeDesignerDashboardIntoExistingInstance(ByVal dashboard As Dashboard, ByVal loadBytes As Byte(), ByVal bindings As IEnumerable(Of VisualizeDesignerDataSourceBinding))
        If dashboard Is Nothing Then
            Throw New ArgumentNullException(NameOf(dashboard))
        End If

        Dim replaceDisplayedDashboard As Boolean = Object.ReferenceEquals(DashboardDesigner1.Dashboard, dashboard)
        Try
            If replaceDisplayedDashboard Then
                DashboardDesigner1.Dashboard = New Dashboard()
            End If

            Using stream As New MemoryStream(loadBytes, False)
                DeserializationSettings.InvokeTrusted(
                    Sub()
                        dashboard.LoadFromXml(stream)
                    End Sub)
            End Using

            RestoreVisualizeDesignerDataSourceBindings(dashboard, bindings)
        Finally
            If replaceDisplayedDashboard Then
                DashboardDesigner1.Dashboard = dashboard
            End If
        End Try

        DashboardDesigner1.Refresh()
        ' Processes pending window messages after the refresh, so the reloaded layout has been
        ' handled before the caller goes on to read designer state.
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Returns False without changing anything when any input is null or empty. Otherwise it
    ''' reloads, restores the selection and verifies three things: the designer shows this instance,
    ''' the snapshot came from this instance, and the revision matches ignoring case. A failed check
    ''' or any exception marks the host unhealthy with the reason and returns False.
    ''' </summary>
    Private Function RestoreVisualizeDesignerSnapshot(ByVal dashboard As Dashboard, ByVal snapshot As VisualizeDesignerDashboardSnapshot) As Boolean
        If dashboard Is Nothing OrElse snapshot Is Nothing OrElse snapshot.Xml Is Nothing OrElse snapshot.Xml.Length = 0 Then
            Return False
        End If

        Try
            Dim bytes As Byte() = PrepareVisualizeDesignerDashboardXmlForLoad(NormalizeVisualizeDesignerDashboardXml(Encoding.UTF8.GetString(snapshot.Xml)), snapshot.DataSourceBindings)
            LoadVisualizeDesignerDashboardIntoExistingInstance(dashboard, bytes, snapshot.DataSourceBindings)
            RestoreVisualizeDesignerSelection(snapshot)

            Dim restoredRevision As DashboardStateRevision = GetVisualizeDesignerStateRevision()
            Dim rollbackVerified As Boolean = Object.ReferenceEquals(DashboardDesigner1.Dashboard, dashboard) AndAlso Object.ReferenceEquals(snapshot.DashboardReference, dashboard) AndAlso String.Equals(restoredRevision.Revision, snapshot.Revision, StringComparison.OrdinalIgnoreCase)
            ' Test flag that forces the failed-verification path, even when the checks pass.
            If visualizeDesignerTestForceRollbackVerificationFailure Then
                rollbackVerified = False
            End If
            If Not rollbackVerified Then
                SetVisualizeDesignerHostUnhealthy($"rollback verification failed (expected revision {snapshot.Revision}, actual {restoredRevision.Revision})")
            End If
            Return rollbackVerified
        Catch ex As Exception
            SetVisualizeDesignerHostUnhealthy($"rollback threw {ex.GetType().Name}: {ex.Message}")
            Return False
        End Try
    End Function
End Class
