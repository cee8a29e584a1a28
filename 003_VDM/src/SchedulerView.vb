' Reads and writes a scheduler view and its SchedulerExecution records as "!!"-delimited text
' lines. Open takes the view name and an optional enabled flag from the header, splits the
' remaining lines into blocks ending at "!!EndSchedulerExecution!!", and loads one execution per
' block with the view's name. Save appends the header, lets each execution append itself, then
' appends the closing marker.
Option Compare Text

Imports System.ComponentModel
Imports System.Drawing.Design

Public Class SchedulerView

    ' Properties
    Private m_View As String
    Private m_Enabled As Boolean = True

    <Browsable(False)>
    Public Property LegacyInfoView As ViewInfo

    <Browsable(False)>
    Public Property Enabled As Boolean
        Get
            Return m_Enabled
        End Get
        Set
            m_Enabled = value
        End Set
    End Property

    Public Sub Open(Lines As List(Of String), V As Version)

        Dim OBs As New List(Of List(Of String))
        Dim pLineIndex = 2

        ' View
        Dim par() As String = Split(Lines(1), "!!")
        ' Splitting "!!View!!Main" on "!!" yields "", "View", "Main", so index 2 holds the value.
        Me.m_View = par(2)

        ' The Enabled line is optional; without it, executions start at index 2 and m_Enabled
        ' keeps its default of True.
        If Lines(2).Contains("Enabled") Then

            pLineIndex = 3

            par = Split(Lines(2), "!!")

            m_Enabled = CBool(par(2))

        End If


        For i = pLineIndex To Lines.Count - 1
            Dim OB As New List(Of String)
            ' The final line, which is the view's closing marker, is skipped. Changing i inside
            ' the For loop leaves it on the end marker, so Next moves on to the first line of the
            ' next block.
            If i <> Lines.Count - 1 Then
                Do While Lines(i) <> "!!EndSchedulerExecution!!"
                    OB.Add(Lines(i))
                    i = i + 1
                Loop
                OB.Add(Lines(i))

                OBs.Add(OB)

            End If
        Next

        For i = 0 To OBs.Count - 1

            Dim SQ As New SchedulerExecution

            SQ.Load(OBs(i), V)
            SQ.View = Me.m_View

            m_Executions.Add(SQ)

        Next

    End Sub

    Public Sub New()

    End Sub

    <Browsable(True)>
    <Editor(GetType(CustomFileNameEditor), GetType(System.Drawing.Design.UITypeEditor))>
    Public Property View As String
        Get
            Return m_View
        End Get
        Set(value As String)
            m_View = value
        End Set
    End Property

    Private m_Executions As New List(Of SchedulerExecution)

    <Editor(GetType(ExecutionsListBoxPropertyEditor), GetType(System.Drawing.Design.UITypeEditor))>
    Public Property Executions As List(Of SchedulerExecution)
        Get
            Return m_Executions
        End Get
        Set(value As List(Of SchedulerExecution))
            m_Executions = value
        End Set
    End Property

    Public Sub Save(FileName As String)

        ' The file is opened in append mode and closed before the executions write, since each
        ' execution appends to the same file itself.
        Dim w As New IO.StreamWriter(FileName, True)

        w.Write("!!StartSchedulerView!!" & vbNewLine)
        w.Write("!!View!!" & m_View & vbNewLine)
        w.Write("!!Enabled!!" & CStr(m_Enabled) & vbNewLine)
        w.Close()

        For Each k In m_Executions

            k.Save(FileName)

        Next

        w = New IO.StreamWriter(FileName, True)

        w.Write("!!EndSchedulerView!!" & vbNewLine)

        w.Close()

    End Sub

End Class
