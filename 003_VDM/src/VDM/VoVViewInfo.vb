' Holds settings for one view shown in a property grid; Connection and Type use converters, and
' ViewName stays hidden.
Imports System.ComponentModel

Namespace VDM
Public Class VoVViewInfo

    <TypeConverter(GetType(ConProfiles))>
    Public Property Connection As String = ""
    <TypeConverter(GetType(SummaryTypes))>
    Public Property Type As String = ""
    Public Property ViewPath As String = ""

    <Browsable(False)>
    Public Property ViewName As String

End Class
End Namespace
