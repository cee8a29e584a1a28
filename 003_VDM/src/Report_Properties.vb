' Holds the classes a property grid shows when a report and its parts are edited: report, page,
' header, body and footer settings, fields, images, charts and the tablix layout. Most classes
' keep their values in private fields behind plain get/set properties, and the field initializers
' set the defaults a new item shows. Attributes on the properties set grouping, labels, help text
' and visibility in the grid; the StringConverter subclasses near the end give string properties
' fixed pick lists, and OpenImageFile is a modal editor that picks an image file. Field and
' DefaultField each own nested BorderStyles and PaddingSizes objects, Field also owns an
' ObjectSize and an ObjectLocation, and Tablix links to TablixHierarchy, TablixMember,
' TablixHeader, TablixRow and TablixCorner objects that describe its layout. FontProperties is the
' one class with a required call order: its font must be set before any of its text methods runs.
Option Compare Text

#Region " Imports "
Imports System.ComponentModel
Imports System.Drawing.Design
Imports System.IO
Imports System.Windows.Forms.Design
Imports System.Xml
Imports System.Xml.Serialization

#End Region

''' <summary>
''' The Option Compare Text setting above makes string = and &lt;&gt; comparisons in this file
''' case-insensitive, including the empty-name test in EditValue.
''' </summary>
Module ReportProperties

    Private Formats As New ArrayList

#Region " CLASS OpenImageFile---------------------------------------------------------------"
    ' The open file dialog.
    Public Class OpenImageFile : Inherits UITypeEditor

        ''' <summary>
        ''' The dialog is a field, so it lives as long as this editor instance. When the incoming
        ''' value is empty, FileName is not overwritten and still holds the name left by the
        ''' previous edit.
        ''' </summary>
        Public ImageFileDialog As New OpenFileDialog  ' Create an OpenFileDialog.

        ' To use OpenFileDialog, override EditValue.
        Public Overrides Function EditValue(ByVal context As ITypeDescriptorContext, ByVal provider As IServiceProvider, ByVal value As Object) As Object

            ' The dialog is shown only when the grid supplies a context, the edited instance and a
            ' service provider. Otherwise the incoming value goes back unchanged, converted by
            ' CStr, so Nothing comes back as "".
            If (context IsNot Nothing) AndAlso (context.Instance IsNot Nothing) AndAlso (provider IsNot Nothing) Then
                ' Start the dialog with the current file name
                If CStr(value) <> "" Then ImageFileDialog.FileName = CStr(value)

                ' Add properties to the OpenFileDialog.
                With ImageFileDialog
                    ' These options are set again on every call, before the dialog is shown, so a
                    ' change made to them elsewhere between two edits does not carry into the next
                    ' dialog. ShowReadOnly False keeps the open-as-read-only check box out of the
                    ' dialog, so the user cannot ask for a read-only open that this editor would
                    ' ignore anyway.
                    .ShowReadOnly = False
                    ' The caption is assigned on every call, so each image pick shows the same
                    ' heading, whatever property the editor was opened from.
                    .Title = "Select image"
                    ' ValidateNames makes the dialog itself refuse a typed name containing
                    ' characters not allowed in a file name, so OK can never hand such a name back
                    ' to EditValue.
                    .ValidateNames = True
                    ' The dialog accepts only names of files that exist, so a name typed by hand
                    ' must point to a real file.
                    .CheckFileExists = True
                    ' The filter string has a label part and a pattern part split by the bar: the
                    ' text before the bar is what the file type box shows, and the
                    ' semicolon-separated patterns after it decide which files are listed. With
                    ' only one label and pattern pair, the type box offers a single entry and the
                    ' user cannot switch to another file type.
                    .Filter = "Pictures (*.bmp; *.jpg;*) |*.bmp; *.jpg;"
                End With

                ' Show the Filer dialog. 
                If ImageFileDialog.ShowDialog() = DialogResult.OK Then
                    ' When the user confirms the dialog, FileName becomes the new property value.
                    value = ImageFileDialog.FileName() ' pull the value
                End If

            End If
            ' Return the value. 
            Return CStr(value)
        End Function

        ' Indicate that we are going to display a value for editor value selection.
        ' Returns the editor style used by EditValue. GetEditStyle can tell the Properties window
        ' whether you call EditValue to display a drop-down dialog box ( DropDown, for
        ' example, uses a drop-down combo box), or a modal dialog box (Modal).
        ' If GetEditStyle is not overridden, GetEditStyle will return None, which tells the
        ' Properties window not to display a value editing dropdown box.
        Public Overloads Overrides Function GetEditStyle(ByVal context As ITypeDescriptorContext) As UITypeEditorEditStyle
            ' Modal makes the grid show a button that opens EditValue. Without a context or an
            ' edited instance, the base style is returned and the property gets no such button.
            If (context IsNot Nothing) AndAlso (context.Instance IsNot Nothing) Then
                Return UITypeEditorEditStyle.Modal
            End If
            ' Keeping this test in step with the guard in EditValue means a property shown with no
            ' edited instance gets no button at all, instead of a button whose dialog EditValue
            ' would then decline to open.
            Return MyBase.GetEditStyle(context)
        End Function
    End Class

#End Region


#Region " CLASS FontProperties ------------------------------------------------------------ "
    'this class returns the Font Propertires of the selected cell
    Public Class FontProperties
        ''' <summary>
        ''' Holds a reference to the caller's Font. The methods below only read its Bold, Italic,
        ''' Underline, Strikeout and FontFamily values; nothing in this class changes the Font or
        ''' disposes it, so the caller still owns it.
        ''' </summary>
        Private m_font As Font

        ''' <summary>
        ''' FieldWeight, TextDecoration, FontStyle and FontFamily all read m_font, so set this
        ''' property before calling any of them. m_font starts as Nothing.
        ''' </summary>
        Public Property f_font() As Font
            Get
                Return m_font
            End Get
            Set(ByVal Value As Font)
                ' No check is made on the new value, so assigning Nothing brings back the starting
                ' state in which each of the four text methods throws on its first read of m_font.
                m_font = Value
            End Set
        End Property

        ''' <summary>
        ''' Returns "Bold" when the font is bold and "Normal" otherwise.
        ''' </summary>
        Public Function FieldWeight() As String
            ' Font.Bold is a Boolean while the Case labels are strings, so each label is converted
            ' to Boolean before the test. A bold font matches "True" and gives "Bold"; a regular
            ' font matches "False" and gives "Normal". Example: a Font made with FontStyle.Bold Or
            ' FontStyle.Italic gives "Bold" here and "Italic" from FontStyle.
            Select Case m_font.Bold
                Case "False"
                    Return "Normal"
                Case "True"
                    Return "Bold"
                Case Else
                    Return "Normal"
            End Select
        End Function

        ''' <summary>
        ''' Underline is checked before Strikeout, so a font with both set returns only "Underline".
        ''' </summary>
        Public Function TextDecoration() As String
            ' Example: a plain Font gives "None", a Font with FontStyle.Strikeout only gives
            ' "LineThrough", and one with FontStyle.Underline Or FontStyle.Strikeout stops at the
            ' first test and gives "Underline". At most one decoration word comes back, whatever
            ' the font holds.
            If m_font.Underline Then
                Return "Underline"
            ElseIf m_font.Strikeout Then
                Return "LineThrough"
            Else
                Return "None"
            End If
        End Function

        ''' <summary>
        ''' Returns "Italic" when the font is italic and "Normal" otherwise.
        ''' </summary>
        Public Function FontStyle() As String
            ' Only the Italic flag is read, so weight and style come from separate calls: a bold
            ' italic font gives "Italic" here and "Bold" from FieldWeight, and neither result
            ' alone describes the whole font.
            Select Case m_font.Italic
                Case True
                    Return "Italic"
                Case False
                    Return "Normal"
                Case Else
                    Return "Normal"
            End Select
        End Function
#Region "SplitFont"
        ''' <summary>
        ''' Edge cases of the split: if the ToString text held no "=", Split would return a
        ''' one-element array and s(1) would throw IndexOutOfRangeException. If a family name itself
        ''' held "=", only the text between the first and second "=" would come back, and every "]"
        ''' in that piece is removed, not only the closing one.
        ''' </summary>
        Public Function FontFamily() As String
            ' FontFamily.ToString gives text in the form "[FontFamily: Name=Arial]". Splitting on
            ' "=" leaves "Arial]" as the second piece, and the closing bracket is then removed, so
            ' "Arial" is returned. This depends on that exact ToString layout. If m_font is
            ' Nothing the call throws.
            Dim s() As String
            'split the string
            s = Split(m_font.FontFamily.ToString, "=")
            'replace the extra ]
            s(1) = s(1).Replace("]", "")
            'return the string
            Return s(1)
        End Function

#End Region


    End Class

#End Region

#Region "CLASS InsertRowInfo"
    ''' <summary>
    ''' A plain holder of three Integers, each starting at 0. The setters take any Integer,
    ''' negatives included, and nothing here ties the three values to each other or checks them
    ''' against a row or column count.
    ''' </summary>
    Public Class InsertRowInfo
        Private m_InsertLocation As Integer
        Private m_HierarchyLocation As Integer
        Private m_InsertLoationColumn As Integer

        Public Property InsertLocation As Integer
            Get
                Return m_InsertLocation
            End Get
            Set(ByVal value As Integer)
                m_InsertLocation = value
            End Set
        End Property

        Public Property HierarchyLocation As Integer
            Get
                Return m_HierarchyLocation
            End Get
            Set(ByVal value As Integer)
                m_HierarchyLocation = value
            End Set
        End Property

        Public Property InsertLocationColumn As Integer
            Get
                Return m_InsertLoationColumn
            End Get
            Set(ByVal value As Integer)
                m_InsertLoationColumn = value
            End Set
        End Property
    End Class
#End Region '=========================================================================================

#Region " CLASS GroupHiddenExpression----------------------------------------------------------------"
    'This is used to store the groups with their HiddenExpression
    'when the GroupFilter.xml file is saved
    Public Class GroupHiddenExpression
        ''' <summary>
        ''' Both strings start as Nothing. A group expression and its hidden expression travel
        ''' together in one object, so a list of these keeps each pair matched without a second list
        ''' or index to keep in step.
        ''' </summary>
        Private m_GroupExpression As String
        Private m_GroupHiddenExpression As String

        Public Property GroupExpression() As String
            Get
                Return m_GroupExpression
            End Get
            Set(ByVal Value As String)
                m_GroupExpression = Value
            End Set
        End Property

        ''' <summary>
        ''' Any text is stored, including "" and Nothing; the value is kept as written and is not
        ''' parsed or checked as an expression here.
        ''' </summary>
        Public Property Hidden_Expression() As String
            Get
                Return m_GroupHiddenExpression
            End Get
            Set(ByVal Value As String)
                m_GroupHiddenExpression = Value
            End Set
        End Property
    End Class
#End Region


#Region " CLASS ObjectLocation------------------------------------------------------------------"
    ''' <summary>
    ''' Left and Top are stored as strings and are Nothing until set. The grid shows them through
    ''' the converter class named in the attribute.
    ''' </summary>
    <TypeConverter(GetType(ReportPropertyConverters.ObjectLocationConverter))> _
Public Class ObjectLocation

        ' Store the location of information.
        Private m_Left As String
        Private m_Top As String

        ''' <summary>
        ''' The only constructor takes no arguments and does no work, so a new ObjectLocation has
        ''' Left and Top both Nothing; its fields get values only through the two setters.
        ''' </summary>
        Public Sub New()
        End Sub


        ''' <summary>
        ''' No parsing happens on set: "1.5in", "72" and "abc" are all kept exactly as given, so
        ''' code that needs a number must convert Left itself and handle text that does not convert.
        ''' </summary>
        Public Property Left() As String
            Get
                Return m_Left
            End Get
            Set(ByVal Value As String)
                m_Left = Value
            End Set
        End Property

        ''' <summary>
        ''' Top is independent of Left; setting one never touches the other, so a half-set location,
        ''' with one side still Nothing, is possible and readers should allow for it.
        ''' </summary>
        Public Property Top() As String
            Get
                Return m_Top
            End Get
            Set(ByVal Value As String)
                m_Top = Value
            End Set
        End Property


    End Class
#End Region

#Region " CLASS ObjectSize "
    ''' <summary>
    ''' Width and Height are stored as strings and are Nothing until set. The grid shows them
    ''' through the converter class named in the attribute.
    ''' </summary>
    <TypeConverter(GetType(ReportPropertyConverters.ObjectSizeConverter))> _
Public Class ObjectSize

        Private m_Width As String
        Private m_Height As String

        ''' <summary>
        ''' Like ObjectLocation, the empty constructor leaves both sizes Nothing; Field creates one
        ''' of these for each of its instances through New ReportProperties.ObjectSize.
        ''' </summary>
        Public Sub New()
        End Sub

        ''' <summary>
        ''' Width keeps the exact text given, including any unit it carries, and nothing checks that
        ''' it is positive or numeric.
        ''' </summary>
        Public Property Width() As String
            Get
                Return m_Width
            End Get
            Set(ByVal Value As String)
                m_Width = Value
            End Set
        End Property

        ''' <summary>
        ''' Height is stored apart from Width, so setting only one of them leaves the other Nothing.
        ''' </summary>
        Public Property Height() As String
            Get
                Return m_Height
            End Get
            Set(ByVal Value As String)
                m_Height = Value
            End Set
        End Property



    End Class
#End Region

#Region "CLASS PaddingSizes------------------------------------------------------------------------"
    ''' <summary>
    ''' All four sides start as "0", so a new cell has no padding until a side is set.
    ''' </summary>
    <TypeConverter(GetType(ReportPropertyConverters.PaddingSizesConverter))> _
Public Class PaddingSizes

        ' Store the location of information.
        Private m_Left As String = "0"
        ''' <summary>
        ''' Right, Top and Bottom share the "0" start with Left, so a reader always finds text on
        ''' each side of a new PaddingSizes, never Nothing, unless code later assigns Nothing.
        ''' </summary>
        Private m_Right As String = "0"
        Private m_Top As String = "0"
        Private m_Bottom As String = "0"

        ''' <summary>
        ''' The four fields are filled by their initializers as part of construction, so this empty
        ''' constructor still yields four "0" sides.
        ''' </summary>
        Public Sub New()
        End Sub

        ''' <summary>
        ''' Each side is independent: setting Left to "2pt" leaves Right, Top and Bottom at "0". The
        ''' value is text, so a unit, if one is given, stays part of the stored value and nothing
        ''' strips or checks it.
        ''' </summary>
        Public Property Left() As String
            Get
                Return m_Left
            End Get
            Set(ByVal Value As String)
                m_Left = Value
            End Set
        End Property

        Public Property Right() As String
            Get
                Return m_Right
            End Get
            Set(ByVal Value As String)
                m_Right = Value
            End Set
        End Property

        Public Property Top() As String
            Get
                Return m_Top
            End Get
            Set(ByVal Value As String)
                m_Top = Value
            End Set
        End Property

        Public Property Bottom() As String
            Get
                Return m_Bottom
            End Get
            Set(ByVal Value As String)
                m_Bottom = Value
            End Set
        End Property



    End Class
#End Region

#Region "Class BorderColor------------------------------------------------------------------------"
    ''' <summary>
    ''' DefaultColor starts as LightGray. The four sides start as Color.Empty, the default value of
    ''' a Color structure.
    ''' </summary>
    <TypeConverter(GetType(ReportPropertyConverters.BorderColorConverter))> _
Public Class BorderColor
        ''' <summary>
        ''' Field initializers run as part of construction whatever their place in the class, so
        ''' m_Default is already LightGray once this empty New returns, even though the fields are
        ''' declared after it.
        ''' </summary>
        Public Sub New()
        End Sub

        Private m_Default As Color = Color.LightGray
        ''' <summary>
        ''' An unset side holds Color.Empty, whose IsEmpty is True; that lets a reader tell a side
        ''' never given a color from one set to a real color. Color.Empty and Color.Black compare
        ''' unequal, so a side set to Black is never mistaken for an unset one.
        ''' </summary>
        Private m_Left As Color
        Private m_Right As Color
        Private m_Top As Color
        Private m_Bottom As Color


        ''' <summary>
        ''' Color is a structure, so the getter hands back a copy; changing that copy does not
        ''' change the value kept here, and only the setter does.
        ''' </summary>
        Public Property DefaultColor() As Color
            Get
                Return m_Default
            End Get
            Set(ByVal Value As Color)
                m_Default = Value
            End Set
        End Property


        ''' <summary>
        ''' Setting a side back to Color.Empty returns it to the unset state it started in.
        ''' </summary>
        Public Property Left() As Color
            Get
                Return m_Left
            End Get
            Set(ByVal Value As Color)
                m_Left = Value
            End Set
        End Property

        Public Property Right() As Color
            Get
                Return m_Right
            End Get
            Set(ByVal Value As Color)
                m_Right = Value
            End Set
        End Property

        Public Property Top() As Color
            Get
                Return m_Top
            End Get
            Set(ByVal Value As Color)
                m_Top = Value
            End Set
        End Property

        Public Property Bottom() As Color
            Get
                Return m_Bottom
            End Get
            Set(ByVal Value As Color)
                m_Bottom = Value
            End Set
        End Property


    End Class
#End Region

#Region " CLASS BorderStyles "
    ''' <summary>
    ''' DefaultStyle starts as "None". Left, Right, Top and Bottom start as Nothing, the blank first
    ''' entry of BorderTypes.
    ''' </summary>
    <TypeConverter(GetType(ReportPropertyConverters.BorderStyleConverter))> _
    Public Class BorderStyles
        Private m_DefaultStyle As String = "None"
        Private m_Left As String
        Private m_Right As String
        Private m_Top As String
        Private m_Bottom As String


        ''' <summary>
        ''' DefaultValue("None") matches the field's initial value. The grid therefore shows "None"
        ''' as unchanged, and Reset puts "None" back. Keep the attribute and the initializer in
        ''' step.
        ''' </summary>
        <DefaultValue("None"), TypeConverter(GetType(BorderTypes))> _
        Public Property DefaultStyle() As String
            Get
                Return m_DefaultStyle
            End Get
            Set(ByVal Value As String)
                m_DefaultStyle = Value
            End Set
        End Property

        ''' <summary>
        ''' The four sides use the same BorderTypes list as DefaultStyle, so a side can hold exactly
        ''' the same choices, including the blank entry it starts out matching.
        ''' </summary>
        <TypeConverter(GetType(BorderTypes))> _
        Public Property Left() As String
            Get
                Return m_Left
            End Get
            Set(ByVal Value As String)
                m_Left = Value
            End Set
        End Property

        <TypeConverter(GetType(BorderTypes))> _
        Public Property Right() As String
            Get
                Return m_Right
            End Get
            Set(ByVal Value As String)
                m_Right = Value
            End Set
        End Property

        <TypeConverter(GetType(BorderTypes))> _
        Public Property Top() As String
            Get
                Return m_Top
            End Get
            Set(ByVal Value As String)
                m_Top = Value
            End Set
        End Property

        ''' <summary>
        ''' Bottom, like the other sides, carries no DefaultValue attribute, unlike DefaultStyle, so
        ''' its starting Nothing is not declared to the grid as a default.
        ''' </summary>
        <TypeConverter(GetType(BorderTypes))> _
        Public Property Bottom() As String
            Get
                Return m_Bottom
            End Get
            Set(ByVal Value As String)
                m_Bottom = Value
            End Set
        End Property

    End Class
#End Region

#Region " CLASS BorderWidth "
    ''' <summary>
    ''' DefaultWidth is text with its unit, starting as "1pt". The four sides start as Nothing.
    ''' </summary>
    <TypeConverter(GetType(ReportPropertyConverters.BorderWidthConverter))> _
    Public Class BorderWidth
        ''' <summary>
        ''' The unit is part of the text, so "1pt" cannot be read as a number as it stands; code
        ''' wanting the 1 must strip "pt" first. The sides have neither value nor unit until set.
        ''' </summary>
        Private m_DefaultWidth As String = "1pt"
        Private m_Left As String
        Private m_Right As String
        Private m_Top As String
        Private m_Bottom As String


        Public Property DefaultWidth() As String
            Get
                Return m_DefaultWidth
            End Get
            Set(ByVal Value As String)
                m_DefaultWidth = Value
            End Set
        End Property

        ''' <summary>
        ''' Left takes any text; nothing checks that it carries a unit in the same form as
        ''' DefaultWidth, or that it is a width at all.
        ''' </summary>
        Public Property Left() As String
            Get
                Return m_Left
            End Get
            Set(ByVal Value As String)
                m_Left = Value
            End Set
        End Property

        Public Property Right() As String
            Get
                Return m_Right
            End Get
            Set(ByVal Value As String)
                m_Right = Value
            End Set
        End Property

        Public Property Top() As String
            Get
                Return m_Top
            End Get
            Set(ByVal Value As String)
                m_Top = Value
            End Set
        End Property

        Public Property Bottom() As String
            Get
                Return m_Bottom
            End Get
            Set(ByVal Value As String)
                m_Bottom = Value
            End Set
        End Property
    End Class
#End Region

#Region " CLASS ReportProperty------------------------------------------------------------"

    ' Create a class to serialize with properties so the IProperties Grid
    ' can display them
    Public Class ReportProperty

        ''' <summary>
        ''' m_ReportName has no initializer and starts as Nothing, so a new ReportProperty shows an
        ''' empty Report Name in the grid.
        ''' </summary>
        Private m_ReportName As String
        ''' <summary>
        ''' CleanNulls starts as False.
        ''' </summary>
        Private m_CleanNulls As Boolean = False
        ''' <summary>
        ''' The view file is kept as plain text; nothing in this class checks that a file exists
        ''' under that name or opens it.
        ''' </summary>
        Private m_VDMView As String

        ''' <summary>
        ''' The empty constructor adds no setup; CleanNulls gets False from its initializer and the
        ''' two strings stay Nothing.
        ''' </summary>
        Public Sub New()
        End Sub

        ''' <summary>
        ''' All three properties share the "Report Info" category, so the grid groups them under one
        ''' heading and shows the DisplayName text, such as "Clear Null Values", in place of the
        ''' property names.
        ''' </summary>
        <CategoryAttribute("Report Info"), _
        DisplayName("Clear Null Values")> _
        Public Property CleanNulls() As Boolean
            Get
                Return m_CleanNulls
            End Get
            Set(ByVal Value As Boolean)
                m_CleanNulls = Value
            End Set
        End Property

        <CategoryAttribute("Report Info"), _
        DisplayName("Report Name")> _
        Public Property ReportName() As String
            Get
                Return m_ReportName
            End Get
            Set(ByVal Value As String)
                m_ReportName = Value
            End Set
        End Property

        ''' <summary>
        ''' The grid label is "View File", but code must use VDMView, the property name; changing
        ''' the DisplayName text changes only what users see, not how code reaches the value.
        ''' </summary>
        <CategoryAttribute("Report Info"), _
        DisplayName("View File")> _
        Public Property VDMView() As String
            Get
                Return m_VDMView
            End Get
            Set(ByVal Value As String)
                m_VDMView = Value
            End Set
        End Property

    End Class
#End Region

#Region " CLASS ImageProperties------------------------------------------------------------"
    ' Create a class to serialize with properties so the IProperties Grid
    ' can display them
    Public Class ImageProperties
        ''' <summary>
        ''' The four position and size values are strings and start as Nothing, like Name and
        ''' FileLocation.
        ''' </summary>
        Private m_Left As String
        Private m_Name As String
        Private m_Height As String
        Private m_Width As String
        Private m_FileLocation As String
        Private m_Top As String
        ''' <summary>
        ''' DrawIndex is unsigned, so the grid cannot set a negative value.
        ''' </summary>
        Private m_DrawIndex As UInt32

        ''' <summary>
        ''' Name and FileLocation are hidden from the grid but remain public read/write properties.
        ''' </summary>
        <CategoryAttribute("Image Info"), _
        Browsable(False)> _
        Public Property Name() As String
            Get
                Return m_Name
            End Get
            Set(ByVal Value As String)
                m_Name = Value
            End Set
        End Property

        <CategoryAttribute("Image Info"), _
        Browsable(False)> _
        Public Property FileLocation() As String
            Get
                Return m_FileLocation
            End Get
            Set(ByVal Value As String)
                m_FileLocation = Value
            End Set
        End Property

        ''' <summary>
        ''' A UInt32 holds 0 to 4294967295 and starts at 0, so a new image has DrawIndex 0 until one
        ''' is set; the grid turns down typed text that is not a whole number in that range before
        ''' the setter runs.
        ''' </summary>
        <CategoryAttribute("Image Info"), _
        DisplayName("Draw Index")> _
        Public Property DrawIndex() As UInt32
            Get
                Return m_DrawIndex
            End Get
            Set(ByVal Value As UInt32)
                m_DrawIndex = Value
            End Set
        End Property

        ''' <summary>
        ''' These are strings, unlike the Integer Left and Top of ChartProperties, so whatever text
        ''' is typed in the grid, unit included, is stored as typed.
        ''' </summary>
        <CategoryAttribute("Location")> _
        Public Property Left() As String
            Get
                Return m_Left
            End Get
            Set(ByVal Value As String)
                m_Left = Value
            End Set
        End Property

        <CategoryAttribute("Location")> _
        Public Property Top() As String
            Get
                Return m_Top
            End Get
            Set(ByVal Value As String)
                m_Top = Value
            End Set
        End Property

        ''' <summary>
        ''' Height and Width sit under "Size" while Left and Top sit under "Location", so the grid
        ''' shows position and size as two separate groups.
        ''' </summary>
        <CategoryAttribute("Size")> _
        Public Property Height() As String
            Get
                Return m_Height
            End Get
            Set(ByVal Value As String)
                m_Height = Value
            End Set
        End Property

        <CategoryAttribute("Size")> _
        Public Property Width() As String
            Get
                Return m_Width
            End Get
            Set(ByVal Value As String)
                m_Width = Value
            End Set
        End Property
    End Class
#End Region

#Region "Class HeaderProperties---------------------------------------------------------------"
    'Creates a class so properties can be seen on the properties grid
    Public Class HeaderProperties
        ''' <summary>
        ''' Height has no initializer, so it is Nothing until set, and no unit is added to whatever
        ''' text is stored.
        ''' </summary>
        Private m_Height As String
        ''' <summary>
        ''' The header shows on the first and last pages unless turned off.
        ''' </summary>
        Private m_FirstPage As Boolean = True
        Private m_LastPage As Boolean = True
        Private m_Image1 As Image           'used for image
        ''' <summary>
        ''' Border starts as "None", which is in the BorderTypes list.
        ''' </summary>
        Private m_Border As String = "None"


        ''' <summary>
        ''' Border uses BorderTypes, so the grid offers the blank entry followed by "None",
        ''' "Dotted", "Dashed", "Double" and "Solid"; the starting "None" therefore shows as one of
        ''' the listed choices.
        ''' </summary>
        <CategoryAttribute("Border Type"), _
        TypeConverter(GetType(BorderTypes))> _
        Public Property Border() As String
            Get
                Return m_Border
            End Get
            Set(ByVal Value As String)
                m_Border = Value
            End Set
        End Property


        <CategoryAttribute("Layout"), _
        DescriptionAttribute("The size of the Header area.")> _
        Public Property Height() As String
            Get
                Return m_Height
            End Get
            Set(ByVal Value As String)
                m_Height = Value
            End Set
        End Property

        ''' <summary>
        ''' FirstPage and LastPage are independent flags; turning off FirstPage leaves LastPage as
        ''' it was, and both start True.
        ''' </summary>
        <CategoryAttribute("Layout"), _
        DescriptionAttribute("Display the header on the first page.")> _
        Public Property FirstPage() As Boolean
            Get
                Return m_FirstPage
            End Get
            Set(ByVal Value As Boolean)
                m_FirstPage = Value
            End Set
        End Property

        <CategoryAttribute("Layout"), _
       DescriptionAttribute("Display the header on the Last page.")> _
        Public Property LastPage() As Boolean
            Get
                Return m_LastPage
            End Get
            Set(ByVal Value As Boolean)
                m_LastPage = Value
            End Set
        End Property
    End Class
#End Region


#Region "CLASS BodyProperties----------------------------------------------------------------"
    'Define columns and information for page
    Public Class BodyProperties
        Private m_Spacing As String
        Private m_Height As String
        ''' <summary>
        ''' HeaderFont holds a reference to whatever Font is assigned; nothing in this class copies
        ''' or disposes it.
        ''' </summary>
        Private m_HeadersFont As Font

        ''' <summary>
        ''' Height is the only property of this class the grid lists, because HeaderFont carries
        ''' Browsable(False).
        ''' </summary>
        <CategoryAttribute("Layout")> _
            Public Property Height() As String
            Get
                Return m_Height
            End Get
            Set(ByVal Value As String)
                m_Height = Value
            End Set
        End Property

        ''' <summary>
        ''' HeaderFont is hidden from the grid and starts as Nothing.
        ''' </summary>
        <CategoryAttribute("Column Headers"), _
        DisplayName("Font Style"), _
        DescriptionAttribute("Font of the column headers."), _
        Browsable(False)> _
        Public Property HeaderFont() As Font
            Get
                Return m_HeadersFont
            End Get
            Set(ByVal Value As Font)
                m_HeadersFont = Value
            End Set
        End Property
    End Class
#End Region '==================================================================================


#Region "CLASS PageProperties"
    ''' <summary>
    ''' Margins are strings and PageHeight and PageWidth are Integers, so they go through different
    ''' grid converters: any margin text is accepted, while page sizes must parse as whole numbers.
    ''' </summary>
    Public Class PageProperties
        ''' <summary>
        ''' Margins are strings in inches. ".25" is a quarter inch on each side.
        ''' </summary>
        Private m_Top As String = ".25"
        Private m_Left As String = ".25"
        Private m_Bottom As String = ".25"
        Private m_Right As String = ".25"
        ''' <summary>
        ''' PageHeight and PageWidth start at 0 until set.
        ''' </summary>
        Private m_PageHeight As Integer
        Private m_PageWidth As Integer


        ''' <summary>
        ''' At the starting ".25", Left and Right together take .5 inch and Top and Bottom together
        ''' take another .5 inch. The stored text carries no unit; the "In Inches" description is
        ''' the only place the unit is stated, so code must not add one.
        ''' </summary>
        <CategoryAttribute("Margins"), _
        DescriptionAttribute("In Inches")> _
        Public Property Top() As String
            Get
                Return m_Top
            End Get
            Set(ByVal Value As String)
                m_Top = Value
            End Set
        End Property

        <CategoryAttribute("Margins"), _
        DescriptionAttribute("In Inches")> _
        Public Property Left() As String
            Get
                Return m_Left
            End Get
            Set(ByVal Value As String)
                m_Left = Value
            End Set
        End Property

        <CategoryAttribute("Margins"), _
        DescriptionAttribute("In Inches")> _
        Public Property Bottom() As String
            Get
                Return m_Bottom
            End Get
            Set(ByVal Value As String)
                m_Bottom = Value
            End Set
        End Property

        <CategoryAttribute("Margins"), _
        DescriptionAttribute("In Inches")> _
        Public Property Right() As String
            Get
                Return m_Right
            End Get
            Set(ByVal Value As String)
                m_Right = Value
            End Set
        End Property

        ''' <summary>
        ''' No unit is stated for the page sizes, unlike the margins; the values are kept exactly as
        ''' the Integers given.
        ''' </summary>
        <CategoryAttribute("Page Properties")> _
        Public Property PageHeight() As Integer
            Get
                Return m_PageHeight
            End Get
            Set(ByVal Value As Integer)
                m_PageHeight = Value
            End Set
        End Property

        <CategoryAttribute("Page Properties")> _
          Public Property PageWidth() As Integer
            Get
                Return m_PageWidth
            End Get
            Set(ByVal Value As Integer)
                m_PageWidth = Value
            End Set
        End Property


    End Class
#End Region

#Region "CLASS SortingProperties"
    ''' <summary>
    ''' SortExpression and Direction are Nothing until set.
    ''' </summary>
    Public Class SortingProperties

        ''' <summary>
        ''' SortExpression holds any text, kept as given and not parsed.
        ''' </summary>
        Private m_SortExpression As String
        Private m_Direction As String

        Public Property SortExpression() As String
            Get
                Return m_SortExpression
            End Get
            Set(ByVal Value As String)
                m_SortExpression = Value
            End Set
        End Property
        ''' <summary>
        ''' Direction is free text with no pick list, so any value a caller sets is kept as given,
        ''' including a blank one.
        ''' </summary>
        Public Property Direction() As String
            Get
                Return m_Direction
            End Get
            Set(ByVal Value As String)
                m_Direction = Value
            End Set
        End Property

    End Class
#End Region

#Region " CLASS GroupExpressionsProperties "
    ''' <summary>
    ''' Hidden starts as False. Both expressions are Nothing until set.
    ''' </summary>
    Public Class GroupExpressionsProperties
        Private m_GroupExpression As String
        Private m_Hidden As Boolean
        Private m_HiddenExppression As String

        Public Property GroupExpression() As String
            Get
                Return m_GroupExpression
            End Get
            Set(ByVal Value As String)
                m_GroupExpression = Value
            End Set
        End Property

        ''' <summary>
        ''' Hidden and HiddenExppression are stored separately, so both a fixed flag and an
        ''' expression can be set at the same time; this class does not decide which of them
        ''' applies.
        ''' </summary>
        Public Property Hidden() As Boolean
            Get
                Return m_Hidden
            End Get
            Set(ByVal Value As Boolean)
                m_Hidden = Value
            End Set
        End Property

        Public Property HiddenExppression() As String
            Get
                Return m_HiddenExppression
            End Get
            Set(ByVal Value As String)
                m_HiddenExppression = Value
            End Set
        End Property

    End Class
#End Region

#Region "CLASS Filters----------------------------------------------------------------------------"
    ''' <summary>
    ''' FilterValues starts as an empty ArrayList. The getter hands out that same list, so callers
    ''' who add to it change this filter directly. The setter replaces the list as a whole.
    ''' </summary>
    Public Class Filters
        ''' <summary>
        ''' Expression, operator and data type are all free text starting as Nothing; no converter
        ''' limits the operator to a fixed list.
        ''' </summary>
        Private m_FilterExpression As String
        Private m_FilterOperator As String
        Private m_FilterValues As New ArrayList
        Private m_DataType As String

        Public Property FilterDataType() As String
            Get
                Return m_DataType
            End Get
            Set(ByVal Value As String)
                m_DataType = Value
            End Set
        End Property

        ''' <summary>
        ''' The setter takes any ArrayList, Nothing included; after Nothing is assigned, code that
        ''' adds through the getter gets a NullReferenceException until a list is assigned again.
        ''' </summary>
        Public Property FilterValues() As ArrayList
            Get
                Return m_FilterValues
            End Get
            Set(ByVal Value As ArrayList)
                m_FilterValues = Value
            End Set
        End Property

        Public Property Filter_Operator() As String
            Get
                Return m_FilterOperator
            End Get
            Set(ByVal Value As String)
                m_FilterOperator = Value
            End Set
        End Property

        Public Property FilterExpression() As String
            Get
                Return m_FilterExpression
            End Get
            Set(ByVal Value As String)
                m_FilterExpression = Value
            End Set
        End Property


    End Class
#End Region


#Region " CLASS DEFAULTFIELD"

    ''' <summary>
    ''' A new default field uses 8.25 point Microsoft Sans Serif, black text on white, and Left/Top
    ''' alignment. Each instance creates its own Font, BorderStyles and PaddingSizes, so editing one
    ''' does not change another.
    ''' </summary>
    Public Class DefaultField

        Private m_Font As New Font("Microsoft Sans Serif", 8.25)
        Private m_Horizontal As String = "Left"
        Private m_Verticle As String = "Top"
        Private m_TextColor As Color = Color.Black         'sets the text color of the table cell
        Private m_BackGroundColor As Color = Color.White   'sets the backGround color of the table cell

        ''' <summary>
        ''' The getters return these same owned objects, so an edit made through FieldBorderStyle or
        ''' PaddingSizes changes this DefaultField at once; assigning a new object through a setter
        ''' replaces the old one, which this DefaultField then no longer holds.
        ''' </summary>
        Private m_BorderStyle As New BorderStyles
        Private m_Padding As New ReportProperties.PaddingSizes 'sets the Padding around the sides of the cell

        ''' <summary>
        ''' A Font cannot be changed in place, so a new size or style means a new Font passed to
        ''' this setter; the old Font is dropped, not disposed, by this class.
        ''' </summary>
        <CategoryAttribute("Text")> _
        Public Property Font() As Font
            Get
                Return m_Font
            End Get
            Set(ByVal Value As System.Drawing.Font)
                m_Font = Value
            End Set



        End Property


        ''' <summary>
        ''' TextColor and BackGroundColor are Color structures, so the getters hand out copies and
        ''' only the setters change the stored colors.
        ''' </summary>
        <CategoryAttribute("Text")> _
         Public Property TextColor() As Color
            Get
                Return m_TextColor
            End Get
            Set(ByVal Value As System.Drawing.Color)
                m_TextColor = Value
            End Set
        End Property


        ''' <summary>
        ''' The grid label is "BorderStyle", but code must use FieldBorderStyle; the nested
        ''' BorderStyles object is shown through the converter named on that class.
        ''' </summary>
        <CategoryAttribute("Border"), _
        DisplayName("BorderStyle")> _
        Public Property FieldBorderStyle() As BorderStyles
            Get
                Return m_BorderStyle
            End Get
            Set(ByVal Value As BorderStyles)
                m_BorderStyle = Value
            End Set
        End Property

        'TEXT CONTAINER CLASS ALIGNMENT
        <TypeConverter(GetType(HorizontalAlign)), _
        CategoryAttribute("Text Alignment")> _
             Public Property Horizontal() As String
            Get
                Return m_Horizontal
            End Get
            Set(ByVal Value As String)
                m_Horizontal = Value
            End Set
        End Property

        ''' <summary>
        ''' Horizontal and Verticle are plain strings that the grid limits to the HorizontalAlign
        ''' and VerticleAlign lists; their starting "Left" and "Top" are the first entry of each
        ''' list, and code can still assign any other text.
        ''' </summary>
        <TypeConverter(GetType(VerticleAlign)), _
        CategoryAttribute("Text Alignment")> _
        Public Property Verticle() As String
            Get
                Return m_Verticle
            End Get
            Set(ByVal Value As String)
                m_Verticle = Value
            End Set
        End Property


        ''' <summary>
        ''' Shown as "Padding" under Text Alignment; the object behind it starts with "0" on every
        ''' side.
        ''' </summary>
        <CategoryAttribute("Text Alignment"), _
       DisplayName("Padding")> _
        Public Property PaddingSizes() As PaddingSizes
            Get
                Return m_Padding
            End Get
            Set(ByVal Value As PaddingSizes)
                m_Padding = Value
            End Set
        End Property


        ''' <summary>
        ''' Starts as White; the grid edits a Color through its color picker, and the setter stores
        ''' the picked value.
        ''' </summary>
        <CategoryAttribute("Background"), _
        DisplayName("Color"), _
        DescriptionAttribute("Cell color if no FX statement is used")> _
        Public Property BackGroundColor() As Color
            Get
                Return m_BackGroundColor
            End Get
            Set(ByVal Value As System.Drawing.Color)
                m_BackGroundColor = Value
            End Set
        End Property
    End Class
#End Region

#Region "CLASS FIELD"
    'If a FIELD (FIELD ITEM) WITH A DOUBLE CLICK IT WILL BRING UP THIS PROPERTY FORM
    Public Class Field    'this class is used when a field is selected from the table.
        ''' <summary>
        ''' A new field uses the same defaults as DefaultField, with FormatType "String" and
        ''' IsParameter False. Each instance creates its own BorderStyles, PaddingSizes, ObjectSize
        ''' and ObjectLocation.
        ''' </summary>
        Private m_Font As New Font("Microsoft Sans Serif", 8.25)
        ''' <summary>
        ''' FieldName has no initializer, so a new Field has no name until code sets one; the grid
        ''' cannot set it because the property is marked read-only.
        ''' </summary>
        Private m_FieldName As String
        Private m_FormatType As String = "String"
        Private m_Horizontal As String = "Left"
        Private m_Verticle As String = "Top"
        Private m_TextColor As Color = Color.Black                  'sets the text color of the table cell
        Private m_BackGroundColor As Color = Color.White            'sets the backGround color of the table cell
        ''' <summary>
        ''' Starts as "" rather than Nothing, so it reads as empty text at once; in VB, Nothing = ""
        ''' is also True, so either state passes an equality test against "".
        ''' </summary>
        Private m_BackGroundColorFx As String = ""                  'sets the background color of a textbox based on an iif statement
        Private m_BorderStyle As New BorderStyles
        Private m_Padding As New ReportProperties.PaddingSizes 'sets the Padding around the sides of the cell
        Private m_Size As New ReportProperties.ObjectSize
        Private m_FieldValue As String 'Value of the textbox (probably label shouldn't have a value)
        Private m_IsParameter As Boolean = False                    'is the textbox a parameter
        Private m_ParameterPrompt As String                         'stores the Prompt the user sees when selectin a parameter from the report
        ''' <summary>
        ''' ParameterProp starts as Nothing and is hidden from the grid.
        ''' </summary>
        Private m_ParameterProp As ViewParameter                    'stores the parameter properties
        Private m_Hidden As Boolean                                 'Used to keep track if the column is hidden
        Private m_RepeatWith As String                              'Sets if the value will repeat with the selected group
        Private m_Location As New ReportProperties.ObjectLocation
        ''' <summary>
        ''' ZIndex is text, so comparing two values as strings puts "10" before "9"; convert them to
        ''' numbers before ordering objects by it.
        ''' </summary>
        Private m_ZIndex As String                                  'Decides the order the objects are displayed on the page
        ''' <summary>
        ''' TableMember and CanGrow have no initializer and start as False, as does Hidden above.
        ''' </summary>
        Private m_TableMember As Boolean                            'Designates if the field is a member of a group
        Private m_CanGrow As Boolean

        ''' <summary>
        ''' CanGrow shows under General next to ZIndex, RepeatWith and the read-only Name.
        ''' </summary>
        <CategoryAttribute("General")> _
        Public Property CanGrow() As Boolean
            Get
                Return m_CanGrow
            End Get
            Set(ByVal value As Boolean)
                m_CanGrow = value
            End Set
        End Property

        ''' <summary>
        ''' Hidden from the grid but still a public read/write property for code.
        ''' </summary>
        <Browsable(False)> _
        Public Property TableMember() As Boolean
            Get
                Return m_TableMember
            End Get
            Set(ByVal value As Boolean)
                m_TableMember = value
            End Set
        End Property

        <CategoryAttribute("General")> _
            Public Property ZIndex() As String
            Get
                Return m_ZIndex
            End Get
            Set(ByVal Value As String)
                m_ZIndex = Value
            End Set
        End Property

        ''' <summary>
        ''' Location and Size return the objects this Field created, so a grid edit of Left or Width
        ''' goes straight into this Field's ObjectLocation or ObjectSize without the setter running.
        ''' </summary>
        <CategoryAttribute("Position")> _
        Public Property Location() As ReportProperties.ObjectLocation
            Get
                Return m_Location
            End Get
            Set(ByVal Value As ReportProperties.ObjectLocation)
                m_Location = Value
            End Set
        End Property

        ''' <summary>
        ''' Hidden is a plain flag under Visibility; Field carries no hidden expression of its own,
        ''' unlike TablixMember and Tablix.
        ''' </summary>
        <CategoryAttribute("Visibility")> _
        Public Property Hidden() As Boolean
            Get
                Return m_Hidden
            End Get
            Set(ByVal Value As Boolean)
                m_Hidden = Value
            End Set
        End Property

        ''' <summary>
        ''' IsParameter and ParameterPrompt are independent: the prompt is kept while IsParameter is
        ''' False, and nothing here clears it when the flag changes.
        ''' </summary>
        <CategoryAttribute("Parameter")> _
        Public Property IsParameter() As Boolean
            Get
                Return m_IsParameter
            End Get
            Set(ByVal Value As Boolean)
                m_IsParameter = Value
            End Set
        End Property

        <CategoryAttribute("Parameter")> _
        Public Property ParameterPrompt() As String
            Get
                Return m_ParameterPrompt
            End Get
            Set(ByVal Value As String)
                m_ParameterPrompt = Value
            End Set
        End Property


        <CategoryAttribute("Parameter"), _
        Browsable(False)> _
        Public Property ParameterProp() As ViewParameter
            Get
                Return m_ParameterProp
            End Get
            Set(ByVal Value As ViewParameter)
                m_ParameterProp = Value
            End Set
        End Property

        ''' <summary>
        ''' Shown as "Field Value"; the text is stored as given, with no link to FormatType and no
        ''' formatting applied on set.
        ''' </summary>
        <CategoryAttribute("Text"), _
        DisplayName("Field Value")> _
        Public Property FieldValue() As String
            Get
                Return m_FieldValue
            End Get
            Set(ByVal Value As String)
                m_FieldValue = Value
            End Set
        End Property

        ''' <summary>
        ''' ReadOnly shows the name in the grid but blocks editing it there. The setter still works
        ''' from code.
        ''' </summary>
        <CategoryAttribute("General"), _
        DisplayName("Name"), _
        [ReadOnly](True)> _
            Public Property FieldName() As String
            Get
                Return m_FieldName
            End Get
            Set(ByVal Value As String)
                m_FieldName = Value
            End Set
        End Property

        ''' <summary>
        ''' RepeatWith is free text with no pick list, so the grid accepts whatever is typed.
        ''' </summary>
        <CategoryAttribute("General")> _
        Public Property RepeatWith() As String
            Get
                Return m_RepeatWith
            End Get
            Set(ByVal Value As String)
                m_RepeatWith = Value
            End Set
        End Property

        ''' <summary>
        ''' FormatType uses the same FormatTypes list as ChartProperties.ChartDataFormat, so both
        ''' hold values from one shared set of label strings.
        ''' </summary>
        <TypeConverter(GetType(FormatTypes)), _
        CategoryAttribute("Text")> _
        Public Property FormatType() As String
            Get
                Return m_FormatType
            End Get
            Set(ByVal Value As String)
                m_FormatType = Value
            End Set
        End Property

        ''' <summary>
        ''' Field's Font starts as its own 8.25 point Microsoft Sans Serif object; the getter hands
        ''' out that object, and a different look means a new Font through the setter.
        ''' </summary>
        <CategoryAttribute("Text")> _
          Public Property Font() As Font
            Get
                Return m_Font
            End Get
            Set(ByVal Value As System.Drawing.Font)
                m_Font = Value
            End Set
        End Property

        <CategoryAttribute("Text")> _
       Public Property TextColor() As Color
            Get
                Return m_TextColor
            End Get
            Set(ByVal Value As System.Drawing.Color)
                m_TextColor = Value
            End Set
        End Property

        ''' <summary>
        ''' Size sits under Position together with Location, so the grid shows both nested objects
        ''' in one group.
        ''' </summary>
        <CategoryAttribute("Position")> _
        Public Property Size() As ReportProperties.ObjectSize
            Get
                Return m_Size
            End Get
            Set(ByVal Value As ReportProperties.ObjectSize)
                m_Size = Value
            End Set
        End Property

        ''' <summary>
        ''' Shares the grid label "BorderStyle" with DefaultField.FieldBorderStyle; code must still
        ''' use FieldBorderStyle.
        ''' </summary>
        <CategoryAttribute("Border"), _
        DisplayName("BorderStyle")> _
        Public Property FieldBorderStyle() As BorderStyles
            Get
                Return m_BorderStyle
            End Get
            Set(ByVal Value As BorderStyles)
                m_BorderStyle = Value
            End Set
        End Property

        'TEXT CONTAINER CLASS ALIGNMENT
        <TypeConverter(GetType(HorizontalAlign)), _
        CategoryAttribute("Text Alignment")> _
             Public Property Horizontal() As String
            Get
                Return m_Horizontal
            End Get
            Set(ByVal Value As String)
                m_Horizontal = Value
            End Set
        End Property

        <TypeConverter(GetType(VerticleAlign)), _
        CategoryAttribute("Text Alignment")> _
        Public Property Verticle() As String
            Get
                Return m_Verticle
            End Get
            Set(ByVal Value As String)
                m_Verticle = Value
            End Set
        End Property


        <CategoryAttribute("Text Alignment"), _
       DisplayName("Padding")> _
        Public Property PaddingSizes() As ReportProperties.PaddingSizes
            Get
                Return m_Padding
            End Get
            Set(ByVal Value As PaddingSizes)
                m_Padding = Value
            End Set
        End Property


        <CategoryAttribute("Background"), _
        DisplayName("Color"), _
        DescriptionAttribute("Cell color if no FX statement is used")> _
        Public Property BackGroundColor() As Color
            Get
                Return m_BackGroundColor
            End Get
            Set(ByVal Value As System.Drawing.Color)
                m_BackGroundColor = Value
            End Set
        End Property

        ''' <summary>
        ''' The IIF text is stored as typed, with no parsing or check; its starting value, an empty
        ''' string, leaves the plain BackGroundColor as the only color set for the cell.
        ''' </summary>
        <CategoryAttribute("Background"), _
      DisplayName("Background Color Fx (IIF)"), _
      DescriptionAttribute("Sets the cell background color based on an IIF statement")> _
        Public Property BackGroundColorFx() As String
            Get
                Return m_BackGroundColorFx
            End Get
            Set(ByVal Value As String)
                m_BackGroundColorFx = Value
            End Set
        End Property

    End Class
#End Region

#Region " CLASS TABLIX RowItems----------------------------------------------------------------------------"
    ''' <summary>
    ''' RowItems starts as an empty ArrayList, not Nothing. RowLocation and RowHeight start at 0,
    ''' and PageBreakAfter starts as False.
    ''' </summary>
    Public Class TablixRow
        ''' <summary>
        ''' RowItems is untyped, so each item comes back as Object and needs a cast to its real type
        ''' before typed use; items of different types can sit in the same row without complaint.
        ''' </summary>
        Private m_RowItems As New ArrayList
        Private m_RowLocation As Integer
        Private m_PageBreakAfter As Boolean
        Private m_RowHeight As Integer

        ''' <summary>
        ''' RowHeight and RowLocation are Integers with no stated unit and no range check, so 0 or a
        ''' negative value is stored as given.
        ''' </summary>
        Public Property RowHeight() As Integer
            Get
                Return m_RowHeight
            End Get
            Set(ByVal Value As Integer)
                m_RowHeight = Value
            End Set
        End Property


        Public Property RowLocation() As Integer
            Get
                Return m_RowLocation
            End Get
            Set(ByVal Value As Integer)
                m_RowLocation = Value
            End Set
        End Property

        Public Property RowItems() As ArrayList
            Get
                Return m_RowItems
            End Get
            Set(ByVal Value As ArrayList)
                m_RowItems = Value
            End Set
        End Property

        Public Property PageBreakAfter() As Boolean
            Get
                Return m_PageBreakAfter
            End Get
            Set(ByVal Value As Boolean)
                m_PageBreakAfter = Value
            End Set
        End Property

    End Class
#End Region

#Region "CLASS TABLIX CORNER"
    Public Class TablixCorner

        ''' <summary>
        ''' TablixCornerRows starts as Nothing, so a list must be assigned before rows can be added.
        ''' </summary>
        Private m_TablixCornerRows As List(Of TablixCornerRow)

        Public Property TablixCornerRows() As List(Of TablixCornerRow)
            Get
                Return m_TablixCornerRows
            End Get
            Set(ByVal Value As List(Of TablixCornerRow))
                m_TablixCornerRows = Value
            End Set
        End Property

    End Class

    Public Class TablixCornerRow

        ''' <summary>
        ''' Unlike TablixCorner.TablixCornerRows, this list is created at once, so items can be
        ''' added to a new corner row without assigning a list first.
        ''' </summary>
        Private m_CornerRowItems As New ArrayList

        Public Property CornerRowItems() As ArrayList
            Get
                Return m_CornerRowItems
            End Get
            Set(ByVal Value As ArrayList)
                m_CornerRowItems = Value
            End Set
        End Property

    End Class
#End Region

#Region "CLASS TABLIX COLUMN HEIERARCHY"
    Public Class TablixHierarchy
        ''' <summary>
        ''' Members starts as Nothing, so a list must be assigned before members can be added.
        ''' </summary>
        Private m_Members As List(Of TablixMember)

        Public Property Members() As List(Of TablixMember)
            Get
                Return m_Members
            End Get
            Set(ByVal Value As List(Of TablixMember))
                m_Members = Value
            End Set
        End Property
    End Class


    ' This class stores information about the column members of the tablix.
    Public Class TablixMember

        ''' <summary>
        ''' Members nest through TablixMembers to form a tree. TablixMembers and Header start as
        ''' Nothing, while Sorting starts as an empty list, so check the first two before use.
        ''' </summary>
        Private m_GroupName As String
        ''' <summary>
        ''' GroupExpression and SortExpression start as Nothing and are kept as plain text;
        ''' SortExpression is separate from the Sorting list, and nothing here keeps the two in
        ''' step.
        ''' </summary>
        Private m_GroupExpression As String
        Private m_SortExpression As String
        Private m_Header As TablixHeader
        Private m_TablixMembers As List(Of TablixMember)
        ''' <summary>
        ''' KeepWithGroup and ToggleItem start as "". PageBreak starts as "None", and
        ''' HiddenExpression starts as "".
        ''' </summary>
        Private m_KeepWithGroup As String = ""
        ''' <summary>
        ''' Hidden and Repeat start as False and Width at 0.
        ''' </summary>
        Private m_Hidden As Boolean
        Private m_Width As Integer
        Private m_ToggleItem As String = ""
        Private m_Repeat As Boolean
        Private m_Sorting As New List(Of SortingProperties)
        ''' <summary>
        ''' PageBreak starts as "None" but, unlike Tablix.PageBreakLocation, carries no PageBreak2
        ''' converter, so any text can be set on a member.
        ''' </summary>
        Private m_PageBreak As String = "None"
        Private m_HiddenExpression As String = ""

        ''' <summary>
        ''' HiddenExpression is stored unparsed; Hidden keeps its own flag, so both can be set at
        ''' once and this class does not decide between them.
        ''' </summary>
        Public Property HiddenExpression() As String
            Get
                Return m_HiddenExpression
            End Get
            Set(ByVal Value As String)
                m_HiddenExpression = Value
            End Set
        End Property


        Public Property PageBreak() As String
            Get
                Return m_PageBreak
            End Get
            Set(ByVal Value As String)
                m_PageBreak = Value
            End Set
        End Property

        ''' <summary>
        ''' Sorting is hidden from the grid; entries are added in code to the list the getter
        ''' returns, which starts empty and belongs to this member.
        ''' </summary>
        <Browsable(False)> _
        Public Property Sorting() As List(Of SortingProperties)
            Get
                Return m_Sorting
            End Get
            Set(ByVal Value As List(Of SortingProperties))
                m_Sorting = Value
            End Set
        End Property

        Public Property Repeat() As Boolean
            Get
                Return m_Repeat
            End Get
            Set(ByVal Value As Boolean)
                m_Repeat = Value
            End Set
        End Property

        Public Property ToggleItem() As String
            Get
                Return m_ToggleItem
            End Get
            Set(ByVal Value As String)
                m_ToggleItem = Value
            End Set
        End Property

        Public Property Hidden() As Boolean
            Get
                Return m_Hidden
            End Get
            Set(ByVal Value As Boolean)
                m_Hidden = Value
            End Set
        End Property

        ''' <summary>
        ''' KeepWithGroup starts as "" here, while Tablix.KeepWithGroup starts as "After"; the two
        ''' are separate values and neither sets the other.
        ''' </summary>
        Public Property KeepWithGroup() As String
            Get
                Return m_KeepWithGroup
            End Get
            Set(ByVal Value As String)
                m_KeepWithGroup = Value
            End Set
        End Property

        Public Property Width() As Integer
            Get
                Return m_Width
            End Get
            Set(ByVal Value As Integer)
                m_Width = Value
            End Set
        End Property

        Public Property GroupName() As String
            Get
                Return m_GroupName
            End Get
            Set(ByVal Value As String)
                m_GroupName = Value
            End Set
        End Property

        Public Property GroupExpression() As String
            Get
                Return m_GroupExpression
            End Get
            Set(ByVal Value As String)
                m_GroupExpression = Value
            End Set
        End Property

        Public Property SortExpression() As String
            Get
                Return m_SortExpression
            End Get
            Set(ByVal Value As String)
                m_SortExpression = Value
            End Set
        End Property

        Public Property Header() As TablixHeader
            Get
                Return m_Header
            End Get
            Set(ByVal Value As TablixHeader)
                m_Header = Value
            End Set
        End Property

        ''' <summary>
        ''' A member whose TablixMembers is Nothing has no children. Example: a member given a list
        ''' of two child members, each with TablixMembers left as Nothing, forms a tree of three
        ''' members on two levels.
        ''' </summary>
        Public Property TablixMembers() As List(Of TablixMember)
            Get
                Return m_TablixMembers
            End Get
            Set(ByVal Value As List(Of TablixMember))
                m_TablixMembers = Value
            End Set
        End Property


    End Class

    ''' <summary>
    ''' Holds the Field shown as a member's header. It is Nothing until set.
    ''' </summary>
    Public Class TablixHeader
        ''' <summary>
        ''' HeaderContents holds a reference to a whole Field, so a header carries the same font,
        ''' border, padding, size and location settings as any other field.
        ''' </summary>
        Private m_HeaderContents As Field
        Public Property HeaderContents() As Field
            Get
                Return m_HeaderContents
            End Get
            Set(ByVal Value As Field)
                m_HeaderContents = Value
            End Set
        End Property
    End Class
#End Region

#Region "CLASS TABLIX MODULE"

    ''' <summary>
    ''' Rows, DetailSorting, TablixFilters and the ArrayList properties start as empty lists. The
    ''' two hierarchies and Corner start as Nothing.
    ''' </summary>
    Public Class Tablix
        ''' <summary>
        ''' Name, DataSet, ZIndex, HiddenFunction, PageName and Toggle are plain text starting as
        ''' Nothing.
        ''' </summary>
        Private m_Name As String
        Private m_DataSet As String
        Private m_ZIndex As String
        Private m_Hidden As Boolean
        Private m_HiddenFunction As String
        Private m_DetailSorting As New List(Of SortingProperties)
        Private m_PageName As String
        Private m_Location As New ReportProperties.ObjectLocation
        Private m_Rows As New List(Of TablixRow)
        ''' <summary>
        ''' The row hierarchy, corner and column hierarchy start as Nothing, unlike the lists below;
        ''' reaching Members through them needs a TablixHierarchy assigned first and then a Members
        ''' list inside it.
        ''' </summary>
        Private m_TablixRowHeierarchy As TablixHierarchy
        Private m_TablixCorner As TablixCorner
        Private m_TablixColumnHierarchy As TablixHierarchy
        ''' <summary>
        ''' The five ArrayLists are created for each Tablix and hold untyped items; their getters
        ''' return the same lists, so items added through them change this Tablix.
        ''' </summary>
        Private m_ColumnWidths As New ArrayList
        Private m_RowGroups As New ArrayList
        ''' <summary>
        ''' KeepWithGroup starts as "After" and is hidden from the grid.
        ''' </summary>
        Private m_KeepWithGroup As String = "After"
        Private m_ColumnGroups As New ArrayList
        Private m_CornerWidths As New ArrayList
        Private m_DetailValues As New ArrayList
        ''' <summary>
        ''' m_PageBreak is shown as PageBreakLocation; no property here is named PageBreak.
        ''' </summary>
        Private m_PageBreak As String = "None"
        ''' <summary>
        ''' The header repeats on each new page unless this is turned off.
        ''' </summary>
        Private m_RepeatHeader As Boolean = True
        Private m_Toggle As String
        Private m_TablixFilters As New List(Of Filters)

        ''' <summary>
        ''' Each Filters entry carries its own expression, operator, data type and value list; the
        ''' list starts empty, so a new Tablix has no filters until entries are added.
        ''' </summary>
        <Browsable(False)> _
        Public Property TablixFilters() As List(Of Filters)
            Get
                Return m_TablixFilters
            End Get
            Set(ByVal Value As List(Of Filters))
                m_TablixFilters = Value
            End Set
        End Property

        ''' <summary>
        ''' Starts True; the grid shows it as "Repeat on New Page" under Header.
        ''' </summary>
        <CategoryAttribute("Header"), _
        DisplayName("Repeat on New Page")> _
        Public Property RepeatHeader() As Boolean
            Get
                Return m_RepeatHeader
            End Get
            Set(ByVal Value As Boolean)
                m_RepeatHeader = Value
            End Set
        End Property

        ''' <summary>
        ''' PageBreak2 limits the grid to "Before", "After" and "None". m_PageBreak starts as
        ''' "None".
        ''' </summary>
        <CategoryAttribute("Page"), _
        DisplayName("Page Break")> _
        <TypeConverter(GetType(PageBreak2))> _
        Public Property PageBreakLocation() As String
            Get
                Return m_PageBreak
            End Get
            Set(ByVal Value As String)
                m_PageBreak = Value
            End Set
        End Property

        ''' <summary>
        ''' DetailValues, CornerWidths, ColumnGroups, RowGroups and ColumnWidths are all hidden from
        ''' the grid, so they are filled and read only through code.
        ''' </summary>
        <Browsable(False)> _
        Public Property DetailValues() As ArrayList
            Get
                Return m_DetailValues
            End Get
            Set(ByVal Value As ArrayList)
                m_DetailValues = Value
            End Set
        End Property

        <Browsable(False)> _
        Public Property CornerWidths() As ArrayList
            Get
                Return m_CornerWidths
            End Get
            Set(ByVal Value As ArrayList)
                m_CornerWidths = Value
            End Set
        End Property


        ''' <summary>
        ''' Hidden from the grid, so a new Tablix keeps "After" until code assigns another value.
        ''' </summary>
        <Browsable(False)> _
        Public Property KeepWithGroup() As String
            Get
                Return m_KeepWithGroup
            End Get
            Set(ByVal Value As String)
                m_KeepWithGroup = Value
            End Set
        End Property

        <Browsable(False)> _
        Public Property ColumnGroups() As ArrayList
            Get
                Return m_ColumnGroups
            End Get
            Set(ByVal Value As ArrayList)
                m_ColumnGroups = Value
            End Set
        End Property

        <Browsable(False)> _
        Public Property RowGroups() As ArrayList
            Get
                Return m_RowGroups
            End Get
            Set(ByVal Value As ArrayList)
                m_RowGroups = Value
            End Set
        End Property

        <Browsable(False)> _
        Public Property ColumnWidths() As ArrayList
            Get
                Return m_ColumnWidths
            End Get
            Set(ByVal Value As ArrayList)
                m_ColumnWidths = Value
            End Set
        End Property

        <Browsable(False)> _
        Public Property TablixColumnHierarchy() As TablixHierarchy
            Get
                Return m_TablixColumnHierarchy
            End Get
            Set(ByVal Value As TablixHierarchy)
                m_TablixColumnHierarchy = Value
            End Set
        End Property

        <Browsable(False)> _
        Public Property Corner() As TablixCorner
            Get
                Return m_TablixCorner
            End Get
            Set(ByVal Value As TablixCorner)
                m_TablixCorner = Value
            End Set
        End Property

        <Browsable(False)> _
        Public Property TablixRowHeierarchy() As TablixHierarchy
            Get
                Return m_TablixRowHeierarchy
            End Get
            Set(ByVal Value As TablixHierarchy)
                m_TablixRowHeierarchy = Value
            End Set
        End Property

        ''' <summary>
        ''' Name, DataSet and ZIndex share the "Info" group; all three take any text.
        ''' </summary>
        <CategoryAttribute("Info")> _
               Public Property Name() As String
            Get
                Return m_Name
            End Get
            Set(ByVal Value As String)
                m_Name = Value
            End Set
        End Property

        <CategoryAttribute("Info")> _
              Public Property DataSet() As String
            Get
                Return m_DataSet
            End Get
            Set(ByVal Value As String)
                m_DataSet = Value
            End Set
        End Property

        <CategoryAttribute("Info")> _
         Public Property ZIndex() As String
            Get
                Return m_ZIndex
            End Get
            Set(ByVal Value As String)
                m_ZIndex = Value
            End Set
        End Property

        <CategoryAttribute("Visibility")> _
        Public Property Hidden() As Boolean
            Get
                Return m_Hidden
            End Get
            Set(ByVal Value As Boolean)
                m_Hidden = Value
            End Set
        End Property

        ''' <summary>
        ''' Shown as "Hidden FX". The function text is kept apart from the Hidden flag, so both may
        ''' be set; this class does not choose between them.
        ''' </summary>
        <CategoryAttribute("Visibility"), _
        DisplayName("Hidden FX")> _
        Public Property HiddenFunction() As String
            Get
                Return m_HiddenFunction
            End Get
            Set(ByVal Value As String)
                m_HiddenFunction = Value
            End Set
        End Property

        ''' <summary>
        ''' Toggle is free text with no pick list and starts as Nothing.
        ''' </summary>
        <CategoryAttribute("Visibility")> _
        Public Property Toggle() As String
            Get
                Return m_Toggle
            End Get
            Set(ByVal Value As String)
                m_Toggle = Value
            End Set
        End Property

        ''' <summary>
        ''' While Browsable is False the grid does not list this property, so its "Sorting" category
        ''' has no visible effect.
        ''' </summary>
        <CategoryAttribute("Sorting"), Browsable(False)> _
        Public Property DetailSorting() As List(Of SortingProperties)
            Get
                Return m_DetailSorting
            End Get
            Set(ByVal Value As List(Of SortingProperties))
                m_DetailSorting = Value
            End Set
        End Property

        <CategoryAttribute("Page"), _
        DisplayName("Page Name")> _
        Public Property PageName() As String
            Get
                Return m_PageName
            End Get
            Set(ByVal Value As String)
                m_PageName = Value
            End Set
        End Property
        ''' <summary>
        ''' Location returns the ObjectLocation created with the Tablix, so grid edits of Left and
        ''' Top change this Tablix directly.
        ''' </summary>
        <CategoryAttribute("Position")> _
        Public Property Location() As ReportProperties.ObjectLocation
            Get
                Return m_Location
            End Get
            Set(ByVal Value As ReportProperties.ObjectLocation)
                m_Location = Value
            End Set
        End Property

        ''' <summary>
        ''' Rows starts as an empty list of TablixRow objects and is hidden from the grid; the
        ''' getter returns the same list, so rows added through it belong to this Tablix.
        ''' </summary>
        <Browsable(False)> _
        Public Property Rows() As List(Of TablixRow)
            Get
                Return m_Rows
            End Get
            Set(ByVal Value As List(Of TablixRow))
                m_Rows = Value
            End Set
        End Property

    End Class
#End Region


#Region "CLASS FooterProperties"
    'Define Footer for page
    Public Class FooterProperties
        ''' <summary>
        ''' The footer shows on the first and last pages unless turned off.
        ''' </summary>
        Private m_Height As String
        ''' <summary>
        ''' FirstPage and LastPage start True, while Height starts as Nothing.
        ''' </summary>
        Private m_FirstPage As Boolean = True
        Private m_LastPage As Boolean = True
        Private m_Image1 As Image

        ''' <summary>
        ''' Height is text shown under Layout; no unit is added or checked.
        ''' </summary>
        <CategoryAttribute("Layout"), _
        DescriptionAttribute("The size of the footer area.")> _
        Public Property Height() As String
            Get
                Return m_Height
            End Get
            Set(ByVal Value As String)
                m_Height = Value
            End Set
        End Property

        <CategoryAttribute("Layout"), _
        DescriptionAttribute("Display the footer on the first page.")> _
        Public Property FirstPage() As Boolean
            Get
                Return m_FirstPage
            End Get
            Set(ByVal Value As Boolean)
                m_FirstPage = Value
            End Set
        End Property

        <CategoryAttribute("Layout"), _
        DescriptionAttribute("Display the footer on the last page.")> _
        Public Property LastPage() As Boolean
            Get
                Return m_LastPage
            End Get
            Set(ByVal Value As Boolean)
                m_LastPage = Value
            End Set
        End Property

    End Class
#End Region

#Region "CLASS CHART TITLE POSITION CONVERTER"
    ''' <summary>
    ''' Offers the title positions "Center", "Near" and "Far". CategoryTitlePosition and
    ''' ValueTitlePosition start as "Center", which is in this list.
    ''' </summary>
    Public Class TitlePosition
        Inherits StringConverter


        ''' <summary>
        ''' A new StandardValuesCollection is built from a fresh list each time the grid asks, and
        ''' context is never read, so every property using this converter gets the same three
        ''' choices.
        ''' </summary>
        Public Overloads Overrides Function GetStandardValues(ByVal context As ITypeDescriptorContext) As StandardValuesCollection

            Return New StandardValuesCollection(FieldsList)

        End Function

        ''' <summary>
        ''' Returning True tells the grid that a list exists, so it shows a drop-down button on the
        ''' string property instead of a plain text box.
        ''' </summary>
        Public Overloads Overrides Function GetStandardValuesSupported(ByVal context As ITypeDescriptorContext) As Boolean

            Return True
        End Function

        ''' <summary>
        ''' Returning True here makes the grid cell a pick-only drop-down, so only values from
        ''' FieldsList can be chosen. The converters below follow the same pattern.
        ''' </summary>
        Public Overloads Overrides Function GetStandardValuesExclusive(ByVal context As ITypeDescriptorContext) As Boolean

            Return True
        End Function

        ''' <summary>
        ''' A new Collection is built on every call. The order of the Add calls is the order shown
        ''' in the drop-down.
        ''' </summary>
        Private Function FieldsList() As IList
            Dim list As New Collection

            ' populate the list
            With list
                .Add("Center")
                .Add("Near")
                .Add("Far")
            End With

            ' return list
            Return list
        End Function

    End Class
#End Region

#Region " CFLASS DATASET NAME CONVERTER"
    ''' <summary>
    ''' Offers only "Details" and "Summary", so ChartDataSet can be set to nothing else through the
    ''' grid.
    ''' </summary>
    Public Class DataSetName
        Inherits StringConverter


        ''' <summary>
        ''' Each call wraps a new two-entry list, the same for any context.
        ''' </summary>
        Public Overloads Overrides Function GetStandardValues(ByVal context As ITypeDescriptorContext) As StandardValuesCollection

            Return New StandardValuesCollection(FieldsList)

        End Function

        Public Overloads Overrides Function GetStandardValuesSupported(ByVal context As ITypeDescriptorContext) As Boolean

            Return True
        End Function

        Public Overloads Overrides Function GetStandardValuesExclusive(ByVal context As ITypeDescriptorContext) As Boolean

            Return True
        End Function

        ''' <summary>
        ''' ChartDataSet starts as Nothing, which is neither of these two entries, so the grid shows
        ''' it blank until one is picked.
        ''' </summary>
        Private Function FieldsList() As IList
            Dim list As New Collection
            ' populate the list
            With list
                .Add("Details")
                .Add("Summary")
            End With
            ' return list
            Return list
        End Function

    End Class
#End Region

#Region "CLASS CHART TYPE CONVERTER"
    'Creates standard values for chart type property
    Public Class ChartType
        Inherits StringConverter

        ''' <summary>
        ''' The grid drop-down for ChartType offers these names in this order.
        ''' </summary>
        Public Overloads Overrides Function GetStandardValues(ByVal context As ITypeDescriptorContext) As StandardValuesCollection
            Return New StandardValuesCollection(FieldsList)
        End Function

        Public Overloads Overrides Function GetStandardValuesSupported(ByVal context As ITypeDescriptorContext) As Boolean
            Return True
        End Function

        Public Overloads Overrides Function GetStandardValuesExclusive(ByVal context As ITypeDescriptorContext) As Boolean
            Return True
        End Function

        ''' <summary>
        ''' ChartType starts as Nothing, so the grid shows it blank until one of these nine names is
        ''' picked; the list does not depend on any other chart setting.
        ''' </summary>
        Private Function FieldsList() As IList
            Dim list As New Collection
            ' populate the list
            With list
                .Add("Column")
                .Add("Bar")
                .Add("Line")
                .Add("Pie")
                .Add("Scatter")
                .Add("Bubble")
                .Add("Area")
                .Add("Doughnut")
                .Add("Stock")
            End With
            ' return list
            Return list
        End Function
    End Class
#End Region

#Region "CLASS CHART SubTYPE CONVERTER"
    'Creates standard values for chart subtype property
    Public Class SubChartType
        Inherits StringConverter

        ''' <summary>
        ''' The grid drop-down for SubChartType offers these names in this order.
        ''' </summary>
        Public Overloads Overrides Function GetStandardValues(ByVal context As ITypeDescriptorContext) As StandardValuesCollection
            Return New StandardValuesCollection(FieldsList)
        End Function

        Public Overloads Overrides Function GetStandardValuesSupported(ByVal context As ITypeDescriptorContext) As Boolean
            Return True
        End Function

        Public Overloads Overrides Function GetStandardValuesExclusive(ByVal context As ITypeDescriptorContext) As Boolean
            Return True
        End Function

        ''' <summary>
        ''' The ten sub type names are offered whatever ChartType holds, because context is never
        ''' read; nothing here checks that a sub type fits the chosen chart type.
        ''' </summary>
        Private Function FieldsList() As IList
            Dim list As New Collection
            ' populate the list
            With list
                .Add("Stacked")
                .Add("PercentStacked")
                .Add("Plain")
                .Add("Smooth")
                .Add("Exploded")
                .Add("Line")
                .Add("SmoothLine")
                .Add("HighLowClose")
                .Add("OpenHighLowClose")
                .Add("Candlestick")
            End With
            ' return list
            Return list
        End Function
    End Class
#End Region

#Region "CLASS PALETTE"
    ''' <summary>
    ''' Palette names offered for ChartProperties.Palette. m_Palette starts as Nothing, which is not
    ''' in the list.
    ''' </summary>
    Public Class Palette
        Inherits StringConverter

        Public Overloads Overrides Function GetStandardValues(ByVal context As ITypeDescriptorContext) As StandardValuesCollection
            Return New StandardValuesCollection(FieldsList)
        End Function

        Public Overloads Overrides Function GetStandardValuesSupported(ByVal context As ITypeDescriptorContext) As Boolean
            Return True
        End Function

        Public Overloads Overrides Function GetStandardValuesExclusive(ByVal context As ITypeDescriptorContext) As Boolean
            Return True
        End Function

        ''' <summary>
        ''' Six names; the order of the Add calls, alphabetical as written, is the drop-down order.
        ''' </summary>
        Private Function FieldsList() As IList
            Dim list As New Collection
            ' populate the list
            With list
                .Add("EarthTones")
                .Add("Excel")
                .Add("GrayScale")
                .Add("Light")
                .Add("Pastel")
                .Add("SemiTransparent")
            End With
            ' return list
            Return list
        End Function
    End Class
#End Region

#Region "CLASS WRITING"
    ''' <summary>
    ''' Offers "lr-tb" and "tb-rl". ChartTitleWritingMode and LegendWritingMode both start as
    ''' "lr-tb".
    ''' </summary>
    Public Class WritingMode
        Inherits StringConverter


        ''' <summary>
        ''' Used by ChartTitleWritingMode and LegendWritingMode, so both drop-downs offer the same
        ''' two values.
        ''' </summary>
        Public Overloads Overrides Function GetStandardValues(ByVal context As ITypeDescriptorContext) As StandardValuesCollection

            Return New StandardValuesCollection(FieldsList)

        End Function

        Public Overloads Overrides Function GetStandardValuesSupported(ByVal context As ITypeDescriptorContext) As Boolean

            Return True
        End Function

        Public Overloads Overrides Function GetStandardValuesExclusive(ByVal context As ITypeDescriptorContext) As Boolean

            Return True
        End Function

        Private Function FieldsList() As IList
            Dim list As New Collection

            ' populate the list
            With list
                .Add("lr-tb")
                .Add("tb-rl")
            End With

            ' return list
            Return list
        End Function

    End Class
#End Region

#Region "CLASS LEGEND POSITION---------------------------------------------------------------"
    Public Class LegendPosition
        Inherits StringConverter

        Public Overloads Overrides Function GetStandardValues(ByVal context As ITypeDescriptorContext) As StandardValuesCollection
            Return New StandardValuesCollection(FieldsList)
        End Function

        Public Overloads Overrides Function GetStandardValuesSupported(ByVal context As ITypeDescriptorContext) As Boolean
            Return True
        End Function

        Public Overloads Overrides Function GetStandardValuesExclusive(ByVal context As ITypeDescriptorContext) As Boolean
            Return True
        End Function

        ''' <summary>
        ''' Twelve positions, three for each side: top, then left, then right, then bottom, with the
        ''' bottom three running right to left.
        ''' </summary>
        Private Function FieldsList() As IList
            Dim list As New Collection
            ' populate the list
            With list
                .Add("TopLeft")
                .Add("TopCenter")
                .Add("TopRight")
                .Add("LeftTop")
                .Add("LeftCenter")
                .Add("LeftBottom")
                .Add("RightTop")
                .Add("RightCenter")
                .Add("RightBottom")
                .Add("BottomRight")
                .Add("BottomCenter")
                .Add("BottomLeft")
            End With
            ' return list
            Return list
        End Function
    End Class
#End Region

#Region "LEGEND LAYOUT"
    ''' <summary>
    ''' Offers "Column", "Row" and "Table".
    ''' </summary>
    Public Class LegendLayout
        Inherits StringConverter

        Public Overloads Overrides Function GetStandardValues(ByVal context As ITypeDescriptorContext) As StandardValuesCollection
            Return New StandardValuesCollection(FieldsList)
        End Function

        Public Overloads Overrides Function GetStandardValuesSupported(ByVal context As ITypeDescriptorContext) As Boolean
            Return True
        End Function

        Public Overloads Overrides Function GetStandardValuesExclusive(ByVal context As ITypeDescriptorContext) As Boolean
            Return True
        End Function

        ''' <summary>
        ''' Three layout names, the same for any context.
        ''' </summary>
        Private Function FieldsList() As IList
            Dim list As New Collection
            ' populate the list
            With list
                .Add("Column")
                .Add("Row")
                .Add("Table")
            End With
            ' return list
            Return list
        End Function
    End Class
#End Region

#Region "PAGE BREAK - typecast PageBreak due to .NET bug"
    ''' <summary>
    ''' Offers "Before", "After" and "None" for Tablix.PageBreakLocation.
    ''' </summary>
    Public Class PageBreak2
        Inherits StringConverter

        ''' <summary>
        ''' Used by Tablix.PageBreakLocation; TablixMember.PageBreak, though it also starts as
        ''' "None", has no converter and takes any text.
        ''' </summary>
        Public Overloads Overrides Function GetStandardValues(ByVal context As ITypeDescriptorContext) As StandardValuesCollection
            Return New StandardValuesCollection(FieldsList)
        End Function

        Public Overloads Overrides Function GetStandardValuesSupported(ByVal context As ITypeDescriptorContext) As Boolean
            Return True
        End Function

        Public Overloads Overrides Function GetStandardValuesExclusive(ByVal context As ITypeDescriptorContext) As Boolean
            Return True
        End Function

        ''' <summary>
        ''' Three entries; the starting "None" of PageBreakLocation is the last, so a new Tablix
        ''' already shows a listed value.
        ''' </summary>
        Private Function FieldsList() As IList
            Dim list As New Collection
            ' populate the list
            With list
                .Add("Before")
                .Add("After")
                .Add("None")
            End With
            ' return list
            Return list
        End Function
    End Class
#End Region

#Region "CLASS CHART PROPERTIES--------------------------------------------------------------"

    ' Create a class to serialize with properties so the IProperties Grid
    ' can display them
    Public Class ChartProperties

        ''' <summary>
        ''' ChartProperties starts with white backgrounds and black borders. The title, legend and
        ''' axis fonts start as 8.25 point bold Microsoft Sans Serif, and each instance gets its own
        ''' Font objects.
        ''' </summary>
        Private m_ChartName As String
        ''' <summary>
        ''' Bookmark, data set, chart type, sub type and palette start as Nothing, so the grid shows
        ''' them blank until set.
        ''' </summary>
        Private m_Bookmark As String
        Private m_ChartDataSet As String
        Private m_ChartType As String
        Private m_SubChartType As String
        ''' <summary>
        ''' Height, Width, Left and Top are Integers starting at 0, so a new chart has no size until
        ''' they are set; the grid turns down typed text that is not a whole number.
        ''' </summary>
        Private m_Height As Integer
        Private m_Width As Integer
        Private m_Left As Integer
        Private m_Top As Integer
        ''' <summary>
        ''' The background starts White and the border color Black, while ChartBorderStyle starts as
        ''' Nothing, the blank entry of BorderTypes, and ChartBorderWidth at 0.
        ''' </summary>
        Private m_ChartBackgroundColor As Color = Color.White
        Private m_ChartBorderStyle As String
        Private m_ChartBorderColor As Color = Color.Black
        Private m_ChartBorderWidth As Integer
        Private m_Palette As String
        Private m_PageBreakAtEnd As Boolean
        ''' <summary>
        ''' ChartDataValue and ChartDataFormat start as Nothing; once picked, the format is one of
        ''' the FormatTypes labels.
        ''' </summary>
        Private m_ChartDataValue As String
        Private m_ChartDataFormat As String

        Private m_ChartTitleCaption As String
        ''' <summary>
        ''' "lr-tb" is the first entry of WritingMode, so the default is one of the allowed
        ''' drop-down values.
        ''' </summary>
        Private m_ChartTitleWritingMode As String = "lr-tb"
        Private m_ChartTitleFont As New Font("Microsoft Sans Serif", 8.25, FontStyle.Bold)
        ''' <summary>
        ''' ChartTitlePosition has no initializer, unlike CategoryTitlePosition and
        ''' ValueTitlePosition, so it starts as Nothing, not "Center".
        ''' </summary>
        Private m_ChartTitlePosition As String
        Private m_ChartTitleBackGroundColor As Color = Color.White
        Private m_ChartTitleBorder As String
        Private m_ChartTitleBorderWidth As Integer
        Private m_ChartTitleBorderColor As Color = Color.Black

        ''' <summary>
        ''' The plot area border style starts as Nothing and its width at 0; its two colors start
        ''' White and Black.
        ''' </summary>
        Private m_PlotAreaBorder As String
        Private m_PlotAreaBackGroundColor As Color = Color.White
        Private m_PlotAreaBorderColor As Color = Color.Black
        Private m_PlotAreaBorderWidth As Integer

        ''' <summary>
        ''' The legend starts visible.
        ''' </summary>
        Private m_LegendVisible As Boolean = True
        Private m_LegendBackGroundColor As Color = Color.White
        Private m_LegendWritingMode As String = "lr-tb"
        Private m_LegendPosition As VDM.RDL2010.ChartLegendType
        ''' <summary>
        ''' LegendInsidePlotArea starts False, which by its description means the legend is drawn
        ''' outside the plot area unless this is set.
        ''' </summary>
        Private m_LegendInsidePlotArea As Boolean = False
        Private m_LegendFont As New Font("Microsoft Sans Serif", 8.25, FontStyle.Bold)
        Private m_LegendBorder As String
        Private m_LegendBorderColor As Color = Color.Black
        Private m_LegendBorderWidth As Integer

        Private m_CategoryAxisCrossAt As String
        ''' <summary>
        ''' Both axes' Visible flags have no initializer and start False, unlike LegendVisible,
        ''' which starts True.
        ''' </summary>
        Private m_CategoryAxisVisible As Boolean
        Private m_CategoryAxisMargin As Boolean = False
        Private m_CategoryAxisReverse As Boolean = False
        Private m_CategoryAxisInterlaced As Boolean = False
        Private m_CategoryAxisScalar As Boolean = False
        Private m_CategoryAxisMin As String
        Private m_CategoryAxisMax As String
        Private m_CategoryAxisLogScale As Boolean = False
        Private m_CategoryAxisFont As New Font("Microsoft Sans Serif", 8.25, FontStyle.Bold)
        ''' <summary>
        ''' "Top" and "Left" are in the VerticleAlign and HorizontalAlign lists used by these
        ''' properties.
        ''' </summary>
        Private m_CategoryAxisVerticalAlign As String = "Top"
        Private m_CategoryAxisHorizontalAlign As String = "Left"
        ''' <summary>
        ''' Grid lines on both axes start off, with border style Nothing and width 0.
        ''' </summary>
        Private m_CategoryAxisShowMajorGridLines As Boolean
        Private m_CategoryAxisMajorGridLinesBorder As String
        Private m_CategoryAxisMajorGridLinesBorderWidth As Integer
        Private m_CategoryAxisShowMinorGridLines As Boolean
        Private m_CategoryAxisMinorGridLinesBorder As String
        Private m_CategoryAxisMinorGridLinesBorderWidth As Integer
        Private m_CategoryAxisCaption As String
        Private m_CategoryTitlePosition As String = "Center"
        Private m_CategoryTitleFont As New Font("Microsoft Sans Serif", 8.25, FontStyle.Bold)
        ''' <summary>
        ''' Category and series grouping start as Nothing and are free text with no pick list.
        ''' </summary>
        Private m_CategoryGrouping As String
        Private m_SeriesGrouping As String


        Private m_ValueAxisCrossAt As String
        Private m_ValueAxisVisible As Boolean
        Private m_ValueAxisMargin As Boolean = False
        Private m_ValueAxisReverse As Boolean = False
        Private m_ValueAxisInterlaced As Boolean = False
        Private m_ValueAxisScalar As Boolean = False
        Private m_ValueAxisMin As String
        Private m_ValueAxisMax As String
        Private m_ValueAxisLogScale As Boolean = False
        Private m_ValueAxisFont As New Font("Microsoft Sans Serif", 8.25, FontStyle.Bold)
        Private m_ValueAxisVerticalAlign As String = "Top"
        Private m_ValueAxisHorizontalAlign As String = "Left"
        Private m_ValueAxisShowMajorGridLines As Boolean
        Private m_ValueAxisMajorGridLinesBorder As String
        Private m_ValueAxisMajorGridLinesBorderWidth As Integer
        Private m_ValueAxisShowMinorGridLines As Boolean
        Private m_ValueAxisMinorGridLinesBorder As String
        Private m_ValueAxisMinorGridLinesBorderWidth As Integer
        Private m_ValueAxisCaption As String
        Private m_ValueTitlePosition As String = "Center"
        Private m_ValueTitleFont As New Font("Microsoft Sans Serif", 8.25, FontStyle.Bold)

        ''' <summary>
        ''' The field initializers, not this empty constructor, set all the chart defaults, so every
        ''' new instance gets them.
        ''' </summary>
        Public Sub New()
        End Sub

        ' CHART PROPERTIES
        <CategoryAttribute("Chart"), _
        DisplayName("Chart Name")> _
        Public Property ChartName() As String
            Get
                Return m_ChartName
            End Get
            Set(ByVal Value As String)
                m_ChartName = Value
            End Set
        End Property

        ''' <summary>
        ''' Height and Width are Integers, while Field and ImageProperties keep sizes as strings; a
        ''' chart size typed with a unit is turned down by the grid.
        ''' </summary>
        <CategoryAttribute("Chart"), _
        DisplayName("Chart Height")> _
        Public Property Height() As Integer
            Get
                Return m_Height
            End Get
            Set(ByVal Value As Integer)
                m_Height = Value
            End Set
        End Property

        <CategoryAttribute("Chart"), _
        DisplayName("Chart Width")> _
        Public Property Width() As Integer
            Get
                Return m_Width
            End Get
            Set(ByVal Value As Integer)
                m_Width = Value
            End Set
        End Property

        <CategoryAttribute("Chart"), _
        DisplayName("Left")> _
        Public Property Left() As Integer
            Get
                Return m_Left
            End Get
            Set(ByVal Value As Integer)
                m_Left = Value
            End Set
        End Property

        <CategoryAttribute("Chart"), _
        DisplayName("Top")> _
         Public Property Top() As Integer
            Get
                Return m_Top
            End Get
            Set(ByVal Value As Integer)
                m_Top = Value
            End Set
        End Property

        <CategoryAttribute("Chart")> _
        Public Property Bookmark() As String
            Get
                Return m_Bookmark
            End Get
            Set(ByVal Value As String)
                m_Bookmark = Value
            End Set
        End Property

        ''' <summary>
        ''' DataSetName limits the grid to "Details" and "Summary"; a setter call from code still
        ''' stores any text.
        ''' </summary>
        <CategoryAttribute("Chart"), _
        TypeConverter(GetType(DataSetName)), _
        DisplayName("DataSet")> _
        Public Property ChartDataSet() As String
            Get
                Return m_ChartDataSet
            End Get
            Set(ByVal Value As String)
                m_ChartDataSet = Value
            End Set
        End Property

        ''' <summary>
        ''' The converter is qualified with the module name so it names the converter class in this
        ''' module, not the property of the same name or RDL2010.ChartType.
        ''' </summary>
        <CategoryAttribute("Chart"), _
        TypeConverter(GetType(ReportProperties.ChartType)), _
        DisplayName("Chart Type")> _
        Public Property ChartType() As String
            Get
                Return m_ChartType
            End Get
            Set(ByVal Value As String)
                m_ChartType = Value
            End Set
        End Property

        ''' <summary>
        ''' As with ChartType, the module prefix makes GetType name the SubChartType converter class
        ''' rather than the property of the same name declared here.
        ''' </summary>
        <CategoryAttribute("Chart"), _
        TypeConverter(GetType(ReportProperties.SubChartType)), _
        DisplayName("Sub Chart Type")> _
         Public Property SubChartType() As String
            Get
                Return m_SubChartType
            End Get
            Set(ByVal Value As String)
                m_SubChartType = Value
            End Set
        End Property

        <CategoryAttribute("Chart"), _
        DisplayName("BackGround Color")> _
        Public Property ChartBackgroundColor() As Color
            Get
                Return m_ChartBackgroundColor
            End Get
            Set(ByVal Value As System.Drawing.Color)
                m_ChartBackgroundColor = Value
            End Set
        End Property

        ''' <summary>
        ''' Starts as Nothing, matching the blank first entry of BorderTypes.
        ''' </summary>
        <CategoryAttribute("Chart"), _
        DisplayName("BorderStyle"), _
        TypeConverter(GetType(BorderTypes))> _
        Public Property ChartBorderStyle() As String
            Get
                Return m_ChartBorderStyle
            End Get
            Set(ByVal Value As String)
                m_ChartBorderStyle = Value
            End Set
        End Property

        <CategoryAttribute("Chart"), _
        DisplayName("Border Color")> _
        Public Property ChartBorderColor() As Color
            Get
                Return m_ChartBorderColor
            End Get
            Set(ByVal Value As System.Drawing.Color)
                m_ChartBorderColor = Value
            End Set
        End Property


        ''' <summary>
        ''' Starts at 0 and takes any Integer, negatives included, since the setter does not check.
        ''' </summary>
        <CategoryAttribute("Chart"), _
        DisplayName("Border Width")> _
       Public Property ChartBorderWidth() As Integer
            Get
                Return m_ChartBorderWidth
            End Get
            Set(ByVal Value As Integer)
                m_ChartBorderWidth = Value
            End Set
        End Property

        ''' <summary>
        ''' Qualified with the module name so GetType names the Palette converter class, not this
        ''' Palette property.
        ''' </summary>
        <CategoryAttribute("Chart"), _
        DisplayName("Palette"), _
          TypeConverter(GetType(ReportProperties.Palette))> _
        Public Property Palette() As String
            Get
                Return m_Palette
            End Get
            Set(ByVal Value As String)
                m_Palette = Value
            End Set
        End Property

        ' CHART DATA
        <CategoryAttribute("Chart Data"), _
        DisplayName("DataValue")> _
         Public Property ChartDataVAlue() As String
            Get
                Return m_ChartDataValue
            End Get
            Set(ByVal Value As String)
                m_ChartDataValue = Value
            End Set
        End Property

        ''' <summary>
        ''' Uses FormatTypes, so the stored format is a full label such as "Percentage", from the
        ''' same set Field.FormatType uses.
        ''' </summary>
        <CategoryAttribute("Chart Data"), _
        DisplayName("Format"), _
        TypeConverter(GetType(FormatTypes))> _
        Public Property ChartDataFormat() As String
            Get
                Return m_ChartDataFormat
            End Get
            Set(ByVal Value As String)
                m_ChartDataFormat = Value
            End Set
        End Property

        ''' <summary>
        ''' Starts False and is stored only as a flag.
        ''' </summary>
        <CategoryAttribute("Chart Data"), _
        DisplayName("PageBreakAtEnd")> _
        Public Property PageBreakAtEnd() As Boolean
            Get
                Return m_PageBreakAtEnd
            End Get
            Set(ByVal Value As Boolean)
                m_PageBreakAtEnd = Value
            End Set
        End Property

        ' CHART TITLES
        <CategoryAttribute("Chart Title"), _
        DisplayName("Caption")> _
          Public Property ChartTitleCaption() As String
            Get
                Return m_ChartTitleCaption
            End Get
            Set(ByVal Value As String)
                m_ChartTitleCaption = Value
            End Set
        End Property

        <CategoryAttribute("Chart Title"), _
        DisplayName("BackGround Color")> _
        Public Property ChartTitleBackGroundColor() As Color
            Get
                Return m_ChartTitleBackGroundColor
            End Get
            Set(ByVal Value As System.Drawing.Color)
                m_ChartTitleBackGroundColor = Value
            End Set
        End Property

        ''' <summary>
        ''' The title border style starts as Nothing, its width at 0 and its color Black.
        ''' </summary>
        <CategoryAttribute("Chart Title"), _
        DisplayName("Border"), _
        TypeConverter(GetType(BorderTypes))> _
        Public Property ChartTitleBorder() As String
            Get
                Return m_ChartTitleBorder
            End Get
            Set(ByVal Value As String)
                m_ChartTitleBorder = Value
            End Set
        End Property

        <CategoryAttribute("Chart Title"), _
        DisplayName("Border Width")> _
           Public Property ChartTitleBorderWidth() As Integer
            Get
                Return m_ChartTitleBorderWidth
            End Get
            Set(ByVal Value As Integer)
                m_ChartTitleBorderWidth = Value
            End Set
        End Property

        <CategoryAttribute("Chart Title"), _
        DisplayName("Border Color")> _
        Public Property ChartTitleBorderColor() As Color
            Get
                Return m_ChartTitleBorderColor
            End Get
            Set(ByVal Value As System.Drawing.Color)
                m_ChartTitleBorderColor = Value
            End Set
        End Property


        ''' <summary>
        ''' Shares TitlePosition with both axis titles, but starts as Nothing rather than "Center".
        ''' </summary>
        <CategoryAttribute("Chart Title"), _
        DisplayName("Position"), _
        TypeConverter(GetType(TitlePosition))> _
         Public Property ChartTitlePosition() As String
            Get
                Return m_ChartTitlePosition
            End Get
            Set(ByVal Value As String)
                m_ChartTitlePosition = Value
            End Set
        End Property

        ''' <summary>
        ''' Starts at "lr-tb", the first WritingMode entry.
        ''' </summary>
        <CategoryAttribute("Chart Title"), _
        DisplayName("Writing Mode"), _
        TypeConverter(GetType(WritingMode))> _
        Public Property ChartTitleWritingMode() As String
            Get
                Return m_ChartTitleWritingMode
            End Get
            Set(ByVal Value As String)
                m_ChartTitleWritingMode = Value
            End Set
        End Property

        ''' <summary>
        ''' Each chart font property returns the Font object held here; assigning a new one through
        ''' the setter replaces it without disposing the old one.
        ''' </summary>
        <CategoryAttribute("Chart Title"), _
        DisplayName("Font")> _
        Public Property ChartTitleFont() As Font
            Get
                Return m_ChartTitleFont
            End Get
            Set(ByVal Value As System.Drawing.Font)
                m_ChartTitleFont = Value
            End Set
        End Property

        ' PLOT AREA
        <CategoryAttribute("Plot Area"), _
       DisplayName("Border Color")> _
        Public Property PlotAreaBorderColor() As Color
            Get
                Return m_PlotAreaBorderColor
            End Get
            Set(ByVal Value As System.Drawing.Color)
                m_PlotAreaBorderColor = Value
            End Set
        End Property

        <CategoryAttribute("Plot Area"), _
        DisplayName("Border Width")> _
        Public Property PlotAreaBorderWidth() As Integer
            Get
                Return m_PlotAreaBorderWidth
            End Get
            Set(ByVal Value As Integer)
                m_PlotAreaBorderWidth = Value
            End Set
        End Property

        <CategoryAttribute("Plot Area"), _
        DisplayName("Border Style"), _
         TypeConverter(GetType(BorderTypes))> _
        Public Property PlotAreaBorder() As String
            Get
                Return m_PlotAreaBorder
            End Get
            Set(ByVal Value As String)
                m_PlotAreaBorder = Value
            End Set
        End Property

        <CategoryAttribute("Plot Area"), _
        DisplayName("BackGround Color")> _
        Public Property PlotAreaBackGroundColor() As Color
            Get
                Return m_PlotAreaBackGroundColor
            End Get
            Set(ByVal Value As System.Drawing.Color)
                m_PlotAreaBackGroundColor = Value
            End Set
        End Property

        ' LEGEND OPTIONS
        <CategoryAttribute("Legend"), _
        DisplayName("Border"), _
        TypeConverter(GetType(BorderTypes))> _
        Public Property LegendBorder() As String
            Get
                Return m_LegendBorder
            End Get
            Set(ByVal Value As String)
                m_LegendBorder = Value
            End Set
        End Property

        <CategoryAttribute("Legend"), _
        DisplayName("Border Color")> _
        Public Property LegendBorderColor() As Color
            Get
                Return m_LegendBorderColor
            End Get
            Set(ByVal Value As System.Drawing.Color)
                m_LegendBorderColor = Value
            End Set
        End Property

        <CategoryAttribute("Legend"), _
        DisplayName("Border Width")> _
       Public Property LegendBorderWidth() As Integer
            Get
                Return m_LegendBorderWidth
            End Get
            Set(ByVal Value As Integer)
                m_LegendBorderWidth = Value
            End Set
        End Property

        <CategoryAttribute("Legend"), _
        DisplayName("Font")> _
        Public Property LegendFont() As Font
            Get
                Return m_LegendFont
            End Get
            Set(ByVal Value As System.Drawing.Font)
                m_LegendFont = Value
            End Set
        End Property

        <CategoryAttribute("Legend"), _
         DisplayName("BackGround Color")> _
          Public Property LegendBackGroundColor() As Color
            Get
                Return m_LegendBackGroundColor
            End Get
            Set(ByVal Value As System.Drawing.Color)
                m_LegendBackGroundColor = Value
            End Set
        End Property

        ''' <summary>
        ''' LegendVisible starts True, so a new chart shows its legend, while both axes start with
        ''' Visible False.
        ''' </summary>
        <CategoryAttribute("Legend"), _
           DisplayName("Visible")> _
        Public Property LegendVisible() As Boolean
            Get
                Return m_LegendVisible
            End Get
            Set(ByVal Value As Boolean)
                m_LegendVisible = Value
            End Set
        End Property

        <CategoryAttribute("Legend"), _
        DisplayName("Writing Mode"), _
        Description("Indicates whether text is written horizontally or vertically."), _
        TypeConverter(GetType(WritingMode))> _
      Public Property LegendWritingMode() As String
            Get
                Return m_LegendWritingMode
            End Get
            Set(ByVal Value As String)
                m_LegendWritingMode = Value
            End Set
        End Property

        ''' <summary>
        ''' BooleanConverter is the converter a Boolean gets anyway, so this property's drop-down
        ''' matches the other True/False properties.
        ''' </summary>
        <CategoryAttribute("Legend"), _
           DisplayName("Inside Plot Area"), _
           Description("If true, draw legend inside plot area, otherwise draw outside plot area."), _
           TypeConverter(GetType(BooleanConverter))> _
         Public Property LegendInsidePlotArea() As Boolean
            Get
                Return m_LegendInsidePlotArea
            End Get
            Set(ByVal Value As Boolean)
                m_LegendInsidePlotArea = Value
            End Set
        End Property

        ' Category Grid Lines
        <CategoryAttribute("Category Axis GridLines"), _
        DisplayName("Show MajorGrid Lines")> _
        Public Property CategoryAxisShowMajorGridLines() As Boolean
            Get
                Return m_CategoryAxisShowMajorGridLines
            End Get
            Set(ByVal Value As Boolean)
                m_CategoryAxisShowMajorGridLines = Value
            End Set
        End Property

        ''' <summary>
        ''' The grid line border styles use BorderTypes and start as Nothing.
        ''' </summary>
        <CategoryAttribute("Category Axis GridLines"), _
         DisplayName("MajorGrid Lines Border"), _
         TypeConverter(GetType(BorderTypes))> _
        Public Property CategoryAxisMajorGridLinesBorder() As String
            Get
                Return m_CategoryAxisMajorGridLinesBorder
            End Get
            Set(ByVal Value As String)
                m_CategoryAxisMajorGridLinesBorder = Value
            End Set
        End Property

        ''' <summary>
        ''' Grid line widths are Integers starting at 0, for both major and minor lines.
        ''' </summary>
        <CategoryAttribute("Category Axis GridLines"), _
      DisplayName("MajorGrid Lines Border Width")> _
          Public Property CategoryAxisMajorGridLinesBorderWidth() As Integer
            Get
                Return m_CategoryAxisMajorGridLinesBorderWidth
            End Get
            Set(ByVal Value As Integer)
                m_CategoryAxisMajorGridLinesBorderWidth = Value
            End Set
        End Property

        <CategoryAttribute("Category Axis GridLines"), _
       DisplayName("Show MinorGrid Lines")> _
            Public Property CategoryAxisShowMinorGridLines() As Boolean
            Get
                Return m_CategoryAxisShowMinorGridLines
            End Get
            Set(ByVal Value As Boolean)
                m_CategoryAxisShowMinorGridLines = Value
            End Set
        End Property

        <CategoryAttribute("Category Axis GridLines"), _
       DisplayName("MinorGrid Lines Border"), _
        TypeConverter(GetType(BorderTypes))> _
           Public Property CategoryAxisMinorGridLinesBorder() As String
            Get
                Return m_CategoryAxisMinorGridLinesBorder
            End Get
            Set(ByVal Value As String)
                m_CategoryAxisMinorGridLinesBorder = Value
            End Set
        End Property

        <CategoryAttribute("Category Axis GridLines"), _
       DisplayName("MinorGrid Lines Border Width")> _
          Public Property CategoryAxisMinorGridLinesBorderWidth() As Integer
            Get
                Return m_CategoryAxisMinorGridLinesBorderWidth
            End Get
            Set(ByVal Value As Integer)
                m_CategoryAxisMinorGridLinesBorderWidth = Value
            End Set
        End Property
        ' CATEGORY AXIS
        <TypeConverter(GetType(HorizontalAlign)), _
           CategoryAttribute("Category Axis"), _
           DisplayName("HorizontalAlign")> _
           Public Property CategoryAxisHorizontalAlign() As String
            Get
                Return m_CategoryAxisHorizontalAlign
            End Get
            Set(ByVal Value As String)
                m_CategoryAxisHorizontalAlign = Value
            End Set
        End Property

        ''' <summary>
        ''' Axis alignment uses the same HorizontalAlign and VerticleAlign lists as Field, starting
        ''' at "Top" and "Left".
        ''' </summary>
        <TypeConverter(GetType(VerticleAlign)), _
           CategoryAttribute("Category Axis"), _
           DisplayName("VerticalAlign")> _
        Public Property CategoryAxisVerticalAlign() As String
            Get
                Return m_CategoryAxisVerticalAlign
            End Get
            Set(ByVal Value As String)
                m_CategoryAxisVerticalAlign = Value
            End Set
        End Property

        <CategoryAttribute("Category Axis"), _
               DisplayName("Font")> _
        Public Property CategoryAxisFont() As Font
            Get
                Return m_CategoryAxisFont
            End Get
            Set(ByVal Value As System.Drawing.Font)
                m_CategoryAxisFont = Value
            End Set
        End Property

        <CategoryAttribute("Category Axis"), _
              DisplayName("LogScale")> _
       Public Property CategoryAxisLogScale() As Boolean
            Get
                Return m_CategoryAxisLogScale
            End Get
            Set(ByVal Value As Boolean)
                m_CategoryAxisLogScale = Value
            End Set
        End Property

        ''' <summary>
        ''' Max and Min are text, so "100" and "1e2" are stored as different values; nothing checks
        ''' that Min is below Max or that either is a number.
        ''' </summary>
        <CategoryAttribute("Category Axis"), _
              DisplayName("Max")> _
     Public Property CategoryAxisMax() As String
            Get
                Return m_CategoryAxisMax
            End Get
            Set(ByVal Value As String)
                m_CategoryAxisMax = Value
            End Set
        End Property

        <CategoryAttribute("Category Axis"), _
              DisplayName("Min")> _
        Public Property CategoryAxisMin() As String
            Get
                Return m_CategoryAxisMin
            End Get
            Set(ByVal Value As String)
                m_CategoryAxisMin = Value
            End Set
        End Property

        <CategoryAttribute("Category Axis"), _
              DisplayName("Scalar")> _
     Public Property CategoryAxisScalar() As Boolean
            Get
                Return m_CategoryAxisScalar
            End Get
            Set(ByVal Value As Boolean)
                m_CategoryAxisScalar = Value
            End Set
        End Property

        <CategoryAttribute("Category Axis"), _
              DisplayName("Interlaced")> _
      Public Property CategoryAxisInterlaced() As Boolean
            Get
                Return m_CategoryAxisInterlaced
            End Get
            Set(ByVal Value As Boolean)
                m_CategoryAxisInterlaced = Value
            End Set
        End Property


        <CategoryAttribute("Category Axis"), _
              DisplayName("Reverse")> _
     Public Property CategoryAxisReverse() As Boolean
            Get
                Return m_CategoryAxisReverse
            End Get
            Set(ByVal Value As Boolean)
                m_CategoryAxisReverse = Value
            End Set
        End Property

        <CategoryAttribute("Category Axis"), _
             DisplayName("Margin")> _
      Public Property CategoryAxisMargin() As Boolean
            Get
                Return m_CategoryAxisMargin
            End Get
            Set(ByVal Value As Boolean)
                m_CategoryAxisMargin = Value
            End Set
        End Property


        <CategoryAttribute("Category Axis"), _
            DisplayName("Visible")> _
      Public Property CategoryAxisVisible() As Boolean
            Get
                Return m_CategoryAxisVisible
            End Get
            Set(ByVal Value As Boolean)
                m_CategoryAxisVisible = Value
            End Set
        End Property

        ''' <summary>
        ''' CrossAt is free text starting as Nothing.
        ''' </summary>
        <CategoryAttribute("Category Axis"), _
             DisplayName("CrossAt")> _
       Public Property CategoryAxisCrossAt() As String
            Get
                Return m_CategoryAxisCrossAt
            End Get
            Set(ByVal Value As String)
                m_CategoryAxisCrossAt = Value
            End Set
        End Property

        ' CATEGORY AXIS TITLE
        <CategoryAttribute("Category Axis Title"), _
            Displayname("Font")> _
        Public Property CategoryTitleFont() As Font
            Get
                Return m_CategoryTitleFont
            End Get
            Set(ByVal Value As System.Drawing.Font)
                m_CategoryTitleFont = Value
            End Set
        End Property

        ''' <summary>
        ''' Starts as "Center", the first TitlePosition entry.
        ''' </summary>
        <TypeConverter(GetType(TitlePosition)), _
         CategoryAttribute("Category Axis Title"), _
             DisplayName("Position")> _
        Public Property CategoryTitlePosition() As String
            Get
                Return m_CategoryTitlePosition
            End Get
            Set(ByVal Value As String)
                m_CategoryTitlePosition = Value
            End Set
        End Property

        ''' <summary>
        ''' The caption is stored as given and is Nothing until set.
        ''' </summary>
        <CategoryAttribute("Category Axis Title"), _
            Displayname("Caption")> _
        Public Property CategoryAxisCaption() As String
            Get
                Return m_CategoryAxisCaption
            End Get
            Set(ByVal Value As String)
                m_CategoryAxisCaption = Value
            End Set
        End Property

        ' CATEGORY GROUPING
        <CategoryAttribute("Category Grouping"), _
            DisplayName("Category Group")> _
        Public Property CategoryGrouping() As String
            Get
                Return m_CategoryGrouping
            End Get
            Set(ByVal Value As String)
                m_CategoryGrouping = Value
            End Set
        End Property

        ' SERIES GROUPING
        <CategoryAttribute("Series Grouping"), _
            DisplayName("Series Group")> _
        Public Property SeriesGrouping() As String
            Get
                Return m_SeriesGrouping
            End Get
            Set(ByVal Value As String)
                m_SeriesGrouping = Value
            End Set
        End Property

        ' VALUE GRID LINES
        <CategoryAttribute("Value Axis GridLines"), _
         DisplayName("Show MajorGrid Lines")> _
        Public Property ValueAxisShowMajorGridLines() As Boolean
            Get
                Return m_ValueAxisShowMajorGridLines
            End Get
            Set(ByVal Value As Boolean)
                m_ValueAxisShowMajorGridLines = Value
            End Set
        End Property

        ''' <summary>
        ''' Same pattern as the category axis: the BorderTypes list, starting as Nothing.
        ''' </summary>
        <CategoryAttribute("Value Axis GridLines"), _
           DisplayName("MajorGrid Lines Border"), _
           TypeConverter(GetType(BorderTypes))> _
        Public Property ValueAxisMajorGridLinesBorder() As String
            Get
                Return m_ValueAxisMajorGridLinesBorder
            End Get
            Set(ByVal Value As String)
                m_ValueAxisMajorGridLinesBorder = Value
            End Set
        End Property

        <CategoryAttribute("Value Axis GridLines"), _
            DisplayName("MajorGrid Lines Border Width")> _
       Public Property ValueAxisMajorGridLinesBorderWidth() As Integer
            Get
                Return m_ValueAxisMajorGridLinesBorderWidth
            End Get
            Set(ByVal Value As Integer)
                m_ValueAxisMajorGridLinesBorderWidth = Value
            End Set
        End Property

        <CategoryAttribute("Value Axis GridLines"), _
           DisplayName("Show MinorGrid Lines")> _
           Public Property ValueAxisShowMinorGridLines() As Boolean
            Get
                Return m_ValueAxisShowMinorGridLines
            End Get
            Set(ByVal Value As Boolean)
                m_ValueAxisShowMinorGridLines = Value
            End Set
        End Property

        <CategoryAttribute("Value Axis GridLines"), _
            DisplayName("MinorGrid Lines Border"), _
           TypeConverter(GetType(BorderTypes))> _
        Public Property ValueAxisMinorGridLinesBorder() As String
            Get
                Return m_ValueAxisMinorGridLinesBorder
            End Get
            Set(ByVal Value As String)
                m_ValueAxisMinorGridLinesBorder = Value
            End Set
        End Property

        <CategoryAttribute("Value Axis GridLines"), _
            DisplayName("MinorGrid Lines Border Width")> _
       Public Property ValueAxisMinorGridLinesBorderWidth() As Integer
            Get
                Return m_ValueAxisMinorGridLinesBorderWidth
            End Get
            Set(ByVal Value As Integer)
                m_ValueAxisMinorGridLinesBorderWidth = Value
            End Set
        End Property

        ' Value axis Options
        <TypeConverter(GetType(HorizontalAlign)), _
           CategoryAttribute("Value Axis"), _
           DisplayName("HorizontalAlign")> _
           Public Property ValueAxisHorizontalAlign() As String
            Get
                Return m_ValueAxisHorizontalAlign
            End Get
            Set(ByVal Value As String)
                m_ValueAxisHorizontalAlign = Value
            End Set
        End Property

        ''' <summary>
        ''' Starts at "Top", while ValueAxisHorizontalAlign starts at "Left".
        ''' </summary>
        <TypeConverter(GetType(VerticleAlign)), _
           CategoryAttribute("Value Axis"), _
           DisplayName("VerticalAlign")> _
        Public Property ValueAxisVerticalAlign() As String
            Get
                Return m_ValueAxisVerticalAlign
            End Get
            Set(ByVal Value As String)
                m_ValueAxisVerticalAlign = Value
            End Set
        End Property

        <CategoryAttribute("Value Axis"), _
             DisplayName("Font")> _
        Public Property ValueAxisFont() As Font
            Get
                Return m_ValueAxisFont
            End Get
            Set(ByVal Value As System.Drawing.Font)
                m_ValueAxisFont = Value
            End Set
        End Property

        <CategoryAttribute("Value Axis"), _
             DisplayName("LogScale")> _
     Public Property ValueAxisLogScale() As Boolean
            Get
                Return m_ValueAxisLogScale
            End Get
            Set(ByVal Value As Boolean)
                m_ValueAxisLogScale = Value
            End Set
        End Property

        ''' <summary>
        ''' The value axis limits follow the same rule as the category axis: text only, with no
        ''' order or number check.
        ''' </summary>
        <CategoryAttribute("Value Axis"), _
             DisplayName("Max")> _
      Public Property ValueAxisMax() As String
            Get
                Return m_ValueAxisMax
            End Get
            Set(ByVal Value As String)
                m_ValueAxisMax = Value
            End Set
        End Property

        <CategoryAttribute("Value Axis"), _
             DisplayName("Min")> _
      Public Property ValueAxisMin() As String
            Get
                Return m_ValueAxisMin
            End Get
            Set(ByVal Value As String)
                m_ValueAxisMin = Value
            End Set
        End Property

        <CategoryAttribute("Value Axis"), _
             DisplayName("Scalar")> _
    Public Property ValueAxisScalar() As Boolean
            Get
                Return m_ValueAxisScalar
            End Get
            Set(ByVal Value As Boolean)
                m_ValueAxisScalar = Value
            End Set
        End Property

        <CategoryAttribute("Value Axis"), _
             DisplayName("Interlaced")> _
      Public Property ValueAxisInterlaced() As Boolean
            Get
                Return m_ValueAxisInterlaced
            End Get
            Set(ByVal Value As Boolean)
                m_ValueAxisInterlaced = Value
            End Set
        End Property

        <CategoryAttribute("Value Axis"), _
             DisplayName("Reverse")> _
      Public Property ValueAxisReverse() As Boolean
            Get
                Return m_ValueAxisReverse
            End Get
            Set(ByVal Value As Boolean)
                m_ValueAxisReverse = Value
            End Set
        End Property

        <CategoryAttribute("Value Axis"), _
             DisplayName("Margin")> _
     Public Property ValueAxisMargin() As Boolean
            Get
                Return m_ValueAxisMargin
            End Get
            Set(ByVal Value As Boolean)
                m_ValueAxisMargin = Value
            End Set
        End Property

        <CategoryAttribute("Value Axis"), _
             DisplayName("Visible")> _
       Public Property ValueAxisVisible() As Boolean
            Get
                Return m_ValueAxisVisible
            End Get
            Set(ByVal Value As Boolean)
                m_ValueAxisVisible = Value
            End Set
        End Property

        <CategoryAttribute("Value Axis"), _
             DisplayName("CrossAt")> _
      Public Property ValueAxisCrossAt() As String
            Get
                Return m_ValueAxisCrossAt
            End Get
            Set(ByVal Value As String)
                m_ValueAxisCrossAt = Value
            End Set
        End Property

        ' VALUE AXIS TITLE
        <CategoryAttribute("Value Axis Title"), _
            Displayname("Font")> _
        Public Property ValueTitleFont() As Font
            Get
                Return m_ValueTitleFont
            End Get
            Set(ByVal Value As System.Drawing.Font)
                m_ValueTitleFont = Value
            End Set
        End Property

        ''' <summary>
        ''' Starts as "Center", like CategoryTitlePosition.
        ''' </summary>
        <TypeConverter(GetType(TitlePosition)), _
        CategoryAttribute("Value Axis Title"), _
            DisplayName("Position")> _
        Public Property ValueTitlePosition() As String
            Get
                Return m_ValueTitlePosition
            End Get
            Set(ByVal Value As String)
                m_ValueTitlePosition = Value
            End Set
        End Property

        <CategoryAttribute("Value Axis Title"), _
            DisplayName("Caption")> _
        Public Property ValueAxisCaption() As String
            Get
                Return m_ValueAxisCaption
            End Get
            Set(ByVal Value As String)
                m_ValueAxisCaption = Value
            End Set
        End Property
    End Class
#End Region

#Region "CLASS FORMAT TYPES CONVERTER"
    ''' <summary>
    ''' Shared by Field.FormatType and ChartProperties.ChartDataFormat, so a change to this list
    ''' changes both drop-downs.
    ''' </summary>
    Public Class FormatTypes
        Inherits StringConverter

        Public Overloads Overrides Function GetStandardValues(ByVal context As ITypeDescriptorContext) As StandardValuesCollection
            Return New StandardValuesCollection(FormatsList)
        End Function

        Public Overloads Overrides Function GetStandardValuesSupported(ByVal context As ITypeDescriptorContext) As Boolean
            Return True
        End Function

        Public Overloads Overrides Function GetStandardValuesExclusive(ByVal context As ITypeDescriptorContext) As Boolean
            Return True
        End Function

        ''' <summary>
        ''' The stored value is the whole label with its pattern, for example "Currency
        ''' ($1,123.00)", so code reading FormatType receives one of these exact strings.
        ''' Field.FormatType starts as "String", which is in this list.
        ''' </summary>
        Private Function FormatsList() As IList
            ' Twenty-one labels; their patterns mix upper and lower case, such as "MMM-YYYY"
            ' beside "yyyy", and the stored value keeps the case exactly as written here.
            Dim list As New Collection
            ' populate the list
            With list
                .Add("Currency ($1,123.00)")
                .Add("Currency ($1,123)")
                .Add("Decimal")
                .Add("General")
                .Add("Hexadecimal")
                .Add("Month (MM)")
                .Add("Month Day (MMMM/dd)")
                .Add("Month Day (MMM - dd)")
                .Add("Month Day (MMM, dd)")
                .Add("Month Year (MM-YY)")
                .Add("Month Year (MMMM/YYYY)")
                .Add("Month Year (MMM-YYYY)")
                .Add("Month Year (MMM-YY)")
                .Add("Month Year (MMM, YYYY)")
                .Add("Year (yyyy)")
                .Add("Number")
                .Add("Percentage")
                .Add("Scientific")
                .Add("Short Date (MM/dd/yyyy)")
                .Add("String")
                .Add("Time (hh:mm:ss)")
            End With
            ' return list
            Return list
        End Function
    End Class
#End Region


#Region "Class BORDERTYPES CONVERTER-----------------------------------------------------------"
    'Creates standard values for Border type property
    Public Class BorderTypes
        Inherits StringConverter

        ''' <summary>
        ''' The grid cell for a border becomes a pick-only drop-down of BordersList.
        ''' </summary>
        Public Overloads Overrides Function GetStandardValues(ByVal context As ITypeDescriptorContext) As StandardValuesCollection

            Return New StandardValuesCollection(BordersList)

        End Function

        Public Overloads Overrides Function GetStandardValuesSupported(ByVal context As ITypeDescriptorContext) As Boolean

            Return True
        End Function

        Public Overloads Overrides Function GetStandardValuesExclusive(ByVal context As ITypeDescriptorContext) As Boolean

            Return True
        End Function

        Private Function BordersList() As IList
            ' Six entries with Nothing first. The list serves the five BorderStyles properties,
            ' HeaderProperties.Border and the chart, title, plot area, legend and grid line border
            ' styles.
            Dim list As New Collection
            ' populate the list
            With list
                ' The first entry is Nothing. This gives the drop-down a blank choice that matches
                ' the side borders in BorderStyles, which start out unset.
                .Add(Nothing)
                .Add("None")
                .Add("Dotted")
                .Add("Dashed")
                .Add("Double")
                .Add("Solid")

            End With
            ' return list
            Return list
        End Function

    End Class
#End Region

#Region "CLASS AGGREGATES"
    ''' <summary>
    ''' Offers "Value", "Sum" and "Count" as a pick-only list.
    ''' </summary>
    Public Class Aggregates
        Inherits StringConverter

        ''' <summary>
        ''' Context is never read, so every property using this converter gets the same three
        ''' choices.
        ''' </summary>
        Public Overloads Overrides Function GetStandardValues(ByVal context As ITypeDescriptorContext) As StandardValuesCollection

            Return New StandardValuesCollection(AggregatesList)

        End Function

        Public Overloads Overrides Function GetStandardValuesSupported(ByVal context As ITypeDescriptorContext) As Boolean

            Return True
        End Function

        Public Overloads Overrides Function GetStandardValuesExclusive(ByVal context As ITypeDescriptorContext) As Boolean

            Return True
        End Function

        Private Function AggregatesList() As IList
            Dim list As New Collection

            ' populate the list
            With list
                .Add("Value")
                .Add("Sum")
                .Add("Count")

            End With

            ' return list
            Return list
        End Function

    End Class
#End Region


#Region "CLASS TEXT ALIGNMENT-----------------------------------------------------------------"
    'Creates standard values for Alignment property
    Public Class HorizontalAlign
        Inherits StringConverter

        ''' <summary>
        ''' Offers "Left", "Center", "Right" and "General". The fields using it start as "Left".
        ''' </summary>
        Public Overloads Overrides Function GetStandardValues(ByVal context As ITypeDescriptorContext) As StandardValuesCollection
            Return New StandardValuesCollection(AlignList)
        End Function

        Public Overloads Overrides Function GetStandardValuesSupported(ByVal context As ITypeDescriptorContext) As Boolean
            Return True
        End Function

        Public Overloads Overrides Function GetStandardValuesExclusive(ByVal context As ITypeDescriptorContext) As Boolean
            Return True
        End Function

        ''' <summary>
        ''' Used by Field, DefaultField and both chart axes; "General" is a fourth choice after the
        ''' three positions.
        ''' </summary>
        Private Function AlignList() As IList
            Dim list As New Collection

            ' populate the list
            With list
                .Add("Left")
                .Add("Center")
                .Add("Right")
                .Add("General")
            End With

            ' return list
            Return list
        End Function
    End Class
#End Region

#Region "VerticleAlign CLASS"
    ''' <summary>
    ''' Offers "Top", "Middle" and "Bottom". The fields using it start as "Top".
    ''' </summary>
    Public Class VerticleAlign
        Inherits StringConverter

        ''' <summary>
        ''' Context is never read, so every vertical alignment property gets these three values in
        ''' this order.
        ''' </summary>
        Public Overloads Overrides Function GetStandardValues(ByVal context As ITypeDescriptorContext) As StandardValuesCollection
            Return New StandardValuesCollection(AlignList)
        End Function

        Public Overloads Overrides Function GetStandardValuesSupported(ByVal context As ITypeDescriptorContext) As Boolean
            Return True
        End Function

        Public Overloads Overrides Function GetStandardValuesExclusive(ByVal context As ITypeDescriptorContext) As Boolean
            Return True
        End Function

        ''' <summary>
        ''' "Top" comes first, matching the starting value of each field that uses this list.
        ''' </summary>
        Private Function AlignList() As IList
            Dim list As New Collection
            ' populate the list
            With list
                .Add("Top")
                .Add("Middle")
                .Add("Bottom")
            End With
            ' return list
            Return list
        End Function
    End Class
#End Region

End Module
