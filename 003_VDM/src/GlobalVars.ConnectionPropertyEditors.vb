' Supplies the design-time pieces a PropertyGrid uses to edit connection and view-parameter
' settings. The partial VDMConnection exposes its settings as plain read/write properties. Several
' StringConverter subclasses give the grid fixed drop-down choices, and one of them builds its
' choices from the parameters of the view returned by RunInfo.ReturnView. PropertyEditorBase asks
' a subclass for an edit control and shows it as a modal dialog if it is a Form, or as a drop-down
' otherwise; unless Escape was pressed, it then asks the subclass for the edited value.
' MyListBoxPropertyEditor plugs a VDMValuesList into that flow for lists of ParameterValue items.
Imports System.ComponentModel
Imports System.Drawing.Design
Imports System.Runtime.CompilerServices

Partial Module GlobalVars

    Partial Public Class VDMConnection


        ''' <summary>
        ''' Each property here reads and writes its m_ field directly, with no validation. For
        ''' example, Port accepts any string, and Encrypted and TLSSSL are stored independently of
        ''' each other.
        ''' </summary>
        Public Property Encrypted As Boolean
            Get
                Return m_Encrypted
            End Get
            Set(value As Boolean)
                m_Encrypted = value
            End Set
        End Property

        Public Property TrustServerCertificate As Boolean
            Get
                Return m_TrustServerCertificate
            End Get
            Set(value As Boolean)
                m_TrustServerCertificate = value
            End Set
        End Property


        Public Property APIKey As String
            Get
                Return m_APIKey
            End Get
            Set(value As String)
                m_APIKey = value
            End Set
        End Property

        Public Property DataServiceConnector As String
            Get
                Return m_DataServiceConnector
            End Get
            Set(value As String)
                m_DataServiceConnector = value
            End Set
        End Property

        Public Property UseDataServiceConnector As Boolean
            Get
                Return m_UseDataServiceConnector
            End Get
            Set(value As Boolean)
                m_UseDataServiceConnector = value
            End Set
        End Property

        Public Property TLSSSL As Boolean
            Get
                Return m_TLSSSL
            End Get
            Set(value As Boolean)
                m_TLSSSL = value
            End Set
        End Property

        Public Property SelectProduct As String
            Get
                Return m_SelectProduct
            End Get
            Set(value As String)
                m_SelectProduct = value
            End Set
        End Property

        Public Property DSN As String
            Get
                Return m_DSN
            End Get
            Set(value As String)
                m_DSN = value
            End Set
        End Property

        Public Property Prefix As Boolean
            Get
                Return m_Prefix
            End Get
            Set(value As Boolean)
                m_Prefix = value
            End Set
        End Property
        Public Property Quicklogon As Boolean
            Get
                Return m_QuickLogon
            End Get
            Set(value As Boolean)
                m_QuickLogon = value
            End Set
        End Property

        Public Property Trusted As Boolean
            Get
                Return m_Trusted
            End Get
            Set(value As Boolean)
                m_Trusted = value
            End Set
        End Property
        Public Property Password As String
            Get
                Return m_Password
            End Get
            Set(value As String)
                m_Password = value
            End Set
        End Property

        Public Property Username As String
            Get
                Return m_Username
            End Get
            Set(value As String)
                m_Username = value
            End Set
        End Property

        Public Property Database As String
            Get
                Return m_Database
            End Get
            Set(value As String)
                m_Database = value
            End Set
        End Property

        Public Property Port As String
            Get
                Return m_Port
            End Get
            Set(value As String)
                m_Port = value
            End Set
        End Property

        Public Property Server As String
            Get
                Return m_Server
            End Get
            Set(value As String)
                m_Server = value
            End Set
        End Property

        Public Property Instance As String
            Get
                Return m_Instance
            End Get
            Set(value As String)
                m_Instance = value
            End Set
        End Property

        Public Property ConnectionType As String
            Get
                Return m_ConnectionType
            End Get
            Set(value As String)
                m_ConnectionType = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Supported and Exclusive both return True, so the grid shows a closed drop-down and accepts
    ''' only the six strings built in AlignList; the chosen string itself becomes the property
    ''' value.
    ''' </summary>
    Public Class ViewParameterType
        Inherits StringConverter


        Public Overrides Function GetStandardValues(ByVal context As ITypeDescriptorContext) As StandardValuesCollection

            Return New TypeConverter.StandardValuesCollection(AlignList)

        End Function
        Public Overrides Function GetStandardValuesSupported(ByVal context As ITypeDescriptorContext) As Boolean
            Return True
        End Function
        Public Overrides Function GetStandardValuesExclusive(ByVal context As ITypeDescriptorContext) As Boolean
            Return True
        End Function

        Private Function AlignList() As IList


            Dim parameterslist As New Collection From {"IN", "IN No Parenthesis", "Combobox", "Date Time Picker", "Value", "Open Dialog"}

            Return parameterslist

        End Function

    End Class
    ''' <summary>
    ''' The choices come from whatever view RunInfo.ReturnView gives at the moment the drop-down
    ''' opens, so they change with that view.
    ''' </summary>
    Public Class AvailableParameters
        Inherits StringConverter


        Public Overrides Function GetStandardValues(ByVal context As ITypeDescriptorContext) As StandardValuesCollection

            Return New TypeConverter.StandardValuesCollection(AlignList)

        End Function
        Public Overrides Function GetStandardValuesSupported(ByVal context As ITypeDescriptorContext) As Boolean
            Return True
        End Function
        Public Overrides Function GetStandardValuesExclusive(ByVal context As ITypeDescriptorContext) As Boolean
            Return True
        End Function

        Private Function AlignList() As IList

            ' If ReturnView gives Nothing, reading vci.Parameters throws and no list is produced.
            Dim vci As ViewInfo = RunInfo.ReturnView

            Dim c As New Collection
            With c
                ' The leading empty entry lets the user clear the choice, which an exclusive list
                ' would otherwise not allow.
                .Add("")
                For x = 0 To vci.Parameters.Count - 1
                    ' Every question mark is removed, so a parameter named ?Region is offered as
                    ' Region; names that differ only by question marks appear twice.
                    .Add(vci.Parameters(x).Name.Replace("?", ""))
                Next
            End With

            Return c

        End Function

    End Class

    Public Class APIObjectIdentifier
        Inherits StringConverter

        Public Overrides Function GetStandardValues(ByVal context As ITypeDescriptorContext) As StandardValuesCollection

            Return New TypeConverter.StandardValuesCollection(AlignList)

        End Function
        Public Overrides Function GetStandardValuesSupported(ByVal context As ITypeDescriptorContext) As Boolean
            Return True
        End Function
        Public Overrides Function GetStandardValuesExclusive(ByVal context As ITypeDescriptorContext) As Boolean
            Return True
        End Function

        Private Function AlignList() As IList


            ' Four fixed choices: an empty string, a single quote, a double quote built with
            ' Chr(34) so that the literal needs no escaping, and a hash sign.
            Dim parameterslist As New Collection From {"", "'", Chr(34), "#"}

            Return parameterslist

        End Function

    End Class


    Public Class ParameterDataType
        Inherits StringConverter

        ''' <summary> 
        ''' GetStandardValues 
        ''' </summary> 
        Public Overrides Function GetStandardValues(ByVal context As ITypeDescriptorContext) As StandardValuesCollection

            Return New TypeConverter.StandardValuesCollection(AlignList)

        End Function

        ''' <summary> 
        ''' GetStandardValuesSupported 
        ''' </summary> 
        Public Overrides Function GetStandardValuesSupported(ByVal context As ITypeDescriptorContext) As Boolean

            Return True

        End Function

        ''' <summary> 
        ''' GetStandardValuesExclusive 
        ''' </summary> 
        Public Overrides Function GetStandardValuesExclusive(ByVal context As ITypeDescriptorContext) As Boolean

            Return True

        End Function

        Private Function AlignList() As IList


            ' Because the list is exclusive, the grid accepts only these five strings, with None
            ' offered first.
            Dim parameterslist As New Collection From {"None", "String", "DateTime", "Decimal", "Integer"}

            Return parameterslist

        End Function

    End Class
    Public Class DatePickerTypes
        Inherits StringConverter

        ''' <summary> 
        ''' GetStandardValues 
        ''' </summary> 
        Public Overrides Function GetStandardValues(ByVal context As ITypeDescriptorContext) As StandardValuesCollection

            Return New TypeConverter.StandardValuesCollection(AlignList)

        End Function

        ''' <summary> 
        ''' GetStandardValuesSupported 
        ''' </summary> 
        Public Overrides Function GetStandardValuesSupported(ByVal context As ITypeDescriptorContext) As Boolean

            Return True

        End Function

        ''' <summary> 
        ''' GetStandardValuesExclusive 
        ''' </summary> 
        Public Overrides Function GetStandardValuesExclusive(ByVal context As ITypeDescriptorContext) As Boolean

            Return True

        End Function

        Private Function AlignList() As IList


            ' As with the other converters here, the selected string itself becomes the property
            ' value, so renaming an entry changes the values produced.
            Dim parameterslist As New Collection From {"Date", "Date and Time", "Time"}

            Return parameterslist

        End Function

    End Class

    ''' <summary>
    ''' Edits a list of ParameterValue items in a drop-down VDMValuesList; one MyListBox instance is
    ''' reused for every edit made through this editor object.
    ''' </summary>
    Public Class MyListBoxPropertyEditor
        Inherits PropertyEditorBase

        Sub New()

        End Sub

        Private WithEvents MyListBox As New VDMValuesList


        Protected Overrides Function GetEditControl(ByVal PropertyName As String, ByVal CurrentValue As Object) As Control

            ' Values and OriginalList are first replaced with new lists, so nothing from an
            ' earlier edit survives. Each list gets its own ParameterValue copies, so edits to
            ' Values leave OriginalList and the caller's items untouched. CurrentValue is used
            ' late-bound through Count and an indexer; if it is Nothing, the swallowed exception
            ' leaves both lists empty. The base GetEditStyle also calls this, rebuilding the lists
            ' once more.
            Try
                MyListBox.Values = New List(Of ParameterValue)
                MyListBox.OriginalList = New List(Of ParameterValue)
                For x As Integer = 0 To CurrentValue.Count - 1
                    MyListBox.Values.Add(New ParameterValue With {.Value = CurrentValue(x).Value, .Description = CurrentValue(x).Description})
                    MyListBox.OriginalList.Add(New ParameterValue With {.Value = CurrentValue(x).Value, .Description = CurrentValue(x).Description})
                Next
            Catch ex As Exception

            End Try
            Return MyListBox
        End Function

        Protected Overrides Function GetEditedValue(ByVal EditControl As Control, ByVal PropertyName As String, ByVal OldValue As Object) As Object
            ' Returns the control's own Values list, so the property receives a new list object
            ' rather than the one passed in as OldValue.
            Return CType(EditControl, VDMValuesList).Values
        End Function

        ''' <summary>
        ''' Closing the drop-down ends the blocking DropDownControl call in EditValue, which then
        ''' reads Values through GetEditedValue; any click on the control commits the edit.
        ''' </summary>
        Private Sub MyTreeView_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyListBox.Click

            CloseDropDownWindow()
        End Sub
    End Class

    ''' <summary>
    ''' Subclasses supply the control and convert it back into a value. This class obtains the
    ''' editor service, picks modal or drop-down display and treats Escape as cancel.
    ''' </summary>
    Public MustInherit Class PropertyEditorBase
        Inherits UITypeEditor

        Protected Sub New()
        End Sub
        ''' <summary>
        ''' Captured in EditValue and kept afterwards, so CloseDropDownWindow and
        ''' GetIWindowsFormsEditorService act on the service from the most recent edit.
        ''' </summary>
        Protected IEditorService As System.Windows.Forms.Design.IWindowsFormsEditorService
        Private WithEvents M_EditControl As Control
        ''' <summary>
        ''' Set by the key handler and checked after the control closes. It is reset before each
        ''' display because the editor object outlives a single edit.
        ''' </summary>
        Private m_EscapePressed As Boolean
        Protected MustOverride Overloads Function GetEditControl(ByVal PropertyName As String, ByVal CurrentValue As Object) As Control
        Protected MustOverride Overloads Function GetEditedValue(ByVal EditControl As Control, ByVal PropertyName As String, ByVal OldValue As Object) As Object
        Public Overrides Function GetEditStyle(ByVal context As System.ComponentModel.ITypeDescriptorContext) As System.Drawing.Design.UITypeEditorEditStyle
            Try
                ' Builds an edit control only to test its type: a Form means modal. If context is
                ' Nothing or building the control throws, the exception is swallowed and DropDown
                ' is used.
                If TypeOf GetEditControl(context.PropertyDescriptor.Name, context.PropertyDescriptor.GetValue(context.Instance)) Is Form Then
                    Return UITypeEditorEditStyle.Modal
                End If
            Catch
            End Try
            Return UITypeEditorEditStyle.DropDown
        End Function
        Public Overrides Function EditValue(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal provider As IServiceProvider, ByVal value As Object) As Object
            Try
                If Not context Is Nothing AndAlso Not provider Is Nothing Then
                    IEditorService = CType(provider.GetService(GetType(System.Windows.Forms.Design.IWindowsFormsEditorService)), System.Windows.Forms.Design.IWindowsFormsEditorService)
                    If Not IEditorService Is Nothing Then
                        Dim PropertyName As String = context.PropertyDescriptor.Name
                        Me.M_EditControl = Me.GetEditControl(PropertyName, value)
                        If Not Me.M_EditControl Is Nothing Then
                            m_EscapePressed = False
                            If TypeOf Me.M_EditControl Is Form Then
                                ' ShowDialog and DropDownControl both block until the dialog or
                                ' drop-down closes, so the steps after this run only once editing
                                ' is over.
                                Me.IEditorService.ShowDialog(CType(Me.M_EditControl, Form))
                            Else
                                Me.IEditorService.DropDownControl(Me.M_EditControl)
                            End If
                            ' Escape cancels: the original value is returned unchanged and
                            ' GetEditedValue is never called.
                            If Me.m_EscapePressed Then
                                Return value
                            End If
                            Return Me.GetEditedValue(Me.M_EditControl, PropertyName, value)
                        End If
                    End If
                End If
            Catch ex As Exception

            End Try
            ' Reached when the context, provider, service or control is missing, or when any step
            ' threw. UITypeEditor.EditValue returns value unchanged, so the property keeps its old
            ' value.
            Return MyBase.EditValue(context, provider, value)
        End Function
        Public Function GetIWindowsFormsEditorService() As System.Windows.Forms.Design.IWindowsFormsEditorService
            Return Me.IEditorService
        End Function
        ''' <summary>
        ''' Does nothing until an EditValue call has captured a service; subclasses call it to close
        ''' their drop-down from code.
        ''' </summary>
        Public Sub CloseDropDownWindow()
            If Not Me.IEditorService Is Nothing Then
                Me.IEditorService.CloseDropDown()
            End If
        End Sub
        Private Sub M_EditControl_PreviewKeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.PreviewKeyDownEventArgs) Handles M_EditControl.PreviewKeyDown
            ' Only records the key; EditValue checks this flag after the editor service has closed
            ' the control.
            If e.KeyCode = Keys.Escape Then
                m_EscapePressed = True
            End If
        End Sub
    End Class

End Module
