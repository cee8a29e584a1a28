' Stands in for DevExpress XtraVerticalGrid (with Rows and Events): a PropertyGrid whose rows are the selected object's properties.
Imports System.ComponentModel
Imports DevExpress.XtraVerticalGrid.Events
Imports DevExpress.XtraVerticalGrid.Rows

Namespace DevExpress.XtraVerticalGrid

    Public Class PropertyGridControl
        Inherits PropertyGrid
        Implements System.ComponentModel.ISupportInitialize
        Public Sub BeginInit() Implements System.ComponentModel.ISupportInitialize.BeginInit
        End Sub
        Public Sub EndInit() Implements System.ComponentModel.ISupportInitialize.EndInit
        End Sub

        Private _selected As Object
        Private _selectedMany As Object()
        ''' <summary>
        ''' Rows added, removed or edited here change nothing on screen in this stub, unlike
        ''' DevExpress, where this collection defines the rows the grid shows; BuildRows clears it
        ''' and refills it from the selected object's browsable properties.
        ''' </summary>
        Public ReadOnly Property Rows As New VGridRows()
        Public ReadOnly Property OptionsView As New PGridOptionsView()
        Public ReadOnly Property OptionsBehavior As PGridOptionsBehavior
        Public Property BandsInterval As Integer
        Public Property RecordWidth As Integer = 100
        Public Property RowHeaderWidth As Integer = 100

        Public Event CellValueChanged As CellValueChangedEventHandler
        ''' <summary>
        ''' This event is never raised in this stub, unlike DevExpress, which raises
        ''' CellValueChanging while the user edits a cell, before the value is posted.
        ''' </summary>
        Public Event CellValueChanging As CellValueChangedEventHandler
        Public Event CustomPropertyDescriptors As CustomPropertyDescriptorsEventHandler
        Public Event RowChanged As RowChangedEventHandler

        Public Sub New()
            OptionsBehavior = New PGridOptionsBehavior(Me)
            ToolbarVisible = False
            HelpVisible = False
        End Sub

        ' The grid shows the object through a descriptor that lets CustomPropertyDescriptors handlers change its rows.
        Public Shadows Property SelectedObject As Object
            Get
                Return _selected
            End Get
            Set(value As Object)
                _selected = value
                _selectedMany = If(value Is Nothing, New Object() {}, {value})
                MyBase.SelectedObject = If(value Is Nothing, Nothing, New FilteredDescriptor(Me, value))
                BuildRows()
            End Set
        End Property

        Public Shadows Property SelectedObjects As Object()
            Get
                Return If(_selectedMany, New Object() {})
            End Get
            Set(value As Object())
                _selectedMany = If(value, New Object() {})
                _selected = If(_selectedMany.Length > 0, _selectedMany(0), Nothing)
                MyBase.SelectedObjects = _selectedMany.Select(Function(o) CObj(New FilteredDescriptor(Me, o))).ToArray()
                BuildRows()
            End Set
        End Property

        Friend Function FilterProperties(instance As Object, props As PropertyDescriptorCollection) As PropertyDescriptorCollection
            Dim args As New CustomPropertyDescriptorsEventArgs(props, instance)
            RaiseEvent CustomPropertyDescriptors(Me, args)
            Return args.Properties
        End Function

        Public Sub RetrieveFields()
            BuildRows()
        End Sub

        Private Sub BuildRows()
            Rows.Clear()
            If _selected Is Nothing Then Return
            For Each p As PropertyDescriptor In FilterProperties(_selected, TypeDescriptor.GetProperties(_selected))
                If Not p.IsBrowsable Then Continue For
                Dim r As New EditorRow(p.Name) With {.Name = "row" & p.Name}
                r.Properties.Caption = p.DisplayName
                r.Properties.ReadOnly = p.IsReadOnly
                Rows.Add(r)
            Next
        End Sub

        Public Function GetRowByFieldName(fieldName As String) As BaseRow
            Return Rows.FirstOrDefault(Function(r) r.Properties.FieldName = fieldName)
        End Function

        ' The in-place editor is the grid's text box while it has the keyboard and holds a value the row does not have yet; else no edit is under way.
        Public ReadOnly Property EditingValue As Object
            Get
                Dim item = SelectedGridItem
                Dim box = FocusedBox(Me)
                Return If(item Is Nothing OrElse box Is Nothing OrElse box.Text = Convert.ToString(item.Value), Nothing, box.Text)
            End Get
        End Property

        Private Shared Function FocusedBox(c As Control) As TextBox
            If TypeOf c Is TextBox AndAlso c.Focused Then Return CType(c, TextBox)
            For Each k As Control In c.Controls
                If k.ContainsFocus Then Return FocusedBox(k)
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' The setter ignores its value in this stub, unlike DevExpress, where setting FocusedRow
        ''' moves focus to that row; the getter finds the row by the selected item's property name.
        ''' </summary>
        Public Property FocusedRow As BaseRow
            Get
                Dim item = SelectedGridItem
                If item Is Nothing OrElse item.PropertyDescriptor Is Nothing Then Return Nothing
                Return GetRowByFieldName(item.PropertyDescriptor.Name)
            End Get
            Set(value As BaseRow)
            End Set
        End Property

        Public Sub ExpandAllRows()
            ExpandAllGridItems()
        End Sub

        Public Sub CollapseAllRows()
            CollapseAllGridItems()
        End Sub

        Public Sub UpdateRows()
            Refresh()
        End Sub

        ''' <summary>
        ''' Does nothing in this stub, unlike DevExpress, where CloseEditor ends the active in-place
        ''' edit.
        ''' </summary>
        Public Sub CloseEditor()
        End Sub

        ''' <summary>
        ''' Does nothing in this stub, unlike DevExpress, where PostEditor saves the active editor's
        ''' value to the row; here a value still in the text box reaches the property only when the
        ''' grid commits it itself.
        ''' </summary>
        Public Sub PostEditor()
        End Sub

        ' Mono's grid files a category's rows under a row whose caption is that category's name (Folder Locations' "Bridgit AI"
        ' took the Bridgit AI rows, API Key among them, where no value can be read or typed); such rows get their own category back.
        Protected Overrides Sub OnSelectedObjectsChanged(e As EventArgs)
            Const f = Reflection.BindingFlags.Public Or Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance
            Dim root = TryCast(GetType(PropertyGrid).GetField("root_grid_item", f)?.GetValue(Me), GridItem)
            For Each item In If(root Is Nothing OrElse (PropertySort And System.Windows.Forms.PropertySort.Categorized) = 0, New GridItem() {}, root.GridItems.Cast(Of GridItem)().SelectMany(Function(c) c.GridItems.Cast(Of GridItem)()).ToArray())
                Dim kept = CType(GetType(PropertyGrid).Assembly.GetType("System.Windows.Forms.PropertyGridInternal.GridEntry").GetField("grid_items", f).GetValue(item), GridItemCollection)
                Dim strays = kept.Cast(Of GridItem)().Where(Function(k) k.PropertyDescriptor?.Category = item.Label AndAlso Not k.PropertyDescriptor.ComponentType.IsInstanceOfType(item.Value)).ToArray()
                If strays.Length = 0 Then Continue For
                Dim category = CType(Activator.CreateInstance(GetType(PropertyGrid).Assembly.GetType("System.Windows.Forms.PropertyGridInternal.CategoryGridEntry"), f, Nothing, {Me, item.Label, root}, Nothing), GridItem)
                category.Expanded = True
                Dim add = GetType(GridItemCollection).GetMethod("Add", f)
                Dim others = kept.Cast(Of GridItem)().Except(strays).ToArray()
                GetType(GridItemCollection).GetMethod("Clear", f).Invoke(kept, Nothing)
                For Each k In others
                    add.Invoke(kept, {k})
                Next
                For Each k In strays
                    add.Invoke(category.GridItems, {k})
                    k.GetType().GetMethod("SetParent", f).Invoke(k, {category})
                Next
                add.Invoke(root.GridItems, {category})
            Next
            Invalidate(True)
            MyBase.OnSelectedObjectsChanged(e)
        End Sub

        Protected Overrides Sub OnPropertyValueChanged(e As PropertyValueChangedEventArgs)
            MyBase.OnPropertyValueChanged(e)
            Dim pd = e.ChangedItem.PropertyDescriptor
            Dim row = If(pd Is Nothing, Nothing, GetRowByFieldName(pd.Name))
            If row Is Nothing AndAlso pd IsNot Nothing Then row = New EditorRow(pd.Name) With {.Name = "row" & pd.Name}
            Dim typed = e.ChangedItem.Value
            Dim args As New CellValueChangedEventArgs(row, typed)
            RaiseEvent CellValueChanged(Me, args)
            ' A handler that puts another value in the event gives the property that value (one that sets the property itself keeps it).
            If pd IsNot Nothing AndAlso Not pd.IsReadOnly AndAlso Not Object.Equals(args.Value, typed) AndAlso _selected IsNot Nothing AndAlso pd.ComponentType.IsInstanceOfType(_selected) Then
                pd.SetValue(_selected, args.Value)
                Refresh()
            End If
            If row IsNot Nothing Then RaiseEvent RowChanged(Me, New RowChangedEventArgs(row))
        End Sub

        ' Wraps the shown object so the grid's property list passes through CustomPropertyDescriptors.
        Private Class FilteredDescriptor
            Inherits CustomTypeDescriptor

            Private ReadOnly _grid As PropertyGridControl
            Private ReadOnly _instance As Object

            Public Sub New(grid As PropertyGridControl, instance As Object)
                MyBase.New(TypeDescriptor.GetProvider(instance).GetTypeDescriptor(instance))
                _grid = grid
                _instance = instance
            End Sub

            Public Overrides Function GetProperties() As PropertyDescriptorCollection
                Return _grid.FilterProperties(_instance, MyBase.GetProperties())
            End Function

            Public Overrides Function GetProperties(attributes As Attribute()) As PropertyDescriptorCollection
                Return _grid.FilterProperties(_instance, MyBase.GetProperties(attributes))
            End Function

            Public Overrides Function GetPropertyOwner(pd As PropertyDescriptor) As Object
                Return _instance
            End Function
        End Class
    End Class

    Public Class VGridControl
        Inherits PropertyGridControl
    End Class

    ' Shows the description of the property focused in its grid.
    Public Class PropertyDescriptionControl
        Inherits Label

        Private _grid As PropertyGrid

        Public Property PropertyGrid As PropertyGrid
            Get
                Return _grid
            End Get
            Set(value As PropertyGrid)
                If _grid IsNot Nothing Then RemoveHandler _grid.SelectedGridItemChanged, AddressOf ItemChanged
                _grid = value
                If _grid IsNot Nothing Then AddHandler _grid.SelectedGridItemChanged, AddressOf ItemChanged
            End Set
        End Property

        Private Sub ItemChanged(sender As Object, e As SelectedGridItemChangedEventArgs)
            Dim pd = If(e.NewSelection Is Nothing, Nothing, e.NewSelection.PropertyDescriptor)
            Text = If(pd Is Nothing, "", pd.DisplayName & vbCrLf & pd.Description)
        End Sub
    End Class

    Public Class PGridOptionsView
        Public Property AllowReadOnlyRowAppearance As Object
        Public Property FixedLineWidth As Integer = 2
        Public Property ShowRootCategories As Boolean = True
        Public Property ShowButtons As Boolean = True
        Public Property ShowFocusedFrame As Boolean = True
    End Class

    Public Class PGridOptionsBehavior
        Private ReadOnly _grid As PropertyGridControl

        Friend Sub New(grid As PropertyGridControl)
            _grid = grid
        End Sub

        Public Property PropertySort As PropertySort
            Get
                Return If(_grid.PropertySort = System.Windows.Forms.PropertySort.NoSort, PropertySort.NoSort,
                          If(_grid.PropertySort = System.Windows.Forms.PropertySort.Alphabetical, PropertySort.Alphabetical, PropertySort.Categorized))
            End Get
            Set(value As PropertySort)
                _grid.PropertySort = If(value = PropertySort.NoSort, System.Windows.Forms.PropertySort.NoSort,
                                        If(value = PropertySort.Alphabetical, System.Windows.Forms.PropertySort.Alphabetical, System.Windows.Forms.PropertySort.CategorizedAlphabetical))
            End Set
        End Property

        ''' <summary>
        ''' Ignored by this stub, unlike DevExpress, where setting Editable to False keeps the user
        ''' from editing cells.
        ''' </summary>
        Public Property Editable As Boolean = True
        Public Property AllowDynamicRowLoading As Boolean = True
    End Class

    Public Enum PropertySort
        NoSort
        Alphabetical
        Categorized
    End Enum

End Namespace

Namespace DevExpress.XtraVerticalGrid.Rows

    Public Class BaseRow
        Public Property Name As String = ""
        ''' <summary>
        ''' Visible and Expanded are kept but never read in this stub, unlike DevExpress, where a
        ''' row whose Visible is False is hidden and Expanded shows or hides its child rows.
        ''' </summary>
        Public Property Visible As Boolean = True
        Public Property Expanded As Boolean = True
        Public Property Tag As Object
        Public ReadOnly Property Properties As New RowProperties()
        Public ReadOnly Property ChildRows As New VGridRows()
    End Class

    Public Class EditorRow
        Inherits BaseRow

        Public Sub New()
        End Sub

        Public Sub New(fieldName As String)
            Properties.FieldName = fieldName
        End Sub
    End Class

    Public Class CategoryRow
        Inherits BaseRow
    End Class

    Public Class PGridEditorRow
        Inherits EditorRow
    End Class

    Public Class RowProperties
        Public Property FieldName As String = ""
        Public Property Caption As String = ""
        Public Property [ReadOnly] As Boolean
        Public Property Value As Object
        Public Property RowEdit As Object
    End Class

    Public Class VGridRows
        Inherits List(Of BaseRow)
    End Class

End Namespace

Namespace DevExpress.XtraVerticalGrid.Events

    Public Delegate Sub CellValueChangedEventHandler(sender As Object, e As CellValueChangedEventArgs)

    Public Class CellValueChangedEventArgs
        Inherits EventArgs
        Public ReadOnly Property Row As BaseRow
        Public Property Value As Object
        Public Property RecordIndex As Integer

        Public Sub New(row As BaseRow, value As Object)
            Me.Row = row
            Me.Value = value
        End Sub
    End Class

    Public Delegate Sub CustomPropertyDescriptorsEventHandler(sender As Object, e As CustomPropertyDescriptorsEventArgs)

    Public Class CustomPropertyDescriptorsEventArgs
        Inherits EventArgs
        Public Property Properties As PropertyDescriptorCollection
        Public ReadOnly Property Source As Object
        Public ReadOnly Property Context As ITypeDescriptorContext

        Public Sub New(properties As PropertyDescriptorCollection, source As Object)
            Me.Properties = properties
            Me.Source = source
            Me.Context = New TopLevelContext(source)
        End Sub

        ' The grid asks for the selected object's own rows: a context with no parent property, as DevExpress gives at the top level.
        Private Class TopLevelContext
            Implements ITypeDescriptorContext
            Public ReadOnly Property Instance As Object Implements ITypeDescriptorContext.Instance
            Public ReadOnly Property Container As IContainer Implements ITypeDescriptorContext.Container
            Public ReadOnly Property PropertyDescriptor As PropertyDescriptor Implements ITypeDescriptorContext.PropertyDescriptor

            Public Sub New(instance As Object)
                Me.Instance = instance
            End Sub

            Public Sub OnComponentChanged() Implements ITypeDescriptorContext.OnComponentChanged
            End Sub

            Public Function OnComponentChanging() As Boolean Implements ITypeDescriptorContext.OnComponentChanging
                Return True
            End Function

            Public Function GetService(serviceType As Type) As Object Implements IServiceProvider.GetService
                Return Nothing
            End Function
        End Class
    End Class

    Public Delegate Sub RowChangedEventHandler(sender As Object, e As RowChangedEventArgs)

    Public Class RowChangedEventArgs
        Inherits EventArgs
        Public ReadOnly Property Row As BaseRow

        Public Sub New(row As BaseRow)
            Me.Row = row
        End Sub
    End Class

End Namespace
