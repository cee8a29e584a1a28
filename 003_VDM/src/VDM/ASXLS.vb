' Holds the XLS export settings: an on/off flag, a public output name and an XLSOptions object
' built on the library's XlsExportOptions. XLSOptions declares its own EncryptionOptions of type
' CustomXLSEncryptionOptions, which keeps the password in its own field. DecryptPasswords rewrites
' that password in place with VDM.Crypto.Decrypt, using the machine name as the key argument.
' Clone copies the holder and then rebuilds its options setting by setting.
Option Compare Text
Imports DevExpress.XtraPrinting
Imports System.ComponentModel
Imports DevExpress.XtraPrinting.Native

Namespace VDM
Public Class ASXLS
    Private _EnabledProp As Boolean
    Private _Options As XLSOptions

    Public FName As String

    Public Sub New()
        _Options = New VDM.XLSOptions
    End Sub

    ''' <summary>
    ''' An empty or Nothing result (Nothing = "" is True in Visual Basic) leaves the stored password
    ''' unchanged. Otherwise the decrypted text replaces it. Calling it twice runs Decrypt on the
    ''' value the first call stored.
    ''' </summary>
    Public Sub DecryptPasswords()
        Dim MyDecodedUser As String = VDM.Crypto.Decrypt(Me._Options.EncryptionOptions.Password, System.Environment.MachineName)

        Me._Options.EncryptionOptions.Password = If(MyDecodedUser = "", Me._Options.EncryptionOptions.Password, MyDecodedUser)


    End Sub

    ''' <summary>
    ''' Replacing Options after the shallow copy keeps a later DecryptPasswords on one holder from
    ''' changing the other's password.
    ''' </summary>
    Public Function Clone() As ASXLS

        Clone = Me.MemberwiseClone
        Clone.Options = Clone.Options.Clone()
    End Function

    Public Overrides Function ToString() As String
        Return ""
    End Function

    Public Property Enabled() As Boolean
        Get
            Return Me._EnabledProp
        End Get

        Set(ByVal Value As Boolean)
            Me._EnabledProp = Value
        End Set
    End Property

    <EditorBrowsableAttribute(EditorBrowsableState.Always), TypeConverter(GetType(ExpandableObjectConverter))>
    Public Property Options() As XLSOptions
        Get
            Return Me._Options
        End Get

        Set(ByVal Value As XLSOptions)
            Me._Options = Value
        End Set
    End Property

End Class
Public Class XLSOptions
    Inherits XlsExportOptions
    ''' <summary>
    ''' Created in the constructor, so EncryptionOptions is not Nothing for a newly built instance.
    ''' </summary>
    Private _EncryptionOptions As CustomXLSEncryptionOptions

    Public Sub New()
        MyBase.New()
        _EncryptionOptions = New CustomXLSEncryptionOptions
    End Sub

    ''' <summary>
    ''' Starts from a new XLSOptions and copies the listed settings. Document fields are read from a
    ''' clone of the source's DocumentOptions, and the password and type come from this class's own
    ''' EncryptionOptions, not from the base one. Settings that are not listed keep R's defaults.
    ''' </summary>
    Public Overloads Function Clone() As XLSOptions
        Dim R As New XLSOptions
        With Me
            With .DocumentOptions.Clone
                R.DocumentOptions.Author = .Author
                R.DocumentOptions.Application = .Application
                R.DocumentOptions.Category = .Category
                R.DocumentOptions.Comments = .Comments
                R.DocumentOptions.Company = .Company
                R.DocumentOptions.Subject = .Subject
                R.DocumentOptions.Tags = .Tags
                R.DocumentOptions.Title = .Title
            End With
            With .EncryptionOptions
                R.EncryptionOptions.Password = EncryptionOptions.Password
                R.EncryptionOptions.Type = EncryptionOptions.Type
            End With
            R.ExportHyperlinks = .ExportHyperlinks
            R.ExportMode = .ExportMode
            R.FitToPrintedPageHeight = .FitToPrintedPageHeight
            R.FitToPrintedPageWidth = .FitToPrintedPageWidth
            R.IgnoreErrors = .IgnoreErrors
            R.PageRange = PageRange
            R.RasterizationResolution = .RasterizationResolution
            R.RasterizeImages = .RasterizeImages
            R.RawDataMode = .RawDataMode
            R.RightToLeftDocument = .RightToLeftDocument
            R.SheetName = .SheetName
            R.ShowGridLines = .ShowGridLines
            R.Suppress256ColumnsWarning = .Suppress256ColumnsWarning
            R.Suppress65536RowsWarning = .Suppress65536RowsWarning
            R.TextExportMode = .TextExportMode
            R.WorkbookColorPaletteCompliance = .WorkbookColorPaletteCompliance
        End With

        Return R
    End Function


    ''' <summary>
    ''' Overloads with the same signature hides the base property of this name. Code that reaches
    ''' the object through XlsExportOptions sees the base encryption options instead.
    ''' Browsable(False) keeps it out of a property grid.
    ''' </summary>
    <DisplayName("EncryptionOptions"), Browsable(False)> Public Overloads Property EncryptionOptions() As CustomXLSEncryptionOptions
        Get
            Return Me._EncryptionOptions
        End Get

        Set(ByVal Value As CustomXLSEncryptionOptions)
            Me._EncryptionOptions = Value
        End Set
    End Property
    Public Overrides Function ToString() As String
        Return ""
    End Function

End Class
''' <summary>
''' Password is hidden by a same-signature property backed by its own field, so a value set here is
''' not stored in the base class's Password. It starts as an empty string.
''' </summary>
Public Class CustomXLSEncryptionOptions
    Inherits XlEncryptionOptions
    Private _PasswordProp As String = ""

    Sub New()
        MyBase.New()

    End Sub

    ' Summary:
    '     Specifies the password to open the file.
    <PasswordPropertyText(True), Description("Specifies the password to open the file.")>
    Public Overloads Property Password() As String
        Get
            Return Me._PasswordProp
        End Get

        Set(ByVal Value As String)
            Me._PasswordProp = Value
        End Set
    End Property


End Class
End Namespace
