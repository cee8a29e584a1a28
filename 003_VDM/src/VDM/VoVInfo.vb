' Holds options edited in a property grid: VoVOption, edited through the VoVTypes converter, and
' two flags grouped under Union.
Imports System.ComponentModel

Namespace VDM
Public Class VoVInfo
    <TypeConverter(GetType(VoVTypes))>
    Public Property VoVOption As String = "Database"
    <CategoryAttribute("Union"), DisplayName("Union All")>
    Public Property UnionAll As Boolean
    <CategoryAttribute("Union"), DisplayName("Merge Columns")>
    Public Property MergeColumns As Boolean
End Class
End Namespace
