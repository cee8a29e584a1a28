' Holds, inside the main ribbon form, a private value type that pairs a query and table name with
' an optional connection profile.
Imports System.CodeDom.Compiler
Imports System.Data.SqlClient
Imports DevExpress.Map.Native
Imports DevExpress.Office.PInvoke
Imports DevExpress.Utils.CommandLine

Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    Private Structure MultiQuerySegmentInfo
        Dim Query As String
        Dim TableName As String
        ''' <summary>
        ''' As a structure field this starts False, and ConnectionProfile starts as Nothing, until
        ''' they are assigned.
        ''' </summary>
        Dim HasConnectionProfile As Boolean
        Dim ConnectionProfile As String
    End Structure

End Class
