' Two unrelated pieces sit here beside an empty partial of the form class. NorvaVelEncryption
' builds a Triple DES key by hashing a passphrase and fixes the IV from a separate hash when it is
' constructed. It then turns Base64 ciphertext back into UTF-16 text, and one instance can decrypt
' many strings because the provider keeps its key and IV in a field. BridgitDisposition is a
' settings holder: every property except the MaxMessages auto-property wraps one private field,
' and attributes group, label, hide or customise the properties when they are edited in a property
' grid.
Imports System.ComponentModel
Imports System.Security.Cryptography

Namespace PELLANIA

Partial Public Class BridgeIt_Form
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

End Class

''' <summary>The NorvaVelEncryption class uses Triple DES encryption to protect app connection strings.</summary>
Public Class NorvaVelEncryption
    ''' <summary>
    ''' Holds the key and IV that the constructor sets once; every DecryptData call builds its
    ''' decryptor from this shared state.
    ''' </summary>
    Private provider As New TripleDESCryptoServiceProvider
    ''' <summary>
    ''' Creates an Initialization Vector (IV) based on the input passphrase.
    ''' </summary>
    ''' <param name="passphrase">The authentication key that created the IV by hashing the value</param>
    ''' <param name="requiredLength">The length of the IV that will be returned.  This should be the length of the provider's BlockSize</param>
    ''' <returns>A byte array that is the IV</returns>
    ''' <remarks></remarks>
    Private Function createIV(passphrase As String, requiredLength As Integer) As Byte()
        ' SHA-1 always yields 20 bytes, whatever the passphrase length, so the resize below may
        ' pad or truncate.
        Dim generator As SHA1CryptoServiceProvider = New SHA1CryptoServiceProvider()
        ' The UTF-16 bytes of the passphrase are hashed, so the same text hashed from another
        ' encoding would give a different key.
        Dim passbytes() As Byte = System.Text.Encoding.Unicode.GetBytes(passphrase)
        ' With the default 192-bit key (24 bytes), the 20-byte hash is padded with 4 zero bytes;
        ' with the 64-bit block (8 bytes) for the IV, only the first 8 hash bytes are kept.
        Dim passBytesHash() As Byte = generator.ComputeHash(passbytes)

        ' Resize hash based on the required length
        ReDim Preserve passBytesHash(requiredLength - 1)

        ' Return IV of required length 
        Return passBytesHash
    End Function

    ''' <summary>A constructor that accepts an authentication key</summary>
    ''' <param name="key">The authentication key used to encrypt/decrypt data</param>
    ''' <remarks></remarks>
    Public Sub New(key As String)
        'Set key and vector
        provider.Key = createIV(key, provider.KeySize \ 8)
        ' KeySize and BlockSize are in bits, so integer division by 8 gives bytes. The IV
        ' passphrase is fixed, so the IV is the same for every instance whatever key is passed.
        provider.IV = createIV("", provider.BlockSize \ 8)
    End Sub

    ''' <summary>Takes an encrypted string and uses TDES to decrypt the data</summary>
    ''' <param name="encryptedtext">The source text</param>
    ''' <returns>String containing the decrypted value</returns>
    ''' <remarks></remarks>
    Public Function DecryptData(encryptedtext As String) As String
        ' Input that is not valid Base64 throws a FormatException here, before any decryption
        ' starts.
        Dim source() As Byte = System.Convert.FromBase64String(encryptedtext)
        Dim memstream As New System.IO.MemoryStream
        ' In Write mode, bytes written to the CryptoStream are decrypted and the plaintext is
        ' pushed into memstream.
        Dim dstream As New CryptoStream(memstream, provider.CreateDecryptor, CryptoStreamMode.Write)
        dstream.Write(source, 0, source.Length)
        ' Decrypts the last block and strips its padding; without this the final bytes never reach
        ' memstream. A wrong key or corrupt ciphertext usually shows up here as a
        ' CryptographicException.
        dstream.FlushFinalBlock()
        ' The plaintext bytes are decoded as UTF-16 (Encoding.Unicode).
        Return System.Text.Encoding.Unicode.GetString(memstream.ToArray)

    End Function

End Class
''' <summary>
''' Defaults for the numbers and the model come from field initialisers; Name, APIKey, _stop,
''' logit_bias and user start as Nothing, while Content starts empty.
''' </summary>
Public Class BridgitDisposition

    Private _Name As String

    Private m_APIKey As String
    Private _model As String = "text-davinci-003"
    Private _temperature As Decimal = 0.2
    ''' <summary>
    ''' Backing field for top_p; at 1 the whole probability mass is considered, per that property's
    ''' description.
    ''' </summary>
    Private _nop As Decimal = 1
    Private _n As Integer = 1

    Private _presence_penalty As Decimal = 0.0
    Private _frequency_penalty As Decimal = 0.0
    ''' <summary>
    ''' Backing field for _stop, held as a single string.
    ''' </summary>
    Private _StopSequence As String
    ''' <summary>
    ''' The default of 2048 matches the limit the Max_Tokens description gives for gpt 3 models;
    ''' nothing here adjusts it when another model is chosen.
    ''' </summary>
    Private _max_tokens As Integer = 2048

    ''' <summary>
    ''' Content is a textblob that is used to seed the bridgit ai prompt.
    ''' </summary>
    Private _Content As String = ""

    ''' <summary>
    ''' Kept as a raw string; the Logit_Bias description expects JSON, but nothing here parses or
    ''' checks it.
    ''' </summary>
    Private _LogitBias As String
    Private _user As String

    <Category("Bridgit AI"),
     DisplayName("Name"),
     Description("The name of the Bridgit Disposition")>
    Public Property Name As String
        Get
            Return _Name
        End Get
        Set(value As String)
            _Name = value
        End Set
    End Property
    ''' <summary>
    ''' The only auto-property here, so it has no separate backing field; it starts at 6.
    ''' </summary>
    <Category("Bridgit AI"),
         DisplayName("Max Messages"),
         Description("The maximum number of messages in each chat.  The oldest message will be removed when sending a message, if the maximum has been reached.")>
    Public Property MaxMessages As Integer = 6
    ''' <summary>
    ''' The Editor attribute makes the grid use DynamicQueryPropertyEditor to edit this text.
    ''' </summary>
    <Category("Bridgit AI"),
         DisplayName("Disposition content"),
         Description("The type of AI bot."),
         Editor(GetType(DynamicQueryPropertyEditor), GetType(System.Drawing.Design.UITypeEditor))>
    Public Property Content As String
        Get
            Return Me._Content
        End Get
        Set(value As String)
            Me._Content = value
        End Set
    End Property


    ''' <summary>
    ''' PasswordPropertyText masks the value in the grid, but the getter still returns the plain
    ''' string.
    ''' </summary>
    <CategoryAttribute("Bridgit AI"),
         DisplayNameAttribute("API Key"),
         PasswordPropertyTextAttribute(True),
         DescriptionAttribute("Your OpenAI secret key, Personal or organization.")> _
    Public Property APIKey As String
        Get
            Return Me.m_APIKey
        End Get
        Set(value As String)
            Me.m_APIKey = value
        End Set
    End Property


    ''' <summary>
    ''' The TypeConverter attribute lets OpenAPIModels govern how this string is converted and
    ''' edited in the grid; the setter itself accepts any value.
    ''' </summary>
    <DisplayName("Model"),
         Category("Bridgit AI"),
         Description("ID of the model to use. See the model endpoint compatibility table for details on which models work with the Chat API."),
         TypeConverter(GetType(OpenAPIModels))>
    Public Property model As String
        Get
            Return Me._model
        End Get
        Set(value As String)
            Me._model = value
        End Set
    End Property

    ''' <summary>
    ''' The setter has no range check, so it stores any Decimal, including values outside the 0-to-2
    ''' range named in the description.
    ''' </summary>
    <Category("Bridgit AI"),
         DisplayName("Temperature"),
         Description("What sampling temperature to use, between 0 and 2. Higher values like 0.8 will make the output more random, while lower values like 0.2 will make it more focused and deterministic.  We generally recommend altering this or top_p but not both.")> _
    Public Property temperature As Decimal
        Get
            Return Me._temperature
        End Get
        Set(value As Decimal)
            Me._temperature = value
        End Set
    End Property

    <Category("Bridgit AI"),
         DisplayName("Top_P"),
         Description("An alternative to sampling with temperature, called nucleus sampling, where the model considers the results of the tokens with top_p probability mass. So 0.1 means only the tokens comprising the top 10% probability mass are considered.  We generally recommend altering this or temperature but not both.")> _
    Public Property top_p As Decimal
        Get
            Return _nop
        End Get
        Set(value As Decimal)
            _nop = value
        End Set
    End Property

    ''' <summary>
    ''' Stored as given, with no check for zero or negative counts.
    ''' </summary>
    <Category("Bridgit AI"),
         DisplayName("N"),
         Description("How many chat completion choices to generate for each input message.")> _
    Public Property n As Integer
        Get
            Return _n
        End Get
        Set(value As Integer)
            _n = value
        End Set
    End Property

    ''' <summary>
    ''' Browsable(False) hides this from the grid, so only code can set it.
    ''' </summary>
    <Category("Bridgit AI"),
         DisplayName("Stop"),
         Description("Up to 4 sequences where the API will stop generating further tokens."),
         Browsable(False)> _
    Public Property _stop As String
        Get
            Return Me._StopSequence
        End Get
        Set(value As String)
            Me._StopSequence = value
        End Set
    End Property


    <CategoryAttribute("Bridgit AI"),
    DisplayName("Max_Tokens"),
    Description("The maximum number of tokens to generate in the chat completion.  The total length of input tokens and generated tokens is limited by the model's context length.  When using gpt 3 models, Max Tokens is 2048.  When using gpt 4 models, Max Tokens is 4096.")>
    Public Property max_tokens As Integer
        Get
            Return Me._max_tokens
        End Get
        Set(value As Integer)
            Me._max_tokens = value
        End Set
    End Property

    ''' <summary>
    ''' Like frequency_penalty below, this accepts any Decimal; the -2.0 to 2.0 range appears only
    ''' in the description.
    ''' </summary>
    <Category("Bridgit AI"),
         DisplayName("Presence_Penalty"),
         Description("Number between -2.0 and 2.0. Positive values penalize new tokens based on whether they appear in the text so far, increasing the model's likelihood to talk about new topics.")> _
    Public Property presence_penalty As Decimal
        Get
            Return Me._presence_penalty
        End Get
        Set(value As Decimal)
            Me._presence_penalty = value
        End Set
    End Property

    <Category("Bridgit AI"),
     DisplayName("Frequency_Penalty"),
     Description("Number between -2.0 and 2.0. Positive values penalize new tokens based on their existing frequency in the text so far, decreasing the model's likelihood to repeat the same line verbatim.")> _
    Public Property frequency_penalty As Decimal
        Get
            Return Me._frequency_penalty
        End Get
        Set(value As Decimal)
            Me._frequency_penalty = value
        End Set
    End Property

    <Category("Bridgit AI"),
     DisplayName("Logit_Bias"),
     Description("Accepts a json object that maps tokens (specified by their token ID in the tokenizer) to an associated bias value from -100 to 100. Mathematically, the bias is added to the logits generated by the model prior to sampling. The exact effect will vary per model, but values between -1 and 1 should decrease or increase likelihood of selection; values like -100 or 100 should result in a ban or exclusive selection of the relevant token."),
        Browsable(False)> _
    Public Property logit_bias As String
        Get
            Return Me._LogitBias
        End Get
        Set(value As String)
            Me._LogitBias = value
        End Set
    End Property

    ''' <summary>
    ''' Hidden from the grid like _stop and logit_bias, so it stays Nothing unless code sets it.
    ''' </summary>
    <Category("Bridgit AI"),
     DisplayName("User"),
     Description("A unique identifier representing your end-user, which can help OpenAI to monitor and detect abuse."),
        Browsable(False)> _
    Public Property user As String
        Get
            Return Me._user
        End Get
        Set(value As String)
            Me._user = value
        End Set
    End Property

End Class

End Namespace
