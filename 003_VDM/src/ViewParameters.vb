' Defines the settings object for one view parameter and two drop-down editors that let a property
' grid edit its long text values. ViewParameter is a plain bag of properties, and its attributes
' tell the grid how to group, label, hide, convert and edit each one. DynamicQueryPropertyEditor
' and AIPromptPropertyEditor each reuse one form: it is loaded from the current value when the
' drop-down opens, and the value is read back from it when the drop-down closes. Option Compare
' Text makes every string "=" in this file case-insensitive, so the property-name checks in the
' editors also match differently cased names.
Option Compare Text

Imports System.Collections.Generic
Imports DevExpress.XtraEditors
Imports System.ComponentModel
Imports System.Drawing.Design

#Region "View Parameter"
''' <summary>
''' The attached ViewParameterProvider supplies type descriptors for this class, so a property grid
''' may show properties other than those declared here, or show them differently.
''' </summary>
<System.ComponentModel.TypeDescriptionProvider(GetType(ViewParameterProvider))> _
Public Class ViewParameter

    ''' <summary>
    ''' The five Query Override properties form one group in the grid; the constructor sets the two
    ''' flags to False and the three strings to empty rather than Nothing.
    ''' </summary>
    <CategoryAttribute("Query Override"),Description("If enabled, the Query Override value will be used instead of ANY input to this parameter. This process occurs immediately before the query is sent to the database"), _
    DisplayName("Enabled")> _
    Public Property QueryOverride_Enabled As Boolean

    <CategoryAttribute("Query Override"), DescriptionAttribute("If enabled, the Query Override Value will be sent to the database prior to updating the query. This must return a single row and column."), _
    DisplayName("Dynamic")> _
    Public Property QueryOverride_Dynamic As Boolean

    ''' <summary>
    ''' This property, DynamicQuery, EnabledByExpression and DefaultValue all open
    ''' DynamicQueryPropertyEditor below as their grid editor instead of a plain text box.
    ''' </summary>
    <CategoryAttribute("Query Override"), DescriptionAttribute("This value will be used INSTEAD of the input value moments before the query is sent to the database."), _
    DisplayName("Value"), EditorAttribute(GetType(DynamicQueryPropertyEditor), GetType(System.Drawing.Design.UITypeEditor))> _
    Public Property QueryOverride_Value As String

    ''' <summary>
    ''' Holds the name of another parameter as a string, not a reference, so renaming that parameter
    ''' does not update this value.
    ''' </summary>
    <CategoryAttribute("Query Override"), DescriptionAttribute("The selected Parameter determines whether the current Parameter's Query Override value is used or the Parameter's input."), _
    DisplayName("Parameter Override"), TypeConverter(GetType(GlobalVars.AvailableParameters))> _
    Public Property QueryOverride_ParameterOverride As String

    <CategoryAttribute("Query Override"), DescriptionAttribute("The value that determines if the current Parameter should use the Query Override Value, or the input parameter value based on the selected Parameter's value. If this value equals the Parameter Override's Input Value, this parameters Input value will be used."), _
    DisplayName("Parameter Override Value")> _
    Public Property QueryOverride_ParameterOverrideValue As String


    ''' <summary>
    ''' Hidden from the grid; Clone gives each copy its own list of these strings.
    ''' </summary>
    <BrowsableAttribute(False)> _
    Public Property INTempList As New List(Of String)

    ''' <summary>
    ''' Backing field for AllowValueEdit, which has no attribute besides Browsable(False) and is
    ''' never set here, so it starts False.
    ''' </summary>
    Private m_AllowValueEdit As Boolean
    <Browsable(False)> _
    Public Property AllowValueEdit() As Boolean
        Get
            Return m_AllowValueEdit
        End Get
        Set(ByVal value As Boolean)
            m_AllowValueEdit = value
        End Set
    End Property

    ''' <summary>
    ''' Returns an independent copy whose two lists can be changed without touching this instance.
    ''' Both lists must be non-null, because the list copy constructor and the For Each both fail on
    ''' Nothing.
    ''' </summary>
    Public Function Clone() As ViewParameter
        ' MemberwiseClone is shallow. Every reference member still points to
        ' the same object in both copies unless it is replaced below.
        Dim NewParam As ViewParameter = MemberwiseClone()
        ' Strings are immutable, so copying the list itself is enough to separate the two
        ' instances.
        NewParam.INTempList = New List(Of String)(Me.INTempList)
        ' Each ParameterValue is cloned so that editing an item in the copy's Values List does not
        ' change the original; item order is kept.
        NewParam.ValueList = New List(Of ParameterValue)
        For Each M In Me.ValueList
            NewParam.ValueList.Add(M.Clone)
        Next
        Return NewParam
    End Function
    ''' <summary>
    ''' Property initializers such as Enabled = True and ObjectIdentifier = "'" run before this
    ''' body, so the assignments here add to those defaults.
    ''' </summary>
    Public Sub New()
        Me.DateTimePickerType = "Date"
        Me.TimeFormat = "HH:mm:ss"
        Me.ResetOnSearch = False

        ' The date format is picked once, when the object is built. "yyyy-MM-dd" gives the same
        ' text in every culture (for example 2000-01-31), while "d" is the standard .NET
        ' short-date specifier and follows the current culture. A later change to the setting
        ' leaves existing instances unchanged.
        If GlobalVars.VDMSettings.NLSDates = True Then
            Me.DateFormat = "yyyy-MM-dd"
        Else
            Me.DateFormat = "d"
        End If

        QueryOverride_Dynamic = False
        QueryOverride_Enabled = False
        QueryOverride_ParameterOverrideValue = ""
        QueryOverride_ParameterOverride = ""
        QueryOverride_Value = ""
    End Sub
#Region "Runtime/Design Internal Properties"

    <CategoryAttribute("Behavior"), DescriptionAttribute("Requires input to continue."), _
    DisplayNameAttribute("Required")> _
    Public Property Required As Boolean

    <CategoryAttribute("Behavior"), DescriptionAttribute("When enabled, the parameters current value will be cleared before the next search."), _
    DisplayNameAttribute("Reset On Search")> _
    Public Property ResetOnSearch As Boolean

#End Region

#Region "Suppression Properties"
    ''' <summary>
    ''' Allows the Parameter and its SQL statement to be suppressed on a Key value.
    ''' </summary>
    <CategoryAttribute("Suppression"), DescriptionAttribute("Allows the Parameter and its SQL statement to be suppressed on a Key value."), _
    DisplayNameAttribute("Allow Suppress")> _
    Public Property AllowSuppressSQL As Boolean
    <CategoryAttribute("Date Time Picker"), DescriptionAttribute("Changes the display type of the Date Time Picker."), _
    DisplayNameAttribute("Date Time Picker Type"), TypeConverter(GetType(GlobalVars.DatePickerTypes)), BrowsableAttribute(True)> _
    Public Property DateTimePickerType As String
    <CategoryAttribute("Date Time Picker"), DescriptionAttribute("The format string for the date portion in the Date Time Picker."), _
   DisplayNameAttribute("Date Format"), BrowsableAttribute(True)> _
    Public Property DateFormat As String

    <CategoryAttribute("Date Time Picker"), DescriptionAttribute("The format string for the time portion in the Date Time Picker."), _
    DisplayNameAttribute("Time Format"), BrowsableAttribute(False)> _
    Public Property TimeFormat As String
    ''' <summary>
    ''' Value that determines whether or not the Parameter's SQL statement is suppressed.
    ''' </summary>
    <CategoryAttribute("Suppression"), DescriptionAttribute("Value that determines whether or not the Parameter's SQL statement is suppressed."), _
    DisplayNameAttribute("Suppress Value")> _
    Public Property SuppressValue As String = ""
    <CategoryAttribute("Suppression"), DescriptionAttribute("SQL statement that is used when Allow Suppress is enabled."), _
    DisplayNameAttribute("SQL Statement")> _
    Public Property SQLStatement As String = ""

#End Region

    <Browsable(False)> _
        Public Property PreviousVariableItem As String = ""

    ''' <summary>
    ''' Enabled defaults to True. EnabledByParameter and ParameterValue have no initializer, so they
    ''' start as Nothing rather than an empty string.
    ''' </summary>
    <CategoryAttribute("Behavior"), DescriptionAttribute("Determines whether or not this parameter is prompted at runtime."), _
    DisplayNameAttribute("Enabled")> _
    Public Property Enabled As Boolean = True

    <CategoryAttribute("Behavior"), DescriptionAttribute("The selected Parameter determines whether the current Parameter is enabled based on the selected Parameter's value."), _
    DisplayNameAttribute("Enabled by Parameter"), TypeConverter(GetType(GlobalVars.AvailableParameters))> _
    Public Property EnabledByParameter As String

    <CategoryAttribute("Behavior"), DescriptionAttribute("The value that determines if the current Parameter should be enabled based on the selected Parameter's value."), _
DisplayNameAttribute("Parameter Value")> _
    Public Property ParameterValue As String


    ''' <summary>
    ''' Hidden from the grid although it carries a description, so Order can only be changed in
    ''' code; it starts at 1, as PromptPage does.
    ''' </summary>
    <DescriptionAttribute("The Order determines the order that the parameters will be displayed."), _
    DisplayNameAttribute("Order"), BrowsableAttribute(False)> _
    Public Property Order As Integer = 1
    <CategoryAttribute("Behavior"), DescriptionAttribute("The Prompt Page determines what page the parameter will be displayed on at runtime."), _
   DisplayNameAttribute("Prompt Page")> _
   Public Property PromptPage As Integer = 1
    <DisplayNameAttribute("Description"), CategoryAttribute("Data"), DescriptionAttribute("The description will be displayed during the parameter prompt in place of the parameter name.")> _
    Public Property Description As String = ""
    ''' <summary>
    ''' Defaults to a single quote, the character named in the description as the wrapper for string
    ''' and date values.
    ''' </summary>
    <CategoryAttribute("Data"),
         DescriptionAttribute("The Object Identifier determines string/date values. The default is a single quote (')."),
         DisplayNameAttribute("Object Identifier"),
         TypeConverter(GetType(GlobalVars.APIObjectIdentifier))>
    Public Property ObjectIdentifier As String = "'"

    <CategoryAttribute("Data"),
     DescriptionAttribute("The datatype of the parameter value(s)."),
     DisplayNameAttribute("Datatype"),
     TypeConverter(GetType(GlobalVars.ParameterDataType))>
    Public Property DataType As String = "None"
    <DescriptionAttribute("The query that provides the values to be selected when using the IN/Combobox and Dynamic is enabled."), _
    EditorAttribute(GetType(DynamicQueryPropertyEditor), GetType(System.Drawing.Design.UITypeEditor)), _
     DisplayNameAttribute("Dynamic Query"), _
     CategoryAttribute("Behavior")> _
    Public Property DynamicQuery As String = ""

    <CategoryAttribute("Behavior"), DescriptionAttribute("A query sent to the database that should return a single value, true or false. If true is returned the parameter will be enabled, if false the parameter will be disabled."), _
    EditorAttribute(GetType(DynamicQueryPropertyEditor), GetType(System.Drawing.Design.UITypeEditor)), _
    DisplayNameAttribute("Enabled By Query")> _
    Public Property EnabledByExpression As String = ""
    ''' <summary>
    ''' Starts as an empty list, so Clone can iterate it on a new instance; it is edited through
    ''' GlobalVars.MyListBoxPropertyEditor.
    ''' </summary>
    <CategoryAttribute("Data"), DisplayNameAttribute("Values List"), DescriptionAttribute("The values list provides the values to be selected when using the IN/Combobox and Dynamic is disabled."), EditorAttribute(GetType(GlobalVars.MyListBoxPropertyEditor), GetType(UITypeEditor))> _
Public Property ValueList As New List(Of ParameterValue)
    <CategoryAttribute("Data"), DisplayNameAttribute("Restrict to List"), DescriptionAttribute("Restricts adding custom values to the values available when using IN type parameter.")> _
   Public Property RestrictList As Boolean = False

    ''' <summary>
    ''' The meaning of this text depends on DynamicDefaultValue: it is either a literal default or a
    ''' query, so both properties must be changed together.
    ''' </summary>
    <CategoryAttribute("Default Value"), DisplayNameAttribute("Value"), DescriptionAttribute("This value will always be the default when prompted.  If Dynamic is set, this value will be used as the Query to return the Default Value."), EditorAttribute(GetType(DynamicQueryPropertyEditor), GetType(System.Drawing.Design.UITypeEditor))>
    Public Property DefaultValue As String = ""

    <CategoryAttribute("Default Value"),
         DisplayNameAttribute("Dynamic"),
         DescriptionAttribute("If enabled, the provided Default Value will be used as a query to retrieve the default value(s).")>
    Public Property DynamicDefaultValue As Boolean

    <CategoryAttribute("Default Value"),
  DisplayNameAttribute("Query Value"),
  DescriptionAttribute("This value will be used in the query if there is no selected value.")>
    Public Property DefaultQueryValue As String = ""
    <CategoryAttribute("Default Value"),
 DisplayNameAttribute("Execute In Scheduler"),
 DescriptionAttribute("When enabled, QuaneVo will execute the Dynamic Default Value at the time of scheduling even if it's not enabled.")>
    Public Property UseQueryDefaultValueForScheduling As Boolean = False
    ''' <summary>
    ''' Dynamic, VariableFilter and Required have no initializer and so start False.
    ''' </summary>
    <CategoryAttribute("Behavior"), _
    DescriptionAttribute("When enabled, the value list will be provided using a Query sent to the server.")> _
    Public Property Dynamic As Boolean
    <DisplayNameAttribute("Variable Filter"), _
    DescriptionAttribute("When enabled, the value list will be the selection for a Variable Filter.")> _
    Public Property VariableFilter As Boolean

    <CategoryAttribute("Data")> _
Public Property Name As String

    <CategoryAttribute("Data")> _
Public Property Value As String = ""
    <DisplayNameAttribute("Dialog Type"), _
       TypeConverter(GetType(GlobalVars.DialogTypes)), _
       CategoryAttribute("Behavior")>
    Public Property DialogType As String = ""


    ''' <summary>
    ''' Backing field for Type, which starts as "Value".
    ''' </summary>
    Private m_Type As String = "Value"
    <CategoryAttribute("Behavior"),
        TypeConverter(GetType(GlobalVars.ViewParameterType)),
    DescriptionAttribute("The type of the parameter determines the structure that is presented to the user during the parameter prompt."), DisplayNameAttribute("Type")>
    Public Property Type As String
        Get
            Return m_Type
        End Get
        Set(ByVal value As String)
            m_Type = value
            ' Refresh clears the cached property descriptors for this instance, so a grid showing
            ' it re-reads its properties after the type changes.
            TypeDescriptor.Refresh(Me)
        End Set
    End Property
    <Browsable(False)>
    Public Property CrystalReportName As String = ""
End Class
#End Region


''' <summary>
''' Grid drop-down editor for long query text. It creates one DynamicQueryForm and reuses it for
''' every value that this editor instance edits.
''' </summary>
Public Class DynamicQueryPropertyEditor
    Inherits PropertyEditorBase

    Public Sub New()
        DQ = New DynamicQueryForm
    End Sub
    ''' <summary>
    ''' WithEvents lets the Handles clause below attach to the form that the constructor creates.
    ''' </summary>
    WithEvents DQ As DynamicQueryForm
    ''' <summary>
    ''' Loads the current value into the reused form and returns that form to the base class as the
    ''' drop-down control.
    ''' </summary>
    Protected Overrides Function GetEditControl(ByVal PropertyName As String, ByVal CurrentValue As Object) As System.Windows.Forms.Control
        Try
            ' CType turns a Nothing value into a Nothing string. Any value that cannot convert is
            ' dropped by the empty Catch, and the form then keeps its previous contents and
            ' caption.
            DQ.Query = CType(CurrentValue, String)
            DQ.OriginalQuery = CType(CurrentValue, String)
            ' Only these four names set a caption. For any other name, such as DynamicQuery, the
            ' form keeps the caption from its last use, because the same form is reused.
            If PropertyName = "Statement" Then
                DQ.Text = "Statement"
            ElseIf PropertyName = "Content" Then
                DQ.Text = "Content"
            ElseIf PropertyName = "Prompt" Then
                DQ.Text = "User Prompt"
            ElseIf PropertyName = "SystemPrompt" Then
                DQ.Text = "System Prompt"
            End If
        Catch ex As Exception

        End Try
        ' The same form instance is returned on every call.
        Return (DQ)
    End Function

    ''' <summary>
    ''' Returns the form's Query whether or not the user changed it; OldValue is not consulted.
    ''' </summary>
    Protected Overrides Function GetEditedValue(ByVal EditControl As System.Windows.Forms.Control, ByVal PropertyName As String, ByVal OldValue As Object) As Object
        Dim edit As DynamicQueryForm = CType(EditControl, DynamicQueryForm)
        Return (edit.Query)

    End Function

    ''' <summary>
    ''' Clicking the form's own surface closes the drop-down through the base class. Clicks on child
    ''' controls do not raise the form's Click.
    ''' </summary>
    Private Sub MyTreeView_Click(ByVal sender As Object, ByVal e As EventArgs) Handles DQ.Click
        CloseDropDownWindow()
    End Sub
End Class

''' <summary>
''' Same flow as DynamicQueryPropertyEditor, but it reuses one AIPromptForm and maps more property
''' names to captions.
''' </summary>
Public Class AIPromptPropertyEditor
    Inherits PropertyEditorBase

    Public Sub New()
        DQ = New AIPromptForm
    End Sub
    WithEvents DQ As AIPromptForm
    ''' <summary>
    ''' Fills the reused AIPromptForm from the current value and sets its caption; conversion errors
    ''' are dropped, as in the query editor.
    ''' </summary>
    Protected Overrides Function GetEditControl(ByVal PropertyName As String, ByVal CurrentValue As Object) As System.Windows.Forms.Control
        Try
            DQ.Query = CType(CurrentValue, String)
            DQ.OriginalQuery = CType(CurrentValue, String)
            ' These names map to captions, for example "DesignPresentation" to "Layout and
            ' Formatting". An unmatched name keeps the previous caption.
            If PropertyName = "Statement" Then
                DQ.Text = "Statement"
            ElseIf PropertyName = "Content" Then
                DQ.Text = "Content"
            ElseIf PropertyName = "Prompt" Then
                DQ.Text = "User Prompt"
            ElseIf PropertyName = "SystemPrompt" Then
                DQ.Text = "System Prompt"
            ElseIf PropertyName = "DesignRequirements" Then
                DQ.Text = "Design Requirements"
            ElseIf PropertyName = "DesignPresentation" Then
                DQ.Text = "Layout and Formatting"
            ElseIf PropertyName = "DesignCalculations" Then
                DQ.Text = "Calculations"
            ElseIf PropertyName = "DesignReferenceFiles" Then
                DQ.Text = "Reference Files"

            End If
        Catch ex As Exception

        End Try
        Return (DQ)
    End Function

    ''' <summary>
    ''' Reads the text back from the form's Query property, as the query editor does, and ignores
    ''' OldValue.
    ''' </summary>
    Protected Overrides Function GetEditedValue(ByVal EditControl As System.Windows.Forms.Control, ByVal PropertyName As String, ByVal OldValue As Object) As Object
        Dim edit As AIPromptForm = CType(EditControl, AIPromptForm)
        Return (edit.Query)

    End Function

    ''' <summary>
    ''' A click on the form closes the drop-down, which in turn makes the base class request the
    ''' edited value.
    ''' </summary>
    Private Sub MyTreeView_Click(ByVal sender As Object, ByVal e As EventArgs) Handles DQ.Click
        CloseDropDownWindow()
    End Sub
End Class
