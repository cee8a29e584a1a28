' Defines small settings holders for views, expressions, stored streams and e-mail. VoVInfo and
' VoVViewInfo carry component-model attributes so a property grid can group, rename or hide their
' properties, and can convert their values through converter types in GlobalVars. VDMExpression
' compares by value across all five of its properties, AlternateDVG pairs a name with an in-memory
' stream, and EmailProfile holds mail server and Graph credentials with a guarded transport
' choice. Option Compare Text makes every string comparison here ignore case, which affects
' VDMExpression equality.
Option Compare Text
Imports System.ComponentModel

''' <summary>
''' VoVOption starts as BuildDataSet and is converted through the converter named on it, and the two
''' Union flags are grouped under one category in a property grid.
''' </summary>
Public Class VoVInfo
    <TypeConverter(GetType(GlobalVars.VoVTypes))>
    Public Property VoVOption As String = "BuildDataSet"
    <CategoryAttribute("Union"), DisplayNameAttribute("Union All")>
    Public Property UnionAll As Boolean
    <CategoryAttribute("Union"), DisplayNameAttribute("Merge Columns")>
    Public Property MergeColumns As Boolean
End Class

Public Class VoVViewInfo
    ''' <summary>
    ''' Connection, Type and ViewPath start as empty strings rather than Nothing, and Connection and
    ''' Type each use a converter type named in their attributes.
    ''' </summary>
    Private m_Connection As String = ""
    <TypeConverter(GetType(GlobalVars.ConProfiles))>
    Public Property Connection As String
        Get
            Return m_Connection
        End Get
        Set(ByVal value As String)
            m_Connection = value
        End Set
    End Property
    Private m_Type As String = ""
    <TypeConverter(GetType(GlobalVars.SummaryTypes))>
    Public Property Type As String
        Get
            Return m_Type
        End Get
        Set(ByVal value As String)
            m_Type = value
        End Set
    End Property
    Private m_ViewPath As String = ""
    Public Property ViewPath As String
        Get
            Return m_ViewPath
        End Get
        Set(ByVal value As String)
            m_ViewPath = value
        End Set
    End Property
    ''' <summary>
    ''' ViewName has no initializer, so it starts as Nothing, and Browsable(False) keeps it out of a
    ''' property grid while code can still set it.
    ''' </summary>
    Private m_ViewName As String
    <BrowsableAttribute(False)>
    Public Property ViewName As String
        Get
            Return m_ViewName
        End Get
        Set(ByVal value As String)
            m_ViewName = value
        End Set
    End Property
End Class

Public Class VDMExpression
    Private m_DetailExpression As Boolean
    Private m_SummaryExpression As Boolean
    Private m_Name As String
    Private m_Expression As String
    Private m_DataType As String
    Public Property DataType() As String
        Get
            Return m_DataType
        End Get
        Set(ByVal value As String)
            m_DataType = value
        End Set
    End Property
    Public Property Expression() As String
        Get
            Return m_Expression
        End Get
        Set(ByVal value As String)
            m_Expression = value
        End Set
    End Property
    Public Property Name() As String
        Get
            Return m_Name
        End Get
        Set(ByVal value As String)
            m_Name = value
        End Set
    End Property
    Public Property SummaryExpression As Boolean
        Get
            Return m_SummaryExpression
        End Get
        Set(ByVal value As Boolean)
            m_SummaryExpression = value
        End Set
    End Property
    Public Property DetailExpression As Boolean
        Get
            Return m_DetailExpression
        End Get
        Set(ByVal value As Boolean)
            m_DetailExpression = value
        End Set
    End Property
    ''' <summary>
    ''' Casts without a type check: an argument of another type raises InvalidCastException, and
    ''' Nothing leaves e empty so the first member access throws. And does not short-circuit, so all
    ''' five comparisons run. Names compare case-insensitively, so Name "Total" equals "TOTAL".
    ''' </summary>
    Public Overrides Function Equals(obj As Object) As Boolean
        Dim e = CType(obj, VDMExpression)

        Return (Me.DetailExpression = e.DetailExpression And
                Me.SummaryExpression = e.SummaryExpression And
                Me.Name = e.Name And
                Me.Expression = e.Expression And
                Me.DataType = e.DataType)

    End Function
    Public Overrides Function GetHashCode() As Integer

        ' In VB True converts to -1, so the negated Xor is 1 when exactly one of the two flags is
        ' set and 0 when both match; equal objects share both flags, so they always share this
        ' hash.
        Return -(Me.DetailExpression Xor Me.SummaryExpression)

    End Function
End Class
Public Class AlternateDVG
    ''' <summary>
    ''' Each instance owns a fresh, empty stream, and the setter swaps in a new one without closing
    ''' the old.
    ''' </summary>
    Private m_MemStream As New System.IO.MemoryStream
    Private m_Name As String = ""
    Public Property Name As String
        Get
            Return m_Name
        End Get
        Set(value As String)
            m_Name = value
        End Set
    End Property
    Public Property MemStream As System.IO.MemoryStream
        Get
            Return m_MemStream
        End Get
        Set(value As System.IO.MemoryStream)
            m_MemStream = value
        End Set
    End Property
End Class
Public Class EmailProfile
    Private m_MailServer As String
    Public Property MailServer() As String
        Get
            Return m_MailServer
        End Get
        Set(ByVal value As String)
            m_MailServer = value
        End Set
    End Property
    Private m_Password As String
    Public Property Password() As String
        Get
            Return m_Password
        End Get
        Set(ByVal value As String)
            m_Password = value
        End Set
    End Property
    Private m_Port As String
    Public Property Port() As String
        Get
            Return m_Port
        End Get
        Set(ByVal value As String)
            m_Port = value
        End Set
    End Property
    Private m_UserName As String
    Public Property UserName() As String
        Get
            Return m_UserName
        End Get
        Set(ByVal value As String)
            m_UserName = value
        End Set
    End Property
    Private m_Recipient As String
    Public Property Recipient() As String
        Get
            Return m_Recipient
        End Get
        Set(ByVal value As String)
            m_Recipient = value
        End Set
    End Property
    Private m_SSL As Boolean
    Public Property SSL() As Boolean
        Get
            Return m_SSL
        End Get
        Set(ByVal value As Boolean)
            m_SSL = value
        End Set
    End Property
    Private m_From As String
    Public Property From() As String
        Get
            Return m_From
        End Get
        Set(ByVal value As String)
            m_From = value
        End Set
    End Property
    ''' <summary>
    ''' Starts as Smtp so a new profile has a defined transport.
    ''' </summary>
    Private m_Transport As EmailTransport = EmailTransport.Smtp
    Public Property Transport As EmailTransport
        Get
            Return m_Transport
        End Get
        Set(ByVal value As EmailTransport)
            ' IsDefined rejects numbers that are not declared members, such as a value cast from
            ' an out-of-range integer, and the setter then falls back to Smtp rather than storing
            ' it.
            If [Enum].IsDefined(GetType(EmailTransport), value) Then
                m_Transport = value
            Else
                m_Transport = EmailTransport.Smtp
            End If
        End Set
    End Property
    ''' <summary>
    ''' The three Graph fields start as Nothing and are stored without checks, like the SMTP fields
    ''' above.
    ''' </summary>
    Private m_GraphTenantId As String
    Public Property GraphTenantId() As String
        Get
            Return m_GraphTenantId
        End Get
        Set(ByVal value As String)
            m_GraphTenantId = value
        End Set
    End Property
    Private m_GraphClientId As String
    Public Property GraphClientId() As String
        Get
            Return m_GraphClientId
        End Get
        Set(ByVal value As String)
            m_GraphClientId = value
        End Set
    End Property
    Private m_GraphClientSecret As String
    Public Property GraphClientSecret() As String
        Get
            Return m_GraphClientSecret
        End Get
        Set(ByVal value As String)
            m_GraphClientSecret = value
        End Set
    End Property
End Class
