' Exposes a fixed set of chart series presentation settings, each addressed by a dotted property
' path, for reading and writing through component-model property descriptors. Descriptor resolves
' a path by walking descriptors from the series into nested objects, returning the final
' descriptor and the object that owns it. Describe uses it to list each readable, writable allowed
' path with its current invariant-string value and, for enums, its permitted choices. Apply uses
' the same resolution to parse, validate and set incoming name/value pairs one by one, then checks
' a Top N rule against the resulting series state. AllowedValues derives enum choices from the
' property's converter through a minimal descriptor context.
Option Compare Text

Imports System.ComponentModel
Imports DevExpress.XtraCharts

Friend NotInheritable Class FinishedReportDesignerChartPresentation

    ''' <summary>
    ''' Lookup is ordinal, so a path must match exactly in case. Each dot separates a nested
    ''' property, so "TopNOptions.Count" reads the series' TopNOptions object and then that object's
    ''' Count.
    ''' </summary>
    Friend Shared ReadOnly AllowedSeriesProperties As New HashSet(Of String)(StringComparer.Ordinal) From {
        "LabelsVisibility",
        "LegendTextPattern",
        "ShowInLegend",
        "SeriesPointsSorting",
        "SeriesPointsSortingKey",
        "TopNOptions.Enabled",
        "TopNOptions.Mode",
        "TopNOptions.Count",
        "TopNOptions.ShowOthers",
        "TopNOptions.OthersArgument",
        "TopNOptions.ThresholdValue",
        "TopNOptions.ThresholdPercent",
        "Label.TextPattern",
        "Label.Position",
        "Label.ResolveOverlappingMode",
        "Label.LineVisibility",
        "Label.Font",
        "Label.TextColor"
    }

    ''' <summary>
    ''' On success, owner holds the object the returned descriptor must be read from or set on,
    ''' which is only the series for single-segment paths. The result is Nothing for a path outside
    ''' the set, a missing property or a Nothing intermediate value.
    ''' </summary>
    Friend Shared Function Descriptor(series As Series, path As String, ByRef owner As Object) As PropertyDescriptor

        If Not AllowedSeriesProperties.Contains(path) Then

            Return Nothing
        End If

        owner = series
        ' Example: for "Label.Font", the first pass finds Label on the series and, not being last,
        ' moves owner to the label object. The second pass finds Font there and returns it, with
        ' owner left as the label.
        Dim segments = path.Split("."c)
        For index = 0 To segments.Length - 1

            If owner Is Nothing Then

                Return Nothing
            End If

            Dim found = TypeDescriptor.GetProperties(owner).Find(segments(index), False)
            If found Is Nothing Then Return Nothing
            If index = segments.Length - 1 Then Return found
            owner = found.GetValue(owner)
        Next

        Return Nothing
    End Function

    Friend Shared Function Describe(series As Series) As Object()

        Dim rows As New List(Of Object)()
        ' The ordinal sort makes the output order stable regardless of HashSet enumeration order,
        ' e.g. "Label.Font" comes before "LabelsVisibility".
        For Each path In AllowedSeriesProperties.OrderBy(Function(value) value, StringComparer.Ordinal)
            Dim owner As Object = Nothing
            Dim propertyInfo = Descriptor(series, path, owner)
            ' Unresolvable or read-only paths are silently left out here, whereas Apply throws for
            ' them.
            If propertyInfo Is Nothing OrElse propertyInfo.IsReadOnly Then Continue For
            Dim value = propertyInfo.GetValue(owner)
            ' A Nothing value becomes an empty string, and non-enum properties get an empty
            ' AllowedValues array.
            rows.Add(New With {.Path = path, .Value = If(value Is Nothing, "", propertyInfo.Converter.ConvertToInvariantString(value)), .AllowedValues = AllowedValues(propertyInfo, owner)})
        Next
        Return rows.ToArray()
    End Function

    Friend Shared Sub Apply(series As Series, properties As IEnumerable(Of FinishedReportDesignerProperty))

        ' Nothing applies no changes, but the Top N check after the loop still runs on the series.
        For Each item In If(properties, Enumerable.Empty(Of FinishedReportDesignerProperty)())
            Dim owner As Object = Nothing
            ' A Nothing item is reported as unavailable, and its name is shown empty in the
            ' message.
            Dim propertyInfo = If(item Is Nothing, Nothing, Descriptor(series, item.name, owner))
            If propertyInfo Is Nothing OrElse propertyInfo.IsReadOnly Then
                Throw New InvalidOperationException($"Series presentation property '{item?.name}' is unavailable for series '{series.Name}'.")
            End If
            Dim value As Object
            ' Strings are used as given, with Nothing stored as an empty string. Enums are parsed
            ' case-sensitively and must also be among the converter's choices, which may be fewer
            ' than all enum names. Other types go through the converter's invariant parsing.
            If propertyInfo.PropertyType Is GetType(String) Then
                value = If(item.value, "")
            ElseIf propertyInfo.PropertyType.IsEnum Then
                value = [Enum].Parse(propertyInfo.PropertyType, item.value, False)
                Dim allowed = AllowedValues(propertyInfo, owner)
                If Not allowed.Contains(value.ToString(), StringComparer.Ordinal) Then Throw New InvalidOperationException("Choose a supported native value for " & item.name & ": " & String.Join(", ", allowed))
            Else
                value = propertyInfo.Converter.ConvertFromInvariantString(item.value)
            End If

            ' Infinity and NaN are rejected before assignment for both floating-point types.
            If (TypeOf value Is Double AndAlso Not Net48.IsFinite(DirectCast(value, Double))) OrElse
               (TypeOf value Is Single AndAlso Not Net48.IsFinite(DirectCast(value, Single))) Then
                Throw New InvalidOperationException("Series presentation numbers must be finite.")
            End If
            ' Range checks run before SetValue, but items earlier in the same call are already set
            ' when a later item throws.
            If item.name = "TopNOptions.Count" AndAlso CInt(value) < 1 Then Throw New InvalidOperationException("Top N count must be positive.")
            If item.name = "TopNOptions.ThresholdPercent" AndAlso (CDbl(value) < 0 OrElse CDbl(value) > 100) Then Throw New InvalidOperationException("Top N percentage must be between 0 and 100.")

            propertyInfo.SetValue(owner, value)
        Next
        ' Checked on the final state after all items, so it catches Top N enabled on a series with
        ' several value data members even when no item touched TopNOptions.
        If series.TopNOptions.Enabled AndAlso series.ValueDataMembers.Count > 1 Then Throw New InvalidOperationException("Native Top N requires a single-value series.")
    End Sub

    ''' <summary>
    ''' Returns the converter's standard values as strings when it offers any, otherwise every enum
    ''' name, and an empty array for non-enum properties.
    ''' </summary>
    Private Shared Function AllowedValues(propertyInfo As PropertyDescriptor, owner As Object) As String()

        If Not propertyInfo.PropertyType.IsEnum Then Return Array.Empty(Of String)()
        ' The context passes the owning instance and descriptor so the converter can narrow
        ' choices for that specific object.
        Dim context = New NativePropertyContext(owner, propertyInfo)
        If propertyInfo.Converter.GetStandardValuesSupported(context) Then
            Dim values = propertyInfo.Converter.GetStandardValues(context)
            If values IsNot Nothing Then Return values.Cast(Of Object)().Select(Function(value) value.ToString()).ToArray()
        End If
        Return [Enum].GetNames(propertyInfo.PropertyType)
    End Function

    ''' <summary>
    ''' Supplies no container or services, and accepts change notifications without doing anything.
    ''' </summary>
    Private NotInheritable Class NativePropertyContext
        Implements ITypeDescriptorContext

        Private ReadOnly owner As Object
        Private ReadOnly descriptor As PropertyDescriptor

        Friend Sub New(target As Object, propertyInfo As PropertyDescriptor)
            owner = target
            descriptor = propertyInfo
        End Sub

        Public ReadOnly Property Instance As Object Implements ITypeDescriptorContext.Instance
            Get
                Return owner
            End Get
        End Property

        Public ReadOnly Property PropertyDescriptor As PropertyDescriptor Implements ITypeDescriptorContext.PropertyDescriptor
            Get
                Return descriptor
            End Get
        End Property

        Public ReadOnly Property Container As IContainer Implements ITypeDescriptorContext.Container
            Get
                Return Nothing
            End Get
        End Property

        Public Function GetService(serviceType As Type) As Object Implements IServiceProvider.GetService
            Return Nothing
        End Function

        Public Function OnComponentChanging() As Boolean Implements ITypeDescriptorContext.OnComponentChanging
            Return True
        End Function

        Public Sub OnComponentChanged() Implements ITypeDescriptorContext.OnComponentChanged
        End Sub
    End Class
End Class
