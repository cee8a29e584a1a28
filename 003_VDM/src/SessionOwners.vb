Namespace Bridgit

    ''' <summary>Who holds Bridgit's session on a view.</summary>
    Friend Module SessionOwners

        ''' <summary>The person at this machine took the view over; Bridgit's own work on it stops.</summary>
        Friend Const LocalOwner As String = "local"

    End Module

End Namespace
