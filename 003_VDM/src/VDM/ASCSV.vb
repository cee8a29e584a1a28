' Holds the CSV export settings: an on/off flag, a public output name and a CSVOptions object
' built on the printing library's CsvExportOptions. ASCSV.Clone copies the holder and then gives
' the copy its own CSVOptions, so later edits to one holder's options do not reach the other.
Imports DevExpress.XtraPrinting
Imports System.ComponentModel

Namespace VDM
Public Class ASCSV
    Private _EnabledProp As Boolean
    Private _Options As CSVOptions

    Public FName As String


    Public Sub New()
        _Options = New VDM.CSVOptions
    End Sub

    ''' <summary>
    ''' First a shallow copy, which shares the Options object, then Options is replaced with a
    ''' separate copy. Options must not be Nothing, or the second step throws.
    ''' </summary>
    Public Function Clone() As ASCSV
        Clone = Me.MemberwiseClone
        Clone.Options = Clone.Options.Clone()
    End Function

    ''' <summary>
    ''' An empty string makes a property grid show a blank value instead of the type name for this
    ''' object.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return ""
    End Function

    <EditorBrowsableAttribute(EditorBrowsableState.Always), TypeConverter(GetType(ExpandableObjectConverter))>
    Public Property Options() As CSVOptions
        Get
            Return Me._Options
        End Get

        Set(ByVal Value As CSVOptions)
            Me._Options = Value
        End Set
    End Property

    Public Property Enabled() As Boolean
        Get
            Return Me._EnabledProp
        End Get

        Set(ByVal Value As Boolean)
            Me._EnabledProp = Value
        End Set
    End Property

End Class

Public Class CSVOptions
    Inherits CsvExportOptions
    Public Sub New()
        MyBase.New()
    End Sub
    ''' <summary>
    ''' Builds a fresh instance and copies six settings plus a clone of Encoding onto it. A Nothing
    ''' Encoding would throw here. Any setting not listed keeps the new instance's default.
    ''' </summary>
    Public Overloads Function Clone() As CSVOptions
        Dim R As CSVOptions = New CSVOptions
        With Me
            R.EncodeExecutableContent = Me.EncodeExecutableContent
            R.QuoteStringsWithSeparators = Me.QuoteStringsWithSeparators
            R.Separator = Me.Separator
            R.SkipEmptyColumns = Me.SkipEmptyColumns
            R.SkipEmptyRows = Me.SkipEmptyRows
            R.TextExportMode = Me.TextExportMode
            R.Encoding = Me.Encoding.Clone
        End With
        Return R
    End Function

    Public Overrides Function ToString() As String
        Return ""
    End Function
End Class
End Namespace
