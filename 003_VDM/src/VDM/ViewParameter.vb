' Holds the settings of one view parameter and describes them for a PropertyGrid. Category,
' DisplayName and Description attributes group and label each property, while TypeConverter and
' Editor attributes hand choice lists and query editing to ViewEditors types and
' DynamicQueryPropertyEditor. Most properties only wrap a private field whose initializer sets the
' starting value. The AllowValueEdit and Type setters use reflection to flip the
' BrowsableAttribute objects that TypeDescriptor reports for Value and EnabledByExpression, so
' what the grid shows depends on the last value assigned. Clone returns a copy with its own values
' list, and Option Compare Text makes the class's string comparisons case-insensitive.
Option Compare Text

Namespace VDM
Public Class ViewParameter
    ''' <summary>
    ''' Like most properties here, the Query Override settings are plain stored values: getters and
    ''' setters do no validation or conversion, and the Description text is what the grid shows as
    ''' help.
    ''' </summary>
    <System.ComponentModel.Category("Query Override")>
    <System.ComponentModel.DisplayName("Enabled")>
    <System.ComponentModel.Description("If enabled, the Query Override value will be used instead of ANY input to this parameter. This process occurs immediately before the query is sent to the database")>
    Property QueryOverride_Enabled As Boolean
        Get
            Return _QueryOverride_Enabled
        End Get
        Set(value As Boolean)
            _QueryOverride_Enabled = value
        End Set
    End Property
    Private _QueryOverride_Enabled As Boolean = False

    <System.ComponentModel.Category("Query Override")>
    <System.ComponentModel.DisplayName("Dynamic")>
    <System.ComponentModel.Description("If enabled, the Query Override Value will be sent to the database prior to updating the query. This must return a single row and column.")>
    Property QueryOverride_Dynamic As Boolean
        Get
            ' Independent of QueryOverride_Enabled; setting one never changes the other.
            Return _QueryOverride_Dynamic
        End Get
        Set(value As Boolean)
            _QueryOverride_Dynamic = value
        End Set
    End Property
    Private _QueryOverride_Dynamic As Boolean = False

    <System.ComponentModel.Category("Query Override")>
    <System.ComponentModel.DisplayName("Value")>
    <System.ComponentModel.Description("This value will be used INSTEAD of the input value moments before the query is sent to the database.")>
    <System.ComponentModel.Editor(GetType(DynamicQueryPropertyEditor), GetType(System.Drawing.Design.UITypeEditor))>
    Property QueryOverride_Value As String
        Get
            Return _QueryOverride_Value
        End Get
        Set(value As String)
            _QueryOverride_Value = value
        End Set
    End Property
    Private _QueryOverride_Value As String = ""

    <System.ComponentModel.Category("Query Override")>
    <System.ComponentModel.DisplayName("Parameter Override")>
    <System.ComponentModel.Description("The selected Parameter determines whether the current Parameter's Query Override value is used or the Parameter's input.")>
    <System.ComponentModel.TypeConverter(GetType(ViewEditors.AvailableParameters))>
    Property QueryOverride_ParameterOverride As String
        Get
            Return _QueryOverride_ParameterOverride
        End Get
        Set(value As String)
            _QueryOverride_ParameterOverride = value
        End Set
    End Property
    Private _QueryOverride_ParameterOverride As String = ""

    <System.ComponentModel.Category("Query Override")>
    <System.ComponentModel.DisplayName("Parameter Override Value")>
    <System.ComponentModel.Description("The value that determines if the current Parameter should use the Query Override Value, or the input parameter value based on the selected Parameter's value. If this value equals the Parameter Override's Input Value, this parameters Input value will be used.")>
    Property QueryOverride_ParameterOverrideValue As String
        Get
            Return _QueryOverride_ParameterOverrideValue
        End Get
        Set(value As String)
            _QueryOverride_ParameterOverrideValue = value
        End Set
    End Property
    Private _QueryOverride_ParameterOverrideValue As String = ""

    ''' <summary>
    ''' Hidden from the grid by the Browsable(False) below and starts as an empty list. Clone leaves
    ''' the copy pointing at this same list object.
    ''' </summary>
    Private _INTempList As New List(Of String)
    <System.ComponentModel.Browsable(False)>
    Public Property INTempList As List(Of String)
        Get
            Return _INTempList
        End Get
        Set(value As List(Of String))
            _INTempList = value
        End Set
    End Property

    ''' <summary>
    ''' Starts from a shallow MemberwiseClone and then gives the copy its own ValueList, filled with
    ''' each item's Clone result, so adding, removing or replacing items on the copy leaves the
    ''' original's list alone. Every other field is copied as is: strings and Booleans need nothing
    ''' more, but INTempList stays shared, so items added through one object show up in the other.
    ''' </summary>
    Function Clone() As ViewParameter
        Dim m As ViewParameter = Me.MemberwiseClone()
        ' Must come after MemberwiseClone, which copied the reference to this object's list.
        ' Without a new list, the loop below would add into the very list it is iterating, and
        ' List(Of T) throws when modified during For Each. If ValueList was set to Nothing, the
        ' For Each throws NullReferenceException.
        m.ValueList = New List(Of ParameterValue)
        For Each v In Me.ValueList
            m.ValueList.Add(v.Clone)
        Next
        Return m
    End Function

    ''' <summary>
    ''' Hidden itself; its setter is the switch that shows or hides the Value property in the grid.
    ''' </summary>
    <System.ComponentModel.Browsable(False)>
    Property AllowValueEdit As Boolean
        Get
            Return _AllowValueEdit
        End Get
        Set(value As Boolean)
            ' Stores the flag, then edits the BrowsableAttribute reported for Value. The
            ' descriptor is looked up by type (Me.GetType()), not for this instance, so the change
            ' is not tied to this object, and the last setter call on any ViewParameter decides
            ' Value's visibility.
            _AllowValueEdit = value
            'Make Value edit browsable
            'Get the property descriptor for the "fieldName" property
            Dim pd As System.ComponentModel.PropertyDescriptor = System.ComponentModel.TypeDescriptor.GetProperties(Me.GetType())("Value")
            'Get the browsable attribute from its collection of attributes
            Dim attr As System.ComponentModel.BrowsableAttribute = pd.Attributes(GetType(System.ComponentModel.BrowsableAttribute))
            'Get a reference to the private instance variable 
            ' for the browsable attribute's "browsable" value
            Dim instancevariable As System.Reflection.FieldInfo = attr.GetType().GetField("browsable", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
            'Change its value to true
            If _AllowValueEdit = True Then
                ' Value is declared Browsable(False), so True makes it visible and False restores
                ' the declared state. The field is written directly because BrowsableAttribute's
                ' Browsable property is read-only. This relies on GetField finding a non-public
                ' instance field named browsable; if it returns Nothing, SetValue throws
                ' NullReferenceException.
                instancevariable.SetValue(attr, True)
            Else
                instancevariable.SetValue(attr, False)
            End If
        End Set
    End Property
    ''' <summary>
    ''' No initializer, so it starts False, which matches Value's declared Browsable(False) until
    ''' the setter first runs.
    ''' </summary>
    Private _AllowValueEdit As Boolean


    ''' <summary>
    ''' Required and ResetOnSearch both start False, and their setters only store the flag, with no
    ''' side effects, unlike AllowValueEdit and Type.
    ''' </summary>
    <System.ComponentModel.Category("Behavior")>
    <System.ComponentModel.DisplayName("Required")>
    <System.ComponentModel.Description("Requires input to continue.")>
    Property Required As Boolean
        Get
            Return _Required
        End Get
        Set(value As Boolean)
            _Required = value
        End Set
    End Property
    Private _Required As Boolean

    <System.ComponentModel.Category("Behavior")>
    <System.ComponentModel.DisplayName("Reset On Search")>
    <System.ComponentModel.Description("When enabled, the parameters current value will be cleared before the next search.")>
    Property ResetOnSearch As Boolean
        Get
            Return _ResetOnSearch
        End Get
        Set(value As Boolean)
            _ResetOnSearch = value
        End Set
    End Property
    Private _ResetOnSearch As Boolean = False

    <System.ComponentModel.Category("Suppression")>
    <System.ComponentModel.DisplayName("Allow Suppress")>
    <System.ComponentModel.Description("Allows the Parameter and its SQL statement to be suppressed on a Key value.")>
    Property AllowSuppressSQL As Boolean
        Get
            Return _AllowSuppressSQL
        End Get
        Set(value As Boolean)
            _AllowSuppressSQL = value
        End Set
    End Property
    ''' <summary>
    ''' Starts False. The Suppression group's three settings are stored independently: no setter
    ''' here clears or checks SuppressValue or SQLStatement when this flag changes.
    ''' </summary>
    Private _AllowSuppressSQL As Boolean

    ''' <summary>
    ''' A free string whose offered values are governed by ViewEditors.DatePickerTypes; it starts
    ''' empty and is not checked against that list here.
    ''' </summary>
    <System.ComponentModel.DisplayName("Date Time Picker Type")>
    <System.ComponentModel.Description("Changes the display type of the Date Time Picker.")>
    <System.ComponentModel.TypeConverter(GetType(ViewEditors.DatePickerTypes))>
    <System.ComponentModel.Category("Date Time Picker")>
    <System.ComponentModel.Browsable(True)>
    Property DateTimePickerType As String
        Get
            Return _DateTimePickerType
        End Get
        Set(value As String)
            _DateTimePickerType = value
        End Set
    End Property
    Private _DateTimePickerType As String = ""

    ''' <summary>
    ''' Stored as given; nothing here parses or checks the format string.
    ''' </summary>
    <System.ComponentModel.DisplayName("Date Format")>
    <System.ComponentModel.Description("The format string for the date portion in the Date Time Picker.")>
    <System.ComponentModel.Category("Date Time Picker")>
    <System.ComponentModel.Browsable(True)>
    Property DateFormat As String
        Get
            Return _DateFormat
        End Get
        Set(value As String)
            _DateFormat = value
        End Set
    End Property
    Private _DateFormat As String = If(ViewEditors.CurrentSettings.NLSDates, "", "")

    ''' <summary>
    ''' Declared Browsable(False), so only DateFormat appears in the Date Time Picker category.
    ''' TimeFormat can still be set from code and starts empty.
    ''' </summary>
    <System.ComponentModel.DisplayName("Time Format")>
    <System.ComponentModel.Description("The format string for the time portion in the Date Time Picker.")>
    <System.ComponentModel.Category("Date Time Picker")>
    <System.ComponentModel.Browsable(False)>
    Property TimeFormat As String
        Get
            Return _TimeFormat
        End Get
        Set(value As String)
            _TimeFormat = value
        End Set
    End Property
    Private _TimeFormat As String = ""


    <System.ComponentModel.DisplayName("Suppress Value")>
    <System.ComponentModel.Description("Value that determines whether or not the Parameter's SQL statement is suppressed.")>
    <System.ComponentModel.Category("Suppression")>
    Property SuppressValue As String
        Get
            Return _SuppressValue
        End Get
        Set(value As String)
            _SuppressValue = value
        End Set
    End Property
    Private _SuppressValue As String = ""

    <System.ComponentModel.DisplayName("SQL Statement")>
    <System.ComponentModel.Description("SQL statement that is used when Allow Suppress is enabled.")>
    <System.ComponentModel.Category("Suppression")>
    Property SQLStatement As String
        Get
            Return _SQLStatement
        End Get
        Set(value As String)
            _SQLStatement = value
        End Set
    End Property
    Private _SQLStatement As String = ""

    ''' <summary>
    ''' Hidden from the grid and starts as an empty string.
    ''' </summary>
    <System.ComponentModel.Browsable(False)>
    Property PreviousVariableItem As String
        Get
            Return _PreviousVariableItem
        End Get
        Set(value As String)
            _PreviousVariableItem = value
        End Set
    End Property
    Private _PreviousVariableItem As String = ""


    ''' <summary>
    ''' Starts True, unlike the other Behavior flags here, so a new parameter is enabled until this
    ''' is turned off.
    ''' </summary>
    <System.ComponentModel.Category("Behavior")>
    <System.ComponentModel.DisplayName("Enabled")>
    <System.ComponentModel.Description("Determines whether or not this parameter is prompted at runtime.")>
    Property Enabled As Boolean
        Get
            Return _Enabled
        End Get
        Set(value As Boolean)
            _Enabled = value
        End Set
    End Property
    Private _Enabled As Boolean = True

    <System.ComponentModel.Category("Behavior")>
    <System.ComponentModel.DisplayName("Enabled by Parameter")>
    <System.ComponentModel.Description("The selected Parameter determines whether the current Parameter is enabled based on the selected Parameter's value.")>
    <System.ComponentModel.TypeConverter(GetType(ViewEditors.AvailableParameters))>
    Property EnabledByParameter As String
        Get
            Return _EnabledByParameter
        End Get
        Set(value As String)
            _EnabledByParameter = value
        End Set
    End Property
    ''' <summary>
    ''' No initializer, so this starts as Nothing rather than the empty string most other text
    ''' fields start with. VB's = treats Nothing and "" as equal, but String members such as Length
    ''' throw on Nothing.
    ''' </summary>
    Private _EnabledByParameter As String

    <System.ComponentModel.Category("Behavior")>
    <System.ComponentModel.DisplayName("Parameter Value")>
    <System.ComponentModel.Description("The value that determines if the current Parameter should be enabled based on the selected Parameter's value.")>
    Property ParameterValue As String
        Get
            Return _ParameterValue
        End Get
        Set(value As String)
            _ParameterValue = value
        End Set
    End Property
    ''' <summary>
    ''' Also starts as Nothing, for the same reason as _EnabledByParameter.
    ''' </summary>
    Private _ParameterValue As String

    <System.ComponentModel.Browsable(False)>
    <System.ComponentModel.Description("The Order determines the order that the parameters will be displayed.")>
    <System.ComponentModel.DisplayName("Order")>
    Property Order As Integer
        Get
            Return _Order
        End Get
        Set(value As Integer)
            _Order = value
        End Set
    End Property
    ''' <summary>
    ''' Order is hidden from the grid and starts at 1, as does PromptPage. No setter here keeps
    ''' Order values unique or PromptPage positive, so two parameters can share an order or a page.
    ''' </summary>
    Private _Order As Integer = 1

    <System.ComponentModel.Category("Behavior")>
    <System.ComponentModel.DisplayName("Prompt Page")>
    <System.ComponentModel.Description("The Prompt Page determines what page the parameter will be displayed on at runtime.")>
    Property PromptPage As Integer
        Get
            Return _PromptPage
        End Get
        Set(value As Integer)
            _PromptPage = value
        End Set
    End Property
    Private _PromptPage As Integer = 1

    <System.ComponentModel.Category("Data")>
    <System.ComponentModel.DisplayName("Description")>
    <System.ComponentModel.Description("The description will be displayed during the parameter prompt in place of the parameter name.")>
    Property Description As String
        Get
            Return _Description
        End Get
        Set(value As String)
            _Description = value
        End Set
    End Property
    Private _Description As String = ""

    <System.ComponentModel.Category("Data")>
    <System.ComponentModel.DisplayName("Object Identifier")>
    <System.ComponentModel.Description("The Object Identifier determines string/date values. The default is a single quote (').")>
    <System.ComponentModel.TypeConverter(GetType(ViewEditors.APIObjectIdentifier))>
    Property ObjectIdentifier As String
        Get
            Return _ObjectIdentifier
        End Get
        Set(value As String)
            _ObjectIdentifier = value
        End Set
    End Property
    ''' <summary>
    ''' Starts as one double-quote character, written as a doubled quote inside the VB string
    ''' literal.
    ''' </summary>
    Private _ObjectIdentifier As String = """"

    <System.ComponentModel.Category("Data")>
    <System.ComponentModel.DisplayName("Datatype")>
    <System.ComponentModel.Description("The datatype of the parameter value(s).")>
    <System.ComponentModel.TypeConverterAttribute(GetType(ViewEditors.ParameterDataType))>
    Property DataType As String
        Get
            Return _DataType
        End Get
        Set(value As String)
            _DataType = value
        End Set
    End Property
    ''' <summary>
    ''' New parameters start as Character; the spellings offered are governed by
    ''' ViewEditors.ParameterDataType, not by this setter, which stores any string.
    ''' </summary>
    Private _DataType As String = "Character"

    ''' <summary>
    ''' Edited with DynamicQueryPropertyEditor, whose form receives this text as both Query and
    ''' OriginalQuery and hands back its Query as the new value.
    ''' </summary>
    <System.ComponentModel.Category("Behavior")>
    <System.ComponentModel.DisplayName("Dynamic Query")>
    <System.ComponentModel.Description("The query that provides the values to be selected when using the IN/Combobox and Dynamic is enabled.")>
    <System.ComponentModel.Editor(GetType(DynamicQueryPropertyEditor), GetType(System.Drawing.Design.UITypeEditor))>
    Property DynamicQuery As String
        Get
            Return _DynamicQuery
        End Get
        Set(value As String)
            _DynamicQuery = value
        End Set
    End Property
    Private _DynamicQuery As String = ""

    ''' <summary>
    ''' Declared Browsable(True), but any assignment to Type overwrites that: only Type "Logic"
    ''' keeps it visible. The _Type initializer does not run the setter, so it stays visible until
    ''' some Type assignment runs.
    ''' </summary>
    <System.ComponentModel.Category("Behavior")>
    <System.ComponentModel.DisplayName("Enabled By Query")>
    <System.ComponentModel.Description("A query sent to the database that should return a single value, true or false. If true is returned the parameter will be enabled, if false the parameter will be disabled.")>
    <System.ComponentModel.Editor(GetType(DynamicQueryPropertyEditor), GetType(System.Drawing.Design.UITypeEditor))>
    <System.ComponentModel.Browsable(True)>
    Property EnabledByExpression As String
        Get
            Return _EnabledByExpression
        End Get
        Set(value As String)
            _EnabledByExpression = value
        End Set
    End Property
    Private _EnabledByExpression As String = ""

    <System.ComponentModel.Category("Data")>
    <System.ComponentModel.DisplayName("Values List")>
    <System.ComponentModel.Description("The values list provides the values to be selected when using the IN/Combobox and Dynamic is disabled.")>
    <System.ComponentModel.Editor(GetType(ViewEditors.ParameterValueList), GetType(System.Drawing.Design.UITypeEditor))>
    Property ValueList As List(Of ParameterValue)
        Get
            Return _ValueList
        End Get
        Set(value As List(Of ParameterValue))
            _ValueList = value
        End Set
    End Property
    ''' <summary>
    ''' Starts as an empty list and is replaced wholesale by the setter. Clone iterates it, so it
    ''' must not be Nothing when Clone is called.
    ''' </summary>
    Private _ValueList As New List(Of ParameterValue)

    ''' <summary>
    ''' Starts False; stored without checking Type or ValueList.
    ''' </summary>
    <System.ComponentModel.Category("Data")>
    <System.ComponentModel.DisplayName("Restrict to List")>
    <System.ComponentModel.Description("Restricts adding custom values to the values available when using IN type parameter.")>
    Property RestrictList As Boolean
        Get
            Return _RestrictList
        End Get
        Set(value As Boolean)
            _RestrictList = value
        End Set
    End Property
    Private _RestrictList As Boolean = False

    ''' <summary>
    ''' Holds either a literal default or query text; the setter stores both the same way and does
    ''' not look at DynamicDefaultValue.
    ''' </summary>
    <System.ComponentModel.Category("Default Value")>
    <System.ComponentModel.DisplayName("Value")>
    <System.ComponentModel.Description("This value will always be the default when prompted.  If Dynamic is set, this value will be used as the Query to return the Default Value.")>
    <System.ComponentModel.Editor(GetType(DynamicQueryPropertyEditor), GetType(System.Drawing.Design.UITypeEditor))>
    Property DefaultValue As String
        Get
            Return _DefaultValue
        End Get
        Set(value As String)
            _DefaultValue = value
        End Set
    End Property
    Private _DefaultValue As String = ""

    <System.ComponentModel.Category("Default Value")>
    <System.ComponentModel.DisplayName("Dynamic")>
    <System.ComponentModel.Description("If enabled, the provided Default Value will be used as a query to retrieve the default value(s).")>
    Property DynamicDefaultValue As Boolean
        Get
            Return _DynamicDefaultValue
        End Get
        Set(value As Boolean)
            _DynamicDefaultValue = value
        End Set
    End Property
    Private _DynamicDefaultValue As Boolean

    ''' <summary>
    ''' Separate from DefaultValue: it starts empty and is never derived from DefaultValue here.
    ''' </summary>
    <System.ComponentModel.Category("Default Value")>
    <System.ComponentModel.DisplayName("Query Value")>
    <System.ComponentModel.Description("This value will be used in the query if there is no selected value.")>
    Property DefaultQueryValue As String
        Get
            Return _DefaultQueryValue
        End Get
        Set(value As String)
            _DefaultQueryValue = value
        End Set
    End Property
    Private _DefaultQueryValue As String = ""

    ''' <summary>
    ''' No DisplayName, so the grid labels it with the property name Dynamic; it starts False.
    ''' </summary>
    <System.ComponentModel.Category("Behavior")>
    <System.ComponentModel.Description("When enabled, the value list will be provided using a Query sent to the server.")>
    Property Dynamic As Boolean
        Get
            Return _Dynamic
        End Get
        Set(value As Boolean)
            _Dynamic = value
        End Set
    End Property
    Private _Dynamic As Boolean

    ''' <summary>
    ''' No Category attribute, so the grid files it under its default Misc category; it starts
    ''' False.
    ''' </summary>
    <System.ComponentModel.Description("When enabled, the value list will be the selection for a Variable Filter.")>
    <System.ComponentModel.DisplayName("Variable Filter")>
    Property VariableFilter As Boolean
        Get
            Return _VariableFilter
        End Get
        Set(value As Boolean)
            _VariableFilter = value
        End Set
    End Property
    Private _VariableFilter As Boolean

    <System.ComponentModel.Category("Data")>
    Property Name As String
        Get
            Return _Name
        End Get
        Set(value As String)
            _Name = value
        End Set
    End Property
    ''' <summary>
    ''' No initializer, so a new parameter's Name is Nothing until assigned.
    ''' </summary>
    Private _Name As String


    ''' <summary>
    ''' Declared Browsable(False) and shown only after AllowValueEdit is set True. The
    ''' AllowValueEdit and Type setters find this property and EnabledByExpression by name string,
    ''' so renaming either one makes the descriptor lookup return Nothing and the setter throw.
    ''' </summary>
    <System.ComponentModel.Category("Data")>
    <System.ComponentModel.Browsable(False)>
    Property Value As String
        Get
            Return _Value
        End Get
        Set(value As String)
            _Value = value
        End Set
    End Property
    Private _Value As String = ""

    ''' <summary>
    ''' Hidden from the grid and starts empty; its offered values are governed by
    ''' ViewEditors.DialogTypes.
    ''' </summary>
    <System.ComponentModel.Browsable(False)>
    <System.ComponentModel.TypeConverter(GetType(ViewEditors.DialogTypes))>
    <System.ComponentModel.Category("Behavior")>
    <System.ComponentModel.DisplayName("Dialog Type")>
    Property DialogType As String
        Get
            Return _DialogType
        End Get
        Set(value As String)
            _DialogType = value
        End Set
    End Property
    Private _DialogType As String = ""

    <System.ComponentModel.Category("Behavior")>
    <System.ComponentModel.DisplayName("Type")>
    <System.ComponentModel.Description("The type of the parameter determines the structure that is presented to the user during the parameter prompt.")>
    <System.ComponentModel.TypeConverter(GetType(ViewEditors.ViewParameterType))>
    Property Type As String
        Get
            Return _Type
        End Get
        Set(value As String)
            ' Stores the type first, then looks up EnabledByExpression's BrowsableAttribute by
            ' type, as AllowValueEdit does for Value, so the visibility change is shared by all
            ' ViewParameter objects rather than this one.
            _Type = value
            'Get the property descriptor for the "fieldName" property
            Dim pd As System.ComponentModel.PropertyDescriptor = System.ComponentModel.TypeDescriptor.GetProperties(Me.GetType())("EnabledByExpression")
            'Get the browsable attribute from its collection of attributes
            Dim attr As System.ComponentModel.BrowsableAttribute = pd.Attributes(GetType(System.ComponentModel.BrowsableAttribute))
            'Get a reference to the private instance variable 
            ' for the browsable attribute's "browsable" value
            Dim instancevariable As System.Reflection.FieldInfo = attr.GetType().GetField("browsable", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)

            'EnabledByParameterValue
            'Get the property descriptor for the "fieldName" property
            Dim pdv As System.ComponentModel.PropertyDescriptor = System.ComponentModel.TypeDescriptor.GetProperties(Me.GetType())("ParameterValue")
            'Get the browsable attribute from its collection of attributes
            Dim attrv As System.ComponentModel.BrowsableAttribute = pdv.Attributes(GetType(System.ComponentModel.BrowsableAttribute))
            'Get a reference to the private instance variable 
            ' for the browsable attribute's "browsable" value
            Dim instancevariablev As System.Reflection.FieldInfo = attrv.GetType().GetField("browsable", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)

            'QueryOverride_Enabled
            'Get the property descriptor for the "fieldName" property
            Dim pdx As System.ComponentModel.PropertyDescriptor = System.ComponentModel.TypeDescriptor.GetProperties(Me.GetType())("QueryOverride_Enabled")
            'Get the browsable attribute from its collection of attributes
            Dim attrx As System.ComponentModel.BrowsableAttribute = pdx.Attributes(GetType(System.ComponentModel.BrowsableAttribute))
            'Get a reference to the private instance variable 
            ' for the browsable attribute's "browsable" value
            Dim instancevariablex As System.Reflection.FieldInfo = attrx.GetType().GetField("browsable", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
            'Change its value to true
            If _Type = "Logic" Then
                ' Option Compare Text makes this match "Logic", "logic" or "LOGIC" alike, and any
                ' other type, including Standard, hides EnabledByExpression. For example, Type =
                ' "Standard" writes False, and then Type = "logic" writes True.
                instancevariable.SetValue(attr, True)
            Else
                instancevariable.SetValue(attr, False)
            End If

        End Set
    End Property
    ''' <summary>
    ''' Starts as Standard without running the setter, so creating an object leaves
    ''' EnabledByExpression's visibility as it was.
    ''' </summary>
    Private _Type As String = "Standard"

    <System.ComponentModel.Browsable(False)>
    Property CrystalReportName As String
        Get
            Return _CrystalReportName
        End Get
        Set(value As String)
            _CrystalReportName = value
        End Set
    End Property
    ''' <summary>
    ''' Hidden from the grid and starts as an empty string.
    ''' </summary>
    Private _CrystalReportName As String = ""
End Class
End Namespace
