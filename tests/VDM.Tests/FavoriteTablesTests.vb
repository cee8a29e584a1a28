' A connection's favourite tables shown in the file tree (PopulateTables.ShowFavorites).
Public Class FavoriteTablesTests
    Implements IDisposable

    Private ReadOnly home As String = Path.Combine(Path.GetTempPath(), "vdm-fav-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly savedSettings = GlobalVars.VDMSettings
    Private ReadOnly savedConnections = GlobalVars.AppConnections

    Public Sub New()
        Directory.CreateDirectory(home)
        GlobalVars.VDMSettings = New Settings() With {.FavoriteTablesDirectoryRaw = home & "/", .MultipleDatabase = False}
        GlobalVars.AppConnections = New ApplicationConnections()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        GlobalVars.VDMSettings = savedSettings
        GlobalVars.AppConnections = savedConnections
        Directory.Delete(home, True)
    End Sub

    ' With schema prefixing, favourites of two schemas show two schema nodes side by side, each with its own table.
    <Fact>
    Public Sub FavoritesOfTwoSchemasShowEachSchemaBesideTheOther()
        Dim main = ViewRunTests.DefaultMain()
        Dim unused = main.Handle
        GlobalVars.AppConnections.AddConnection("Fav", "MySQL", "fav", MariaDb.Server, MariaDb.User, MariaDb.Password, False, "3306", "", False, "", True)
        File.WriteAllLines(Path.Combine(home, "Fav_FAVORITES"), {"sales.orders", "hr.staff"})

        PopulateTables.ShowFavorites("Fav", Nothing)

        Dim roots = main.tvFiles.Nodes.Cast(Of DevExpress.XtraTreeList.Nodes.TreeListNode)().ToList()
        Assert.Equal({"sales", "hr"}, roots.Select(Function(n) CStr(n.GetValue(0))))
        Assert.Equal({"staff"}, roots(1).Nodes.Cast(Of DevExpress.XtraTreeList.Nodes.TreeListNode)().Select(Function(n) CStr(n.GetValue(0))))
    End Sub
End Class
