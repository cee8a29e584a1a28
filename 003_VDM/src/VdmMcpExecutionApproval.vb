' Holds a version number and an access level for an execution approval.
Imports System.Text.Json.Serialization

Friend NotInheritable Class VdmMcpExecutionApproval
#Region " Properties "
   Friend Property Version As Long
   Friend Property AccessLevel As VdmMcpAccessLevel
#End Region
End Class
