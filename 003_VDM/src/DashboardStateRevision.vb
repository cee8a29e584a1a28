' Captures a fingerprint of a dashboard's state. FromDashboardXml hashes the UTF-8 bytes of the
' XML into a lowercase hex Revision, records an identity-based id for the dashboard object and the
' item count, and stamps the UTC capture time.
Imports System.Runtime.CompilerServices
Imports System.Security.Cryptography
Imports System.Text

Public NotInheritable Class DashboardStateRevision
    Public Property Revision As String = ""
    Public Property DashboardReferenceId As Integer
    Public Property ItemCount As Integer
    Public Property CapturedAtUtc As DateTime

    Public Shared Function FromDashboardXml(dashboardXml As String, dashboardReference As Object, itemCount As Integer) As DashboardStateRevision
        ' Null XML is treated as empty, so both give the same Revision.
        Dim utf8 = Encoding.UTF8.GetBytes(If(dashboardXml, ""))
        Dim hash = Net48.ToHexString(Net48.HashData(utf8)).ToLowerInvariant()

        Return New DashboardStateRevision() With {
            .Revision = hash,
            .DashboardReferenceId = If(dashboardReference Is Nothing, 0, RuntimeHelpers.GetHashCode(dashboardReference)),
            .ItemCount = itemCount,
            .CapturedAtUtc = DateTime.UtcNow
        }
    End Function
End Class
