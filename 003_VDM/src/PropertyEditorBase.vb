' A base for property-grid type editors that supply their own control. Subclasses build the
' control from the current value and read the result back. EditValue gets the editor service from
' the provider and shows the control as a modal dialog if it is a Form, or as a drop-down
' otherwise. It returns the edited value unless Escape was pressed. The service is kept in a field
' so that CloseDropDownWindow can close the drop-down from a subclass's event handler.
Imports System.ComponentModel
Imports System.Drawing.Design
Imports System.Windows.Forms.Design

Public MustInherit Class PropertyEditorBase
    Inherits UITypeEditor

    Protected IEditorService As IWindowsFormsEditorService
    Private WithEvents M_EditControl As Control
    Private m_EscapePressed As Boolean

    Protected MustOverride Function GetEditControl(ByVal PropertyName As String, ByVal CurrentValue As Object) As Control
    Protected MustOverride Function GetEditedValue(ByVal EditControl As Control, ByVal PropertyName As String, ByVal OldValue As Object) As Object

    Public Overrides Function GetEditStyle(ByVal context As ITypeDescriptorContext) As UITypeEditorEditStyle
        Try
            ' The edit control is built here only to test its type, so a subclass's GetEditControl
            ' also runs on each style query. Any error falls through to DropDown.
            If TypeOf GetEditControl(context.PropertyDescriptor.Name, context.PropertyDescriptor.GetValue(context.Instance)) Is Form Then
                Return UITypeEditorEditStyle.Modal
            End If
        Catch
        End Try

        Return UITypeEditorEditStyle.DropDown
    End Function

    Public Overrides Function EditValue(ByVal context As ITypeDescriptorContext, ByVal provider As IServiceProvider, ByVal value As Object) As Object
        Dim PropertyValue As Object
        Try
            If context IsNot Nothing AndAlso provider IsNot Nothing Then
                IEditorService = CType(provider.GetService(GetType(IWindowsFormsEditorService)), IWindowsFormsEditorService)
                If IEditorService IsNot Nothing Then
                    Dim PropertyName As String = context.PropertyDescriptor.Name
                    M_EditControl = GetEditControl(PropertyName, value)
                    If M_EditControl IsNot Nothing Then
                        ' The flag is a field and would otherwise still hold an Escape press from
                        ' the previous edit.
                        m_EscapePressed = False
                        If TypeOf M_EditControl Is Form Then
                            IEditorService.ShowDialog(CType(M_EditControl, Form))
                        Else
                            IEditorService.DropDownControl(M_EditControl)
                        End If
                        ' Escape discards the edit and returns the original value.
                        If m_EscapePressed = True Then
                            Return value
                        Else
                            Return GetEditedValue(M_EditControl, PropertyName, value)
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
        End Try
        ' This is reached when the context, provider, service or control is missing, or after a
        ' swallowed exception. In that case the base UITypeEditor returns the value unchanged.
        PropertyValue = MyBase.EditValue(context, provider, value)
        Return PropertyValue
    End Function

    Public Function GetIWindowsFormsEditorService() As IWindowsFormsEditorService
        Return IEditorService
    End Function

    Public Sub CloseDropDownWindow()
        If IEditorService IsNot Nothing Then
            IEditorService.CloseDropDown()
        End If
    End Sub

    ''' <summary>
    ''' Because M_EditControl is declared WithEvents, assigning it in EditValue hooks this handler
    ''' to whichever control is currently shown.
    ''' </summary>
    Private Sub M_EditControl_PreviewKeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.PreviewKeyDownEventArgs) Handles M_EditControl.PreviewKeyDown
        If e.KeyCode = Keys.Escape Then
            m_EscapePressed = True
        End If
    End Sub

End Class
