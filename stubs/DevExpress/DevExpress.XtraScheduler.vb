' Stands in for DevExpress DevExpress.XtraScheduler: a storage of real appointments with recurrences, XML load/save and data-source binding.
Imports System.ComponentModel
Imports System.Globalization
Imports System.IO
Imports System.Xml.Linq

Namespace DevExpress.XtraScheduler

    Public Enum AppointmentType
        Normal = 0
        Pattern = 1
        Occurrence = 2
        ChangedOccurrence = 3
        DeletedOccurrence = 4
    End Enum

    Public Enum RecurrenceType
        Daily = 0
        Weekly = 1
        Monthly = 2
        Yearly = 3
        Minutely = 4
        Hourly = 5
    End Enum

    Public Enum RecurrenceRange
        NoEndDate = 0
        OccurrenceCount = 1
        EndByDate = 2
    End Enum

    <Flags>
    Public Enum WeekDays
        Sunday = 1
        Monday = 2
        Tuesday = 4
        Wednesday = 8
        Thursday = 16
        Friday = 32
        Saturday = 64
        WeekendDays = 65
        WorkDays = 62
        EveryDay = 127
    End Enum

    Public Enum WeekOfMonth
        None = 0
        First = 1
        Second = 2
        Third = 3
        Fourth = 4
        Last = 5
    End Enum

    Public Enum FirstDayOfWeek
        System = 0
        Sunday = 1
        Monday = 2
        Tuesday = 3
        Wednesday = 4
        Thursday = 5
        Friday = 6
        Saturday = 7
    End Enum

    Public Enum UsedAppointmentType
        None = 0
        Recurring = 1
        NonRecurring = 2
        Custom = 4
        All = 7
    End Enum

    Public Class TimeInterval
        Public Property Start As DateTime
        Public Property [End] As DateTime
        Public Sub New(start As DateTime, [end] As DateTime)
            Me.Start = start : Me.End = [end]
        End Sub
        Public Sub New(start As DateTime, duration As TimeSpan)
            Me.Start = start : Me.End = start + duration
        End Sub
        Public ReadOnly Property Duration As TimeSpan
            Get
                Return [End] - Start
            End Get
        End Property
        Public Function IntersectsWith(start As DateTime, [end] As DateTime) As Boolean
            If start = [end] Then Return start >= Me.Start AndAlso start < Me.End
            Return start < Me.End AndAlso [end] > Me.Start
        End Function
        Public Overrides Function ToString() As String
            Return Start.ToString() & " - " & [End].ToString()
        End Function
    End Class

    Public Interface IIdProvider
        Sub SetId(id As Object)
    End Interface

    Public Interface IPersistentObject
        ReadOnly Property Id As Object
        ReadOnly Property CustomFields As CustomFieldCollection
        Function GetSourceObject(storage As Object) As Object
    End Interface

    ''' <summary>Values kept by custom field name.</summary>
    Public Class CustomFieldCollection
        Private ReadOnly values As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        Friend Changed As Action
        Default Public Property Item(name As String) As Object
            Get
                Dim v As Object = Nothing
                values.TryGetValue(name, v)
                Return v
            End Get
            Set(value As Object)
                values(name) = value
                If Changed IsNot Nothing Then Changed()
            End Set
        End Property
        Friend Sub CopyFrom(other As CustomFieldCollection)
            For Each pair In other.values
                values(pair.Key) = pair.Value
            Next
        End Sub
    End Class

    Public Class RecurrenceInfo
        Friend Const DateFormat As String = "MM/dd/yyyy HH:mm:ss"
        Public Property Id As Object = Guid.NewGuid()
        Public Property Start As DateTime
        Public Property [End] As DateTime
        Public Property Type As RecurrenceType = RecurrenceType.Daily
        Public Property Range As RecurrenceRange = RecurrenceRange.NoEndDate
        Public Property OccurrenceCount As Integer = 1
        Public Property Periodicity As Integer = 1
        Public Property WeekDays As WeekDays = WeekDays.EveryDay
        Public Property WeekOfMonth As WeekOfMonth = WeekOfMonth.None
        Public Property DayNumber As Integer = 1
        Public Property Month As Integer = 1
        Public Property FirstDayOfWeek As FirstDayOfWeek = FirstDayOfWeek.System
        Public Property AllDay As Boolean
        Public Property Duration As TimeSpan
        ''' <summary>The occurrence index an exception stands for (-1 for a pattern).</summary>
        Friend Property Index As Integer = -1

        Public Sub New()
        End Sub
        Public Sub New(start As DateTime)
            Me.Start = start
        End Sub

        Public Function ToXml() As String
            Return ToElement().ToString(SaveOptions.DisableFormatting)
        End Function

        Friend Function ToElement() As XElement
            Dim e As New XElement("RecurrenceInfo",
                New XAttribute("Start", Start.ToString(DateFormat, CultureInfo.InvariantCulture)),
                New XAttribute("End", [End].ToString(DateFormat, CultureInfo.InvariantCulture)),
                New XAttribute("Id", Convert.ToString(Id, CultureInfo.InvariantCulture)),
                New XAttribute("WeekDays", CInt(WeekDays)),
                New XAttribute("OccurrenceCount", OccurrenceCount),
                New XAttribute("Range", CInt(Range)),
                New XAttribute("Type", CInt(Type)),
                New XAttribute("Periodicity", Periodicity),
                New XAttribute("DayNumber", DayNumber),
                New XAttribute("WeekOfMonth", CInt(WeekOfMonth)),
                New XAttribute("Month", Month))
            If Index >= 0 Then e.Add(New XAttribute("Index", Index))
            Return e
        End Function

        Public Sub FromXml(xml As String)
            FromElement(XElement.Parse(xml))
        End Sub

        Friend Sub FromElement(e As XElement)
            Dim text = Function(name As String) CStr(e.Attribute(name))
            Dim num = Function(name As String, fallback As Integer) As Integer
                          Dim v As Integer
                          Return If(Integer.TryParse(text(name), NumberStyles.Integer, CultureInfo.InvariantCulture, v), v, fallback)
                      End Function
            If text("Start") IsNot Nothing Then Start = ParseDate(text("Start"))
            If text("End") IsNot Nothing Then [End] = ParseDate(text("End"))
            If text("Id") IsNot Nothing Then
                Dim g As Guid
                Id = If(Guid.TryParse(text("Id"), g), CObj(g), text("Id"))
            End If
            WeekDays = CType(num("WeekDays", CInt(WeekDays)), WeekDays)
            OccurrenceCount = num("OccurrenceCount", num("OccurenceCount", OccurrenceCount))
            Range = CType(num("Range", CInt(Range)), RecurrenceRange)
            Type = CType(num("Type", CInt(Type)), RecurrenceType)
            Periodicity = num("Periodicity", Periodicity)
            DayNumber = num("DayNumber", DayNumber)
            WeekOfMonth = CType(num("WeekOfMonth", CInt(WeekOfMonth)), WeekOfMonth)
            Month = num("Month", Month)
            Index = num("Index", Index)
        End Sub

        Friend Shared Function ParseDate(value As String) As DateTime
            Dim d As DateTime
            If DateTime.TryParseExact(value, DateFormat, CultureInfo.InvariantCulture, DateTimeStyles.None, d) Then Return d
            If DateTime.TryParse(value, CultureInfo.InvariantCulture, DateTimeStyles.None, d) Then Return d
            If DateTime.TryParse(value, d) Then Return d
            Return DateTime.MinValue
        End Function

        Friend Sub CopyFrom(other As RecurrenceInfo)
            Id = other.Id : Start = other.Start : [End] = other.End : Type = other.Type : Range = other.Range
            OccurrenceCount = other.OccurrenceCount : Periodicity = other.Periodicity : WeekDays = other.WeekDays
            WeekOfMonth = other.WeekOfMonth : DayNumber = other.DayNumber : Month = other.Month
            FirstDayOfWeek = other.FirstDayOfWeek : AllDay = other.AllDay : Duration = other.Duration
        End Sub
    End Class

    ''' <summary>Works out the start times of a pattern's occurrences, in order, index 0 first.</summary>
    Public Class OccurrenceCalculator
        Private ReadOnly info As RecurrenceInfo

        Protected Sub New(info As RecurrenceInfo)
            Me.info = info
        End Sub

        Public Shared Function CreateInstance(info As RecurrenceInfo) As OccurrenceCalculator
            Return New OccurrenceCalculator(info)
        End Function

        Public Function CalcOccurrenceStartTime(index As Integer) As DateTime
            For Each item In Starts()
                If item.Key = index Then Return item.Value
                If item.Key > index Then Exit For
            Next
            Return DateTime.MinValue
        End Function

        Public Function CalcLastOccurrenceIndex(pattern As Appointment) As Integer
            Dim last = -1
            If info.Range = RecurrenceRange.NoEndDate Then Return Integer.MaxValue
            For Each item In Starts()
                last = item.Key
            Next
            Return last
        End Function

        Private Function Allowed(index As Integer, start As DateTime) As Boolean
            If info.Range = RecurrenceRange.OccurrenceCount AndAlso index >= Math.Max(1, info.OccurrenceCount) Then Return False
            ' The end date counts whole days: an occurrence on the End day is still in range.
            If info.Range = RecurrenceRange.EndByDate AndAlso start.Date > info.End.Date Then Return False
            Return True
        End Function

        Private Shared Function Flag(day As DayOfWeek) As Integer
            Return 1 << CInt(day)
        End Function

        ''' <summary>Occurrence starts (index, start) from the recurrence start onward, optionally from a point in time.</summary>
        Friend Iterator Function Starts(Optional fromTime As DateTime = Nothing) As IEnumerable(Of KeyValuePair(Of Integer, DateTime))
            Dim start = info.Start
            Dim period = Math.Max(1, info.Periodicity)
            Dim index = 0
            Dim limit = DateTime.MaxValue.AddYears(-2)
            Select Case info.Type
                Case RecurrenceType.Minutely, RecurrenceType.Hourly, RecurrenceType.Daily
                    Dim days = CInt(info.WeekDays) And 127
                    If info.Type = RecurrenceType.Daily AndAlso days <> 0 AndAlso days <> 127 Then
                        ' Every chosen weekday (e.g. work days).
                        Dim d = start
                        While d < limit
                            If (Flag(d.DayOfWeek) And days) <> 0 Then
                                If Not Allowed(index, d) Then Exit While
                                Yield New KeyValuePair(Of Integer, DateTime)(index, d)
                                index += 1
                            End If
                            d = d.AddDays(1)
                        End While
                        Return
                    End If
                    Dim stepSize = If(info.Type = RecurrenceType.Minutely, TimeSpan.FromMinutes(period),
                                      If(info.Type = RecurrenceType.Hourly, TimeSpan.FromHours(period), TimeSpan.FromDays(period)))
                    ' Jump straight to the occurrences near fromTime.
                    If fromTime > start Then index = CInt(Math.Min(Integer.MaxValue - 1, Math.Max(0, Math.Floor((fromTime - start).Ticks / CDbl(stepSize.Ticks)) - 1)))
                    While True
                        Dim t = start.AddTicks(stepSize.Ticks * index)
                        If t >= limit OrElse Not Allowed(index, t) Then Exit While
                        Yield New KeyValuePair(Of Integer, DateTime)(index, t)
                        index += 1
                    End While
                Case RecurrenceType.Weekly
                    Dim days = CInt(info.WeekDays) And 127
                    If days = 0 Then days = Flag(start.DayOfWeek)
                    Dim d = start
                    While d < limit
                        Dim week = CInt((d.Date - start.Date).TotalDays) \ 7
                        If week Mod period = 0 AndAlso (Flag(d.DayOfWeek) And days) <> 0 Then
                            If Not Allowed(index, d) Then Exit While
                            Yield New KeyValuePair(Of Integer, DateTime)(index, d)
                            index += 1
                        End If
                        d = d.AddDays(1)
                    End While
                Case RecurrenceType.Monthly, RecurrenceType.Yearly
                    Dim stepMonths = If(info.Type = RecurrenceType.Monthly, period, 12 * period)
                    Dim cursor = New DateTime(start.Year, If(info.Type = RecurrenceType.Yearly AndAlso info.Month >= 1 AndAlso info.Month <= 12, info.Month, start.Month), 1)
                    If info.Type = RecurrenceType.Yearly AndAlso cursor < New DateTime(start.Year, start.Month, 1) Then cursor = cursor.AddYears(1)
                    Dim misses = 0
                    While cursor < limit AndAlso misses < 48
                        Dim day = DayInMonth(cursor.Year, cursor.Month)
                        If day.HasValue Then
                            Dim t = day.Value.Add(start.TimeOfDay)
                            If t >= start Then
                                If Not Allowed(index, t) Then Exit While
                                Yield New KeyValuePair(Of Integer, DateTime)(index, t)
                                index += 1
                                misses = 0
                            End If
                        Else
                            misses += 1
                        End If
                        cursor = cursor.AddMonths(stepMonths)
                    End While
            End Select
        End Function

        Private Function DayInMonth(year As Integer, month As Integer) As DateTime?
            If info.WeekOfMonth = WeekOfMonth.None Then
                Dim day = If(info.DayNumber > 0, info.DayNumber, info.Start.Day)
                Return New DateTime(year, month, Math.Min(day, DateTime.DaysInMonth(year, month)))
            End If
            Dim days = CInt(info.WeekDays) And 127
            If days = 0 Then days = 127
            Dim matches As New List(Of DateTime)
            For d = 1 To DateTime.DaysInMonth(year, month)
                Dim candidate As New DateTime(year, month, d)
                If (Flag(candidate.DayOfWeek) And days) <> 0 Then matches.Add(candidate)
            Next
            If matches.Count = 0 Then Return Nothing
            If info.WeekOfMonth = WeekOfMonth.Last Then Return matches(matches.Count - 1)
            Dim i = CInt(info.WeekOfMonth) - 1
            If i < matches.Count Then Return matches(i)
            Return Nothing
        End Function
    End Class

    Public Class Appointment
        Implements IPersistentObject, IIdProvider

        Private ReadOnly fields As New CustomFieldCollection
        Private recurrence As RecurrenceInfo
        Private ReadOnly exceptionList As New List(Of Appointment)
        Private source As Object
        Private m_Start As DateTime
        Private m_End As DateTime

        Public Sub New()
            Me.New(AppointmentType.Normal)
        End Sub
        Public Sub New(type As AppointmentType)
            Me.Type = type
            fields.Changed = AddressOf Changed
        End Sub
        Public Sub New(type As AppointmentType, start As DateTime, [end] As DateTime)
            Me.New(type)
            m_Start = start : m_End = [end]
        End Sub

        ''' <summary>
        ''' Id can be set directly here. In DevExpress, Appointment.Id is read-only and is assigned
        ''' through the storage's SetAppointmentId.
        ''' </summary>
        Public Property Id As Object
        Public Property Type As AppointmentType
        Public Property ResourceId As Object
        Public Property ReminderInfo As String
        Public Property RecurrenceIndex As Integer = -1
        Public Property RecurrencePattern As Appointment

        ''' <summary>The storage that keeps this appointment: told of each change (writes its row, raises AppointmentsChanged).</summary>
        Friend Property Storage As AppointmentStorage

        Private Sub Changed()
            If Storage IsNot Nothing Then Storage.NotifyChanged(Me)
        End Sub

        Private m_Subject As String = "", m_Description As String = "", m_Location As String = "", m_TimeZoneId As String = ""
        Private m_AllDay As Boolean, m_StatusKey As Object = 0, m_LabelKey As Object = 0

        Public Property Subject As String
            Get
                Return m_Subject
            End Get
            Set(value As String)
                m_Subject = value : Changed()
            End Set
        End Property
        Public Property Description As String
            Get
                Return m_Description
            End Get
            Set(value As String)
                m_Description = value : Changed()
            End Set
        End Property
        Public Property Location As String
            Get
                Return m_Location
            End Get
            Set(value As String)
                m_Location = value : Changed()
            End Set
        End Property
        Public Property TimeZoneId As String
            Get
                Return m_TimeZoneId
            End Get
            Set(value As String)
                m_TimeZoneId = value : Changed()
            End Set
        End Property
        Public Property AllDay As Boolean
            Get
                Return m_AllDay
            End Get
            Set(value As Boolean)
                m_AllDay = value : Changed()
            End Set
        End Property
        Public Property StatusKey As Object
            Get
                Return m_StatusKey
            End Get
            Set(value As Object)
                m_StatusKey = value : Changed()
            End Set
        End Property
        Public Property LabelKey As Object
            Get
                Return m_LabelKey
            End Get
            Set(value As Object)
                m_LabelKey = value : Changed()
            End Set
        End Property

        Public Property Start As DateTime
            Get
                Return m_Start
            End Get
            Set(value As DateTime)
                Dim length = m_End - m_Start
                m_Start = value
                If length < TimeSpan.Zero Then length = TimeSpan.Zero
                m_End = value + length
                Changed()
            End Set
        End Property

        Public Property [End] As DateTime
            Get
                Return m_End
            End Get
            Set(value As DateTime)
                m_End = value : Changed()
            End Set
        End Property

        Public Property Duration As TimeSpan
            Get
                Return m_End - m_Start
            End Get
            Set(value As TimeSpan)
                m_End = m_Start + value : Changed()
            End Set
        End Property

        Public ReadOnly Property CustomFields As CustomFieldCollection Implements IPersistentObject.CustomFields
            Get
                Return fields
            End Get
        End Property

        Private ReadOnly Property PersistentId As Object Implements IPersistentObject.Id
            Get
                Return Id
            End Get
        End Property

        Public ReadOnly Property RecurrenceInfo As RecurrenceInfo
            Get
                If recurrence Is Nothing Then
                    If RecurrencePattern IsNot Nothing Then Return RecurrencePattern.RecurrenceInfo
                    If Type <> AppointmentType.Pattern Then Return Nothing
                    recurrence = New RecurrenceInfo(m_Start)
                End If
                Return recurrence
            End Get
        End Property

        Friend Sub SetRecurrenceInfo(value As RecurrenceInfo)
            recurrence = value
        End Sub

        Public ReadOnly Property IsRecurring As Boolean
            Get
                Return Type <> AppointmentType.Normal
            End Get
        End Property

        Public ReadOnly Property IsException As Boolean
            Get
                Return Type = AppointmentType.ChangedOccurrence OrElse Type = AppointmentType.DeletedOccurrence
            End Get
        End Property

        Friend ReadOnly Property Exceptions As List(Of Appointment)
            Get
                Return exceptionList
            End Get
        End Property

        Public Sub SetId(id As Object) Implements IIdProvider.SetId
            Me.Id = id
        End Sub

        Public Function GetSourceObject(storage As Object) As Object Implements IPersistentObject.GetSourceObject
            Return source
        End Function

        Friend Sub SetSourceObject(value As Object)
            source = value
        End Sub

        ''' <summary>The occurrence of this pattern at the given index (its exception if it has one).</summary>
        Public Function GetOccurrence(index As Integer) As Appointment
            If Type <> AppointmentType.Pattern Then Return Nothing
            Dim exception = exceptionList.FirstOrDefault(Function(item) item.RecurrenceIndex = index)
            If exception IsNot Nothing Then Return exception
            Dim start = OccurrenceCalculator.CreateInstance(RecurrenceInfo).CalcOccurrenceStartTime(index)
            If start = DateTime.MinValue Then Return Nothing
            Return CreateOccurrence(index, start)
        End Function

        Friend Function CreateOccurrence(index As Integer, start As DateTime) As Appointment
            Dim o As New Appointment(AppointmentType.Occurrence, start, start + Duration)
            o.CopyValuesFrom(Me)
            o.fields.CopyFrom(fields)
            o.RecurrenceIndex = index
            o.RecurrencePattern = Me
            Return o
        End Function

        Friend Sub CopyValuesFrom(other As Appointment)
            Subject = other.Subject : Description = other.Description : Location = other.Location
            AllDay = other.AllDay : StatusKey = other.StatusKey : LabelKey = other.LabelKey
            ResourceId = other.ResourceId : TimeZoneId = other.TimeZoneId : ReminderInfo = other.ReminderInfo
        End Sub

        ''' <summary>Turns the occurrence at index into a changed or deleted exception kept by this pattern.</summary>
        Public Function CreateException(type As AppointmentType, index As Integer) As Appointment
            If Me.Type <> AppointmentType.Pattern Then Throw New InvalidOperationException("Only a recurrence pattern has exceptions.")
            exceptionList.RemoveAll(Function(item) item.RecurrenceIndex = index)
            Dim start = OccurrenceCalculator.CreateInstance(RecurrenceInfo).CalcOccurrenceStartTime(index)
            Dim e As New Appointment(type, start, start + Duration)
            e.CopyValuesFrom(Me)
            e.fields.CopyFrom(fields)
            e.RecurrenceIndex = index
            e.RecurrencePattern = Me
            exceptionList.Add(e)
            Return e
        End Function

        Public Overrides Function ToString() As String
            Return Subject
        End Function
    End Class

    Public Class AppointmentBaseCollection
        Inherits System.Collections.ObjectModel.Collection(Of Appointment)
        Public Sub New()
        End Sub
        Public Sub New(values As IEnumerable(Of Appointment))
            For Each value In values
                Add(value)
            Next
        End Sub
    End Class

    Public Class AppointmentCollection
        Inherits AppointmentBaseCollection
    End Class

    ''' <summary>Which data columns (or XML attributes) hold each appointment value.</summary>
    Public Class AppointmentMappingInfo
        Public Property AppointmentId As String = ""
        Public Property AllDay As String = ""
        Public Property Description As String = ""
        Public Property [End] As String = ""
        Public Property Label As String = ""
        Public Property Location As String = ""
        Public Property RecurrenceInfo As String = ""
        Public Property ReminderInfo As String = ""
        Public Property ResourceId As String = ""
        Public Property Start As String = ""
        Public Property Status As String = ""
        Public Property Subject As String = ""
        Public Property Type As String = ""
        Public Property TimeZoneId As String = ""
    End Class

    Public Class AppointmentCustomFieldMapping
        Public Sub New()
        End Sub
        Public Sub New(name As String, member As String)
            Me.Name = name : Me.Member = member
        End Sub
        Public Property Name As String
        Public Property Member As String
    End Class

    Public Class AppointmentCustomFieldMappingCollection
        Inherits List(Of AppointmentCustomFieldMapping)
        Public Overloads Function Add(mapping As AppointmentCustomFieldMapping) As Integer
            Dim i = FindIndex(Function(item) String.Equals(item.Name, mapping.Name, StringComparison.OrdinalIgnoreCase))
            If i >= 0 Then
                Me(i) = mapping
                Return i
            End If
            MyBase.Add(mapping)
            Return Count - 1
        End Function
        Public Overloads Sub AddRange(mappings As AppointmentCustomFieldMapping())
            For Each m In mappings
                Add(m)
            Next
        End Sub
    End Class

    Public Class PersistentObjectsEventArgs
        Inherits EventArgs
        Public Sub New(objects As IList)
            Me.Objects = objects
        End Sub
        Public ReadOnly Property Objects As IList
    End Class

    Public Class PersistentObjectCancelEventArgs
        Inherits CancelEventArgs
        Public Sub New(obj As IPersistentObject)
            [Object] = obj
        End Sub
        Public ReadOnly Property [Object] As IPersistentObject
    End Class

    Public Delegate Sub PersistentObjectsEventHandler(sender As Object, e As PersistentObjectsEventArgs)
    Public Delegate Sub PersistentObjectCancelEventHandler(sender As Object, e As PersistentObjectCancelEventArgs)

    ''' <summary>The appointments of a storage: kept in a list, or read from a bound data table, or loaded from XML.</summary>
    Public Class AppointmentStorage
        Private ReadOnly owner As SchedulerDataStorage
        Private ReadOnly list As New AppointmentCollection
        Private m_DataSource As Object
        Private m_DataMember As String = ""

        Friend Sub New(owner As SchedulerDataStorage)
            Me.owner = owner
        End Sub

        Public ReadOnly Property Mappings As New AppointmentMappingInfo
        Public ReadOnly Property CustomFieldMappings As New AppointmentCustomFieldMappingCollection
        Public Property ResourceSharing As Boolean
        ''' <summary>
        ''' AutoReload has no effect in this stub. Rows changed in the bound table after loading are
        ''' not picked up until DataSource or DataMember is set again. In DevExpress, when
        ''' AutoReload is True the storage reloads on the data source's change notifications.
        ''' </summary>
        Public Property AutoReload As Boolean = True

        Public ReadOnly Property Items As AppointmentCollection
            Get
                Return list
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return list.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(index As Integer) As Appointment
            Get
                Return list(index)
            End Get
        End Property

        Public Property DataSource As Object
            Get
                Return m_DataSource
            End Get
            Set(value As Object)
                m_DataSource = value
                LoadFromDataSource()
            End Set
        End Property

        Public Property DataMember As String
            Get
                Return m_DataMember
            End Get
            Set(value As String)
                m_DataMember = value
                LoadFromDataSource()
            End Set
        End Property

        Public Function Add(appointment As Appointment) As Integer
            If appointment.Id Is Nothing Then appointment.Id = NextId()
            list.Add(appointment)
            appointment.Storage = Me
            WriteRow(appointment)
            owner.OnInserted(appointment)
            Return list.Count - 1
        End Function

        Public Sub Remove(appointment As Appointment)
            If Not owner.OnDeleting(appointment) Then Return
            list.Remove(appointment)
            appointment.Storage = Nothing
            Dim row = TryCast(appointment.GetSourceObject(Nothing), DataRowView)
            If row IsNot Nothing Then row.Row.Delete()
            owner.OnDeleted(appointment)
        End Sub

        Private Function NextId() As Object
            Dim max = 0
            For Each a In list
                Dim n As Integer
                If a.Id IsNot Nothing AndAlso Integer.TryParse(a.Id.ToString(), n) AndAlso n > max Then max = n
            Next
            Return max + 1
        End Function

        Friend Sub NotifyChanged(appointment As Appointment)
            WriteRow(appointment)
            owner.OnChanged(appointment)
        End Sub

        ' ---- data source binding ----

        Private Function Table() As DataTable
            Dim ds = TryCast(m_DataSource, DataSet)
            If ds IsNot Nothing Then
                If Not String.IsNullOrEmpty(m_DataMember) AndAlso ds.Tables.Contains(m_DataMember) Then Return ds.Tables(m_DataMember)
                If String.IsNullOrEmpty(m_DataMember) AndAlso ds.Tables.Count > 0 Then Return ds.Tables(0)
                Return Nothing
            End If
            If TypeOf m_DataSource Is DataTable Then Return DirectCast(m_DataSource, DataTable)
            If TypeOf m_DataSource Is DataView Then Return DirectCast(m_DataSource, DataView).Table
            Dim bs = TryCast(m_DataSource, BindingSource)
            If bs IsNot Nothing Then
                Dim view = TryCast(bs.List, DataView)
                If view IsNot Nothing Then Return view.Table
            End If
            ' Any other data source, such as a plain list of objects or a BindingSource over one,
            ' gives no table here. The storage then keeps its current items and writes no rows.
            ' DevExpress binds such sources too.
            Return Nothing
        End Function

        Private Shared Function Cell(row As DataRow, column As String) As Object
            If String.IsNullOrEmpty(column) OrElse Not row.Table.Columns.Contains(column) Then Return Nothing
            Dim v = row(column)
            Return If(v Is DBNull.Value, Nothing, v)
        End Function

        Private Sub LoadFromDataSource()
            Dim t = Table()
            If t Is Nothing Then Return
            list.Clear()
            Dim patterns As New Dictionary(Of String, Appointment)
            Dim exceptions As New List(Of Appointment)
            ' Each appointment's source object is its row's view, as a bound list hands it out.
            For Each view As DataRowView In t.DefaultView
                Dim row = view.Row
                Dim a As New Appointment(CType(If(Cell(row, Mappings.Type), 0), AppointmentType))
                a.Id = If(Cell(row, Mappings.AppointmentId), If(t.PrimaryKey.Length = 1, Cell(row, t.PrimaryKey(0).ColumnName), Nothing))
                Dim s = Cell(row, Mappings.Start), e = Cell(row, Mappings.End)
                a.Start = If(s Is Nothing, DateTime.MinValue, CDate(s))
                a.End = If(e Is Nothing, a.Start, CDate(e))
                a.Subject = CStr(If(Cell(row, Mappings.Subject), ""))
                a.Description = CStr(If(Cell(row, Mappings.Description), ""))
                a.Location = CStr(If(Cell(row, Mappings.Location), ""))
                a.AllDay = CBool(If(Cell(row, Mappings.AllDay), False))
                a.StatusKey = If(Cell(row, Mappings.Status), 0)
                a.LabelKey = If(Cell(row, Mappings.Label), 0)
                a.ResourceId = Cell(row, Mappings.ResourceId)
                a.TimeZoneId = CStr(If(Cell(row, Mappings.TimeZoneId), ""))
                a.ReminderInfo = CStr(Cell(row, Mappings.ReminderInfo))
                For Each m In CustomFieldMappings
                    a.CustomFields(m.Name) = Cell(row, m.Member)
                Next
                Dim rec = CStr(Cell(row, Mappings.RecurrenceInfo))
                If Not String.IsNullOrWhiteSpace(rec) Then
                    Dim info As New RecurrenceInfo
                    info.FromXml(rec)
                    a.SetRecurrenceInfo(info)
                End If
                a.SetSourceObject(view)
                Place(a, patterns, exceptions)
            Next
            LinkExceptions(patterns, exceptions)
        End Sub

        Private Sub Place(a As Appointment, patterns As Dictionary(Of String, Appointment), exceptions As List(Of Appointment))
            If a.IsException Then
                exceptions.Add(a)
                Return
            End If
            If a.Type = AppointmentType.Pattern AndAlso a.RecurrenceInfo IsNot Nothing Then patterns(Convert.ToString(a.RecurrenceInfo.Id, CultureInfo.InvariantCulture).ToLowerInvariant()) = a
            list.Add(a)
            a.Storage = Me
        End Sub

        Private Shared Sub LinkExceptions(patterns As Dictionary(Of String, Appointment), exceptions As List(Of Appointment))
            For Each ex In exceptions
                Dim own = ex.RecurrenceInfo
                Dim pattern As Appointment = Nothing
                If own IsNot Nothing AndAlso patterns.TryGetValue(Convert.ToString(own.Id, CultureInfo.InvariantCulture).ToLowerInvariant(), pattern) Then
                    ex.RecurrenceIndex = own.Index
                    ex.SetRecurrenceInfo(Nothing)
                    ex.RecurrencePattern = pattern
                    pattern.Exceptions.Add(ex)
                End If
            Next
        End Sub

        Private Sub WriteRow(a As Appointment)
            Dim t = Table()
            If t Is Nothing Then Return
            Dim view = TryCast(a.GetSourceObject(Nothing), DataRowView)
            Dim row = If(view Is Nothing, t.NewRow(), view.Row)
            Dim put = Sub(column As String, value As Object)
                          If Not String.IsNullOrEmpty(column) AndAlso t.Columns.Contains(column) AndAlso Not t.Columns(column).ReadOnly Then row(column) = If(value, DBNull.Value)
                      End Sub
            put(Mappings.Type, CInt(a.Type))
            put(Mappings.Start, a.Start)
            put(Mappings.End, a.End)
            put(Mappings.Subject, a.Subject)
            put(Mappings.Description, a.Description)
            put(Mappings.Location, a.Location)
            put(Mappings.AllDay, a.AllDay)
            put(Mappings.Status, a.StatusKey)
            put(Mappings.Label, a.LabelKey)
            put(Mappings.ResourceId, a.ResourceId)
            put(Mappings.TimeZoneId, a.TimeZoneId)
            put(Mappings.ReminderInfo, a.ReminderInfo)
            If a.Type = AppointmentType.Pattern Then put(Mappings.RecurrenceInfo, a.RecurrenceInfo.ToXml())
            For Each m In CustomFieldMappings
                put(m.Member, a.CustomFields(m.Name))
            Next
            If row.RowState = DataRowState.Detached Then
                t.Rows.Add(row)
                a.SetSourceObject(t.DefaultView.Cast(Of DataRowView)().FirstOrDefault(Function(item) item.Row Is row))
            End If
        End Sub

        ' ---- XML ----

        Public Sub LoadFromXml(fileName As String)
            Using stream As New FileStream(fileName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                LoadFromXml(stream)
            End Using
        End Sub

        ''' <summary>Reads &lt;Items&gt;&lt;Appointment .../&gt;&lt;/Items&gt;: one attribute a value, the recurrence as a RecurrenceInfo child.</summary>
        Public Sub LoadFromXml(stream As Stream)
            Dim doc = XDocument.Load(stream)
            list.Clear()
            Dim patterns As New Dictionary(Of String, Appointment)
            Dim exceptions As New List(Of Appointment)
            For Each node In doc.Descendants("Appointment")
                Dim text = Function(name As String) CStr(node.Attribute(name))
                Dim typeValue As Integer
                Integer.TryParse(text("Type"), typeValue)
                Dim a As New Appointment(CType(typeValue, AppointmentType))
                Dim idText = If(text("Id"), text("UniqueID"))
                If idText IsNot Nothing Then a.Id = DecodeValue(idText)
                Dim startText = If(text("StartDate"), text("Start")), endText = If(text("EndDate"), text("End"))
                a.Start = If(startText Is Nothing, DateTime.MinValue, RecurrenceInfo.ParseDate(startText))
                a.End = If(endText Is Nothing, a.Start, RecurrenceInfo.ParseDate(endText))
                a.Subject = If(text("Subject"), "")
                a.Description = If(text("Description"), "")
                a.Location = If(text("Location"), "")
                a.AllDay = String.Equals(text("AllDay"), "true", StringComparison.OrdinalIgnoreCase)
                Dim n As Integer
                If Integer.TryParse(text("Status"), n) Then a.StatusKey = n
                If Integer.TryParse(text("Label"), n) Then a.LabelKey = n
                a.ResourceId = If(text("ResourceId"), text("ResourceIDs"))
                a.TimeZoneId = If(text("TimeZoneId"), "")
                a.ReminderInfo = text("ReminderInfo")
                For Each m In CustomFieldMappings
                    Dim v = text(m.Member)
                    a.CustomFields(m.Name) = If(v Is Nothing, Nothing, DecodeValue(v))
                Next
                Dim recText = text("RecurrenceInfo")
                Dim recNode = node.Element("RecurrenceInfo")
                If recNode IsNot Nothing OrElse Not String.IsNullOrWhiteSpace(recText) Then
                    Dim info As New RecurrenceInfo
                    If recNode IsNot Nothing Then info.FromElement(recNode) Else info.FromXml(recText)
                    a.SetRecurrenceInfo(info)
                End If
                Place(a, patterns, exceptions)
            Next
            LinkExceptions(patterns, exceptions)
        End Sub

        Public Sub SaveToXml(fileName As String)
            Using stream As New FileStream(fileName, FileMode.Create, FileAccess.Write)
                SaveToXml(stream)
            End Using
        End Sub

        Public Sub SaveToXml(stream As Stream)
            Dim root As New XElement("Items")
            For Each a In list
                root.Add(ToElement(a, Nothing))
                For Each ex In a.Exceptions
                    root.Add(ToElement(ex, a))
                Next
            Next
            Dim doc As New XDocument(New XDeclaration("1.0", "utf-8", Nothing), root)
            doc.Save(stream)
        End Sub

        Private Function ToElement(a As Appointment, pattern As Appointment) As XElement
            Dim e As New XElement("Appointment")
            Dim put = Sub(name As String, value As Object)
                          If value IsNot Nothing Then e.SetAttributeValue(name, EncodeValue(value))
                      End Sub
            put("Id", a.Id)
            put("Type", CInt(a.Type))
            put("Start", a.Start)
            put("End", a.End)
            put("AllDay", a.AllDay)
            put("Subject", a.Subject)
            put("Location", a.Location)
            put("Description", a.Description)
            put("Status", a.StatusKey)
            put("Label", a.LabelKey)
            If Not String.IsNullOrEmpty(a.TimeZoneId) Then put("TimeZoneId", a.TimeZoneId)
            put("ResourceId", a.ResourceId)
            put("ReminderInfo", a.ReminderInfo)
            For Each m In CustomFieldMappings
                put(m.Member, a.CustomFields(m.Name))
            Next
            If pattern IsNot Nothing Then
                Dim info As New RecurrenceInfo
                info.CopyFrom(pattern.RecurrenceInfo)
                info.Index = a.RecurrenceIndex
                e.Add(info.ToElement())
            ElseIf a.Type = AppointmentType.Pattern Then
                e.Add(a.RecurrenceInfo.ToElement())
            End If
            Return e
        End Function

        ''' <summary>Text as is; dates and numbers in invariant form; byte arrays as "~Xtra#Base64" text; other objects as "~Xtra#Base64" of their binary serialization.</summary>
        Friend Shared Function EncodeValue(value As Object) As String
            If TypeOf value Is String Then Return CStr(value)
            If TypeOf value Is DateTime Then Return CDate(value).ToString(RecurrenceInfo.DateFormat, CultureInfo.InvariantCulture)
            If TypeOf value Is Boolean Then Return If(CBool(value), "true", "false")
            If TypeOf value Is Byte() Then Return "~Xtra#Base64" & Convert.ToBase64String(DirectCast(value, Byte()))
            If TypeOf value Is IConvertible Then Return Convert.ToString(value, CultureInfo.InvariantCulture)
            If TypeOf value Is Guid Then Return value.ToString()
            Using ms As New MemoryStream
                Dim formatter As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter()
                formatter.Serialize(ms, value)
                Return "~Xtra#Base64" & Convert.ToBase64String(ms.ToArray())
            End Using
        End Function

        ''' <summary>"~Xtra#Base64" text gives back the object it serializes, or its bytes; "~Xtra#Array" gives bytes; other text stays text.</summary>
        Friend Shared Function DecodeValue(text As String) As Object
            If text.StartsWith("~Xtra#Base64", StringComparison.OrdinalIgnoreCase) Then
                Dim bytes As Byte()
                Try
                    bytes = Convert.FromBase64String(text.Substring(12))
                Catch
                    Return text
                End Try
                ' A binary-serialization stream starts with record 0 and version 1.0.
                If bytes.Length > 17 AndAlso bytes(0) = 0 AndAlso bytes(9) = 1 AndAlso bytes(13) = 0 Then
                    Try
                        Using ms As New MemoryStream(bytes)
                            Return New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter().Deserialize(ms)
                        End Using
                    Catch
                    End Try
                End If
                Return bytes
            End If
            If text.StartsWith("~Xtra#Array", StringComparison.OrdinalIgnoreCase) Then
                Dim bytes As New List(Of Byte)
                For Each part In text.Substring(11).Split(","c)
                    Dim b As Byte
                    If Byte.TryParse(part.Trim(), b) Then bytes.Add(b)
                Next
                Return bytes.ToArray()
            End If
            Return text
        End Function
    End Class

    ''' <summary>Keeps the appointments and answers which of them fall in a time interval.</summary>
    <ToolboxItem(True)>
    Public Class SchedulerDataStorage
        Inherits Component

        Public Sub New()
            Appointments = New AppointmentStorage(Me)
        End Sub
        Public Sub New(container As IContainer)
            Me.New()
            If container IsNot Nothing Then container.Add(Me)
        End Sub

        Public ReadOnly Property Appointments As AppointmentStorage
        Public Property TimeZoneId As String = ""

        Public Event AppointmentsInserted As PersistentObjectsEventHandler
        Public Event AppointmentsChanged As PersistentObjectsEventHandler
        Public Event AppointmentsDeleted As PersistentObjectsEventHandler
        Public Event AppointmentDeleting As PersistentObjectCancelEventHandler

        Friend Sub OnInserted(a As Appointment)
            RaiseEvent AppointmentsInserted(Me, New PersistentObjectsEventArgs(New AppointmentBaseCollection From {a}))
        End Sub
        Friend Sub OnChanged(a As Appointment)
            RaiseEvent AppointmentsChanged(Me, New PersistentObjectsEventArgs(New AppointmentBaseCollection From {a}))
        End Sub
        Friend Sub OnDeleted(a As Appointment)
            RaiseEvent AppointmentsDeleted(Me, New PersistentObjectsEventArgs(New AppointmentBaseCollection From {a}))
        End Sub
        Friend Function OnDeleting(a As Appointment) As Boolean
            Dim e As New PersistentObjectCancelEventArgs(a)
            RaiseEvent AppointmentDeleting(Me, e)
            Return Not e.Cancel
        End Function

        Public Function CreateAppointment(type As AppointmentType) As Appointment
            Dim a As New Appointment(type)
            a.TimeZoneId = TimeZoneId
            Return a
        End Function
        Public Function CreateAppointment(type As AppointmentType, start As DateTime, [end] As DateTime) As Appointment
            Dim a = CreateAppointment(type)
            a.Start = start : a.End = [end]
            If a.RecurrenceInfo IsNot Nothing Then a.RecurrenceInfo.Start = start
            Return a
        End Function
        Public Function CreateAppointment(type As AppointmentType, start As DateTime, [end] As DateTime, subject As String) As Appointment
            Dim a = CreateAppointment(type, start, [end])
            a.Subject = subject
            Return a
        End Function
        Public Function CreateAppointment(type As AppointmentType, start As DateTime, duration As TimeSpan, subject As String) As Appointment
            Return CreateAppointment(type, start, start + duration, subject)
        End Function

        Public Sub SetAppointmentId(appointment As Appointment, id As Object)
            appointment.SetId(id)
        End Sub

        ''' <summary>Normal appointments that overlap the interval, and each pattern's occurrences (or its changed exceptions) that do.</summary>
        Public Function GetAppointments(interval As TimeInterval) As AppointmentBaseCollection
            Dim result As New AppointmentBaseCollection
            For Each a In Appointments.Items.ToList()
                If a.Type = AppointmentType.Pattern Then
                    Dim length = a.Duration
                    Dim calculator = OccurrenceCalculator.CreateInstance(a.RecurrenceInfo)
                    For Each item In calculator.Starts(interval.Start - length)
                        If item.Value >= interval.End Then Exit For
                        If Not interval.IntersectsWith(item.Value, item.Value + length) Then Continue For
                        Dim index = item.Key
                        If a.Exceptions.Any(Function(ex) ex.RecurrenceIndex = index) Then Continue For
                        result.Add(a.CreateOccurrence(item.Key, item.Value))
                    Next
                    For Each ex In a.Exceptions
                        If ex.Type = AppointmentType.ChangedOccurrence AndAlso interval.IntersectsWith(ex.Start, ex.End) Then result.Add(ex)
                    Next
                ElseIf interval.IntersectsWith(a.Start, a.End) Then
                    result.Add(a)
                End If
            Next
            Return result
        End Function
        Public Function GetAppointments(start As DateTime, [end] As DateTime) As AppointmentBaseCollection
            Return GetAppointments(New TimeInterval(start, [end]))
        End Function

        ''' <summary>
        ''' The body is empty in this stub. In DevExpress, RefreshData reloads the appointments from
        ''' the bound data source. Here only setting Appointments.DataSource or DataMember again
        ''' reloads them.
        ''' </summary>
        Public Sub RefreshData()
        End Sub
    End Class

    Public Enum SchedulerMenuItemId
        [Custom] = 0
        DefaultMenu
        AppointmentMenu
        RulerMenu
        NewAppointment
        NewAllDayEvent
        NewRecurringAppointment
        NewRecurringEvent
        OpenAppointment
        EditSeries
        DeleteAppointment
        ChangeAppointmentLabel
        ChangeAppointmentStatus
        DayViewNewAllDayEventItem
        DayViewNewRecurringAllDayEventItem
        GotoToday
    End Enum

    <Flags>
    Public Enum RecurrenceFormEditors
        None = 0
        Hourly = 1
        Daily = 2
        Weekly = 4
        Monthly = 8
        Yearly = 16
        Minutely = 32
        All = 63
    End Enum

    Public Class SchedulerMenuItem
        Inherits DevExpress.Utils.Menu.DXMenuItem
        Public Sub New()
        End Sub
        Public Sub New(caption As String)
            MyBase.New(caption)
        End Sub
        Public Sub New(caption As String, click As EventHandler)
            MyBase.New(caption, click)
        End Sub
        Public Property Id As SchedulerMenuItemId = SchedulerMenuItemId.Custom
    End Class

    ''' <summary>The scheduler's context menu; the handler can remove items by id or add its own.</summary>
    Public Class SchedulerPopupMenu
        Inherits DevExpress.Utils.Menu.DXPopupMenu
        Public Sub New(id As SchedulerMenuItemId)
            Me.Id = id
        End Sub
        Public Property Id As SchedulerMenuItemId
        Public Function RemoveMenuItem(id As SchedulerMenuItemId) As Boolean
            Dim item = Items.OfType(Of SchedulerMenuItem)().FirstOrDefault(Function(i) i.Id = id)
            If item Is Nothing Then Return False
            Items.Remove(item)
            Return True
        End Function
    End Class

    Public Class PopupMenuShowingEventArgs
        Inherits EventArgs
        Public Sub New(menu As SchedulerPopupMenu)
            Me.Menu = menu
        End Sub
        Public Property Menu As SchedulerPopupMenu
    End Class

    Public Class AppointmentEventArgs
        Inherits EventArgs
        Public Sub New(appointment As Appointment)
            Me.Appointment = appointment
        End Sub
        Public ReadOnly Property Appointment As Appointment
    End Class

    Public Class AppointmentFormEventArgs
        Inherits AppointmentEventArgs
        Public Sub New(appointment As Appointment, openRecurrenceForm As Boolean)
            MyBase.New(appointment)
            Me.OpenRecurrenceForm = openRecurrenceForm
        End Sub
        Public Property Handled As Boolean
        Public Property DialogResult As DialogResult = DialogResult.None
        Public ReadOnly Property OpenRecurrenceForm As Boolean
    End Class

    Public Class CustomDrawObjectEventArgs
        Inherits EventArgs
        Private ReadOnly drawDefaultAction As Action
        ''' <summary>
        ''' Cache receives the row's Graphics object itself. In DevExpress it is a GraphicsCache
        ''' that wraps the drawing surface.
        ''' </summary>
        Public Sub New(objectInfo As Object, cache As Object, bounds As Rectangle, drawDefault As Action)
            Me.ObjectInfo = objectInfo : Me.Cache = cache : Me.Bounds = bounds : drawDefaultAction = drawDefault
        End Sub
        Public ReadOnly Property ObjectInfo As Object
        ''' <summary>The drawing surface: the Graphics of the row, handed to the handler's drawing calls.</summary>
        Public ReadOnly Property Cache As Object
        Public ReadOnly Property Bounds As Rectangle
        Public Property Handled As Boolean
        Public Sub DrawDefault()
            If drawDefaultAction IsNot Nothing Then drawDefaultAction()
        End Sub
    End Class

    Public Delegate Sub AppointmentEventHandler(sender As Object, e As AppointmentEventArgs)
    Public Delegate Sub AppointmentFormEventHandler(sender As Object, e As AppointmentFormEventArgs)
    Public Delegate Sub PopupMenuShowingEventHandler(sender As Object, e As PopupMenuShowingEventArgs)
    Public Delegate Sub CustomDrawObjectEventHandler(sender As Object, e As CustomDrawObjectEventArgs)

    Public Class SchedulerOptionsCustomization
        Public Property AllowAppointmentCreate As UsedAppointmentType = UsedAppointmentType.All
        Public Property AllowAppointmentEdit As UsedAppointmentType = UsedAppointmentType.All
        Public Property AllowAppointmentDelete As UsedAppointmentType = UsedAppointmentType.All
        Public Property AllowAppointmentDrag As UsedAppointmentType = UsedAppointmentType.All
        Public Property AllowAppointmentResize As UsedAppointmentType = UsedAppointmentType.All
        Public Property AllowAppointmentCopy As UsedAppointmentType = UsedAppointmentType.All
        Public Property RecurrenceFormEditors As RecurrenceFormEditors = RecurrenceFormEditors.All
    End Class

    Public Class SchedulerOptionsBehavior
        Public Property UseAsyncMode As Boolean
    End Class

    ''' <summary>
    ''' Shows the storage's appointments as rows of a list (subject, start, end, recurrence); the
    ''' selected rows are the selected appointments, a double click opens the edit form (the one the
    ''' EditAppointmentFormShowing handler shows; no handler, no edit), a right click the appointment menu.
    ''' Where OptionsCustomization's AllowAppointmentCreate, Edit or Delete is None, nothing is created,
    ''' opened for edit or deleted.
    ''' </summary>
    Public Class SchedulerControl
        Inherits UserControl
        Private ReadOnly list As New ListView With {.Dock = DockStyle.Fill, .View = View.Details, .FullRowSelect = True, .HideSelection = False, .OwnerDraw = True}
        Private m_DataStorage As SchedulerDataStorage
        Private shownFrom As DateTime = DateTime.Today

        Public Sub New()
            list.Columns.Add("Subject", 200)
            list.Columns.Add("Start", 140)
            list.Columns.Add("End", 140)
            list.Columns.Add("Recurrence", 120)
            Controls.Add(list)
            AddHandler list.DoubleClick, Sub() EditSelected()
            AddHandler list.MouseUp, AddressOf ListMouseUp
            AddHandler list.DrawColumnHeader, Sub(s, e) e.DrawDefault = True
            AddHandler list.DrawSubItem, AddressOf ListDrawSubItem
        End Sub

        Public ReadOnly Property OptionsCustomization As New SchedulerOptionsCustomization
        Public ReadOnly Property OptionsBehavior As New SchedulerOptionsBehavior
        Public Property Start As DateTime
            Get
                Return shownFrom
            End Get
            Set(value As DateTime)
                shownFrom = value.Date
                RefreshData()
            End Set
        End Property

        Public Property DataStorage As SchedulerDataStorage
            Get
                Return m_DataStorage
            End Get
            Set(value As SchedulerDataStorage)
                If m_DataStorage IsNot Nothing Then
                    RemoveHandler m_DataStorage.AppointmentsInserted, AddressOf StorageChanged
                    RemoveHandler m_DataStorage.AppointmentsChanged, AddressOf StorageChanged
                    RemoveHandler m_DataStorage.AppointmentsDeleted, AddressOf StorageChanged
                End If
                m_DataStorage = value
                If value IsNot Nothing Then
                    AddHandler value.AppointmentsInserted, AddressOf StorageChanged
                    AddHandler value.AppointmentsChanged, AddressOf StorageChanged
                    AddHandler value.AppointmentsDeleted, AddressOf StorageChanged
                End If
                RefreshData()
            End Set
        End Property

        Public Event InitNewAppointment As AppointmentEventHandler
        Public Event EditAppointmentFormShowing As AppointmentFormEventHandler
        Public Event PopupMenuShowing As PopupMenuShowingEventHandler
        Public Event CustomDrawAppointmentBackground As CustomDrawObjectEventHandler

        Public ReadOnly Property SelectedAppointments As AppointmentBaseCollection
            Get
                Return New AppointmentBaseCollection(list.SelectedItems.Cast(Of ListViewItem)().Select(Function(item) DirectCast(item.Tag, Appointment)))
            End Get
        End Property

        Public Sub GoToDate(value As DateTime)
            Start = value
        End Sub

        Private refreshPending As Boolean

        ' A storage changed while the control is hidden is listed again when it shows.
        Private Sub StorageChanged(sender As Object, e As PersistentObjectsEventArgs)
            If IsHandleCreated AndAlso Visible Then RefreshData() Else refreshPending = True
        End Sub

        Protected Overrides Sub OnVisibleChanged(e As EventArgs)
            MyBase.OnVisibleChanged(e)
            If Visible AndAlso refreshPending Then RefreshData()
        End Sub

        ''' <summary>Lists the occurrences of the shown day.</summary>
        Public Sub RefreshData()
            refreshPending = False
            list.BeginUpdate()
            list.Items.Clear()
            If m_DataStorage IsNot Nothing Then
                For Each a In m_DataStorage.GetAppointments(New TimeInterval(shownFrom, shownFrom.AddDays(1))).OrderBy(Function(item) item.Start)
                    Dim row As New ListViewItem(New String() {a.Subject, a.Start.ToString("g"), a.End.ToString("g"), If(a.IsRecurring, a.RecurrenceInfo.Type.ToString(), "")}) With {.Tag = a}
                    list.Items.Add(row)
                Next
            End If
            list.EndUpdate()
        End Sub

        ''' <summary>Starts a new appointment at the given time, lets the handler set it up, and opens the edit form.</summary>
        Public Sub CreateNewAppointment(start As DateTime)
            If m_DataStorage Is Nothing OrElse OptionsCustomization.AllowAppointmentCreate = UsedAppointmentType.None Then Return
            Dim a = m_DataStorage.CreateAppointment(AppointmentType.Normal, start, start.AddMinutes(30))
            RaiseEvent InitNewAppointment(Me, New AppointmentEventArgs(a))
            If ShowEditForm(a, False) = DialogResult.OK Then m_DataStorage.Appointments.Add(a)
        End Sub

        Friend Sub EditSelected()
            ' Only None is tested here, so a value such as NonRecurring still lets a recurring
            ' appointment be opened. DevExpress allows editing only for the appointment kinds the
            ' flags name.
            If list.SelectedItems.Count = 0 OrElse OptionsCustomization.AllowAppointmentEdit = UsedAppointmentType.None Then Return
            Dim a = DirectCast(list.SelectedItems(0).Tag, Appointment)
            ' An occurrence always opens its pattern here, without asking. DevExpress first asks
            ' whether to open this occurrence or the whole series.
            Dim target = If(a.Type = AppointmentType.Occurrence, a.RecurrencePattern, a)
            If ShowEditForm(target, False) = DialogResult.OK Then m_DataStorage.Appointments.NotifyChanged(target)
        End Sub

        Private Function ShowEditForm(a As Appointment, openRecurrenceForm As Boolean) As DialogResult
            Dim e As New AppointmentFormEventArgs(a, openRecurrenceForm)
            RaiseEvent EditAppointmentFormShowing(Me, e)
            ' Handled is never read, so the handler's DialogResult decides the outcome either way
            ' and no built-in form ever appears. In DevExpress the control shows its own
            ' appointment form when a handler leaves Handled False.
            Return e.DialogResult
        End Function

        Private Sub ListMouseUp(sender As Object, e As MouseEventArgs)
            If e.Button <> MouseButtons.Right Then Return
            Dim onItem = list.GetItemAt(e.X, e.Y) IsNot Nothing
            Dim menu As New SchedulerPopupMenu(If(onItem, SchedulerMenuItemId.AppointmentMenu, SchedulerMenuItemId.DefaultMenu))
            If onItem Then
                menu.Items.Add(New SchedulerMenuItem("Open", Sub() EditSelected()) With {.Id = SchedulerMenuItemId.OpenAppointment})
                menu.Items.Add(New SchedulerMenuItem("Edit Series", Sub() EditSelected()) With {.Id = SchedulerMenuItemId.EditSeries})
                menu.Items.Add(New SchedulerMenuItem("Delete", Sub() DeleteSelected()) With {.Id = SchedulerMenuItemId.DeleteAppointment})
                ' Label As here, and New All Day Event and New Recurring Event below, carry no
                ' click action, so choosing them does nothing. In DevExpress they open a label
                ' submenu or create such an appointment.
                menu.Items.Add(New SchedulerMenuItem("Label As") With {.Id = SchedulerMenuItemId.ChangeAppointmentLabel})
            Else
                menu.Items.Add(New SchedulerMenuItem("New Appointment", Sub() CreateNewAppointment(DateTime.Now)) With {.Id = SchedulerMenuItemId.NewAppointment})
                menu.Items.Add(New SchedulerMenuItem("New All Day Event") With {.Id = SchedulerMenuItemId.DayViewNewAllDayEventItem})
                menu.Items.Add(New SchedulerMenuItem("New Recurring Event") With {.Id = SchedulerMenuItemId.DayViewNewRecurringAllDayEventItem})
                menu.Items.Add(New SchedulerMenuItem("Go to Today", Sub() GoToDate(DateTime.Today)) With {.Id = SchedulerMenuItemId.GotoToday})
            End If
            Dim args As New PopupMenuShowingEventArgs(menu)
            RaiseEvent PopupMenuShowing(Me, args)
            If args.Menu IsNot Nothing AndAlso args.Menu.Items.Count > 0 Then args.Menu.ShowPopup(list, e.Location)
        End Sub

        Friend Sub DeleteSelected()
            ' Only None blocks deletion here. DevExpress also honours Recurring and NonRecurring,
            ' letting only those kinds be deleted.
            If OptionsCustomization.AllowAppointmentDelete = UsedAppointmentType.None Then Return
            For Each a In SelectedAppointments
                ' An occurrence removes its whole pattern, together with all its exceptions, and
                ' no confirmation is asked. DevExpress asks whether to delete just this occurrence
                ' or the series.
                Dim target = If(a.Type = AppointmentType.Occurrence, a.RecurrencePattern, a)
                If target IsNot Nothing AndAlso m_DataStorage.Appointments.Items.Contains(target) Then m_DataStorage.Appointments.Remove(target)
            Next
        End Sub

        Private Sub ListDrawSubItem(sender As Object, e As DrawListViewSubItemEventArgs)
            If e.ColumnIndex = 0 Then
                Dim info As New Drawing.AppointmentViewInfo(DirectCast(e.Item.Tag, Appointment), e.Item.Bounds)
                Dim args As New CustomDrawObjectEventArgs(info, e.Graphics, e.Item.Bounds, Sub() e.DrawBackground())
                RaiseEvent CustomDrawAppointmentBackground(Me, args)
                If Not args.Handled Then e.DrawBackground()
            Else
                e.DrawBackground()
            End If
            e.DrawText()
        End Sub
    End Class

End Namespace

Namespace DevExpress.XtraScheduler.Drawing
    Public Class AppointmentViewInfo
        Public Sub New(appointment As Appointment, bounds As Rectangle)
            Me.Appointment = appointment : Me.Bounds = bounds
        End Sub
        Public ReadOnly Property Appointment As Appointment
        Public ReadOnly Property Bounds As Rectangle
    End Class
End Namespace

Namespace DevExpress.XtraScheduler.Localization
    Public Enum SchedulerStringId
        Form_AppointmentForm
        Msg_ErrorObjectDeleted
        Msg_OtherUserRemoveAppointment
        Caption_NextAppointment
        Caption_PrevAppointment
        ResourceDialogTitle
        NextDayActionCaption
        PrevDayActionCaption
        ShowWholeDay
        ShowWorkTimeOnly
        SwitchView
    End Enum

    ''' <summary>The scheduler's captions; the program's localizer replaces some. Active holds the one in use.</summary>
    Public Class SchedulerLocalizer
        Public Shared Property Active As SchedulerLocalizer = New SchedulerLocalizer
        Public Overridable Function GetLocalizedString(id As SchedulerStringId) As String
            Select Case id
                Case SchedulerStringId.Form_AppointmentForm : Return "{0} - Appointment"
                Case SchedulerStringId.Msg_ErrorObjectDeleted : Return "The appointment has been deleted by another user."
                Case SchedulerStringId.Caption_NextAppointment : Return "Next Appointment"
                Case SchedulerStringId.Caption_PrevAppointment : Return "Previous Appointment"
                Case SchedulerStringId.NextDayActionCaption : Return "Next Day"
                Case SchedulerStringId.PrevDayActionCaption : Return "Previous Day"
                Case SchedulerStringId.ShowWholeDay : Return "Show Whole Day"
                Case SchedulerStringId.ShowWorkTimeOnly : Return "Show Work Time Only"
                Case SchedulerStringId.SwitchView : Return "Switch View"
            End Select
            ' Ids without a caption above, namely Msg_OtherUserRemoveAppointment and
            ' ResourceDialogTitle, come back as their enum names in this stub. DevExpress has a
            ' built-in English text for each id.
            Return id.ToString()
        End Function
    End Class
End Namespace
