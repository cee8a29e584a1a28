' Wraps the designer's component serialization service so that charts keep their own chart layout
' through designer serialization round trips. Install swaps the host's service for this wrapper
' once, and the wrapper forwards every call to the original. Serializing a sited XRChart also
' snapshots its layout and data source references, keyed by site name for each SerializationStore.
' After any deserialization, returned charts whose name has a snapshot in that store are reloaded
' from it.
Imports System.Collections
Imports System.ComponentModel.Design.Serialization
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.ComponentModel.Design
Imports System.IO
Imports DevExpress.XtraCharts
Imports DevExpress.Utils
Imports DevExpress.XtraReports.UI
Imports DevExpress.XtraReports.UserDesigner
Imports System.Runtime.CompilerServices

Friend NotInheritable Class FinishedReportChartSerializationService
    Inherits ComponentSerializationService

    ' Workaround for XtraChart library defect.
    ' Link to ticket
    ' https://supportcenter.devexpress.com/ticket/details/S1251570/xrchart-ignores-layout-after-deserialization

    Private ReadOnly nativeService As ComponentSerializationService
    ''' <summary>
    ''' ConditionalWeakTable holds stores weakly, so a store's snapshots go away with the store.
    ''' </summary>
    Private ReadOnly chartLayouts As New ConditionalWeakTable(Of SerializationStore, Dictionary(Of String, ChartLayout))

    Private Sub New(ByVal service As ComponentSerializationService)
        Me.nativeService = service
    End Sub

    Public Shared Sub Install(ByVal panel As XRDesignPanel)
        Dim designerHost = TryCast(panel.GetService(GetType(IDesignerHost)), IDesignerHost)

        If designerHost IsNot Nothing Then

            Dim serializationService = TryCast(designerHost.GetService(GetType(ComponentSerializationService)),
                ComponentSerializationService)

            ' The type check stops a second Install from wrapping the wrapper.
            If serializationService IsNot Nothing AndAlso TypeOf serializationService IsNot FinishedReportChartSerializationService Then
                designerHost.RemoveService(GetType(ComponentSerializationService))
                designerHost.AddService(GetType(ComponentSerializationService),
                    New FinishedReportChartSerializationService(serializationService))
            End If
        End If
    End Sub

    Public Overrides Function CreateStore() As SerializationStore
        Return nativeService.CreateStore()
    End Function

    Public Overrides Function LoadStore(ByVal stream As Stream) As SerializationStore
        Return nativeService.LoadStore(stream)
    End Function

    Public Overrides Sub Serialize(ByVal store As SerializationStore, ByVal value As Object)
        CaptureChart(store, value)
        nativeService.Serialize(store, value)
    End Sub

    Public Overrides Sub SerializeAbsolute(ByVal store As SerializationStore, ByVal value As Object)
        CaptureChart(store, value)
        nativeService.SerializeAbsolute(store, value)
    End Sub

    ''' <summary>
    ''' Member-level serialization takes no snapshot, so only whole-component serialization restores
    ''' chart layout.
    ''' </summary>
    Public Overrides Sub SerializeMember(ByVal store As SerializationStore, ByVal owningObject As Object, ByVal member As MemberDescriptor)
        nativeService.SerializeMember(store, owningObject, member)
    End Sub

    Public Overrides Sub SerializeMemberAbsolute(ByVal store As SerializationStore, ByVal owningObject As Object, ByVal member As MemberDescriptor)
        nativeService.SerializeMemberAbsolute(store, owningObject, member)
    End Sub

    ''' <summary>
    ''' The restore runs after the native service has created the components, so the snapshot lands
    ''' on the final objects.
    ''' </summary>
    Public Overrides Function Deserialize(ByVal store As SerializationStore) As ICollection
        Dim result = nativeService.Deserialize(store)
        RestoreCharts(store, result)
        Return result
    End Function

    Public Overrides Function Deserialize(ByVal store As SerializationStore, ByVal container As IContainer) As ICollection
        Dim result = nativeService.Deserialize(store, container)
        ' Restores over the returned components only, so charts already in the container keep
        ' their later edits. A returned chart whose name has a snapshot in this store is reloaded.
        RestoreCharts(store, result)
        Return result
    End Function

    Public Overrides Sub DeserializeTo(ByVal store As SerializationStore, ByVal container As IContainer,
        ByVal validateRecycledTypes As Boolean, ByVal applyDefaults As Boolean)
        nativeService.DeserializeTo(store, container, validateRecycledTypes, applyDefaults)
        ' Unlike the Deserialize overloads, this restores over every component in the container,
        ' not only the ones just created.
        RestoreCharts(store, container.Components)
    End Sub

    Private Sub CaptureChart(ByVal store As SerializationStore, ByVal value As Object)
        Dim chart = TryCast(value, XRChart)

        If store Is Nothing OrElse chart Is Nothing Then
            Return
        End If

        ' Unsited charts have no name to match on later, so they are not captured.
        Dim name = chart.Site?.Name

        If String.IsNullOrWhiteSpace(name) Then
            Return
        End If

        Dim layouts = chartLayouts.GetOrCreateValue(store)

        ' The first snapshot of a name in a store wins. Later serializations of that chart into
        ' the same store are ignored.
        If Not layouts.ContainsKey(name) Then
            layouts.Add(name, New ChartLayout(chart))
        End If
    End Sub

    Private Sub RestoreCharts(ByVal store As SerializationStore, ByVal components As ICollection)
        Dim layouts As Dictionary(Of String, ChartLayout) = Nothing

        If chartLayouts.TryGetValue(store, layouts) Then

            For Each component In components
                Dim chart = TryCast(component, XRChart)

                If chart IsNot Nothing Then
                    Dim layout As ChartLayout = Nothing

                    ' The site name is looked up first, with Name as the fallback for charts that
                    ' are not sited.
                    If layouts.TryGetValue(If(chart.Site?.Name, chart.Name), layout) Then
                        layout.[Restore](chart)
                    End If
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Snapshot of one chart: its saved layout bytes, plus references to the chart's data source
    ''' and to each series' data source.
    ''' </summary>
    Private NotInheritable Class ChartLayout

        Private ReadOnly xml As Byte()

        Private ReadOnly dataSource As Object

        Private ReadOnly seriesDataSources As Object()

        Public Sub New(ByVal chart As XRChart)

            Using stream As New MemoryStream()
                ' The layout is captured at serialization time, so later edits to the live chart
                ' do not alter this snapshot.
                chart.SaveToStream(stream)
                xml = stream.ToArray()
            End Using

            dataSource = chart.DataSource

            Dim seriesDataSources As List(Of Object) = New List(Of Object)()
            For Each series As Series In chart.Series
                seriesDataSources.Add(series.DataSource)
            Next
            Me.seriesDataSources = seriesDataSources.ToArray()
        End Sub

        Public Sub [Restore](ByVal chart As XRChart)

            DeserializationSettings.InvokeTrusted(
                Sub()
                    Using stream As New MemoryStream(xml, False)
                        chart.LoadFromStream(stream)
                    End Using
                End Sub)

            ' Data sources are reassigned after the layout loads. Series are matched by position,
            ' so with 3 saved and 2 loaded series, only the first 2 get theirs back.
            chart.DataSource = dataSource

            For i As Integer = 0 To Math.Min(chart.Series.Count, seriesDataSources.Length) - 1
                chart.Series(i).DataSource = seriesDataSources(i)
            Next
        End Sub

    End Class

End Class
