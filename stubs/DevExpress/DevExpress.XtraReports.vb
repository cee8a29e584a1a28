' Stands in for DevExpress DevExpress.XtraReports (Configuration, Parameters, Security, Diagnostics): settings and report parameters that keep what they are given.
Imports System.ComponentModel

Namespace DevExpress.XtraReports.Configuration
    Public Class Settings
        Public Shared ReadOnly Property [Default] As New Settings()
        ''' <summary>Off by default: CodeDOM layouts load only when a caller turns this on.</summary>
        Public Property AllowCodeDomLayoutDeserialization As Boolean
        Public ReadOnly Property StorageOptions As New StorageOptions()
        Public ReadOnly Property UserDesignerOptions As New UserDesignerOptions()
    End Class

    Public Class StorageOptions
        Public Property ShouldKeepLoadingFormat As Boolean = True
    End Class

    Public Class UserDesignerOptions
        Public Property DefaultCrossTabControl As DevExpress.XtraReports.UI.DefaultCrossTabControl = DevExpress.XtraReports.UI.DefaultCrossTabControl.XRCrossTab
        Public Property ReportLoadingRestrictionLevel As DevExpress.XtraReports.UI.RestrictionLevel = DevExpress.XtraReports.UI.RestrictionLevel.RestrictedLoading
    End Class
End Namespace

Namespace DevExpress.XtraReports.Parameters
    Public Class LookUpSettings
        Public Property DataSource As Object
        Public Property DataMember As String = ""
        Public Property ValueMember As String = ""
        Public Property DisplayMember As String = ""
    End Class

    Public Class StaticListLookUpSettings
        Inherits LookUpSettings
        Public ReadOnly Property LookUpValues As New List(Of LookUpValue)
    End Class

    Public Class DynamicListLookUpSettings
        Inherits LookUpSettings
    End Class

    Public Class LookUpValue
        Public Sub New()
        End Sub
        Public Sub New(value As Object, description As String)
            Me.Value = value : Me.Description = description
        End Sub
        Public Property Value As Object
        Public Property Description As String
    End Class

    Public Class Parameter
        Inherits Component
        Public Property Name As String = ""
        Public Property Description As String = ""
        Public Property Value As Object
        Public Property Type As Type = GetType(String)
        Public Property Visible As Boolean = True
        Public Property MultiValue As Boolean
        Public Property AllowNull As Boolean
        Public Property LookUpSettings As LookUpSettings
        Public Overrides Function ToString() As String
            Return Name
        End Function
    End Class

    Public Class ParameterCollection
        Inherits System.Collections.ObjectModel.Collection(Of Parameter)
        Default Public Overloads ReadOnly Property Item(name As String) As Parameter
            Get
                Return Me.FirstOrDefault(Function(p) String.Equals(p.Name, name, StringComparison.OrdinalIgnoreCase))
            End Get
        End Property
        Public Sub AddRange(items As IEnumerable(Of Parameter))
            For Each p In items
                Add(p)
            Next
        End Sub
    End Class
End Namespace
