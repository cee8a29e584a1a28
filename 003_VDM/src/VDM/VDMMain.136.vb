' Adds a table to the selected view's design and, on request, copies its fields into the view's
' report field list. It also holds a small record for wizard pages and a property descriptor that
' stops a property from taking a view parameter's name. The Async routine first awaits a
' connection-in-use check, then registers the table with the view, the linking panel and any local
' file connection. Its shared flags are set on entry and cleared in a Finally block. Option
' Compare Text makes the "=" comparisons below, such as those against "Local", case-insensitive.
Option Compare Text

Imports System.Windows.Forms
Imports System.ComponentModel
Imports DevExpress.XtraEditors
Imports DevExpress.XtraBars
Imports DevExpress.XtraWizard
Imports DevExpress.Utils

Namespace VDM
Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    ''' <summary>
    ''' Pairs a wizard page with a running count of controls placed on it, which starts at zero.
    ''' </summary>
    Public Class WizardPageInfo
        Public Property Page As WizardPage
        Public Property ControlsAdded As Integer = 0
    End Class


#Region "Custom Property Description"
    ''' <summary>
    ''' Passes every member straight to the wrapped descriptor except SetValue, which adds a name
    ''' check before writing.
    ''' </summary>
    Private Class PropertyDescriptorWrapper
        Inherits PropertyDescriptor

        Private ReadOnly _base As PropertyDescriptor

        Public Sub New(ByVal baseDescriptor As PropertyDescriptor)
            MyBase.New(baseDescriptor)
            _base = baseDescriptor
        End Sub

        Public Overrides Function CanResetValue(ByVal component As Object) As Boolean
            Return _base.CanResetValue(component)
        End Function

        Public Overrides ReadOnly Property ComponentType As Type
            Get
                Return _base.ComponentType
            End Get
        End Property

        Public Overrides Function GetValue(ByVal component As Object) As Object
            Return _base.GetValue(component)
        End Function

        Public Overrides ReadOnly Property IsReadOnly As Boolean
            Get
                Return _base.IsReadOnly
            End Get
        End Property

        Public Overrides ReadOnly Property PropertyType As Type
            Get
                Return _base.PropertyType
            End Get
        End Property

        Public Overrides Sub ResetValue(ByVal component As Object)
            _base.ResetValue(component)
        End Sub

        Public Overrides Sub SetValue(ByVal component As Object, ByVal value As Object)
            Dim parames As New List(Of Object)
            Dim view As ViewInfo = MySelectedDesign.ReturnView()
            For i = 0 To view.Parameters.Count - 1
                parames.Add(view.Parameters(i).Name.Replace("@", ""))
            Next
            If parames.Contains(value.ToString.Replace("@", "")) Then
                Dim reg = XtraMessageBox.Show(String.Format("Invalid TableName.{0} is system Function", value.ToString))
                _base.ResetValue(component)
            Else
                _base.SetValue(component, value)
            End If

        End Sub

        Public Overrides Function ShouldSerializeValue(ByVal component As Object) As Boolean
            Return _base.ShouldSerializeValue(component)
        End Function

    End Class

#End Region


    ''' <summary>
    ''' Because this is Async Sub, callers cannot await it. They rely on InThread and ThreadInThread
    ''' being True while it runs.
    ''' </summary>
    Private Async Sub MoveTableToList(TableFullName As String)
        MySelectedView.InThread = True
        ThreadInThread = True
        Try
        ' The progress bar is shown only when it is hidden and no add-table operation is already
        ' running.
        If ProgressBar1.Visibility = BarItemVisibility.Never And Not ThreadAddTableToView Then
            HideProgressBarInThread(MySelectedDesign.View, True, False)
        End If
        Dim result As Boolean = Await CheckConnectionInUseAsync(MySelectedView.ReturnConnection(MySelectedView.SelectedConnection), 5, "", False)
        Dim check As ConnectionSchema = MySelectedView.ReturnConnection(MySelectedView.SelectedConnection)
        ' A True result means the connection is in use. In that case nothing is added, and only
        ' the information diagnostic in the Else branch is posted.
        If Not result Then
            Dim ProgramTable As New VDMTable
            ProgramTable.TableName = TableFullName
            Dim MyTable As VDMTable = ProgramTable
            If MyViewOptions.MultipleDatabase Then
                MyTable.Connection = MySelectedView.SelectedConnection
            End If
            AddTableToView(MyTable)
            ' With no registered connection and a "Local" table, a Local connection is created
            ' first. Either Local path then attaches the table's file information.
            If MyTable.Connection = "Local" And check Is Nothing Then
                Dim con As New ConnectionSchema
                con.ConnectionName = "Local"
                MySelectedView.AddConnection(con)
                check = con
                Dim MyFile As FileTable = GetFileTable(MyTable.TableName)
                check.DataFileInfo = MyFile
            ElseIf check IsNot Nothing AndAlso check.ConnectionName = "Local" Then
                Dim VFile As FileTable = GetFileTable(MyTable.TableName)
                check.DataFileInfo = VFile
            End If
            ' This skips tables already present, so repeated calls do not duplicate report tables,
            ' source aliases or designer shapes.
            If Not checkRowExist(MyTable) Then
                InsertRow(MyTable)
                MySelectedDesign.View.ReportTables.Add(MyTable)
                MySelectedDesign.View.SourceTables.Add(MyTable.TableAlias)
                MyTable.Connection = MySelectedView.SelectedConnection
                ViewCtrl.AddTableToView(MySelectedDesign.View, MyTable.TableName, MyTable.TableAlias, MyTable.TablePrefix, MySelectedView.SelectedConnection)
                CreateTable(MySelectedDesign.View, MyTable.TableAlias, True)
                PanelLinking.Invalidate()
            End If

            If MySelectedView.AddTableToList Then
                Dim View As ViewInfo = MySelectedDesign.ReturnView()
                Dim ListTable As VDMTable = GetTable(View, MySelectedView.AddTableToListName)
                Try
                    For i = 0 To ListTable.Fields.Count - 1
                        Dim Field As New ReportField
                        Field.Field = ListTable.Fields(i).FieldName
                        ' The schema prefix and dot are removed from the table name, so prefix
                        ' "dbo" with "dbo.Orders" yields "Orders".
                        Field.Table = ListTable.TableName.Replace(ListTable.TablePrefix + ".", "")
                        Field.Schema = ListTable.TablePrefix
                        Field.Type = "Field"
                        Field.Connection = MySelectedView.SelectedConnection
                        View.ReportFields.Add(Field)
                        Field.InsertToList(True, View)
                    Next
                Catch ex As Exception
                    ' Fields copied before the failure remain in ReportFields. The error is logged
                    ' as a warning and all tables are shown again.
                    AddNewDiag(DiagWorkListInstance, MySelectedDesign.View.ViewName, Title_UnknownError + ex.Message, False, "", Title_Warning, 29739, check)
                    ShowAllTable()
                End Try
            End If
        Else
            AddNewDiag(DiagWorkListInstance, MySelectedDesign.View.ViewName, Title_ViewInUse + check.ConnectionName + Title_OnDataCon, False, "", Title_Information, 19639, check)
        End If
        Finally
        ' Clearing these in Finally resets the flags and the one-shot AddTableToList request even
        ' when an exception escapes.
        ThreadInThread = False
        MySelectedView.InThread = False
        MySelectedView.AddTableToList = False
        End Try

    End Sub

End Class
End Namespace
