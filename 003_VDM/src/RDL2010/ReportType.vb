Option Explicit On
Option Strict On

#Disable Warning IDE0079 ' Remove unnecessary suppression
#Disable Warning IDE1006 ' Naming Styles
#Disable Warning IDE0044 ' Add readonly modifier
#Disable Warning IDE0290 ' Use primary constructor
Imports System.CodeDom.Compiler
Imports System.Xml.Serialization

Namespace RDL2010
Partial Public Class ReportType

End Class

End Namespace
#Enable Warning IDE0290 ' Use primary constructor
#Enable Warning IDE1006 ' Naming Styles
#Enable Warning IDE0044 ' Add readonly modifier
#Enable Warning IDE0079 ' Remove unnecessary suppression
