''' <summary>
''' Pairs query text with a connection profile name and a flag that says whether a profile is
''' present.
''' </summary>
Friend Structure QueryConnectionMarkerInfo

    Public Query As String
    Public HasConnectionProfile As Boolean
    Public ConnectionProfile As String

End Structure
