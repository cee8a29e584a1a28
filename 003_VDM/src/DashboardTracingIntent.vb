''' <summary>
''' Why a Visualize Designer preview result is traced: a plain data read, the user's business work,
''' or technical investigation the result calls for.
''' </summary>
Friend Enum DashboardTracingIntent
    DataReadTool
    BusinessWork
    TechnicalDebugWork
End Enum
