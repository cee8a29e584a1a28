' Builds three empty in-memory DataTables with log-style column layouts and stores them in private
' fields. Each Initiate method replaces its table with a brand-new one, so calling it again drops
' every row and column the old table held. Until its method runs, each field is Nothing.
Imports VB = Microsoft.VisualBasic
Imports System
Imports System.Data
Imports System.Data.Common
Imports DevExpress.XtraRichEdit
Imports System.Reflection.MethodBase
Imports System.IO.Ports
Imports VDM
Imports DevExpress.XtraSplashScreen
Namespace VDM
Partial Public Class ApplicationConnections
    ''' <summary>
    ''' Holds the fifteen-column layout built by InitiateSessionLogsTable; servT gets the same
    ''' column names in the same order.
    ''' </summary>
    Private lgT As DataTable
    Private wrT As DataTable
    Private servT As DataTable
    ''' <summary>
    ''' Columns are added on a new table, so names cannot clash and a repeat call never throws a
    ''' duplicate-name error.
    ''' </summary>
    Public Sub InitiateSessionLogsTable()
        lgT = New DataTable()
        Dim odid As DataColumn = lgT.Columns.Add("odid")
        ' The type can still be changed here because the table has no rows yet; every other column
        ' keeps the default String type.
        lgT.Columns("odid").DataType = GetType(DateTime)
        Dim opid As DataColumn = lgT.Columns.Add("opid")
        Dim osid As DataColumn = lgT.Columns.Add("osid")
        Dim ologRegistered As DataColumn = lgT.Columns.Add("ologRegistered")
        Dim ologAddress As DataColumn = lgT.Columns.Add("ologAddress")
        Dim ologAddress2 As DataColumn = lgT.Columns.Add("ologAddress2")
        Dim ologc As DataColumn = lgT.Columns.Add("ologc")
        Dim ologrmt As DataColumn = lgT.Columns.Add("ologrmt")
        Dim ologresult As DataColumn = lgT.Columns.Add("ologresult")
        lgT.Columns.Add("ologreadType")
        Dim ologserialnumber As DataColumn = lgT.Columns.Add("ologserialnumber")
        Dim ologformat As DataColumn = lgT.Columns.Add("ologformat")
        lgT.Columns.Add("ologunits")
        Dim ologTxt As DataColumn = lgT.Columns.Add("ologText")
        Dim ospid As DataColumn = lgT.Columns.Add("ospid")
    End Sub
    ''' <summary>
    ''' Builds a twelve-column layout, the session layout without ologAddress2, ologc and ologrmt,
    ''' so rows shaped for the other two tables cannot be copied here column for column.
    ''' </summary>
    Public Sub InitiateWRTable()
        wrT = New DataTable()
        Dim odid As DataColumn = wrT.Columns.Add("odid")
        wrT.Columns("odid").DataType = GetType(DateTime)
        Dim opid As DataColumn = wrT.Columns.Add("opid")
        Dim osid As DataColumn = wrT.Columns.Add("osid")
        wrT.Columns.Add("ologRegistered")
        Dim ologAddress As DataColumn = wrT.Columns.Add("ologAddress")
        Dim ologresult As DataColumn = wrT.Columns.Add("ologresult")
        Dim ologreadType As DataColumn = wrT.Columns.Add("ologreadType")
        Dim ologserialnumber As DataColumn = wrT.Columns.Add("ologserialnumber")
        Dim ologformat As DataColumn = wrT.Columns.Add("ologformat")
        Dim ologunits As DataColumn = wrT.Columns.Add("ologunits")
        Dim ologTxt As DataColumn = wrT.Columns.Add("ologText")
        Dim ospid As DataColumn = wrT.Columns.Add("ospid")
    End Sub
    ''' <summary>
    ''' Repeats the session-log layout column for column, so a row shaped for lgT has a matching
    ''' column here by name and position.
    ''' </summary>
    Public Sub InitiateServiceTable()
        servT = New DataTable()
        Dim odid As DataColumn = servT.Columns.Add("odid")
        servT.Columns("odid").DataType = GetType(DateTime)
        servT.Columns.Add("opid")
        Dim osid As DataColumn = servT.Columns.Add("osid")
        servT.Columns.Add("ologRegistered")
        Dim ologAddress As DataColumn = servT.Columns.Add("ologAddress")
        Dim ologAddress2 As DataColumn = servT.Columns.Add("ologAddress2")
        servT.Columns.Add("ologc")
        servT.Columns.Add("ologrmt")
        Dim ologresult As DataColumn = servT.Columns.Add("ologresult")
        Dim ologreadType As DataColumn = servT.Columns.Add("ologreadType")
        Dim ologserialnumber As DataColumn = servT.Columns.Add("ologserialnumber")
        Dim ologformat As DataColumn = servT.Columns.Add("ologformat")
        Dim ologunits As DataColumn = servT.Columns.Add("ologunits")
        Dim ologTxt As DataColumn = servT.Columns.Add("ologText")
        Dim ospid As DataColumn = servT.Columns.Add("ospid")
    End Sub
End Class
End Namespace
