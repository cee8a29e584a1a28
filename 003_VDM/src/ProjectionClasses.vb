' Holds the design model of a view: tables placed on a canvas with their fields, links between
' table fields, and values offered for parameters. For command tables, VDMTable.ReturnCommandText
' loads the command text and its field list, either from a .vdmct file or from the current view,
' and can alias fields in the select part. VDMTableLink provides equality that depends on
' direction plus an identity key that ignores it. Because of Option Compare Text, every = between
' strings in this file ignores case.
Option Compare Text
Imports System.ComponentModel
Imports System.Xml.Serialization
Imports DevExpress.Utils
Public Class VDMTableLink
    Private m_Type As String
    Private m_SourceTable As String
    Private m_DestinationTable As String
    Private m_DestinationField As String
    Private m_SourceField As String
    Private m_LegacyStatement As String
    Private m_Path As System.Drawing.Drawing2D.GraphicsPath
    Private m_Operand As String = "AND"
    Public Property Operand As String
        Get
            Return m_Operand
        End Get
        Set(value As String)
            m_Operand = value
        End Set
    End Property
    <Browsable(False)>
    Public Property Path As System.Drawing.Drawing2D.GraphicsPath
        Get
            Return m_Path
        End Get
        Set(value As System.Drawing.Drawing2D.GraphicsPath)
            m_Path = value
        End Set
    End Property
    Public Property LegacyStatement As String
        Get
            Return m_LegacyStatement
        End Get
        Set(value As String)
            m_LegacyStatement = value
        End Set
    End Property
    Public Property SourceField As String
        Get
            Return m_SourceField
        End Get
        Set(value As String)
            m_SourceField = value
        End Set
    End Property
    Public Property DestinationField As String
        Get
            Return m_DestinationField
        End Get
        Set(value As String)
            m_DestinationField = value
        End Set
    End Property
    Public Property DestinationTable As String
        Get
            Return m_DestinationTable
        End Get
        Set(value As String)
            m_DestinationTable = value
        End Set
    End Property
    Public Property SourceTable As String
        Get
            Return m_SourceTable
        End Get
        Set(value As String)
            m_SourceTable = value
        End Set
    End Property
    Public Property Type As String
        Get
            Return m_Type
        End Get
        Set(value As String)
            m_Type = value
        End Set
    End Property

    ''' <summary>
    ''' Unlike Equals, this ignores direction, Type and Operand, so a link from Orders.CustID to
    ''' Customers.ID shares its identity with one from Customers.ID to Orders.CustID.
    ''' </summary>
    Public Function SharesHistoricalIdentity(Link As VDMTableLink) As Boolean
        If Link Is Nothing Then Return False

        Return String.Equals(HistoricalIdentityKey(), Link.HistoricalIdentityKey(), StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Sorts the two endpoints using an ordinal, case-insensitive comparison, so the key is the
    ''' same whichever side is the source. Example: source Orders.CustID and destination
    ''' Customers.ID give LeftSide Orders.CustID and RightSide Customers.ID; Customers sorts first,
    ''' so the key is Customers.ID-&gt;Orders.CustID.
    ''' </summary>
    Public Function HistoricalIdentityKey() As String
        Dim LeftSide As String = NormalizeHistoricalLinkPart(SourceTable) & "." & NormalizeHistoricalLinkPart(SourceField)
        Dim RightSide As String = NormalizeHistoricalLinkPart(DestinationTable) & "." & NormalizeHistoricalLinkPart(DestinationField)

        If String.Compare(LeftSide, RightSide, StringComparison.OrdinalIgnoreCase) <= 0 Then
            Return LeftSide & "->" & RightSide
        End If

        Return RightSide & "->" & LeftSide
    End Function

    ''' <summary>
    ''' Nothing becomes an empty string and surrounding spaces are trimmed, so " Orders " and
    ''' "Orders" give the same key part.
    ''' </summary>
    Private Shared Function NormalizeHistoricalLinkPart(Value As String) As String
        If Value Is Nothing Then Return ""

        Return Value.Trim()
    End Function

    ''' <summary>
    ''' Depends on direction and includes Type, but not Operand, LegacyStatement or Path. The =
    ''' comparisons ignore case, and VB treats Nothing as equal to an empty string.
    ''' </summary>
    Public Overrides Function Equals(obj As Object) As Boolean
        Dim Other As VDMTableLink = TryCast(obj, VDMTableLink)
        If Other Is Nothing Then Return False

        Return SourceTable = Other.SourceTable And
            SourceField = Other.SourceField And
            DestinationTable = Other.DestinationTable And
            DestinationField = Other.DestinationField And
            Type = Other.Type
    End Function

    ''' <summary>
    ''' Matches Equals: it hashes the same five members while ignoring case, and String.Join writes
    ''' Nothing as an empty string, so links that Equals treats as equal also hash alike.
    ''' </summary>
    Public Overrides Function GetHashCode() As Integer
        Return StringComparer.CurrentCultureIgnoreCase.GetHashCode(String.Join("|", SourceTable, SourceField, DestinationTable, DestinationField, Type))
    End Function
End Class
Public Class VDMField
    Private m_FieldName As String
    Private m_DataTypeIndex As Integer
    Private m_IsIndex As Boolean
    Private m_IsKey As Boolean
    Public Property IsKey As Boolean
        Get
            Return m_IsKey
        End Get
        Set(value As Boolean)
            m_IsKey = value
        End Set
    End Property
    Public Property IsIndex As Boolean
        Get
            Return m_IsIndex
        End Get
        Set(value As Boolean)
            m_IsIndex = value
        End Set
    End Property
    ''' <summary>
    ''' Stored as an Integer but exposed as a String, so reading converts the number to text and
    ''' setting a non-numeric string throws InvalidCastException.
    ''' </summary>
    Public Property DataTypeIndex As String
        Get
            Return m_DataTypeIndex
        End Get
        Set(value As String)
            m_DataTypeIndex = value
        End Set
    End Property
    Public Property FieldName As String
        Get
            Return m_FieldName
        End Get
        Set(value As String)
            m_FieldName = value
        End Set
    End Property
End Class
Public Class VDMTable
    Private m_TableName As String
    Private m_TableAlias As String
    Private m_TablePrefix As String
    ''' <summary>
    ''' Links starts as an empty list, but Fields stays Nothing until it is assigned.
    ''' </summary>
    Private m_Links As New List(Of VDMTableLink)
    Private m_Fields As List(Of VDMField)
    Private m_Left As Integer
    Private m_Top As Integer
    Private m_Height As Integer
    Private m_Width As Integer
    Private m_VoVName As String
    Private m_Connection As String
    Private m_CommandTable As Boolean
    Private m_CommandText As String = ""
    Private m_ReplaceFieldNames As Boolean
    <Browsable(False)>
    Public Property ReplaceFieldNames As Boolean
        Get
            Return m_ReplaceFieldNames
        End Get
        Set(value As Boolean)
            m_ReplaceFieldNames = value
        End Set
    End Property
    ''' <summary>
    ''' Loads the command definition for this table, overwrites CommandText as a side effect, and
    ''' returns the text, adding field aliases when ReplaceFieldNames is True.
    ''' </summary>
    Function ReturnCommandText(Con As ConnectionSchema) As String
        Dim vci As ViewInfo = RunInfo.ReturnView
        Dim CVs As New List(Of CommandValue)

        If vci.EmbededCommandTables = False Then
            ' The file is named after the alias with double quotes removed, in a folder per
            ' connection under the command-tables directory; a missing file throws.
            Dim TableLines() As String = System.IO.File.ReadAllLines(VDMSettings.CommandTablesDirectory & "Command Tables\" & Con.ConnectionName & "\" & Me.m_TableAlias.Replace("""", "") & ".vdmct")
            For l = 0 To TableLines.Count - 1
                ' The second !!-separated part is the tag and the third is its payload, so a line
                ' with fewer parts throws. A CommandField payload holds five ||-separated values.
                ' In a CommandString, each <br/> becomes a line break.
                Dim ln() As String = Split(TableLines(l), "!!")
                Select Case ln(1)
                    Case "CommandField"
                        Dim params() As String = Split(ln(2), "||")
                        Dim v As New CommandValue
                        v.Name = params(0)
                        v.Description = params(1)
                        v.FieldName = params(2)
                        v.DataType = params(3)
                        v.FieldEndCharacter = params(4)
                        CVs.Add(v)
                    Case "CommandString"
                        m_CommandText = ln(2).Replace("<br/>", vbCrLf)
                End Select
            Next
        Else
            For Each t In vci.CommandTables
                ' The first embedded table whose name equals the alias wins, and its CValues list
                ' is used by reference. With no match, CVs stays empty and CommandText keeps its
                ' earlier value.
                If t.Name = Me.m_TableAlias Then
                    CVs = t.CValues
                    m_CommandText = t.CommandText
                    Exit For
                End If
            Next
        End If

        Dim repl As String
        repl = Me.m_CommandText
        If m_ReplaceFieldNames = True Then

            ' Only the text before the first "FROM " (matched ignoring case) is rewritten; if
            ' there is none, Pos is -1 and Substring throws.
            Dim Pos As Integer = m_CommandText.ToUpper.IndexOf("FROM ")
            Dim NewString As String = m_CommandText.Substring(0, Pos)

            For Each c In CVs
                ' Inserts an alias before each field's end character. Example: FieldName
                ' "t.CUST_NO," with end character "," and Name Customer turns "SELECT t.CUST_NO,
                ' t.NAME" into "SELECT t.CUST_NO As Customer, t.NAME". String.Replace matches case
                ' exactly and replaces every occurrence.
                NewString = NewString.Replace(c.FieldName, c.FieldName.Substring(0, c.FieldName.Length - c.FieldEndCharacter.Length) & " As " & c.Name & c.FieldEndCharacter)
            Next
            repl = NewString & m_CommandText.Substring(Pos)
        End If

        Return repl

    End Function

    <Browsable(False)>
    Public Property CommandText As String
        Get
            Return m_CommandText
        End Get
        Set(value As String)
            m_CommandText = value
        End Set
    End Property

    <DisplayName("Command Table"), [ReadOnly](True)>
    Public Property CommandTable As Boolean
        Get
            Return m_CommandTable
        End Get
        Set(value As Boolean)
            m_CommandTable = value
        End Set
    End Property


    <DisplayName("Connection"), [ReadOnly](True)>
    Public Property Connection As String
        Get
            Return m_Connection
        End Get
        Set(value As String)
            m_Connection = value
        End Set
    End Property

    <DisplayName("Alias")>
    Public Property TableAlias As String
        Get
            Return m_TableAlias
        End Get
        Set(value As String)
            m_TableAlias = value
        End Set
    End Property

    <DisplayName("Table Name"), [ReadOnly](True)>
    Public Property TableName As String
        Get
            Return m_TableName
        End Get
        Set(value As String)
            m_TableName = value
        End Set
    End Property

    <DisplayName("Prefix"), [ReadOnly](True)>
    Public Property TablePrefix As String
        Get
            Return m_TablePrefix
        End Get
        Set(value As String)
            m_TablePrefix = value
        End Set
    End Property

    <[ReadOnly](True)>
    Public Property Width As Integer
        Get
            Return m_Width
        End Get
        Set(value As Integer)
            m_Width = value
        End Set
    End Property

    <[ReadOnly](True)>
    Public Property Height As Integer
        Get
            Return m_Height
        End Get
        Set(value As Integer)
            m_Height = value
        End Set
    End Property

    <[ReadOnly](True)>
    Public Property Top As Integer
        Get
            Return m_Top
        End Get
        Set(value As Integer)
            m_Top = value
        End Set
    End Property

    <[ReadOnly](True)>
    Public Property Left As Integer
        Get
            Return m_Left
        End Get
        Set(value As Integer)
            m_Left = value
        End Set
    End Property

    <Browsable(False)>
    Public Property Fields As List(Of VDMField)
        Get
            Return m_Fields
        End Get
        Set(value As List(Of VDMField))
            m_Fields = value
        End Set
    End Property

    <Browsable(False)>
    Public Property Links As List(Of VDMTableLink)
        Get
            Return m_Links
        End Get
        Set(value As List(Of VDMTableLink))
            m_Links = value
        End Set
    End Property
    <Browsable(False)>
    Public Property VoVName As String
        Get
            Return m_VoVName
        End Get
        Set(value As String)
            m_VoVName = value
        End Set
    End Property
End Class

Public Class ParameterValue
    ''' <summary>
    ''' MemberwiseClone gives a new ParameterValue holding the same two strings; because strings are
    ''' immutable, later edits to either object do not affect the other.
    ''' </summary>
    Function Clone() As ParameterValue
        Return MemberwiseClone()
    End Function
    Private m_Value As String
    Private m_Description As String

    <Description("The value sent to the query.")>
    Public Property Value As String
        Get
            Return m_Value
        End Get
        Set(value As String)
            m_Value = value
        End Set
    End Property

    <Description("The description for the selected value.")>
    Public Property Description As String
        Get
            Return m_Description
        End Get
        Set(value As String)
            m_Description = value
        End Set
    End Property

End Class
