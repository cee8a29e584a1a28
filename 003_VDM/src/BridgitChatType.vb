''' <summary>
''' Chat kinds; General, None, Control and VDM are aliases sharing Bridgit's value.
''' </summary>
Public Enum BridgitChatType
    Bridgit
    ReportBuilder
    FRViewer
    VizViewer
    FRDesigner
    VizDesigner
    Analysis
    General = Bridgit
    None = Bridgit
    Control = Bridgit
    VDM = Bridgit
End Enum
