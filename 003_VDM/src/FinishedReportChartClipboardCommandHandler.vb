' Takes over the report designer's Copy, Cut and Paste commands when only charts are selected or a
' chart payload is on hand. Copy and Cut store the whole report layout XML, plus each selected
' chart's name and data source key, as JSON in shared fields. They then let the designer run its
' own command and record the clipboard sequence number afterwards. Paste accepts the payload only
' while that number is unchanged. It loads the XML into a temporary report and moves the named
' charts into the live designer under fresh names and offset positions, all in one designer
' transaction.
Imports DevExpress.XtraCharts
Imports DevExpress.XtraReports.UI
Imports DevExpress.XtraReports.UserDesigner
Imports System.ComponentModel
Imports System.ComponentModel.Design
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Text.Json
Imports DevExpress.Utils

Friend NotInheritable Class FinishedReportChartClipboardCommandHandler
    Implements ICommandHandler

    ' Workaround for XtraChart library defect.
    ' Link to ticket
    ' https://supportcenter.devexpress.com/ticket/details/S1251570/xrchart-ignores-layout-after-deserialization

    Private Const ReportDataSourceKey As String = "$report"
    Private Const NullDataSourceKey As String = "$null"
    Private Const ComponentDataSourcePrefix As String = "$component:"

    ''' <summary>
    ''' Shared with the payload JSON across every handler instance. A value of 0 means nothing has
    ''' been copied, and HasChartClipboardPayload never treats 0 as a match.
    ''' </summary>
    Private Shared chartClipboardSequenceNumber As UInteger

    Private ReadOnly panel As XRDesignPanel

    ''' <summary>
    ''' Win32 counter that changes whenever the clipboard contents change, so a stored value shows
    ''' whether anything else was copied since.
    ''' </summary>
    <DllImport("user32.dll", EntryPoint:="GetClipboardSequenceNumber")>
    Private Shared Function GetClipboardSequenceNumber() As UInteger
    End Function
    Private Shared currentChartClipboardPayloadJson As String = String.Empty

    Public Sub New(ByVal designPanel As XRDesignPanel)
        Me.panel = designPanel
        ' Wraps the designer's component serialization service before any command is handled.
        ' Install does nothing if the wrapper is already in place.
        FinishedReportChartSerializationService.Install(Me.panel)
    End Sub

    Public Function CanHandleCommand(ByVal command As ReportCommand, ByRef useNextHandler As Boolean) As Boolean _
        Implements ICommandHandler.CanHandleCommand

        Dim handled As Boolean = False

        Select Case command
            Case ReportCommand.Copy, ReportCommand.Cut
                handled = HasOnlyChartsSelected()
            Case ReportCommand.Paste
                handled = HasChartClipboardPayload()
        End Select

        ' A false result sets useNextHandler so that the designer's other handlers take the
        ' command, for example Copy with a label among the selected charts.
        useNextHandler = Not handled
        Return handled
    End Function

    Public Sub HandleCommand(ByVal command As ReportCommand, ByVal args() As Object) Implements ICommandHandler.HandleCommand

        Select Case command
            Case ReportCommand.Copy, ReportCommand.Cut
                CopyOrCutSelectedCharts(command)
            Case ReportCommand.Paste
                PasteCharts()
        End Select
    End Sub

    Private Function HasOnlyChartsSelected() As Boolean
        Dim components = panel.GetSelectedComponents()

        ' An empty selection counts as no charts, so Copy of nothing falls through.
        If components Is Nothing OrElse components.Length = 0 Then
            Return False
        End If

        For Each component In components

            If TypeOf component IsNot XRChart Then
                Return False
            End If
        Next

        Return True
    End Function

    Private Shared Function HasChartClipboardPayload() As Boolean
        ' Paste needs a stored payload and a clipboard unchanged since that copy. Any later copy
        ' bumps the counter and hands Paste back to the designer.
        Return Not String.IsNullOrWhiteSpace(currentChartClipboardPayloadJson) AndAlso
            chartClipboardSequenceNumber <> 0UI AndAlso GetClipboardSequenceNumber() = chartClipboardSequenceNumber
    End Function

    Private Sub CopyOrCutSelectedCharts(ByVal command As ReportCommand)
        Dim selectedComponents = panel.GetSelectedComponents()
        Dim payload As New ChartClipboardPayload()

        Using stream As New System.IO.MemoryStream()
            ' The layout is saved before the command runs, so a Cut still finds its charts in this
            ' XML.
            panel.Report.SaveLayoutToXml(stream)
            payload.ReportXml = Encoding.UTF8.GetString(stream.ToArray())
        End Using

        ' The As XRChart cast relies on CanHandleCommand having checked that every selected
        ' component is a chart.
        For Each component As XRChart In selectedComponents

            payload.Charts.Add(New ChartClipboardItem() With {
                .Name = component.Name,
                .DataSourceKey = GetDataSourceKey(component, panel.Report)
            })
        Next

        Dim json As String = JsonSerializer.Serialize(payload)

        ' Removing this handler while the command runs again makes the designer do its own copy or
        ' cut instead of calling back here. Finally puts the handler back even if that throws.
        panel.RemoveCommandHandler(Me)

        Try
            panel.ExecCommand(command)
        Finally
            panel.AddCommandHandler(Me)
        End Try

        ' This is read after the designer's copy has written to the clipboard, so the stored
        ' number matches the new contents.
        currentChartClipboardPayloadJson = json
        chartClipboardSequenceNumber = GetClipboardSequenceNumber()
    End Sub

    Private Sub PasteCharts()
        ' Checked again because the clipboard can change between CanHandleCommand and this call.
        If Not HasChartClipboardPayload() Then
            Return
        End If

        Dim payload = JsonSerializer.Deserialize(Of ChartClipboardPayload)(currentChartClipboardPayloadJson)

        If payload Is Nothing OrElse String.IsNullOrWhiteSpace(payload.ReportXml) OrElse payload.Charts.Count = 0 Then
            Return
        End If

        ' The temporary report only supplies chart instances. Each pasted chart is taken out of it
        ' before it is disposed at the end of this block.
        Using tempReport As New XtraReport()
        DeserializationSettings.InvokeTrusted(
                Sub()
                    Using stream As New MemoryStream(Encoding.UTF8.GetBytes(payload.ReportXml))
                        tempReport.LoadLayoutFromXml(stream, False)
                    End Using
                End Sub)

        Dim designerHost = TryCast(panel.GetService(GetType(IDesignerHost)), IDesignerHost)

        If designerHost Is Nothing Then
            Return
        End If

        Dim pastedCharts As New List(Of XRChart)()

        ' One transaction makes the whole paste a single undo step. Any exception cancels it and
        ' is rethrown.
        Using transaction As DesignerTransaction = designerHost.CreateTransaction("Paste components")
            Try
                For Each item As ChartClipboardItem In payload.Charts
                    ' Names missing from the loaded layout, and charts with nowhere to go, are
                    ' skipped while the rest still paste.
                    Dim chart = TryCast(tempReport.FindControl(item.Name, True), XRChart)

                    If chart Is Nothing Then
                        Continue For
                    End If

                    Dim targetParent = ResolveTargetParent(chart)

                    If targetParent Is Nothing Then
                        Continue For
                    End If

                    Dim originalParent = chart.Parent

                    ' Detaching from the temporary report's parent and container first keeps the
                    ' chart from having two owners once it is added to the designer.
                    If originalParent IsNot Nothing Then
                        originalParent.Controls.Remove(chart)
                    End If

                    If chart.Site IsNot Nothing Then
                        chart.Site.Container.Remove(chart)
                    End If

                    ' Data sources loaded from the XML belong to the temporary report, so the
                    ' stored key points the chart back at the live report's objects.
                    RebindDataSource(chart, item.DataSourceKey, designerHost)

                    chart.LocationF = FindAvailableLocation(targetParent, chart)
                    Dim newName = GetUniqueControlName(chart.Name, designerHost)
                    chart.Name = newName

                    Dim componentChangeService = TryCast(panel.GetService(GetType(IComponentChangeService)),
                        IComponentChangeService)
                    Dim prop = TypeDescriptor.GetProperties(targetParent)("Controls")

                    ' Changing and Changed notifications around the Controls edit let the designer
                    ' record and refresh the change.
                    If componentChangeService IsNot Nothing Then
                        componentChangeService.OnComponentChanging(targetParent, prop)
                    End If

                    designerHost.Container.Add(chart, newName)
                    targetParent.Controls.Add(chart)

                    If componentChangeService IsNot Nothing Then
                        componentChangeService.OnComponentChanged(targetParent, prop, Nothing, Nothing)
                    End If

                    pastedCharts.Add(chart)
                Next

                transaction.Commit()
            Catch
                transaction.Cancel()
                Throw
            End Try
        End Using

        If pastedCharts.Count > 0 Then
            Dim selectionService = TryCast(panel.GetService(GetType(ISelectionService)), ISelectionService)

            If selectionService IsNot Nothing Then
                selectionService.SetSelectedComponents(pastedCharts.ToArray())
            End If

            panel.ReportState = ReportState.Changed
        End If
        End Using
    End Sub

    ''' <summary>
    ''' Picks where a pasted chart goes, in this order: a selected band; the live control or band
    ''' named like the chart's parent in the copied layout; the parent of a selected control; the
    ''' first detail band; the first band. Returns Nothing when the report has no bands.
    ''' </summary>
    Private Function ResolveTargetParent(ByVal chart As XRChart) As XRControl
        Dim selectedComponents = panel.GetSelectedComponents()

        If selectedComponents IsNot Nothing Then

            For Each component In selectedComponents
                Dim selectedBand = TryCast(component, Band)

                If selectedBand IsNot Nothing Then
                    Return selectedBand
                End If
            Next
        End If

        Dim parentName As String = chart.Parent?.Name

        If Not String.IsNullOrWhiteSpace(parentName) Then
            Dim parent = panel.Report.FindControl(parentName, True)

            If parent IsNot Nothing Then
                Return parent
            End If

            For Each reportBand As Band In panel.Report.Bands

                If String.Equals(reportBand.Name, parentName, StringComparison.Ordinal) Then
                    Return reportBand
                End If
            Next
        End If

        If selectedComponents IsNot Nothing Then

            For Each component In selectedComponents
                Dim selectedControl = TryCast(component, XRControl)

                If TypeOf selectedControl Is Band Then
                    Return selectedControl
                End If

                If selectedControl?.Parent IsNot Nothing Then
                    Return selectedControl.Parent
                End If
            Next
        End If

        For Each reportBand As Band In panel.Report.Bands

            If TypeOf reportBand Is DetailBand Then
                Return reportBand
            End If
        Next

        Return If(panel.Report.Bands.Count > 0, panel.Report.Bands(0), Nothing)
    End Function

    ''' <summary>
    ''' Tries diagonal offsets of 10, 20 and so on from the copied position, and takes the first one
    ''' where no child of the parent starts within 0.01. A chart at (50, 40) with a sibling at (60,
    ''' 50) lands at (70, 60). After 100 tries, the offset of 1000 is returned.
    ''' </summary>
    Private Shared Function FindAvailableLocation(ByVal parent As XRControl, ByVal chart As XRChart) As System.Drawing.PointF
        Dim location = chart.LocationF
        Dim [step] = 1

        Do
            location = New System.Drawing.PointF(chart.LocationF.X + 10.0F * [step], chart.LocationF.Y + 10.0F * [step])

            Dim hasCollision As Boolean = False

            For Each childControl As XRControl In parent.Controls
                If Math.Abs(childControl.LocationF.X - location.X) < 0.01F AndAlso
                    Math.Abs(childControl.LocationF.Y - location.Y) < 0.01F Then
                    hasCollision = True
                    Exit For
                End If
            Next

            If Not hasCollision Then
                Return location
            End If

            [step] += 1
        Loop While [step] <= 100

        Return location
    End Function

    ''' <summary>
    ''' Splits off trailing digits and counts upward until the container has no component of that
    ''' name. "xrChart3" gives "xrChart4", or "xrChart5" if that is taken. "xrChart" gives
    ''' "xrChart2", and a blank name starts from "xrChart".
    ''' </summary>
    Private Shared Function GetUniqueControlName(ByVal originalName As String, ByVal host As IDesignerHost) As String
        Dim name = If(String.IsNullOrWhiteSpace(originalName), "xrChart", originalName)
        Dim digitCount As Integer = 1
        Dim baseName = name

        Do While digitCount <= name.Length AndAlso Char.IsDigit(name(name.Length - digitCount))
            digitCount += 1
        Loop

        If digitCount > 1 Then
            Dim number As String = name.Substring(name.Length - digitCount + 1)
            baseName = name.Substring(0, name.Length - digitCount + 1)
            ' digitCount now holds the parsed number, which the loop increments before its first
            ' try.
            Integer.TryParse(number, digitCount)
        End If

        Dim result As String

        Do
            digitCount += 1
            result = baseName & digitCount.ToString()
        Loop While host.Container.Components(result) IsNot Nothing

        Return result
    End Function

    ''' <summary>
    ''' Encodes the data source so it can be found again on paste: $null, the report's own data
    ''' source, or a sited component by its site name. Anything else gives an empty key, which
    ''' RebindDataSource leaves alone, so the chart keeps the source loaded from the XML.
    ''' </summary>
    Private Shared Function GetDataSourceKey(ByVal chart As XRChart, ByVal report As XtraReport) As String
        If chart.DataSource Is Nothing Then Return NullDataSourceKey
        If Object.ReferenceEquals(chart.DataSource, report.DataSource) Then Return ReportDataSourceKey

        Dim sourceComponent = TryCast(chart.DataSource, IComponent)
        If sourceComponent IsNot Nothing AndAlso sourceComponent.Site IsNot Nothing AndAlso
           Not String.IsNullOrWhiteSpace(sourceComponent.Site.Name) Then
            Return ComponentDataSourcePrefix & sourceComponent.Site.Name
        End If

        Return String.Empty
    End Function

    Private Sub RebindDataSource(ByVal chart As XRChart, ByVal dataSourceKey As String, ByVal host As IDesignerHost)
        If String.Equals(dataSourceKey, NullDataSourceKey, StringComparison.Ordinal) Then
            chart.DataSource = Nothing
            Return
        End If

        If String.Equals(dataSourceKey, ReportDataSourceKey, StringComparison.Ordinal) Then
            chart.DataSource = panel.Report.DataSource

            Return
        End If

        ' A component name absent from the target designer also leaves the loaded data source in
        ' place.
        If dataSourceKey?.StartsWith(ComponentDataSourcePrefix, StringComparison.Ordinal) Then
            Dim componentName As String = dataSourceKey.Substring(ComponentDataSourcePrefix.Length)
            Dim sourceComponent = host.Container.Components(componentName)

            If sourceComponent IsNot Nothing Then
                chart.DataSource = sourceComponent
            End If
        End If
    End Sub

    Private NotInheritable Class ChartClipboardPayload
        Public Property ReportXml As String = String.Empty
        Public Property Charts As List(Of ChartClipboardItem) = New List(Of ChartClipboardItem)()
    End Class

    Private NotInheritable Class ChartClipboardItem
        Public Property Name As String = String.Empty
        Public Property DataSourceKey As String = String.Empty
    End Class

End Class
