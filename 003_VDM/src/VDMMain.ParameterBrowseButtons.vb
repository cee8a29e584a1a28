' Lets a parameter's browse button fill its paired text field with a file path, several file paths
' or a folder path. The click handler finds the current view's parameter whose name matches the
' button, and shows the dialog named by that parameter's dialog type. It writes the choice into
' the MemoEdit that sits beside the button. Text comparison mode makes every string "=" and Select
' Case test here case-insensitive, including the name matching and the dialog-type cases.
Option Compare Text

Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.XPath
Imports System.Xml.Serialization
Imports System.CodeDom
Imports System.CodeDom.Compiler
Imports Microsoft.VisualBasic.ControlChars
Imports Microsoft.Office.Interop
Imports DevExpress.XtraReports.Parameters
Imports DevExpress.Utils.Menu
Imports DevExpress.XtraEditors
Imports DevExpress.XtraBars.Ribbon
Imports DevExpress.XtraTab
Imports System.IO
Imports DevExpress.XtraGrid.Columns
Imports DevExpress.XtraGrid.Views.Grid
Imports DevExpress.XtraGrid
Imports DevExpress.XtraBars
Imports System.Data.SqlClient
Imports DevExpress.XtraEditors.Repository
Imports DevExpress.Utils
Imports DevExpress.Utils.Frames
Imports DevExpress.XtraNavBar
Imports DevExpress.XtraTreeList.Nodes
Imports DevExpress.XtraCharts
Imports DevExpress.Utils.Extensions
Imports DevExpress.XtraTreeList
Imports DevExpress.XtraVerticalGrid.Rows
Imports DevExpress.XtraRichEdit.Model
Imports DevExpress.XtraSpellChecker
Imports DevExpress.XtraSpreadsheet
Imports System.Security.Cryptography
Imports DevExpress.Export
Imports DevExpress.XtraPrinting
Imports DevExpress.Office.Services
Imports DevExpress.XtraExport
Imports DevExpress.LookAndFeel
Imports DevExpress.XtraDialogs
Imports DevExpress.XtraTreeList.Columns
Imports DevExpress.Charts.ModelBuilder
Imports DevExpress.XtraRichEdit
Imports DevExpress.XtraRichEdit.API.Native
Imports DevExpress.PivotGrid.CellExport
Imports DevExpress.XtraReports.Design
Imports DevExpress.XtraPivotGrid
Imports DevExpress.Spreadsheet
Imports System.Net.Mail
Imports DevExpress.AIIntegration
Imports DevExpress.XtraEditors.DXErrorProvider
Imports System.ComponentModel.DataAnnotations
Imports Microsoft.VisualBasic.Logging
Imports VDM.VDMDataClasses
Imports NAudio.Wave
Imports CoreWCF
Imports CoreWCF.Description
Imports VB6_Ports_Modules
Imports VDMGridLib
Imports VDM.VDMGrid
Imports VDM.VDMImport
Imports DevExpress.AIIntegration.WinForms.Chat
Imports DevExpress.AIIntegration.Blazor.Chat
Imports DevExpress.Blazor
Imports Microsoft.Web.WebView2.Core
Imports DevExpress.Utils.Svg

Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    ''' <summary>
    ''' Shared click handler for the browse buttons. It works only if the button and its MemoEdit
    ''' have the same parent, and the button is named "Btn" followed by the MemoEdit's name.
    ''' </summary>
    Private Sub BtnClick(sender As Object, e As EventArgs)
        Dim VInfo As ViewInfo
        Try
            ' The parameter list comes from whichever view the run info reports as current, so the
            ' click is resolved against that view.
            VInfo = GlobalVars.RunInfo.ReturnView()
            For Each VParam As ViewParameter In VInfo.Parameters
                ' Name pairing, traced: a parameter "?InFile" loses its "?" to give "InFile", and
                ' button "BtnInFile" loses "Btn" to give "InFile", so they match. String.Replace
                ' is case-sensitive, but the "=" test is not.
                If VParam.Name.Replace("?", "") = CType(sender, SimpleButton).Name.Replace("Btn", "") Then
                    ' A dialog type other than these three cases shows no dialog, and the handler
                    ' still exits at the Exit Sub below.
                    Select Case VParam.DialogType
                        Case "Single"
                            Dim OpenFileDialog As New OpenFileDialog()
                            OpenFileDialog.FileName = ""
                            OpenFileDialog.ShowDialog()
                            ' A cancelled dialog leaves FileName empty because it was cleared
                            ' above, so the field keeps its old text.
                            If OpenFileDialog.FileName = "" Then
                                Exit Sub
                            Else
                                ' The target is looked up by key in the button's parent's Controls
                                ' collection, using the same stripped name, for example "InFile".
                                DirectCast(CType(sender, SimpleButton).Parent.Controls(CType(sender, SimpleButton).Name.Replace("Btn", "")), MemoEdit).Text = OpenFileDialog.FileName
                            End If
                        Case "Multi"
                            Dim OpenFileDialog As New OpenFileDialog()
                            OpenFileDialog.FileName = ""
                            OpenFileDialog.Multiselect = True
                            OpenFileDialog.ShowDialog()
                            If OpenFileDialog.FileName = "" Then
                                Exit Sub
                            Else
                                ' Selected paths are joined with "|" and no trailing separator.
                                ' Picking "C:\a.txt" and "C:\b.txt" gives "C:\a.txt|C:\b.txt".
                                Dim FileNames As String = ""
                                For k As Integer = 0 To OpenFileDialog.FileNames.Count - 1
                                    If k = 0 Then
                                        FileNames = OpenFileDialog.FileNames(k)
                                    Else
                                        FileNames = FileNames & "|" & OpenFileDialog.FileNames(k)
                                    End If
                                Next
                                DirectCast(CType(sender, SimpleButton).Parent.Controls(CType(sender, SimpleButton).Name.Replace("Btn", "")), MemoEdit).Text = FileNames
                            End If
                        Case "Directory"
                            Dim OpenDirectoryDialog As New Windows.Forms.FolderBrowserDialog
                            ' Clearing the path first means a cancelled or empty selection shows
                            ' up as "" and exits without touching the field.
                            OpenDirectoryDialog.SelectedPath = ""
                            OpenDirectoryDialog.ShowDialog()
                            If OpenDirectoryDialog.SelectedPath = "" Then
                                Exit Sub
                            Else
                                Debug.Print(OpenDirectoryDialog.SelectedPath)
                                DirectCast(CType(sender, SimpleButton).Parent.Controls(CType(sender, SimpleButton).Name.Replace("Btn", "")), MemoEdit).Text = OpenDirectoryDialog.SelectedPath
                            End If
                    End Select
                    ' Only the first parameter whose name matches is handled. Any exception in the
                    ' lookup, the cast or a dialog is caught with nothing done, so the field is
                    ' left unchanged.
                    Exit Sub
                End If
            Next
        Catch ex As Exception
        End Try
    End Sub

End Class
