' Adds helpers to two partial report-definition classes that fetch sort expressions from data each
' object already holds. Each helper returns Nothing when that data is absent, so callers must test
' for Nothing rather than expect an empty list.
Option Explicit On
Option Strict On

#Disable Warning IDE0079 ' Remove unnecessary suppression
#Disable Warning IDE1006 ' Naming Styles
#Disable Warning IDE0044 ' Add readonly modifier
Imports System.CodeDom.Compiler
Imports System.ComponentModel
Imports System.Xml.Serialization

Namespace RDL2010
''' <remarks/>
<GeneratedCodeAttribute("xsd", "4.0.30319.33440"),
 SerializableAttribute(),
 DebuggerStepThroughAttribute(),
 DesignerCategoryAttribute("code"),
 XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition")>
Partial Public Class ListType15
    ''' <summary>
    ''' Child items of the list. They are the only input GetSortExpressions passes on to
    ''' SortExpressionType.
    ''' </summary>
    Private itemsField() As ListType
    Private itemsElementNameField() As ItemsChoiceType27
    Public PageContainer As PageType

    ''' <summary>
    ''' Hands itemsField to SortExpressionType.GetSortExpressions and returns whatever list that
    ''' call builds. Passing Nothing for t15 throws a NullReferenceException when the field is read.
    ''' </summary>
    Friend Shared Function GetSortExpressions(t15 As ListType15) As List(Of SortExpressionType)
        If t15.itemsField IsNot Nothing Then
            Return SortExpressionType.GetSortExpressions(t15.itemsField)
        End If
        ' Reached when the list holds no items, so Nothing here means no sort expressions.
        Return Nothing
    End Function

    Friend Shared Sub SetSortExpressions(t15 As ListType15, sl As List(Of SortExpressionType))
        If t15.itemsField IsNot Nothing Then
        End If
    End Sub
End Class

''' <remarks/>
<GeneratedCodeAttribute("xsd", "4.0.30319.33440"),
 SerializableAttribute(),
 DebuggerStepThroughAttribute(),
 DesignerCategoryAttribute("code"),
 XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition")>
Partial Public Class ActionInfoType
    Private actionField() As ActionType

    ''' <summary>
    ''' Returns the stored _SortExpressions list itself, not a copy, so changes made through the
    ''' result show up on the object.
    ''' </summary>
    Friend Shared Function GetSortExpressions(t15 As ActionInfoType) As List(Of SortExpressionType)
        If t15._SortExpressions IsNot Nothing Then
            Return t15._SortExpressions
        End If
        Return Nothing
    End Function

End Class
End Namespace
#Enable Warning IDE1006 ' Naming Styles
#Enable Warning IDE0044 ' Add readonly modifier
#Enable Warning IDE0079 ' Remove unnecessary suppression
