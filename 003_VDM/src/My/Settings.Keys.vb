' Typed accessors over the settings store that MySettings inherits: every property reads and
' writes one entry through the string indexer Me(key), casting the stored object to the declared
' type with CType. All but the last are user-scoped, so each user keeps their own value and a
' setter changes only the in-memory copy until the settings are saved. When no stored value
' exists, the text in DefaultSettingValueAttribute is converted to the property type, so "0.2"
' becomes a Decimal. The key passed to the indexer must equal the property name, or the indexer
' throws SettingsPropertyNotFoundException.
Option Strict On
Option Explicit On

Namespace My

    ' The settings of Settings.settings that the code reads. CustomFieldName, CustomFailedJobs and
    ' AppointmentRunningExecutions are hidden strings that the code decrypts: empty by default.
    Partial Friend NotInheritable Class MySettings

        ''' <summary>
        ''' String settings with an empty default return an empty string, not Nothing, until a value
        ''' is stored.
        ''' </summary>
        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property AppointmentRunningExecutions() As String
            Get
                Return CType(Me("AppointmentRunningExecutions"), String)
            End Get
            Set
                ' Assigning here marks the setting as changed and raises PropertyChanged; it
                ' reaches disk only when Save is called.
                Me("AppointmentRunningExecutions") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property Bridgit_APIKey() As String
            Get
                Return CType(Me("Bridgit_APIKey"), String)
            End Get
            Set
                Me("Bridgit_APIKey") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property Bridgit_Content() As String
            Get
                Return CType(Me("Bridgit_Content"), String)
            End Get
            Set
                Me("Bridgit_Content") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("0")>
        Public Property Bridgit_frequency_penalty() As Decimal
            Get
                ' The indexer already returns an object of the declared property type, so CType
                ' only unboxes the Decimal and no parsing happens here.
                Return CType(Me("Bridgit_frequency_penalty"), Decimal)
            End Get
            Set
                Me("Bridgit_frequency_penalty") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property Bridgit_logit_bias() As String
            Get
                Return CType(Me("Bridgit_logit_bias"), String)
            End Get
            Set
                Me("Bridgit_logit_bias") = value
            End Set
        End Property

        ''' <summary>
        ''' When the user has no stored value, the text "2048" is converted to the Integer 2048 on
        ''' first read.
        ''' </summary>
        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("2048")>
        Public Property Bridgit_max_tokens() As Integer
            Get
                Return CType(Me("Bridgit_max_tokens"), Integer)
            End Get
            Set
                Me("Bridgit_max_tokens") = value
            End Set
        End Property

        ''' <summary>
        ''' Defaults to 6; nothing in this class bounds it, so zero or negative values can be stored
        ''' and are returned as they are.
        ''' </summary>
        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("6")>
        Public Property Bridgit_MaxMessages() As Integer
            Get
                Return CType(Me("Bridgit_MaxMessages"), Integer)
            End Get
            Set
                Me("Bridgit_MaxMessages") = value
            End Set
        End Property

        ''' <summary>
        ''' Unlike the other Bridgit strings this one has a non-empty default, so a fresh user reads
        ''' the attribute's model name instead of an empty string.
        ''' </summary>
        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("gpt-3.5-turbo")>
        Public Property Bridgit_model() As String
            Get
                Return CType(Me("Bridgit_model"), String)
            End Get
            Set
                Me("Bridgit_model") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("0")>
        Public Property Bridgit_presence_penalty() As Decimal
            Get
                Return CType(Me("Bridgit_presence_penalty"), Decimal)
            End Get
            Set
                Me("Bridgit_presence_penalty") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property Bridgit_stop() As String
            Get
                Return CType(Me("Bridgit_stop"), String)
            End Get
            Set
                Me("Bridgit_stop") = value
            End Set
        End Property

        ''' <summary>
        ''' Default 0.2 and, for top_p below, 1; both are Decimal, and no range is enforced when
        ''' they are set.
        ''' </summary>
        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("0.2")>
        Public Property Bridgit_temperature() As Decimal
            Get
                Return CType(Me("Bridgit_temperature"), Decimal)
            End Get
            Set
                Me("Bridgit_temperature") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("1")>
        Public Property Bridgit_top_p() As Decimal
            Get
                Return CType(Me("Bridgit_top_p"), Decimal)
            End Get
            Set
                Me("Bridgit_top_p") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property Bridgit_user() As String
            Get
                Return CType(Me("Bridgit_user"), String)
            End Get
            Set
                Me("Bridgit_user") = value
            End Set
        End Property

        ''' <summary>
        ''' The four directory settings (this one, DefaultFormulasDirectory, InsightsDirectory and
        ''' LogsDirectory) all default to an empty string, so a caller sees empty until a folder is
        ''' stored; no path check is made on assignment.
        ''' </summary>
        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property BridgitChatHistoryDirectory() As String
            Get
                Return CType(Me("BridgitChatHistoryDirectory"), String)
            End Get
            Set
                Me("BridgitChatHistoryDirectory") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property CustomFailedJobs() As String
            Get
                ' The getter returns the stored text as it is; no decrypting happens in this
                ' accessor.
                Return CType(Me("CustomFailedJobs"), String)
            End Get
            Set
                Me("CustomFailedJobs") = value
            End Set
        End Property

        ''' <summary>
        ''' Same shape as CustomFailedJobs: read and written as a plain string with an empty
        ''' default.
        ''' </summary>
        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property CustomFieldName() As String
            Get
                Return CType(Me("CustomFieldName"), String)
            End Get
            Set
                Me("CustomFieldName") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property DefaultFormulasDirectory() As String
            Get
                Return CType(Me("DefaultFormulasDirectory"), String)
            End Get
            Set
                Me("DefaultFormulasDirectory") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property InsightsDirectory() As String
            Get
                Return CType(Me("InsightsDirectory"), String)
            End Get
            Set
                Me("InsightsDirectory") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property LogsDirectory() As String
            Get
                Return CType(Me("LogsDirectory"), String)
            End Get
            Set
                Me("LogsDirectory") = value
            End Set
        End Property

        ''' <summary>
        ''' The only application-scoped setting: such values are read-only at run time, which is why
        ''' there is no setter, and the WebServiceUrl marker flags the value as a web service
        ''' address.
        ''' </summary>
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),
         Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.WebServiceUrl),
         Global.System.Configuration.DefaultSettingValueAttribute("http://localhost/")>
        Public ReadOnly Property PELLANIA_RevQService_RevQ_x0020_Web_x0020_Service() As String
            Get
                ' Its default comes from the attribute and can be replaced only through the
                ' application configuration file, not through user settings.
                Return CType(Me("PELLANIA_RevQService_RevQ_x0020_Web_x0020_Service"), String)
            End Get
        End Property
    End Class
End Namespace
