' Builds DataSet descriptions of a view's report tables, decrypts stored passwords, collects a
' report's connections, and supplies the pieces used to write and read a saved view file.
' WriteSavedDataSet gathers result tables through BuildSavedDataSet and AddSavedDataTable, then
' appends them as one XML line between marker lines. ReadSavedDataSet consumes that same block
' from a list of file lines, with the caller's index advanced by reference.
' ValidateNativeParameterSerialization checks parameter and filter text before saving. Option
' Compare Text makes the module's = and <> string tests case-insensitive, including the end-marker
' check when reading.
Option Compare Text

Imports System.CodeDom.Compiler
Imports System.ComponentModel
Imports System.IO
Imports System.IO.Stream
Imports System.Security.Cryptography
Imports System.Text
Imports System.Xml
Imports DevExpress.XtraEditors
Imports DevExpress.XtraGrid.Views.Base.ViewInfo
Imports DevExpress.XtraPivotGrid
Imports DevExpress.XtraEditors.ViewInfo
Imports DevExpress.XtraPivotGrid.PivotGridField
Imports DevExpress.XtraPivotGrid.PivotGridGroup
Imports DevExpress.Utils
Imports DevExpress.XtraPrinting
Imports DevExpress.XtraGrid.Views.Grid.ViewInfo

Partial Module CustomView
    Public ProcessingVoVSingleView As Boolean
    ''' <summary>
    ''' Replaced by a new DataSet on every PrepReportTables call, so it only reflects the most
    ''' recently prepared report.
    ''' </summary>
    Private VDMReportTablesDataset As New DataSet
    Private ReportsSaved As New List(Of String)

    ''' <summary>
    ''' Rebuilds the module-level DataSet with one DataTable per report table, named by its alias,
    ''' and one row per field. The columns are added without a type, so they are String columns and
    ''' each field value is stored as text. Two tables with the same alias would make Tables.Add
    ''' throw.
    ''' </summary>
    Private Sub PrepReportTables(ByVal Report As ViewInfo)
        VDMReportTablesDataset = New DataSet

        For A = 0 To Report.ReportTables.Count - 1
            Dim CurrentTable As DataTable
            CurrentTable = New DataTable(Report.ReportTables(A).TableAlias)

            CurrentTable.Columns.Add("Field")
            CurrentTable.Columns.Add("Datatype")
            CurrentTable.Columns.Add("IsIndex")
            CurrentTable.Columns.Add("IsKey")

            ' A table with no field list still gets an empty table with the four columns.
            If Report.ReportTables(A).Fields IsNot Nothing Then
                For B = 0 To Report.ReportTables(A).Fields.Count - 1
                    Dim NewRow As DataRow
                    NewRow = CurrentTable.NewRow
                    NewRow(0) = Report.ReportTables(A).Fields(B).FieldName
                    NewRow(1) = Report.ReportTables(A).Fields(B).DataTypeIndex
                    NewRow(2) = Report.ReportTables(A).Fields(B).IsIndex
                    NewRow(3) = Report.ReportTables(A).Fields(B).IsKey
                    CurrentTable.Rows.Add(NewRow)
                Next B
            End If

            VDMReportTablesDataset.Tables.Add(CurrentTable)
        Next A
    End Sub

    ''' <summary>
    ''' Same table-and-row layout as PrepReportTables, but it builds and returns a fresh DataSet and
    ''' leaves the module-level one untouched.
    ''' </summary>
    Private Function PrepViewReportTables(ByVal Report As ViewInfo) As DataSet
        Dim NewReportTablesDataset = New DataSet

        For A = 0 To Report.ReportTables.Count - 1
            Dim CurrentTable As DataTable
            CurrentTable = New DataTable(Report.ReportTables(A).TableAlias)

            CurrentTable.Columns.Add("Field")
            CurrentTable.Columns.Add("Datatype")
            CurrentTable.Columns.Add("IsIndex")
            CurrentTable.Columns.Add("IsKey")

            If Report.ReportTables(A).Fields IsNot Nothing Then
                For B = 0 To Report.ReportTables(A).Fields.Count - 1
                    Dim NewRow As DataRow
                    NewRow = CurrentTable.NewRow
                    NewRow(0) = Report.ReportTables(A).Fields(B).FieldName
                    NewRow(1) = Report.ReportTables(A).Fields(B).DataTypeIndex
                    NewRow(2) = Report.ReportTables(A).Fields(B).IsIndex
                    NewRow(3) = Report.ReportTables(A).Fields(B).IsKey
                    CurrentTable.Rows.Add(NewRow)
                Next B
            End If

            NewReportTablesDataset.Tables.Add(CurrentTable)
        Next A

        Return NewReportTablesDataset
    End Function

    ''' <summary>
    ''' Returns an empty string without calling DecryptData when the cipher text is empty, and under
    ''' VB string comparison Nothing also equals "". A CryptographicException is shown to the user
    ''' and also yields ""; any other exception propagates.
    ''' </summary>
    Public Function PasswordDecoding(ByVal CipherText As String, ByVal Password As String)
        Dim DESClass As New Simple3Des(Password)

        Dim ClearText As String

        If CipherText = "" Then
            ClearText = ""
            Return ClearText
        End If

        Try
            ClearText = DESClass.DecryptData(CipherText)
        Catch ex As Security.Cryptography.CryptographicException
            XtraMessageBox.Show("The data could not be decrypted with the password. " & ex.Message)
            ClearText = ""
            Return ClearText
        End Try

        Return ClearText

    End Function

    ''' <summary>
    ''' Returns the distinct, non-empty connection names in order of first appearance. A Nothing
    ''' connection fails the &lt;&gt; "" test and is skipped, while List.Contains compares
    ''' case-sensitively, so names differing only in case are both kept.
    ''' </summary>
    Private Function RetrieveReportConnections(ByVal Report As ViewInfo) As List(Of String)
        Dim ConnectionList As New List(Of String)

        For A = 0 To Report.ReportFields.Count - 1
            If ConnectionList.Contains(Report.ReportFields(A).Connection) = False AndAlso Report.ReportFields(A).Connection <> "" Then
                ConnectionList.Add(Report.ReportFields(A).Connection)
            End If
        Next A

        Return ConnectionList
    End Function

    ''' <summary>
    ''' Passes the finished report lines and each sub-report's lines through
    ''' GetReportLinesAsXmlIfNeeded, writing the result back. Null or empty line lists and null
    ''' sub-reports are left as they are.
    ''' </summary>
    Private Sub NormalizeFinishedReportSerialization(ByVal Report As ViewInfo)
        If Report Is Nothing Then Exit Sub

        If Report.FinishedReport IsNot Nothing AndAlso Report.FinishedReport.Count > 0 Then
            Report.FinishedReport = ReportLayoutLoader.GetReportLinesAsXmlIfNeeded(Report.FinishedReport)
        End If

        If Report.SubReports IsNot Nothing Then
            For Each SubReport In Report.SubReports
                If SubReport Is Nothing OrElse SubReport.Report Is Nothing OrElse SubReport.Report.Count = 0 Then Continue For

                SubReport.Report = ReportLayoutLoader.GetReportLinesAsXmlIfNeeded(SubReport.Report)
            Next SubReport
        End If
    End Sub

    ''' <summary>
    ''' Saves the layout to memory, decodes it as UTF-8 and drops anything before the first "&lt;".
    ''' For example, a decoded BOM at index 0 puts "&lt;" at index 1, so the text is cut from 1. The
    ''' final trim also removes a BOM character, nulls and whitespace at the start.
    ''' </summary>
    Private Function SerializeReportLayoutXml(ByVal report As DevExpress.XtraReports.UI.XtraReport) As String
        Using stream As New MemoryStream()
            report.SaveLayoutToXml(stream)

            Dim layoutXml As String = Encoding.UTF8.GetString(stream.ToArray())
            Dim xmlStart As Integer = layoutXml.IndexOf("<"c)
            If xmlStart > 0 Then
                layoutXml = layoutXml.Substring(xmlStart)
            End If

            Return layoutXml.TrimStart(ChrW(&HFEFF), ChrW(0), " "c, ControlChars.Tab, ControlChars.Cr, ControlChars.Lf)
        End Using
    End Function

    ''' <summary>
    ''' Prefers DisplayName only when it is set and Name is blank or starts with "Report" in any
    ''' case. For example, Name "Report1" with DisplayName "Sales" gives "Sales", while Name
    ''' "SalesRpt" with the same DisplayName gives "SalesRpt". A null report gives "".
    ''' </summary>
    Private Function GetFinishedReportSubReportName(ByVal report As DevExpress.XtraReports.UI.XtraReport) As String
        If report Is Nothing Then Return ""

        If Not String.IsNullOrWhiteSpace(report.DisplayName) AndAlso
                (String.IsNullOrWhiteSpace(report.Name) OrElse
                 report.Name.StartsWith("Report", StringComparison.OrdinalIgnoreCase)) Then
            Return report.DisplayName
        End If

        Return report.Name
    End Function

    Private Sub AppendTextWithoutBom(ByVal fileName As String, ByVal text As String)
        ' UTF8Encoding(False) emits no byte-order mark, so appended text carries none into the
        ' middle of the file.
        Using writer As New StreamWriter(fileName, True, New UTF8Encoding(False))
            writer.Write(text)
        End Using
    End Sub

    ''' <summary>
    ''' Adds a copy, so the source table keeps its own DataSet membership. The name is taken from
    ''' tableName, then from the table's own name, then "Results". A clash appends _1, _2 and so on:
    ''' if "Details" and "Details_1" exist, the copy becomes "Details_2".
    ''' </summary>
    Private Sub AddSavedDataTable(ByVal dataSet As DataSet, ByVal table As DataTable, ByVal tableName As String)
        If dataSet Is Nothing OrElse table Is Nothing Then Exit Sub

        Dim tableCopy As DataTable = table.Copy()
        Dim baseName As String = If(String.IsNullOrWhiteSpace(tableName), tableCopy.TableName, tableName)
        If String.IsNullOrWhiteSpace(baseName) Then baseName = "Results"
        Dim candidateName As String = baseName
        Dim suffix As Integer = 1

        While dataSet.Tables.Contains(candidateName)
            candidateName = baseName & "_" & suffix
            suffix += 1
        End While

        tableCopy.TableName = candidateName
        ' Clearing Namespace and Prefix makes the copy's elements use plain names in the written
        ' XML.
        tableCopy.Namespace = ""
        tableCopy.Prefix = ""
        dataSet.Tables.Add(tableCopy)
    End Sub

    Private Sub AddSavedDataSetTables(ByVal target As DataSet, ByVal source As DataSet)
        If target Is Nothing OrElse source Is Nothing Then Exit Sub

        For Each table As DataTable In source.Tables
            AddSavedDataTable(target, table, table.TableName)
        Next table
    End Sub

    ''' <summary>
    ''' For a VoV run, flagged on the report or on RunInfo, collects Details, Summary and every
    ''' dsVoV table. Otherwise, for a multi-query run, it collects the MultiQueryDS tables. In any
    ''' other case it returns an empty DataSet named VDMSavedData. Null sources are skipped by
    ''' AddSavedDataTable.
    ''' </summary>
    Private Function BuildSavedDataSet(ByVal Report As ViewInfo) As DataSet
        Dim savedData As New DataSet("VDMSavedData")

        If Report IsNot Nothing AndAlso (Report.IsVoV OrElse (GlobalVars.RunInfo IsNot Nothing AndAlso GlobalVars.RunInfo.IsVoV)) Then
            AddSavedDataTable(savedData, GlobalVars.AppConnections.BindingTableFiltered, "Details")
            AddSavedDataTable(savedData, GlobalVars.dtSummaryFiltered, "Summary")
            AddSavedDataSetTables(savedData, GlobalVars.dsVoV)
        ElseIf GlobalVars.RunInfo IsNot Nothing AndAlso GlobalVars.RunInfo.MultiQuery Then
            AddSavedDataSetTables(savedData, GlobalVars.RunInfo.MultiQueryDS)
        End If

        Return savedData
    End Function

    Private Function SavedDataSetHasTables(ByVal savedData As DataSet) As Boolean
        Return savedData IsNot Nothing AndAlso savedData.Tables.Count > 0
    End Function

    ''' <summary>
    ''' Appends nothing when there are no tables, so the file then has no saved-data block.
    ''' Otherwise the block is the start marker, one XML line and the end marker, matching the
    ''' line-by-line scan in ReadSavedDataSet.
    ''' </summary>
    Private Sub WriteSavedDataSet(ByVal fileName As String, ByVal Report As ViewInfo)
        Dim savedData As DataSet = BuildSavedDataSet(Report)

        If SavedDataSetHasTables(savedData) Then
            Using writer As New StreamWriter(fileName, True)
                writer.Write("!!StartSavedDataSet!!" & vbCrLf)
            End Using

            ' No indentation, no declaration and entitized newlines keep the XML, with its inline
            ' schema, free of line breaks from formatting or from values.
            Dim settings As New System.Xml.XmlWriterSettings()
            settings.Indent = False
            settings.OmitXmlDeclaration = True
            settings.NewLineHandling = System.Xml.NewLineHandling.Entitize

            Dim serialized As New StringBuilder()
            Using dataSetWriter As XmlWriter = XmlWriter.Create(serialized, settings)
                savedData.WriteXml(dataSetWriter, XmlWriteMode.WriteSchema)
            End Using

            ' Any line feed still present is replaced by its character reference, so the whole XML
            ' stays on a single line of the file.
            AppendTextWithoutBom(fileName, serialized.ToString().Replace(vbLf, "&#xA;"))

            Using writer As New StreamWriter(fileName, True)
                ' The leading CRLF puts the end marker on its own line, because the reader
                ' compares whole lines against it.
                writer.Write(vbCrLf & "!!EndSavedDataSet!!" & vbCrLf)
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Expects j at the start-marker line and moves past it, then gathers lines up to the end
    ''' marker. On return, j points at the end-marker line. A missing end marker throws
    ''' InvalidDataException, and an empty block returns an empty DataSet.
    ''' </summary>
    Private Function ReadSavedDataSet(ByVal CVArrayList As ArrayList, ByRef j As Integer) As DataSet
        Dim CDataSet As New DataSet("VDMSavedData")

        Dim enc = New System.Text.UTF8Encoding
        j += 1

        Dim xmlBuilder As New StringBuilder()
        While j < CVArrayList.Count AndAlso CVArrayList(j).ToString() <> "!!EndSavedDataSet!!"
            xmlBuilder.AppendLine(CVArrayList(j).ToString())
            j += 1
        End While

        If j >= CVArrayList.Count Then
            Throw New InvalidDataException("The saved dataset is missing its end marker.")
        End If

        If xmlBuilder.Length = 0 Then Return CDataSet

        Dim xmlBytes As Byte() = enc.GetBytes(xmlBuilder.ToString())

        ' First reads with the default mode, which uses the written inline schema. If that fails
        ' for any reason, it restarts with a fresh DataSet and infers the columns from the data
        ' instead. A failure in the second read propagates.
        Try
            Using xmlStream As New MemoryStream(xmlBytes)
                CDataSet.ReadXml(xmlStream)
            End Using
        Catch ex As Exception
            CDataSet = New DataSet("VDMSavedData")
            Using xmlStream As New MemoryStream(xmlBytes)
                CDataSet.ReadXml(xmlStream, XmlReadMode.InferSchema)
            End Using
        End Try

        Return CDataSet
    End Function

    ''' <summary>
    ''' Throws ArgumentException on the first null report, null collection, null parameter, null
    ''' value list, null static option or null filter. Text checks on settings, options and filter
    ''' statements are left to NativeViewParameterRecords, whose exceptions propagate.
    ''' </summary>
    Private Sub ValidateNativeParameterSerialization(ByVal Report As ViewInfo)
        If Report Is Nothing Then
            Throw New ArgumentException("A native view is required before saving.")
        End If

        If Report.Parameters Is Nothing OrElse Report.VariableFilters Is Nothing Then
            Throw New ArgumentException("The native parameter/filter collections are incomplete; the saved file was not opened.")
        End If

        For Each sourceParameter In If(Report.Parameters, New List(Of ViewParameter))
            If sourceParameter Is Nothing OrElse sourceParameter.ValueList Is Nothing Then
                Throw New ArgumentException("A native parameter definition is incomplete; the saved file was not opened.")
            End If

            For Each propertyName In NativeViewParameterRecords.SerializedTextPropertyNames
                ' Each name in SerializedTextPropertyNames is looked up by reflection as a
                ' ViewParameter property, so the list's entries must match ViewParameter property
                ' names.
                Dim value As String = CStr(GetType(ViewParameter).GetProperty(propertyName).GetValue(sourceParameter))
                NativeViewParameterRecords.ValidateSettingText(propertyName, value)
            Next propertyName

            For Each staticOption In sourceParameter.ValueList
                If staticOption Is Nothing Then
                    Throw New ArgumentException("A native static option is incomplete; the saved file was not opened.")
                End If

                NativeViewParameterRecords.ValidateListOption(staticOption.Value, staticOption.Description)
            Next staticOption
        Next sourceParameter

        For Each sourceFilter In If(Report.VariableFilters, New List(Of VDMVariableFilter))
            If sourceFilter Is Nothing Then
                Throw New ArgumentException("A native variable filter is incomplete; the saved file was not opened.")
            End If

            NativeViewParameterRecords.ValidateVariableFilter(sourceFilter.Name, sourceFilter.Statement)
        Next sourceFilter
    End Sub

End Module
