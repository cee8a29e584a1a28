' Holds the model classes behind a table diagram that a property grid edits, whose attributes set
' labels, descriptions and read-only or hidden properties. VDMTable.ReturnCommandText loads a
' command table's values and SQL either from a per-connection .vct file or from the current view's
' embedded command tables. It stores the SQL in CommandText and can add "as Name" aliases to the
' fields before FROM. CommandValue.Update shows or hides two of its properties in the grid at run
' time. Option Compare Text makes the "=" comparisons and Select Case matches below ignore case.
Option Compare Text
Imports System.ComponentModel
Imports System.Drawing.Drawing2D
Imports System.ComponentModel.Design
Imports System.Drawing.Design
Imports System.Reflection
Namespace VDM
Public Class VDMTableLink

    Public Property Type As String
    Public Property SourceTable As String
    Public Property SourceField As String
    Public Property DestinationTable As String
    Public Property DestinationField As String

    ''' <summary>
    ''' The Char literal "="c is widened to the string "=".
    ''' </summary>
    Public Property Operand As String = "="c
    <Browsable(False)>
    Public Property Path As GraphicsPath
    Public Property LegacyStatement As String

    ''' <summary>
    ''' Two links are equal when type, source and destination table and field all match, ignoring
    ''' case; Operand, Path and LegacyStatement are not compared.
    ''' </summary>
    Public Overrides Function Equals(obj As Object) As Boolean
        Dim lk As VDMTableLink = obj
        Return lk.SourceTable = SourceTable And lk.SourceField = SourceField And
            lk.DestinationTable = DestinationTable And lk.DestinationField = DestinationField And
            Me.Type = lk.Type
    End Function
End Class
Public Class VDMField
    Private _dataTypeIndex As Integer

    Public Property IsKey As Boolean
    Public Property IsIndex As Boolean
    ''' <summary>
    ''' Stored as an integer but exposed as text, so setting "07" reads back as "7".
    ''' </summary>
    Public Property DataTypeIndex As String
        Get
            Return CStr(_dataTypeIndex)
        End Get
        Set(value As String)
            _dataTypeIndex = CInt(value)
        End Set
    End Property
    Public Property FieldName As String
End Class
Public Class VDMTable

    ''' <summary>
    ''' CommandText is overwritten as a side effect, while any alias rewriting only affects the
    ''' returned string.
    ''' </summary>
    Public Function ReturnCommandText(ByVal Con As ConnectionSchema) As String
        Dim vw As ViewInfo = ViewManager.ReturnView
        Dim cvalues As New List(Of CommandValue)

        If vw.EmbededCommandTables = False Then
            'get the file
            Dim lns As String() = IO.File.ReadAllLines(GetSetting.CommandTablesDirectory & "\" & Con.ConnectionName & "\" & TableAlias.Replace(":", "") & "." & "vct")
            For Each L In lns
                ' Each line is split on "|": field 1 is the record kind and field 2 its payload.
                Dim s() As String = Split(L, "|")
                Select Case s(1)
                    Case "CVAL"
                        ' A CVAL payload holds Name, Description, FieldName, DataType and
                        ' FieldEndCharacter in that order, separated by "$$$".
                        Dim c() As String = Split(s(2), "$$$")
                        Dim cvl As New CommandValue
                        cvl.Name = c(0)
                        cvl.Description = c(1)
                        cvl.FieldName = c(2)
                        cvl.DataType = c(3)
                        cvl.FieldEndCharacter = c(4)
                        cvalues.Add(cvl)
                    ' Line breaks in the stored SQL are encoded as "[|]" and are restored here.
                    Case "CTXT" : CommandText = s(2).Replace("[|]", vbNewLine)
                End Select
            Next

        Else
            ' The first embedded table whose name matches the alias wins; if none matches, no
            ' values are used and CommandText keeps its previous value.
            For Each tbl In vw.CommandTables
                If tbl.Name = TableAlias Then
                    cvalues = tbl.CValues
                    CommandText = tbl.CommandText
                    Exit For
                End If
            Next
        End If

        Dim returnValue = CommandText
        If ReplaceFieldNames Then
            'find the first instance of FROM - any names should be found before this statement
            Dim ix As Integer = CommandText.ToUpper.IndexOf("FROM")
            'find the substring
            Dim s1 As String = CommandText.Substring(0, ix)
            'loop the substring and replace the fields with their property field names - only add the 
            'property field name to the necessary field if that field does not already have 'As Name'
            For Each cv In cvalues
                ' With FieldName "t.Price,", FieldEndCharacter "," and Name "Cost", every
                ' "t.Price," before FROM becomes "t.Price as Cost,"; Replace here is
                ' case-sensitive.
                s1 = s1.Replace(cv.FieldName, _
                cv.FieldName.Substring(0, cv.FieldName.Length - cv.FieldEndCharacter.Length) & " as " & cv.Name & cv.FieldEndCharacter)
            Next
            ' The rewritten select part is joined back to the untouched text from FROM onward.
            returnValue = s1 & CommandText.Substring(ix)
        End If

        Return returnValue
    End Function

    <Browsable(False)>
    Public Property CommandText As String = ""
    <[ReadOnly](True)>
    <DisplayName("Command Table")>
    Public Property CommandTable As Boolean
    <[ReadOnly](True)>
    <DisplayName("Connection")>
    Public Property Connection As String

    <DisplayName("Alias")>
    Public Property TableAlias As String
    <[ReadOnly](True)>
    <DisplayName("Table Name")>
    Public Property TableName As String
    <[ReadOnly](True)>
    <DisplayName("Prefix")>
    Public Property TablePrefix As String
    <[ReadOnly](True)>
    Public Property Width As Integer
    <[ReadOnly](True)>
    Public Property Height As Integer
    <[ReadOnly](True)>
    Public Property Top As Integer
    <[ReadOnly](True)>
    Public Property Left As Integer
    <Browsable(False)>
    Public Property Fields As List(Of VDMField)
    <Browsable(False)>
    Public Property Links As New List(Of VDMTableLink)
    <Browsable(False)>
    Public Property VoVName As String
    <Browsable(False)>
    Public Property ReplaceFieldNames As Boolean
End Class
Public Class ParameterValue
    <Description("The value sent to the query.")>
    Public Property Value As String
    <Description("The description for the selected value.")>
    Public Property Description As String
    ''' <summary>
    ''' Returns a new object holding the same Value and Description.
    ''' </summary>
    Public Function Clone() As ParameterValue
        Return New ParameterValue() With {
                .Description = Me.Description,
                .Value = Me.Value
            }
    End Function
End Class
Public Class CommandValue
    <Description("The name of the field when the command table is returned.")>
    <Browsable(True)>
    Public Property Name As String
    <Browsable(True)>
    <Description("The name of the field inside of the command text (this property will be looked for to add 'As Name' in the command string).")>
    Public Property FieldName As String
    <Description("The datatype of the field returned.")>
    <TypeConverter(GetType(ParameterDataType))>
    Public Property DataType As String = "12"
    <Description("The description for the selected value.")>
    Public Property Description As String

    ''' <summary>
    ''' Through reflection this sets the private "browsable" flag on the BrowsableAttribute objects
    ''' of Name and FieldEndCharacter. Those objects come from the type's property descriptors, so
    ''' the change governs how these properties are shown for the type rather than only for this
    ''' instance.
    ''' </summary>
    Public Sub Update(ByVal Show As Boolean)
        Dim descriptor As PropertyDescriptor = TypeDescriptor.GetProperties(Me.GetType())("Name")
        Dim attribute As BrowsableAttribute = CType(descriptor.Attributes(GetType(BrowsableAttribute)), BrowsableAttribute)
        Dim fieldNameExists As FieldInfo = attribute.GetType().GetField("browsable", _
            System.Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)

        Dim descriptor2 As PropertyDescriptor = TypeDescriptor.GetProperties(Me.GetType())("FieldEndCharacter")
        Dim attribute2 As BrowsableAttribute = CType(descriptor2.Attributes(GetType(BrowsableAttribute)), BrowsableAttribute)
        Dim fec As FieldInfo = attribute2.GetType().GetField("browsable", _
            System.Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)

        If Show Then
            fec.SetValue(attribute2, True)
            fieldNameExists.SetValue(attribute, True)
        Else
            fec.SetValue(attribute2, False)
            fieldNameExists.SetValue(attribute, False)
        End If
    End Sub


    ''' <summary>
    ''' ReturnCommandText removes this many trailing characters from FieldName and puts them back
    ''' after the inserted "as Name".
    ''' </summary>
    <Browsable(True)>
    <Description("The first character after the Field Name. This is required as this is the character that will be used once the 'As Name' statement is added.")>
    Public Property FieldEndCharacter As String
End Class
Public Class VDMVariableFilter
    Public Property Name As String
    <Description("The query that provides the values to be selected when using the IN/Combobox and Dynamic is enabled.")>
    <DisplayName("Statement")>
    <Editor(GetType(DynamicQueryPropertyEditor), GetType(UITypeEditor))>
    Public Property Statement As String = ""
End Class
End Namespace
