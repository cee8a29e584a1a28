' Models one report column as schema, table and field names plus a column type, custom function
' text and connection, and wires it into the main form's list and combo boxes. A column is built
' either by Import from a dotted name or a "@DBF ... As ..." function, or by Read from the
' "!!"-separated text that Export writes. InsertToList then pushes the column into the field list
' and the filter, sort, group and summary combos. The file also holds a plain license property
' bag, two property-grid editors that open file and folder dialogs, and a descriptor pair that
' hides FileTable properties that don't apply to its current settings. Option Compare Text makes
' every "=" and "<>" string comparison in the file case-insensitive, but not String.Contains or
' IndexOf.
Option Compare Text

Imports System.IO
Imports Microsoft.VisualBasic.FileIO
Imports System.Collections
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Windows.Forms
Imports DevExpress.Utils
Imports DevExpress.XtraEditors.Controls

''' <summary>
''' Fields left unset stay empty strings, and the Value, DBTable and CommandName methods choose
''' their format by which of them are non-empty.
''' </summary>
Public Class ReportField

   Private m_Connection As String = ""
   Private m_Schema As String = ""
   Private m_Table As String = ""
   Private m_Field As String = ""
   Private m_CustomFunction As String = ""
   Private m_Type As String = ""

   Sub New()
   End Sub

   Public Property CustomFunction() As String
      Get
         CustomFunction = m_CustomFunction
      End Get
      Set(ByVal Value As String)
         m_CustomFunction = Value
      End Set
   End Property
   Public Property Type() As String
      Get
         Type = m_Type
      End Get
      Set(ByVal Value As String)
         m_Type = Value
      End Set
   End Property
   ''' <summary>
   ''' Builds the quoted query name from the most specific parts set: schema.table.field when there
   ''' is a schema, table.field when there is only a table, else the field alone, each part quoted
   ''' by IdentifierQueryName.
   ''' </summary>
   Public Function Value() As String
      If m_Schema <> "" Then
         Value = GlobalVars.IdentifierQueryName(m_Schema) & "." & GlobalVars.IdentifierQueryName(m_Table) & "." & GlobalVars.IdentifierQueryName(m_Field)
      ElseIf m_Table <> "" Then
         Value = GlobalVars.IdentifierQueryName(m_Table) & "." & GlobalVars.IdentifierQueryName(m_Field)
      Else
         Value = GlobalVars.IdentifierQueryName(m_Field)
      End If
   End Function
   ''' <summary>
   ''' Always joins table and field, even when the table is empty, and leaves out the schema.
   ''' </summary>
   Public Function CommandName() As String
      CommandName = GlobalVars.IdentifierQueryName(m_Table) & "." & GlobalVars.IdentifierQueryName(m_Field)
   End Function
   ''' <summary>
   ''' Produces a bracketed form. With Table "Orders" and Field "Id" and no schema, the result is
   ''' "Orders].[Id]". The schema and table forms have no opening bracket of their own, while the
   ''' field-only form is fully bracketed.
   ''' </summary>
   Public Function Value(DBF As Boolean) As String
      If m_Schema <> "" Then
         Value = m_Schema & "].[" & m_Table & "].[" & m_Field & "]"
      ElseIf m_Table <> "" Then
         Value = m_Table & "].[" & m_Field & "]"
      Else
         Value = "[" & m_Field & "]"
      End If
   End Function
   ''' <summary>
   ''' Names the field by its connection instead of its table, with dots turned into underscores:
   ''' Connection "srv.db" and Field "Id" give "srv_db].[Id]".
   ''' </summary>
   Public Function Value(DBF As Boolean, MDS As Boolean) As String
      Value = Replace(m_Connection, ".", "_") & "].[" & m_Field & "]"
   End Function
   ''' <summary>
   ''' Writes the parts in the order schema, table, field, type, function, separated by "!!". Line
   ''' breaks in the function become "&lt;br/&gt;" so that the record stays on one line, and Read
   ''' turns them back.
   ''' </summary>
   Public Function Export() As String
      Export = m_Schema & "!!" & m_Table & "!!" & m_Field & "!!" & m_Type & "!!" & m_CustomFunction.Replace(vbCrLf, "<br/>")
   End Function
   ''' <summary>
   ''' Same as Export, with the connection appended as a sixth part; Read takes that part only when
   ''' the split gives eight parts in all.
   ''' </summary>
   Public Function Export(Connection As Boolean) As String
      Export = m_Schema & "!!" & m_Table & "!!" & m_Field & "!!" & m_Type & "!!" & m_CustomFunction.Replace(vbCrLf, "<br/>") & "!!" & m_Connection
   End Function
   Public Sub Import(Value As String)
      If InStr(Value.ToUpper, "@DBF", CompareMethod.Text) Then
         Dim Pos As Integer
         Dim TempF, TempT As String
         TempF = ""
         TempT = ""
         ' String.Contains and IndexOf compare ordinally even under Option Compare Text, so each
         ' spelling of the alias keyword is tried in turn. If none matches, Pos stays 0, the
         ' function text comes out empty and the field is the whole string from the fifth
         ' character on.
         If Value.Contains(" As ") Then
            Pos = Value.IndexOf(" As ")
         ElseIf Value.Contains(" as ") Then
            Pos = Value.IndexOf(" as ")
         ElseIf Value.Contains(" AS ") Then
            Pos = Value.IndexOf(" AS ")
         ElseIf Value.Contains(" aS ") Then
            Pos = Value.IndexOf(" aS ")
         End If
         TempT = Mid(Value, 1, Pos)
         TempF = Mid(Value, Pos + 5, Value.Length)

         m_CustomFunction = TempT.Replace("@DBF ", "")
         m_Field = TempF
         m_Table = "@DBF"
         m_Type = "Database Function"

         Exit Sub
      End If
      ' Only one to three dot-separated parts are assigned. Four or more parts leave schema, table
      ' and field untouched, and parts that are not assigned keep whatever value they held before.
      Dim T() As String
      T = Split(Value, ".", -1, CompareMethod.Text)
      Select Case T.Count
         Case 1
            m_Field = T(0)
         Case 2
            m_Table = T(0)
            m_Field = T(1)
         Case 3
            m_Schema = T(0)
            m_Table = T(1)
            m_Field = T(2)
      End Select

      ' The type comes from the prefix of the whole string: "@VDM.MyFormula" becomes Table "@VDM",
      ' Field "MyFormula", type Formula. Anything without either prefix is a plain data field.
      If Value.ToUpper.Contains("@VDMEX.") Then
         m_Type = "Expression"
      ElseIf Value.ToUpper.Contains("@VDM.") Then
         m_Type = "Formula"
      Else
         m_Type = "Data Field"
      End If

   End Sub
   ''' <summary>
   ''' Reads the part list with the schema at index 2, so the first two "!!" segments are skipped.
   ''' Fewer than seven parts makes the indexing throw. An eighth part, if present, is the
   ''' connection.
   ''' </summary>
   Public Sub Read(Value As String)
      Dim Parts() As String
      Parts = Split(Value, "!!", -1, CompareMethod.Text)
      m_Schema = Parts(2)
      m_Table = Parts(3)
      m_Field = Parts(4)
      m_Type = Parts(5)
      m_CustomFunction = Parts(6).Replace("<br/>", vbCrLf)
      If Parts.Count = 8 Then
         m_Connection = Parts(7)
      End If
   End Sub

   ''' <summary>
   ''' Gives the table key used for VDM lookups and for adding report tables: schema.table, or table
   ''' alone, or the field name when no table is set.
   ''' </summary>
   Public Function DBTable() As String
      If m_Schema <> "" Then
         DBTable = m_Schema & "." & m_Table
      ElseIf m_Table <> "" Then
         DBTable = m_Table
      Else
         DBTable = m_Field
      End If
   End Function

   ''' <summary>
   ''' Returns the first report field whose quoted Value equals Name, ignoring case because of
   ''' Option Compare Text, or Nothing when none matches. It searches Report only and does not look
   ''' at this instance.
   ''' </summary>
   Public Function GetField(Report As ViewInfo, Name As String) As ReportField
      For Each T In Report.ReportFields
         If Name = T.Value Then
            Return T
         End If
      Next
      Return Nothing
   End Function

   ''' <summary>
   ''' Builds the list item for this column and adds its quoted name to the filter, sort, group and
   ''' summary combos with an image that depends on the column type. A type outside the four cases
   ''' gets no item value and no combo entries.
   ''' </summary>
   Public Sub InsertToList(AddToFields As Boolean, Report As ViewInfo)
      Dim MyItem As New ImageListBoxItem
      Select Case m_Type
         Case "Data Field"
            MyItem.Value = Value()
            ' A data field that has no matching VDM field definition gets image 1 instead of its
            ' data type image.
            Dim VDMTab = GlobalVars.ReturnVDMTable(DBTable, Report)
            Dim VDMFld = GlobalVars.ReturnVDMField(VDMTab, m_Field)
            If VDMFld Is Nothing Then
               MyItem.ImageOptions.ImageIndex = 1
            Else
               MyItem.ImageOptions.ImageIndex = VDMFld.DataTypeIndex
            End If

            GlobalVars.AddCmbItem(Report, VDMMain.cmbFilterFields, Value, MyItem.ImageOptions.ImageIndex)
            GlobalVars.AddCmbItem(Report, VDMMain.cmbSortFields, Value, MyItem.ImageOptions.ImageIndex)
            GlobalVars.AddCmbItem(Report, VDMMain.cmbGroup, Value, MyItem.ImageOptions.ImageIndex)
            GlobalVars.AddCmbItem(Report, VDMMain.CmbSummaryField, Value, MyItem.ImageOptions.ImageIndex)

         Case "Expression"
            Dim MyExp As VDMExpression
            ' Embedded expressions are read from the view. Otherwise they are loaded from
            ' "<DefaultFormulasDirectory><database>\<field>.vdmex", with the database taken from
            ' the expressions connection of the running view.
            If Report.EmbedExpressions Then
               MyExp = GlobalVars.ReadExpressionFromView(Report, m_Field)
            Else
               MyExp = GlobalVars.ReadExpression(GlobalVars.VDMSettings.DefaultFormulasDirectory & GlobalVars.AppConnections.ReturnDatabase(GlobalVars.GetExpressionsConnection(GlobalVars.RunInfo.View, m_Field)) & "\" & m_Field & ".vdmex", m_Field)
            End If
            MyItem.Value = Value()
            MyItem.ImageOptions.ImageIndex = SmartFilteringProcessing.ReturnImageFromDatatype(MyExp.DataType)
            ' Only detail expressions are offered for filtering, sorting, grouping and summaries;
            ' other expressions reach only the field list.
            If MyExp.DetailExpression Then
               GlobalVars.AddCmbItem(Report, VDMMain.cmbFilterFields, Value, SmartFilteringProcessing.ReturnImageFromDatatype(MyExp.DataType))
               GlobalVars.AddCmbItem(Report, VDMMain.cmbSortFields, Value, SmartFilteringProcessing.ReturnImageFromDatatype(MyExp.DataType))
               GlobalVars.AddCmbItem(Report, VDMMain.cmbGroup, Value, SmartFilteringProcessing.ReturnImageFromDatatype(MyExp.DataType))
               GlobalVars.AddCmbItem(Report, VDMMain.CmbSummaryField, Value, SmartFilteringProcessing.ReturnImageFromDatatype(MyExp.DataType))
            End If

            ' ViewExpressions gets the expression on every call with no duplicate check, while
            ' EmbededExpressions is checked with Contains first.
            Report.ViewExpressions.Add(MyExp)
            If Report.EmbedExpressions Then
               If Report.EmbededExpressions.Contains(MyExp) = False Then
                  Report.EmbededExpressions.Add(MyExp)
               End If
            End If

         Case "Formula"
            MyItem.Value = Value()
            ' Formulas show image 4 in the field list but are added to the combos with image 0.
            MyItem.ImageOptions.ImageIndex = 4
            GlobalVars.AddCmbItem(Report, VDMMain.cmbFilterFields, Value, 0)
            GlobalVars.AddCmbItem(Report, VDMMain.cmbSortFields, Value, 0)
            GlobalVars.AddCmbItem(Report, VDMMain.cmbGroup, Value, 0)
            GlobalVars.AddCmbItem(Report, VDMMain.CmbSummaryField, Value, 0)
         Case "Database Function"
            MyItem.Value = Value()
            MyItem.ImageOptions.ImageIndex = 4
            GlobalVars.AddCmbItem(Report, VDMMain.cmbFilterFields, Value, MyItem.ImageOptions.ImageIndex)
            GlobalVars.AddCmbItem(Report, VDMMain.cmbSortFields, Value, MyItem.ImageOptions.ImageIndex)
            GlobalVars.AddCmbItem(Report, VDMMain.cmbGroup, Value, MyItem.ImageOptions.ImageIndex)
            GlobalVars.AddCmbItem(Report, VDMMain.CmbSummaryField, Value, MyItem.ImageOptions.ImageIndex)

      End Select


      ' Inserts at the end of the list while the report has at least as many fields as the list
      ' has items, and otherwise one slot before the report's field count. For example, with 3
      ' report fields and 5 list items, the new item goes to index 2.
      If AddToFields Then
         Dim FieldCt As Integer = 0
         If Report.ReportFields.Count >= VDMMain.lstReportFields.Items.Count Then
            FieldCt = VDMMain.lstReportFields.Items.Count
            If FieldCt < 0 Then FieldCt = 0
         Else
            FieldCt = Report.ReportFields.Count - 1
         End If
         VDMMain.lstReportFields.Items.Insert(FieldCt, MyItem)
      End If


      ' Collects the distinct non-empty connections across all report fields. When there is more
      ' than one, the multi-source label is turned on; this code never turns it off.
      Dim AllConnections As New List(Of String)
      For t As Integer = 0 To Report.ReportFields.Count - 1
         If AllConnections.Contains(Report.ReportFields(t).Connection) = False AndAlso Report.ReportFields(t).Connection <> "" Then

            AllConnections.Add(Report.ReportFields(t).Connection)
         End If
      Next
      If AllConnections.Count > 1 Then
         VDMMain.SetMDSLabel(True)
      End If
   End Sub

   ''' <summary>
   ''' Each AddTable overload hands DBTable to the main form; only the drag overloads pass a field
   ''' name and the command-table flag.
   ''' </summary>
   Public Sub AddTable()
      Call VDMMain.AddReportTable(DBTable)

   End Sub

   Public Sub AddTable(Field As String)
      Call VDMMain.AddTableAndFieldToReportDrag(DBTable, Field, False)

   End Sub

   Public Sub AddTable(Field As String, CommandTable As Boolean)
      Call VDMMain.AddTableAndFieldToReportDrag(DBTable, Field, CommandTable)

   End Sub
   Public Property Field As String
      Get
         Return m_Field
      End Get
      Set(value As String)
         m_Field = value
      End Set
   End Property
   Public Property Table As String
      Get
         Return m_Table
      End Get
      Set(value As String)
         m_Table = value
      End Set
   End Property
   Public Property Schema As String
      Get
         Return m_Schema
      End Get
      Set(value As String)
         m_Schema = value
      End Set
   End Property
   Public Property Connection As String
      Get
         Return m_Connection
      End Get
      Set(value As String)
         m_Connection = value
      End Set
   End Property

   ''' <summary>
   ''' Compares field, table, schema, connection and custom function without regard to case; Type is
   ''' not compared, so two columns that differ only in type are equal.
   ''' </summary>
   Public Overrides Function Equals(ByVal obj As Object) As Boolean
      Dim Other As ReportField = obj
      Return Me.Field = Other.Field And
             Me.Table = Other.Table And
             Me.Schema = Other.Schema And
             Me.Connection = Other.Connection And
             Me.CustomFunction = Other.CustomFunction
   End Function

   ''' <summary>
   ''' XORs case-, kana- and width-insensitive culture hashes of the same five parts that Equals
   ''' compares, so values that differ only in case give the same hash. Nothing is hashed as an
   ''' empty string.
   ''' </summary>
   Public Overrides Function GetHashCode() As Integer
      Dim Comparer As Globalization.CompareInfo = Globalization.CultureInfo.CurrentCulture.CompareInfo
      Dim Options As Globalization.CompareOptions = Globalization.CompareOptions.IgnoreCase Or Globalization.CompareOptions.IgnoreKanaType Or Globalization.CompareOptions.IgnoreWidth
      Return Comparer.GetHashCode(If(Me.Field, ""), Options) Xor
             Comparer.GetHashCode(If(Me.Table, ""), Options) Xor
             Comparer.GetHashCode(If(Me.Schema, ""), Options) Xor
             Comparer.GetHashCode(If(Me.Connection, ""), Options) Xor
             Comparer.GetHashCode(If(Me.CustomFunction, ""), Options)
   End Function

End Class
''' <summary>
''' Holds license and registration state as plain get/set properties with no checks between them.
''' Distributor starts at 100, the flags start False, the strings start empty and the dates hold the
''' default Date value until set.
''' </summary>
Public Class License
   Private m_PC As String = ""
   Private m_Domain As String = ""
   Private m_NonValidate As Boolean = False
   Private m_Site As Boolean = False
   Private m_Developer As Boolean = False
   Private m_ViewOnly As Boolean = False
   Private m_Usage As Boolean = False
   Private m_Distributor As Integer = 100
   Private m_InstallerID As String = ""
   Private m_ReleaseNotes As String = ""
   Private m_UpdateURL As String = ""
   Private m_SupportURL As String = ""
   Private m_Express As Boolean = False
   Private m_Agency As Boolean = False
   Private m_RegisteredDate As Date
   Private m_ExpressFullTrial As Boolean = False
   Private m_ExpressRegisterDate As Date
   Private m_LicenseExists As Boolean = False
   Private m_BadLicense As Boolean = False
   Private m_BadLicenseShowReg As Boolean
   Private m_BadLicenseNoRegistry As Boolean
   Private m_ExpDate As Date
   Private m_CheckRegistrationCount As Integer = 0
   Private m_Message As String = ""
   Private m_TemplateVersion As Version
   Private m_AvailableTemplateVersion As Version
   Sub New()

   End Sub
   Public Sub Register(LicType As String,
                       CompanyID As String, RegistrationPassword As String, LicKey As String, Email As String, FirstName As String, LastName As String, Phone As String, Country As String)


   End Sub

   Public Property Message() As String


      Get
         Return m_Message
      End Get
      Set(ByVal Value As String)
         m_Message = Value
      End Set
   End Property

   Public Property CheckRegistrationCount() As Integer
      Get
         Return m_CheckRegistrationCount
      End Get
      Set(ByVal Value As Integer)
         m_CheckRegistrationCount = Value
      End Set
   End Property


   Public Property ExpDate() As Date
      Get
         Return m_ExpDate
      End Get
      Set(ByVal Value As Date)
         m_ExpDate = Value
      End Set
   End Property


   Public Property PC() As String
      Get
         Return m_PC
      End Get
      Set(ByVal Value As String)
         m_PC = Value
      End Set
   End Property
   Public Property Domain() As String
      Get
         Return m_Domain
      End Get
      Set(ByVal Value As String)
         m_Domain = Value
      End Set
   End Property
   Public Property NonValidate() As Boolean
      Get
         Return m_NonValidate
      End Get
      Set(ByVal Value As Boolean)
         m_NonValidate = Value
      End Set
   End Property
   Public Property Site() As Boolean
      Get
         Return m_Site
      End Get
      Set(ByVal Value As Boolean)
         m_Site = Value
      End Set
   End Property
   Public Property Developer() As Boolean
      Get
         Return m_Developer
      End Get
      Set(ByVal Value As Boolean)
         m_Developer = Value
      End Set
   End Property
   Public Property ViewOnly() As Boolean
      Get
         Return m_ViewOnly
      End Get
      Set(ByVal Value As Boolean)
         m_ViewOnly = Value
      End Set
   End Property
   Public Property Usage() As Boolean
      Get
         Return m_Usage
      End Get
      Set(ByVal Value As Boolean)
         m_Usage = Value
      End Set
   End Property
   Public Property Distributor() As Integer
      Get
         Return m_Distributor
      End Get
      Set(ByVal Value As Integer)
         m_Distributor = Value
      End Set

   End Property
   Public Property InstallerID() As String
      Get
         Return m_InstallerID
      End Get
      Set(ByVal Value As String)
         m_InstallerID = Value
      End Set
   End Property
   Public Property ReleaseNotes() As String
      Get
         Return m_ReleaseNotes
      End Get
      Set(ByVal Value As String)
         m_ReleaseNotes = Value
      End Set
   End Property

   Public Property UpdateURL() As String
      Get
         Return m_UpdateURL
      End Get
      Set(ByVal Value As String)
         m_UpdateURL = Value
      End Set
   End Property


   Public Property SupportURL() As String
      Get
         Return m_SupportURL
      End Get
      Set(ByVal Value As String)
         m_SupportURL = Value
      End Set
   End Property

   Public Property Express() As Boolean
      Get
         Return m_Express
      End Get
      Set(ByVal Value As Boolean)
         m_Express = Value
      End Set
   End Property

   Public Property Agency() As Boolean
      Get
         Return m_Agency
      End Get
      Set(ByVal Value As Boolean)
         m_Agency = Value
      End Set
   End Property

   Public Property RegisteredDate() As Date
      Get
         Return m_RegisteredDate
      End Get
      Set(ByVal Value As Date)
         m_RegisteredDate = Value
      End Set
   End Property

   Public Property ExpressFullTrial() As Boolean
      Get
         Return m_ExpressFullTrial
      End Get
      Set(ByVal Value As Boolean)
         m_ExpressFullTrial = Value
      End Set
   End Property

   Public Property ExpressRegisterDate() As Date
      Get
         Return m_ExpressRegisterDate
      End Get
      Set(ByVal Value As Date)
         m_ExpressRegisterDate = Value
      End Set
   End Property

   Public Property LicenseExists() As Boolean
      Get
         Return m_LicenseExists
      End Get
      Set(ByVal Value As Boolean)
         m_LicenseExists = Value
      End Set
   End Property

   Public Property BadLicense() As Boolean
      Get
         Return m_BadLicense
      End Get
      Set(ByVal Value As Boolean)
         m_BadLicense = Value
      End Set
   End Property
   Public Property BadLicenseShowReg() As Boolean
      Get
         Return m_BadLicenseShowReg
      End Get
      Set(ByVal Value As Boolean)
         m_BadLicenseShowReg = Value
      End Set
   End Property
   Public Property BadLicenseNoRegistry() As Boolean
      Get
         Return m_BadLicenseNoRegistry
      End Get
      Set(ByVal Value As Boolean)
         m_BadLicenseNoRegistry = Value
      End Set
   End Property
End Class

''' <summary>
''' Property-grid editor that edits a value through a modal multi-select file dialog.
''' </summary>
Public Class FileNamesEditor
   Inherits System.Drawing.Design.UITypeEditor
   Private ofd As OpenFileDialog
   Public Overrides Function GetEditStyle(ByVal context As System.ComponentModel.ITypeDescriptorContext) As System.Drawing.Design.UITypeEditorEditStyle
      Return System.Drawing.Design.UITypeEditorEditStyle.Modal
   End Function

   ''' <summary>
   ''' Opens the dialog only when both a context and an editor service are available. It returns the
   ''' array of chosen paths on OK, and otherwise hands back whatever the base editor returns for
   ''' the current value.
   ''' </summary>
   Public Overrides Function EditValue(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal provider As System.IServiceProvider, ByVal value As Object) As Object
      If context IsNot Nothing AndAlso provider IsNot Nothing Then
         Dim editorService As System.Windows.Forms.Design.IWindowsFormsEditorService = _
             DirectCast(provider.GetService(GetType(System.Windows.Forms.Design.IWindowsFormsEditorService)), _
             System.Windows.Forms.Design.IWindowsFormsEditorService)
         If editorService IsNot Nothing Then
            ofd = New OpenFileDialog()
            ofd.Multiselect = True
            ofd.FileName = ""
            If (ofd.ShowDialog() = DialogResult.OK) Then
               Return ofd.FileNames
            End If
         End If
      End If
      Return MyBase.EditValue(context, provider, value)
   End Function
End Class

''' <summary>
''' Property-grid editor that edits a value through a modal folder dialog.
''' </summary>
Public Class FolderSelectionEditor
   Inherits System.Drawing.Design.UITypeEditor
   Private ofd As DevExpress.XtraEditors.XtraFolderBrowserDialog
   Public Overrides Function GetEditStyle(ByVal context As System.ComponentModel.ITypeDescriptorContext) As System.Drawing.Design.UITypeEditorEditStyle
      Return System.Drawing.Design.UITypeEditorEditStyle.Modal
   End Function

   ''' <summary>
   ''' Returns the single SelectedPath string on OK even though multi-select is enabled. Without a
   ''' context, an editor service or an OK result, it falls back to the base editor.
   ''' </summary>
   Public Overrides Function EditValue(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal provider As System.IServiceProvider, ByVal value As Object) As Object
      If context IsNot Nothing AndAlso provider IsNot Nothing Then
         Dim editorService As System.Windows.Forms.Design.IWindowsFormsEditorService = _
             DirectCast(provider.GetService(GetType(System.Windows.Forms.Design.IWindowsFormsEditorService)), _
             System.Windows.Forms.Design.IWindowsFormsEditorService)
         If editorService IsNot Nothing Then
            ofd = New DevExpress.XtraEditors.XtraFolderBrowserDialog
            ofd.Multiselect = True
            ofd.SelectedPath = ""
            If (ofd.ShowDialog() = DialogResult.OK) Then
               Return ofd.SelectedPath
            End If
         End If
      End If
      Return MyBase.EditValue(context, provider, value)
   End Function

End Class

''' <summary>
''' Wraps the provider FileTable had when this class was first used, so that the base lookup reaches
''' that provider and each descriptor it returns is wrapped in FileTableTypeDescriptor for
''' filtering.
''' </summary>
Public Class FileTableTypeDescriptionProvider
   Inherits TypeDescriptionProvider
   Private Shared ReadOnly baseProv As TypeDescriptionProvider = _
    TypeDescriptor.GetProvider(GetType(FileTable))
   Public Sub New()
      MyBase.New(baseProv)
   End Sub
   Public Overrides Function GetTypeDescriptor(ByVal objectType As Type, ByVal instance As Object) As ICustomTypeDescriptor
      Return New FileTableTypeDescriptor(MyBase.GetTypeDescriptor(objectType, instance))
   End Function
End Class

''' <summary>
''' Shows a FileTable's properties, filtered by the instance's current settings.
''' </summary>
Friend Class FileTableTypeDescriptor
   Inherits CustomTypeDescriptor
   Public Sub New(ByVal parent As ICustomTypeDescriptor)
      MyBase.New(parent)
   End Sub
   ''' <summary>
   ''' Passes an empty attribute filter so that both overloads go through the same per-property
   ''' check.
   ''' </summary>
   Public Overrides Function GetProperties() As System.ComponentModel.PropertyDescriptorCollection
      Return Me.GetProperties(New Attribute() {})
   End Function

   ''' <summary>
   ''' Keeps only the properties that ShouldShow accepts and returns them as a read-only collection.
   ''' </summary>
   Public Overrides Function GetProperties(ByVal attributes() As System.Attribute) As System.ComponentModel.PropertyDescriptorCollection
      Dim allProps As PropertyDescriptorCollection = MyBase.GetProperties(attributes)
      Dim okProps As New List(Of PropertyDescriptor)()
      For Each p As PropertyDescriptor In allProps
         If ShouldShow(p) Then
            okProps.Add(p)
         End If
      Next
      Return New PropertyDescriptorCollection(okProps.ToArray(), True)
   End Function

   ''' <summary>
   ''' Decides visibility from the owning FileTable, with string tests that ignore case. When the
   ''' owner is not a FileTable, for example with no instance, every property is shown. Location,
   ''' Locations and Directory each match one file-selection mode. The naming and header options are
   ''' hidden for templates, and the AWS command needs both a JSON type and the AWS JSON kind.
   ''' </summary>
   Private Function ShouldShow(ByVal p As PropertyDescriptor) As Boolean
      Dim target As FileTable = TryCast(Me.GetPropertyOwner(p), FileTable)
      If target Is Nothing Then Return True

      Select Case p.Name
         Case "Location"
            Return target.FileSelection = "Single"
         Case "Locations"
            Return target.FileSelection = "Multi"
         Case "Directory"
            Return target.FileSelection = "Directory"
         Case "Name", "IncludeHeaders", "FieldsEnclosedInQuotes", "RefreshOnViewSearch"
            Return target.Template = False
         Case "Delimiter"
            Return target.Delimited
         Case "JSONType"
            Return target.Type = "JSON"
         Case "JSONAWSCommand"
            Return target.Type = "JSON" AndAlso target.JSONType = "AWS"
         Case Else
            Return True
      End Select
   End Function
End Class
