' Plain property classes describe grouped tabular data: column groups that may nest child columns,
' row groups, and cell values kept as strings, with no behavior of their own.
Imports DevExpress.XtraBars
Imports DevExpress.XtraEditors
Imports DevExpress.XtraEditors.Container
Imports DevExpress.XtraScheduler
Imports System.IO

Namespace PELLANIA


Public Class SeeDataItem
    Public Property ColGroups() As List(Of ColGroup)
    ''' <summary>
    ''' Holds row labels as plain strings, not RowGroup objects.
    ''' </summary>
    Public Property RowGroups() As List(Of String)
    Public Property CellData() As List(Of String)
End Class

Public Class ColGroup
    Public Property Index() As Integer

    Public Property _ID As String
    Public Property MKey As String
    Public Property Caption As String
    Public Property DisplayName As String
    ''' <summary>
    ''' Child columns of the same type, forming a tree; left Nothing until a caller assigns a list.
    ''' </summary>
    Public Property ColValues As List(Of ColGroup)
    Public Property Group As String
    Public Property Name As String
End Class

Public Class RowGroup
    Public Property Index() As Integer

    Public Property _ID As String
    Public Property MKey As String
    Public Property Caption As String
    Public Property DisplayName As String
    Public Property RowValues As List(Of RowGroup)
    Public Property Group As String
    Public Property Name As String
End Class
End Namespace
