' Gives a string property a fixed drop-down of Low, Medium and High; marking the values exclusive
' stops free typing, and these are the same three names Normalize recognizes.
Imports System.ComponentModel

Public NotInheritable Class BridgitReasoningEfforts
    Inherits StringConverter
    Public Overrides Function GetStandardValuesSupported(context As ITypeDescriptorContext) As Boolean
        Return True
    End Function
    Public Overrides Function GetStandardValuesExclusive(context As ITypeDescriptorContext) As Boolean
        Return True
    End Function
    Public Overrides Function GetStandardValues(context As ITypeDescriptorContext) As TypeConverter.StandardValuesCollection
        Return New StandardValuesCollection({"Low", "Medium", "High"})
    End Function
End Class
