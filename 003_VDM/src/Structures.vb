' Option Compare Text makes string comparisons in this file case-insensitive, including the Select
' Case on record kinds. The file holds a command table loaded from a text file, email and export
' settings for a job, and a saved chat message.
Option Compare Text

Imports DevExpress.AIIntegration.Blazor.Chat

Public Class CTable
    Public Property Name As String
    Public Property CommandText As String
    Public Property ReplaceFieldNames As Boolean
    Private m_CValues As New List(Of CommandValue)

    Public Sub New()

    End Sub
    Public Property CValues() As List(Of CommandValue)
        Get
            Return m_CValues
        End Get
        Set(value As List(Of CommandValue))
            m_CValues = value
        End Set
    End Property
    ''' <summary>
    ''' Each line is split on "!!", with field 1 giving the record kind and field 2 its data; field
    ''' 0 is ignored. For example, "x!!CommandField!!Id||Identifier||ID||Int||," adds a CommandValue
    ''' named Id with field end character ",". Lines with fewer than three fields throw, and unknown
    ''' kinds are skipped. Values are appended without clearing, so a second call duplicates them.
    ''' </summary>
    Sub ReadCommandTable(File As String)
        Dim ctlines() = IO.File.ReadAllLines(File)
        For cvx = 0 To ctlines.Count - 1
            Dim clitems() As String = Split(ctlines(cvx), "!!", , CompareMethod.Text)

            Select Case clitems(1)
                Case "CommandField"
                    Dim creditems() As String = Split(clitems(2), "||", , CompareMethod.Text)
                    Dim mycv As New CommandValue
                    mycv.Name = creditems(0)
                    mycv.Description = creditems(1)
                    mycv.FieldName = creditems(2)
                    mycv.DataType = creditems(3)
                    mycv.FieldEndCharacter = creditems(4)
                    m_CValues.Add(mycv)
                Case "CommandString"
                    ' "<br/>" markers become CRLF line breaks, and a later CommandString line
                    ' overwrites an earlier one.
                    Me.CommandText = clitems(2).Replace("<br/>", vbCrLf)
                Case "ReplaceFieldNames"
                    ' CBool accepts True or False text or numbers; other text throws.
                    Me.ReplaceFieldNames = CBool(clitems(2))
            End Select

        Next
    End Sub
End Class
Public Class MasterEmailFile
    Public AsJobName As String
    Public Email As String = ""
    Public EmailTo As String = ""
    Public EmailCC As String = ""
    Public EmailSubject As String = ""
    Public EmailBody As String = ""
    Public DoAnalysis As Boolean
    Public AnalysisBridgitSettings As BridgeitSettings

    ''' <summary>
    ''' Starts as Nothing until a list is assigned.
    ''' </summary>
    Private m_ExportList As System.Collections.Generic.List(Of String)

    Public Property ExportList() As System.Collections.Generic.List(Of String)
        Get
            Return m_ExportList
        End Get
        Set(value As System.Collections.Generic.List(Of String))
            m_ExportList = value
        End Set
    End Property
End Class
''' <summary>
''' Pairs the chat message object with its rendered HTML so both can be saved together.
''' </summary>
Public Class PersistedChatMessage
    Public Property Core As BlazorChatMessage
    Public Property Html As String
    ' Optional extensibility fields
    Public Property Role As String
    Public Property Attachments As List(Of String)
    Public Property ToolCalls As Object
    Public Property TokenCount As Integer?
    Public Property TimestampUtc As DateTime?
End Class
