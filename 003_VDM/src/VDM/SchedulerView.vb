' Reads and writes one scheduler view block of a tab-separated text file: a view name, an enabled
' flag and a list of execution blocks. Open splits the block's lines into per-execution chunks and
' hands each to a SchedulerExecution, stamping it with this view's name. Save appends the header,
' then lets each execution append its own lines, then appends the closing END.
Option Compare Text
Imports System.Drawing.Design
Imports System.IO

Namespace VDM


Public Class SchedulerView

    Private _View As String
    Private _Enabled As Boolean = True

    Private _LegacyInfoView As ViewInfo
    Private _Executions As New List(Of SchedulerExecution)
    <System.ComponentModel.Browsable(False)>
    Public Property LegacyInfoView As ViewInfo
        Get
            Return _LegacyInfoView
        End Get
        Set(value As ViewInfo)
            _LegacyInfoView = value
        End Set
    End Property

    <System.ComponentModel.Browsable(False)>
    Public Property Enabled As Boolean
        Get
            Return _Enabled
        End Get
        Set(value As Boolean)
            _Enabled = value
        End Set
    End Property
    ''' <summary>
    ''' Lines(0) is skipped and the name is the third tab field of Lines(1). The optional AVANTEVDM
    ''' line moves the start of execution chunks from index 2 to 3.
    ''' </summary>
    Public Sub Open(Lines As List(Of String), V As Version)
        Dim ExecutionsCC As New List(Of List(Of String))
        Dim ContInter As Integer = 2
        Dim P1 As String() = Split(Lines(1), vbTab)
        _View = P1(2)
        If Lines(2).Contains("AVANTEVDM") Then
            ContInter = 3
            P1 = Split(Lines(2), vbTab)
            _Enabled = CBool(P1(2))
        End If
        For i As Integer = ContInter To Lines.Count - 1
            Dim Lista As New List(Of String)
            If i <> Lines.Count - 1 Then
                ' Under Option Compare Text this match ignores case.
                While Lines(i) <> "END"
                    Lista.Add(Lines(i))
                    i += 1
                End While
                Lista.Add(Lines(i))
                ExecutionsCC.Add(Lista)
            End If
        Next
        For i As Integer = 0 To ExecutionsCC.Count - 1
            Dim Ex As New SchedulerExecution
            Ex.Load(ExecutionsCC(i), V)
            Ex.View = _View
            _Executions.Add(Ex)

        Next
    End Sub
    <System.ComponentModel.Browsable(True)>
    <System.ComponentModel.Editor(GetType(CustomFileNameEditor), GetType(UITypeEditor))>
    Public Property View As String
        Get
            Return _View
        End Get
        Set(value As String)
            _View = value
        End Set
    End Property
    <System.ComponentModel.Editor(GetType(ExecutionsListBoxPropertyEditor), GetType(UITypeEditor))>
    Public Property Executions As List(Of SchedulerExecution)
        Get
            Return _Executions
        End Get
        Set(value As List(Of SchedulerExecution))
            _Executions = value
        End Set
    End Property
    Public Sub Save(FileName As String)
        ' Writers append, and each is closed before the executions write so they can append to the
        ' same file.
        Dim sw As StreamWriter = New StreamWriter(FileName, True)
        sw.Write("BEGIN SCHEDULER VIEW" + vbCrLf)
        sw.Write("VIEW" + vbTab + _View + vbCrLf)
        ' The flag is written as its text form, which CBool in Open reads back.
        sw.Write("AVANTEVDM" + vbTab & _Enabled & vbCrLf)
        sw.Close()
        For Each Ex As SchedulerExecution In _Executions
            Ex.Save(FileName)
        Next
        sw = New StreamWriter(FileName, True)
        sw.Write("END" + vbCrLf)
        sw.Close()
    End Sub

End Class
End Namespace
