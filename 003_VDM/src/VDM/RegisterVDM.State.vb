Namespace VDM
Partial Class RegisterVDM

    ''' <summary>The caller's IP as the licence service echoed it, fetched once and sent with each service call of this form.</summary>
    Private BypassIP As String = ""

    ''' <summary>False until the form has been closed once; a close after that ends the application.</summary>
    Private BypassCloseErr As Boolean = False

End Class
End Namespace
