' Stands in for DevExpress DataAccess (with ObjectBinding and Sql): data source components that keep what they are given.
Imports System.ComponentModel

Namespace DevExpress.DataAccess

    Public Enum DocumentLoadingBehavior
        Prompt
        LoadSafely
        LoadAsIs
    End Enum

End Namespace

Namespace DevExpress.DataAccess.ObjectBinding

    ' Hands back the object or table it was given as its data.
    Public Class ObjectDataSource
        Inherits Component
        Implements IListSource

        Public Property Name As String = ""
        Public Property DataSource As Object
        Public Property DataMember As String = ""

        Public Sub New()
        End Sub

        Public Sub New(dataSource As Object)
            Me.DataSource = dataSource
        End Sub

        ''' <summary>
        ''' Fill does nothing in this stub, and GetList reads DataSource afresh on each call, unlike
        ''' DevExpress, where Fill retrieves the data from the configured object.
        ''' </summary>
        Public Sub Fill()
        End Sub

        Public ReadOnly Property ContainsListCollection As Boolean Implements IListSource.ContainsListCollection
            Get
                Return False
            End Get
        End Property

        Public Function GetList() As IList Implements IListSource.GetList
            If TypeOf DataSource Is IListSource Then Return DirectCast(DataSource, IListSource).GetList()
            If TypeOf DataSource Is IList Then Return DirectCast(DataSource, IList)
            If TypeOf DataSource Is IEnumerable Then Return New ArrayList(DirectCast(DataSource, IEnumerable).Cast(Of Object)().ToArray())
            Return If(DataSource Is Nothing, New ArrayList(), New ArrayList({DataSource}))
        End Function
    End Class

End Namespace

Namespace DevExpress.DataAccess.Sql

    Public MustInherit Class SqlQuery
        Public Property Name As String = ""
    End Class

    ' A query selecting columns of one table.
    Public Class SelectQuery
        Inherits SqlQuery
        Public Property TableName As String = ""
        Public ReadOnly Property Columns As New List(Of String)()
    End Class

    Public Class SelectQueryFluentBuilder
        Private ReadOnly _query As New SelectQuery()

        Public Shared Function AddTable(tableName As String) As SelectQueryFluentBuilder
            Dim b As New SelectQueryFluentBuilder()
            b._query.TableName = tableName
            Return b
        End Function

        Public Function SelectColumn(columnName As String) As SelectQueryFluentBuilder
            _query.Columns.Add(columnName)
            Return Me
        End Function

        Public Function Build(queryName As String) As SelectQuery
            _query.Name = queryName
            Return _query
        End Function
    End Class

    Public Class SqlDataSource
        Inherits Component
        Public Property Name As String = ""
        Public Property ConnectionName As String = ""
        Public ReadOnly Property Queries As New List(Of SqlQuery)()

        Public Sub New()
        End Sub

        Public Sub New(connectionName As String)
            Me.ConnectionName = connectionName
        End Sub
    End Class

End Namespace
