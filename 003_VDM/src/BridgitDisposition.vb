' Holds one named set of chat-completion settings: a model, sampling and penalty values, a token
' limit, a system prompt and an API key, each kept in a private field with its starting value. The
' ComponentModel attributes decide how a property grid shows them. Every property sits under one
' category, and nine of the fourteen are hidden with Browsable(False), leaving Name, System
' Prompt, API Key, Model and Max_Tokens editable. The setters store values exactly as given, with
' no range checks, trimming or parsing.
Imports System.ComponentModel

Public Class BridgitDisposition
    Private m_Name As String
    Private m_APIKey As String
    ''' <summary>
    ''' Starting model for a new disposition; the Model property's type converter governs what the
    ''' grid offers or accepts afterwards.
    ''' </summary>
    Private m_model As String = "gpt-3.5-turbo"
    ''' <summary>
    ''' The D suffix makes this a Decimal literal, so 0.2 is stored exactly rather than as a Double
    ''' approximation.
    ''' </summary>
    Private m_temperature As Decimal = 0.2D
    Private m_top_p As Decimal = 1
    ''' <summary>
    ''' Strings without an initializer, such as this stop value, the key, logit bias and user, start
    ''' as Nothing rather than "".
    ''' </summary>
    Private m_n As Int32 = 1
    Private m_stop As String
    ''' <summary>
    ''' Matches the 2048 that the Max_Tokens description gives for gpt 3 models, which suits the
    ''' gpt-3.5-turbo default above.
    ''' </summary>
    Private m_max_tokens As Int32 = 2048
    Private m_presence_penalty As Decimal = 0
    Private m_frequency_penalty As Decimal = 0
    Private m_logit_bias As String
    Private m_user As String
    ''' <summary>
    ''' The system prompt alone among the string fields starts as "", so reading Content on a fresh
    ''' instance never yields Nothing.
    ''' </summary>
    Private m_Content As String = ""
    ''' <summary>
    ''' Six messages by default; the setter below accepts zero or negative counts unchanged.
    ''' </summary>
    Private m_MaxMessages As Integer = 6

    ''' <summary>
    ''' The editing form accepts a disposition only when this name is non-empty and consists of
    ''' letters, digits, underscores and spaces.
    ''' </summary>
    <CategoryAttribute("Bridgit AI"),
    DisplayNameAttribute("Name"),
    Description("The name of the Bridgit Disposition")>
    Public Property Name As String
        Get
            Return m_Name
        End Get
        Set(ByVal value As String)
            m_Name = value
        End Set
    End Property
    ''' <summary>
    ''' Hidden from the grid, so the default of 6 stays in place unless code sets it.
    ''' </summary>
    <CategoryAttribute("Bridgit AI"),
    BrowsableAttribute(False),
    DisplayNameAttribute("Max Messages"),
    Description("The maximum number of messages in each chat.  The oldest message will be removed when sending a message, if the maximum has been reached.")>
    Public Property MaxMessages As Integer
        Get
            Return m_MaxMessages
        End Get
        Set(ByVal value As Integer)
            m_MaxMessages = value
        End Set
    End Property
    ''' <summary>
    ''' Shown to the user as "System Prompt", and edited through DynamicQueryPropertyEditor instead
    ''' of the grid's plain text box.
    ''' </summary>
    <CategoryAttribute("Bridgit AI"),
    DisplayNameAttribute("System Prompt"),
    Description("The type of AI bot."),
    Editor(GetType(DynamicQueryPropertyEditor), GetType(System.Drawing.Design.UITypeEditor))>
    Public Property Content As String
        Get
            Return m_Content
        End Get
        Set(ByVal value As String)
            m_Content = value
        End Set
    End Property

    ''' <summary>
    ''' PasswordPropertyText only masks the value as the grid displays it; the field still keeps the
    ''' text exactly as entered.
    ''' </summary>
    <CategoryAttribute("Bridgit AI"),
    DisplayNameAttribute("API Key"),
    PasswordPropertyText(True),
    Description("Your OpenAI secret key, Personal or organization.")>
    Public Property APIKey As String
        Get
            Return m_APIKey
        End Get
        Set(ByVal value As String)
            m_APIKey = value
        End Set
    End Property

    ''' <summary>
    ''' The grid converts and lists values for this property through GlobalVars.OpenAPIModels, while
    ''' the stored value remains a plain string.
    ''' </summary>
    <CategoryAttribute("Bridgit AI"),
    TypeConverter(GetType(GlobalVars.OpenAPIModels)),
    DisplayNameAttribute("Model"),
    Description("ID of the model to use. See the model endpoint compatibility table for details on which models work with the Chat API.")>
    Public Property model As String
        Get
            Return m_model
        End Get
        Set(ByVal value As String)
            m_model = value
        End Set
    End Property

    ''' <summary>
    ''' The described 0 to 2 range is not enforced here, so any Decimal that code assigns is kept.
    ''' </summary>
    <CategoryAttribute("Bridgit AI"),
    BrowsableAttribute(False),
    DisplayNameAttribute("Temperature"),
    Description("What sampling temperature to use, between 0 and 2. Higher values like 0.8 will make the output more random, while lower values like 0.2 will make it more focused and deterministic.  We generally recommend altering this or top_p but not both.")>
    Public Property temperature As Decimal
        Get
            Return m_temperature
        End Get
        Set(ByVal value As Decimal)
            m_temperature = value
        End Set
    End Property
    <CategoryAttribute("Bridgit AI"),
    BrowsableAttribute(False),
    DisplayNameAttribute("Top_P"),
    Description("An alternative to sampling with temperature, called nucleus sampling, where the model considers the results of the tokens with top_p probability mass. So 0.1 means only the tokens comprising the top 10% probability mass are considered.  We generally recommend altering this or temperature but not both.")>
    Public Property top_p As Decimal
        Get
            Return m_top_p
        End Get
        Set(ByVal value As Decimal)
            m_top_p = value
        End Set
    End Property
    <CategoryAttribute("Bridgit AI"),
    BrowsableAttribute(False),
    DisplayNameAttribute("N"),
    Description("How many chat completion choices to generate for each input message.")>
    Public Property n As Int32
        Get
            Return m_n
        End Get
        Set(ByVal value As Int32)
            m_n = value
        End Set
    End Property
    ''' <summary>
    ''' The leading underscore is needed because Stop is a Visual Basic keyword and cannot serve as
    ''' a bare member name.
    ''' </summary>
    <CategoryAttribute("Bridgit AI"),
    BrowsableAttribute(False),
    DisplayNameAttribute("Stop"),
    Description("Up to 4 sequences where the API will stop generating further tokens.")>
    Public Property _stop As String
        Get
            Return m_stop
        End Get
        Set(ByVal value As String)
            m_stop = value
        End Set
    End Property
    ''' <summary>
    ''' Left browsable, unlike the other numeric tuning values, so this is the only one the user can
    ''' change in the grid.
    ''' </summary>
    <CategoryAttribute("Bridgit AI"),
    DisplayNameAttribute("Max_Tokens"),
    Description("The maximum number of tokens to generate in the chat completion.  The total length of input tokens and generated tokens is limited by the model's context length.  When using gpt 3 models, Max Tokens is 2048.  When using gpt 4 models, Max Tokens is 4096.")>
    Public Property max_tokens As Int32
        Get
            Return m_max_tokens
        End Get
        Set(ByVal value As Int32)
            m_max_tokens = value
        End Set
    End Property
    <CategoryAttribute("Bridgit AI"),
    BrowsableAttribute(False),
    DisplayNameAttribute("Presence_Penalty"),
    Description("Number between -2.0 and 2.0. Positive values penalize new tokens based on whether they appear in the text so far, increasing the model's likelihood to talk about new topics.")>
    Public Property presence_penalty As Decimal
        Get
            Return m_presence_penalty
        End Get
        Set(ByVal value As Decimal)
            m_presence_penalty = value
        End Set
    End Property
    <CategoryAttribute("Bridgit AI"),
    BrowsableAttribute(False),
    DisplayNameAttribute("Frequency_Penalty"),
    Description("Number between -2.0 and 2.0. Positive values penalize new tokens based on their existing frequency in the text so far, decreasing the model's likelihood to repeat the same line verbatim.")>
    Public Property frequency_penalty As Decimal
        Get
            Return m_frequency_penalty
        End Get
        Set(ByVal value As Decimal)
            m_frequency_penalty = value
        End Set
    End Property
    ''' <summary>
    ''' Kept as raw text; the JSON the description refers to is not parsed or validated in this
    ''' class.
    ''' </summary>
    <CategoryAttribute("Bridgit AI"),
    BrowsableAttribute(False),
    DisplayNameAttribute("Logit_Bias"),
    Description("Accepts a json object that maps tokens (specified by their token ID in the tokenizer) to an associated bias value from -100 to 100. Mathematically, the bias is added to the logits generated by the model prior to sampling. The exact effect will vary per model, but values between -1 and 1 should decrease or increase likelihood of selection; values like -100 or 100 should result in a ban or exclusive selection of the relevant token.")>
    Public Property logit_bias As String
        Get
            Return m_logit_bias
        End Get
        Set(ByVal value As String)
            m_logit_bias = value
        End Set
    End Property
    <CategoryAttribute("Bridgit AI"),
    BrowsableAttribute(False),
    DisplayNameAttribute("User"),
    Description("A unique identifier representing your end-user, which can help OpenAI to monitor and detect abuse.")>
    Public Property user As String
        Get
            Return m_user
        End Get
        Set(ByVal value As String)
            m_user = value
        End Set
    End Property
End Class
