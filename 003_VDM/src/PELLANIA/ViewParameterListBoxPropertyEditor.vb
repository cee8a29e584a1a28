Imports System.ComponentModel
Imports System.Drawing.Design
Imports System.Windows.Forms.Design
Namespace PELLANIA
''' <summary>
''' Base class for Property Editors that could display an arbitrary Control on their DropDown window.
''' </summary>
''' <remarks>
''' Those Editors must override the GetEditControl and GetEditedValue methods.
''' </remarks>
Public MustInherit Class ViewPropertyEditorBase
    Inherits UITypeEditor

#Region "Members"
    Protected IEditorService As IWindowsFormsEditorService
    Private WithEvents M_EditControl As Control
    Private mbEscPressed As Boolean
#End Region

#Region "Protected Abstract Methods"
    ''' <summary>
    ''' Retrieves the Control that must be presented to edit the current property.
    ''' </summary>
    ''' <param name="PropertyName">The Name of the property to edit.</param>
    ''' <param name="CurrentValue">The current value of the property.</param>
    ''' <returns>The Control to present to edit the current property.</returns>
    ''' <remarks>May be a Form.</remarks>
    Protected MustOverride Function GetEditControl(ByVal PropertyName As String, ByVal CurrentValue As Object) As Control

    ''' <summary>
    ''' Extracts the new value of the property from the edit control after the user closed it.
    ''' </summary>
    ''' <param name="EditControl">The editor control previously obtained from a call to GetEditControl.</param>
    ''' <param name="PropertyName">The Name of the property to edit.</param>
    ''' <param name="OldValue">The current value of the property.</param>
    ''' <returns>The new value of the property.</returns>
    Protected MustOverride Function GetEditedValue(ByVal EditControl As Control, ByVal PropertyName As String, ByVal OldValue As Object) As Object

#End Region

#Region "Overrides public methods"
    ''' <summary>
    ''' Gets the editing style of the APropertyName property.
    ''' </summary>
    ''' <param name="context">The Context, which must at least contain the name of the property to edit.</param>
    ''' <returns>DropDown for a Control, Modal for a Form.</returns>
    Public Overrides Function GetEditStyle(ByVal context As ITypeDescriptorContext) As UITypeEditorEditStyle
        Try
            ' Calling GetEditControl here is not free: the derived editor rebuilds its lists from
            ' the current value each time the style is asked for. A null context throws, which is
            ' caught, so the style becomes DropDown.
            Dim EditControl = GetEditControl(context.PropertyDescriptor.Name, context.PropertyDescriptor.GetValue(context.Instance))
            If TypeOf EditControl Is Form Then
                Return UITypeEditorEditStyle.Modal
            End If
        Catch
            ' Forget about exceptions in preparing the edit style
        End Try
        ' Reached when the control is not a Form or when building it failed.
        Return UITypeEditorEditStyle.DropDown
    End Function
    ''' <summary>
    ''' Edits the APropertyName property, creating the adequate Edit Control. It must have previously been configured.
    ''' </summary>
    ''' <param name="context">The Context, which must at least contain the name of the property to edit and its current value.</param>
    ''' <returns>The new value of the property.</returns>
    Public Overrides Function EditValue(ByVal context As ITypeDescriptorContext, ByVal provider As IServiceProvider, ByVal value As Object) As Object
        Try
            If context IsNot Nothing AndAlso provider IsNot Nothing Then
                ' Access To IWindowsFormsEditorService
                IEditorService = CType(provider.GetService(GetType(IWindowsFormsEditorService)), IWindowsFormsEditorService)
                If IEditorService IsNot Nothing Then
                    Dim PropertyName As String = context.PropertyDescriptor.Name
                    ' Retrieve the Control to display.
                    M_EditControl = GetEditControl(PropertyName, value)
                    If M_EditControl IsNot Nothing Then
                        ' Display it.
                        mbEscPressed = False
                        ' Both ShowDialog and DropDownControl block until the editor closes, so
                        ' the flag and the edited list are final when the next lines run.
                        If TypeOf M_EditControl Is Form Then
                            Dim dr = IEditorService.ShowDialog(CType(M_EditControl, Form))
                        Else
                            IEditorService.DropDownControl(M_EditControl)
                        End If
                        ' Check the result.
                        If mbEscPressed Then Return value
                        ' Without Escape, the list from the control replaces the old value even if
                        ' nothing was changed.
                        Return GetEditedValue(M_EditControl, PropertyName, value)
                    End If
                End If
            End If
        Catch Ex As Exception
            ' Forget about the exceptions and perform the default behaviour
        End Try
        ' Used when the context, provider or editor service is missing, when no control is
        ' returned, or after any exception.
        Return MyBase.EditValue(context, provider, value)
    End Function
#End Region

    Public Function GetIWindowsFormsEditorService() As IWindowsFormsEditorService
        Return IEditorService
    End Function

    ''' <summary>
    ''' Close the DropDown Window, is exists.
    ''' </summary>
    Public Sub CloseDropDownWindow()
        ' Stays Nothing until EditValue has obtained the service.
        If IEditorService IsNot Nothing Then
            IEditorService.CloseDropDown()
        End If
    End Sub
#Region "Overrides events"
    ''' <summary>
    ''' Intercepts the Esc key.
    ''' </summary>
    ''' <param name="sender">Event Sender.</param>
    ''' <param name="e">Event Args.</param>
    Private Sub EditControlPreviewKeyDown(ByVal sender As Object, ByVal e As PreviewKeyDownEventArgs) Handles M_EditControl.PreviewKeyDown
        If e.KeyCode = Keys.Escape Then mbEscPressed = True
    End Sub
#End Region

End Class

''' <summary>
''' Property Editor used in ViewParameter class.
''' </summary>
Public Class ViewParameterListBoxPropertyEditor
    Inherits ViewPropertyEditorBase

#Region "Internal controls"
    ''' <summary>
    ''' Property Editor Control.
    ''' </summary>
    Private WithEvents MyListBox As New ViewParameterForm
#End Region

#Region "Overrides protected methods"
    ''' <summary>
    ''' Retrieves the instance of the ListBox.
    ''' </summary>
    ''' <param name="PropertyName">The Name of the property to edit.</param>
    ''' <param name="CurrentValue">The current value of the property.</param>
    ''' <returns>Le Contrôle de liste dans sa dernière version.</returns>
    Protected Overrides Function GetEditControl(ByVal PropertyName As String, ByVal CurrentValue As Object) As Control
        Try
            ' The same form instance serves every edit, so both lists are replaced on each call
            ' rather than appended to.
            MyListBox.Values = New List(Of ViewParameter)
            MyListBox.OriginalList = New List(Of ViewParameter)
            ' CurrentValue is late-bound. If it is Nothing or has no Count, the exception is
            ' swallowed and the form keeps the two empty lists set above. A failure partway
            ' through leaves only the items copied so far.
            For i As Integer = 0 To CurrentValue.Count - 1 Step 1
                ' Values and OriginalList each get their own Clone, so editing Values touches
                ' neither OriginalList nor the items of the current property value.
                MyListBox.Values.Add(CurrentValue(i).Clone)
                MyListBox.OriginalList.Add(CurrentValue(i).Clone)
            Next
        Catch ex As Exception

        End Try
        Return MyListBox
    End Function

    ''' <summary>
    ''' Retrieves the new content of the ListBox.
    ''' </summary>
    ''' <param name="EditControl">The editor control previously obtained from a call to GetEditControl.</param>
    ''' <param name="PropertyName">The Name of the property to edit.</param>
    ''' <param name="OldValue">The current value of the property.</param>
    ''' <returns>The new content of the ListBox.</returns>
    Protected Overrides Function GetEditedValue(ByVal EditControl As Control, ByVal PropertyName As String, ByVal OldValue As Object) As Object
        Dim lb = DirectCast(EditControl, ViewParameterForm)
        ' This is the same list filled with clones in GetEditControl, including the user's edits.
        Return lb.Values
    End Function
#End Region


#Region "Internal ControlEvents"
    ''' <summary>
    ''' Any click on the form ends drop-down editing, and EditValue then reads Values.
    ''' </summary>
    Private Sub MyListBox_Click(ByVal sender As Object, ByVal e As EventArgs) Handles MyListBox.Click
        CloseDropDownWindow()
    End Sub

#End Region

End Class
End Namespace
