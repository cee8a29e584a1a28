Option Compare Text

Imports System.ComponentModel
Imports System.Windows.Forms.Design

''' <summary>
''' A class to be used as the base class for custom editors that display UI for selecting values.
''' </summary>
Public MustInherit Class ViewPropertyEditorBase
    Inherits Drawing.Design.UITypeEditor
    ''' <summary>
    ''' Set on each EditValue and kept afterwards, so CloseDropDownWindow can reach the service that
    ''' showed the last control.
    ''' </summary>
    Protected IEditorService As IWindowsFormsEditorService

    Private WithEvents M_EditControl As Control

    Private m_EscapePressed As Boolean
    ''' <summary>
    ''' Gets a control that provides a UI for selecting values.
    ''' </summary>
    ''' <param name="PropertyName">The name of the property being edited.</param>
    ''' <param name="CurrentValue">The current value of the property.</param>
    ''' <returns></returns>
    Protected MustOverride Function GetEditControl(ByVal PropertyName As String, ByVal CurrentValue As Object) As Control

    ''' <summary>
    ''' Gets the result value to be assigned to a property depending on the user's selection.
    ''' </summary>
    ''' <param name="EditControl">A control used to select the value.</param>
    ''' <param name="PropertyName">The name of the property being edited.</param>
    ''' <param name="OldValue">The current value of the property.</param>
    ''' <returns></returns>
    Protected MustOverride Function GetEditedValue(ByVal EditControl As Control, ByVal PropertyName As String, ByVal OldValue As Object) As Object

    ''' <summary>
    ''' Builds the edit control only to choose the style. A Form opens modally; any other control,
    ''' or any failure while building it, gives a drop-down.
    ''' </summary>
    Public Overrides Function GetEditStyle(ByVal context As ITypeDescriptorContext) As Drawing.Design.UITypeEditorEditStyle
        Try
            Dim editControl = Me.GetEditControl(context.PropertyDescriptor.Name, context.PropertyDescriptor.GetValue(context.Instance))
            If TypeOf editControl Is Form Then
                Return Drawing.Design.UITypeEditorEditStyle.Modal
            End If
        Catch
        End Try
        Return Drawing.Design.UITypeEditorEditStyle.DropDown
    End Function

    ' Overrides EditValue to process the value using a UI editor.
    Public Overrides Function EditValue(ByVal context As ITypeDescriptorContext, ByVal provider As IServiceProvider, ByVal value As Object) As Object
        Try
            If context IsNot Nothing AndAlso provider IsNot Nothing Then
                Me.IEditorService = DirectCast(provider.GetService(GetType(IWindowsFormsEditorService)), IWindowsFormsEditorService)
                If Me.IEditorService IsNot Nothing Then
                    Dim propName As String = context.PropertyDescriptor.Name
                    Me.M_EditControl = Me.GetEditControl(propName, value)
                    If Me.M_EditControl IsNot Nothing Then
                        ' The editor instance serves every edit, so the Escape flag from a
                        ' previous edit must be cleared before the control is shown.
                        Me.m_EscapePressed = False
                        'Check whether the Editor is a Form or a UserControl
                        If TypeOf Me.M_EditControl Is Form Then
                            Me.IEditorService.ShowDialog(DirectCast(Me.M_EditControl, Form)) 'if a Form
                        Else
                            Me.IEditorService.DropDownControl(Me.M_EditControl) 'if a Control(UserControl)
                        End If
                        ' Escape keeps the incoming value untouched; otherwise the subclass reads
                        ' the result from the control.
                        Return If(Me.m_EscapePressed, value, Me.GetEditedValue(Me.M_EditControl, propName, value))
                    End If
                End If
            End If
        Catch ex As Exception
        End Try
        ' Reached when there is no context, provider, editor service or control, or when anything
        ' above throws; the base editor then returns the value unchanged.
        Return MyBase.EditValue(context, provider, value)
    End Function

    Public Function GetIWindowsFormsEditorService() As IWindowsFormsEditorService
        Return Me.IEditorService
    End Function

    ''' <summary>
    ''' Call this method to close the dropdown window when pressing the mouse over a row in the list box control.
    ''' </summary>
    Public Sub CloseDropDownWindow()
        If Me.IEditorService IsNot Nothing Then
            Me.IEditorService.CloseDropDown()
        End If
    End Sub

    ' Sets a state variable that indicates that the Esc key was pressed in the control.
    Private Sub M_EditControl_PreviewKeyDown(ByVal sender As Object, ByVal e As PreviewKeyDownEventArgs) Handles M_EditControl.PreviewKeyDown
        ' Recorded so EditValue discards the control's contents once the UI closes.
        If e.KeyCode = Keys.Escape Then
            Me.m_EscapePressed = True
        End If
    End Sub

End Class

''' <summary>
''' A class that provides an editor that displays UI for editing a list of view parameters.
''' </summary>
Public Class ViewParameterListBoxPropertyEditor
    Inherits ViewPropertyEditorBase

    ' The custom UI that allows you to select values.
    Private WithEvents MyListBox As ViewParameterForm = New ViewParameterForm()
    ''' <summary>
    ''' Set only while EditValue runs, so the parameters can be merged with the edited execution's
    ''' view.
    ''' </summary>
    Private m_EditingExecution As SchedulerExecution

    Public Overrides Function EditValue(ByVal context As ITypeDescriptorContext, ByVal provider As IServiceProvider, ByVal value As Object) As Object
        Try
            If context IsNot Nothing Then
                m_EditingExecution = TryCast(context.Instance, SchedulerExecution)
            End If
            Return MyBase.EditValue(context, provider, value)
        Finally
            ' Cleared in Finally because GetEditStyle also builds the form without passing through
            ' here, and it must never merge with a stale execution.
            m_EditingExecution = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Gets the parameter editor form.
    ''' </summary>
    ''' <param name="PropertyName">The property name.</param>
    ''' <param name="CurrentValue">The value to be edited.</param>
    ''' <returns></returns>
    Protected Overrides Function GetEditControl(ByVal PropertyName As String, ByVal CurrentValue As Object) As Control
        Try
            Dim editableParams = Me.GetParametersForEditor(CurrentValue)
            ' Values and OriginalList get separate clones, so edits in the form leave the original
            ' list as it was. The single form instance is refilled on every call.
            MyListBox.Values = New List(Of ViewParameter)()
            MyListBox.OriginalList = New List(Of ViewParameter)()
            ' Populate the editor with data.
            For Each p In editableParams
                MyListBox.Values.Add(p.Clone)
                MyListBox.OriginalList.Add(p.Clone) 'preserve original parameters
            Next
        Catch ex As Exception

        End Try
        Return MyListBox
    End Function

    Private Function GetParametersForEditor(ByVal CurrentValue As Object) As List(Of ViewParameter)
        Dim currentParams As List(Of ViewParameter) = Me.CloneParameters(CurrentValue)
        ' Without an execution or a view name, the current parameters are shown as they are.
        If Me.m_EditingExecution Is Nothing OrElse String.IsNullOrWhiteSpace(Me.m_EditingExecution.View) Then
            Return currentParams
        End If
        Try
            Dim viewInfo = CustomView.LoadView(Me.m_EditingExecution.View, False, True, Nothing)
            If viewInfo Is Nothing OrElse viewInfo.Parameters Is Nothing Then
                Return currentParams
            End If
            Return Me.MergeRuntimeValues(viewInfo.Parameters, currentParams)
        Catch ex As Exception
            ' A view that fails to load falls back to the current parameters instead of blocking
            ' the edit.
            Return currentParams
        End Try
    End Function

    ''' <summary>
    ''' Anything that is not a sequence of ViewParameter, including Nothing, gives an empty list;
    ''' Nothing entries are skipped.
    ''' </summary>
    Private Function CloneParameters(ByVal Parameters As Object) As List(Of ViewParameter)
        Dim result As New List(Of ViewParameter)()
        Dim parsedParameters = TryCast(Parameters, IEnumerable(Of ViewParameter))
        If parsedParameters Is Nothing Then
            Return result
        End If
        For Each item In parsedParameters
            If item IsNot Nothing Then
                result.Add(item.Clone())
            End If
        Next
        Return result
    End Function

    ''' <summary>
    ''' The view decides which parameters appear and in what order. Current values are copied in by
    ''' name, ignoring case, and the first duplicate name wins. Example: view A, B and current b=5,
    ''' C=x give A with its view value and B=5; C is dropped.
    ''' </summary>
    Private Function MergeRuntimeValues(ByVal ViewParameters As IEnumerable(Of ViewParameter), ByVal CurrentParameters As IEnumerable(Of ViewParameter)) As List(Of ViewParameter)
        Dim currentValues As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For Each currentParameter In CurrentParameters
            If currentParameter IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(currentParameter.Name) AndAlso Not currentValues.ContainsKey(currentParameter.Name) Then
                currentValues.Add(currentParameter.Name, currentParameter.Value)
            End If
        Next
        Dim result As New List(Of ViewParameter)()
        For Each parameter In ViewParameters
            If parameter Is Nothing Then
                Continue For
            End If
            Dim copy = parameter.Clone()
            If Not String.IsNullOrWhiteSpace(copy.Name) AndAlso currentValues.ContainsKey(copy.Name) Then
                copy.Value = currentValues(copy.Name)
            End If
            result.Add(copy)
        Next
        Return result
    End Function

    Protected Overrides Function GetEditedValue(ByVal EditControl As Control, ByVal PropertyName As String, ByVal OldValue As Object) As Object
        ' Returns the form's own Values list, the one the form edited.
        Return DirectCast(EditControl, ViewParameterForm).Values
    End Function


    Private Sub MyTreeView_Click(ByVal sender As Object, ByVal e As EventArgs) Handles MyListBox.Click
        ' Close the drop-down UI when the editor is clicked.
        Me.CloseDropDownWindow()
    End Sub
End Class

''' <summary>
''' A class that provides a type descriptor and property descriptors for a custom type.
''' </summary>
Public Class ViewParameterProvider
    Inherits TypeDescriptionProvider

    ''' <summary>
    ''' The default provider for ViewParameter is captured once and wrapped, so all other type
    ''' information still comes from it.
    ''' </summary>
    Private Shared ReadOnly baseProv As TypeDescriptionProvider = TypeDescriptor.GetProvider(GetType(ViewParameter))

    Public Sub New()
        MyBase.New(baseProv)
    End Sub

    Public Overrides Function GetTypeDescriptor(ByVal objectType As Type, ByVal instance As Object) As ICustomTypeDescriptor
        ' Only the parent descriptor is passed; ShouldShow finds each property's owner through it.
        Return New ViewParameterDescriptor(MyBase.GetTypeDescriptor(objectType, instance))
    End Function
End Class

''' <summary>
''' A class that shows or hides view parameter properties depending on the parameter type.
''' </summary>
Friend Class ViewParameterDescriptor
    Inherits CustomTypeDescriptor

    Private ReadOnly _instance As ViewParameter
    Private ReadOnly _parent As ICustomTypeDescriptor

    Public Sub New(ByVal parent As ICustomTypeDescriptor, ByVal instance As Object)
        Me._parent = parent
        Me._instance = TryCast(instance, ViewParameter)
    End Sub

    Public Sub New(ByVal parent As ICustomTypeDescriptor)
        MyBase.New(parent)
    End Sub

    Public Overrides Function GetProperties() As PropertyDescriptorCollection
        Return Me.GetProperties(New Attribute(-1) {})
    End Function
    Public Overrides Function GetProperties(ByVal attributes() As Attribute) As PropertyDescriptorCollection
        Dim pdc = MyBase.GetProperties(attributes)
        Dim props As New List(Of PropertyDescriptor)()
        For Each p In pdc.Cast(Of PropertyDescriptor)()
            If Me.ShouldShow(p) Then
                props.Add(p)
            End If
        Next
        ' Returned read-only so callers cannot alter the filtered set.
        Return New PropertyDescriptorCollection(props.ToArray(), True)
    End Function

    Private Function ShouldShow(ByVal p As PropertyDescriptor) As Boolean
        Dim owner = TryCast(Me.GetPropertyOwner(p), ViewParameter)
        ' Without a ViewParameter owner nothing is hidden.
        If owner Is Nothing Then
            Return True
        End If

        ' Under Option Compare Text this Select Case matches property names ignoring case, while
        ' the Type checks below are ordinal and therefore case-sensitive.
        Select Case p.Name
            Case "Value"
                Return owner.AllowValueEdit
            Case "DialogType"
                Return String.Equals(owner.Type, "Open Dialog", StringComparison.Ordinal)
            Case "DateTimePickerType", "DateFormat"
                Return String.Equals(owner.Type, "Date Time Picker", StringComparison.Ordinal)
            Case Else
                Return True
        End Select
    End Function
End Class
