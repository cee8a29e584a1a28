' Six read-only text properties, each fetching its value by a fixed key from the module's
' ResourceManager with resourceCulture, so the text returned is whichever entry that manager
' resolves for the culture held there.
Option Strict On
Option Explicit On

Namespace My.Resources

    ' The strings of Resources.resx that the code reads beside the images of Resources.Designer.vb.
    Partial Friend Module Resources

        ''' <summary>
        ''' Each key string must match its resource entry by hand; GetString returns Nothing rather
        ''' than throwing when the key is absent, so a misspelled key shows up only as missing text.
        ''' </summary>
        Friend ReadOnly Property FinishedDesignerPrepareProgress() As String
            Get
                Return ResourceManager.GetString("FinishedDesignerPrepareProgress", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FinishedDesignerRetainProgress() As String
            Get
                Return ResourceManager.GetString("FinishedDesignerRetainProgress", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FinishedDesignerApplyCompleteStatus() As String
            Get
                Return ResourceManager.GetString("FinishedDesignerApplyCompleteStatus", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FinishedDesignerApplyCompleteMessage() As String
            Get
                Return ResourceManager.GetString("FinishedDesignerApplyCompleteMessage", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FinishedDesignerApplyFailedStatus() As String
            Get
                Return ResourceManager.GetString("FinishedDesignerApplyFailedStatus", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FinishedDesignerApplyFailedMessage() As String
            Get
                Return ResourceManager.GetString("FinishedDesignerApplyFailedMessage", resourceCulture)
            End Get
        End Property
    End Module
End Namespace
