' Wraps the library's PDF export settings in PDFOptions and pairs them with an on/off flag and a
' file name in ASPDF. PDFOptions.Clone copies the flat settings, then the nested document,
' password, permission and signature settings, field by field. ASPDF.Clone therefore yields a copy
' whose options can be changed on their own. ASPDF.DecryptPasswords replaces the stored passwords
' in place with their decrypted form, keyed on the machine name. Option Compare Text makes string
' comparisons in this file case-insensitive.
Option Compare Text

Imports DevExpress.XtraPrinting

Public Class PDFOptions
    Inherits PdfExportOptions

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' The nested option objects are not replaced. The new instance keeps its own DocumentOptions,
    ''' PasswordSecurityOptions and SignatureOptions, and each one is filled from a clone of the
    ''' matching source object.
    ''' </summary>
    Public Function Clone() As PDFOptions
        Dim Results As New PDFOptions With
                {
                    .AdditionalMetadata = AdditionalMetadata,
                    .ConvertImagesToJpeg = ConvertImagesToJpeg,
                    .ExportEditingFieldsToAcroForms = ExportEditingFieldsToAcroForms,
                    .ImageQuality = ImageQuality,
                    .NeverEmbeddedFonts = NeverEmbeddedFonts
                    }


        Results.PageRange = PageRange
        Results.PdfACompatibility = PdfACompatibility
        Results.RasterizationResolution = RasterizationResolution
        Results.ShowPrintDialogOnOpen = ShowPrintDialogOnOpen

        With DirectCast(DocumentOptions.Clone, PdfDocumentOptions)
            Results.DocumentOptions.Application = .Application
            Results.DocumentOptions.Author = .Author
            Results.DocumentOptions.Keywords = .Keywords
            Results.DocumentOptions.Producer = .Producer
            Results.DocumentOptions.Subject = .Subject
            Results.DocumentOptions.Title = .Title
        End With

        ' Permissions sit one level deeper, inside the password options, so they get their own
        ' nested With block.
        With DirectCast(PasswordSecurityOptions.Clone, PdfPasswordSecurityOptions)
            Results.PasswordSecurityOptions.EncryptionLevel = .EncryptionLevel
            Results.PasswordSecurityOptions.OpenPassword = .OpenPassword

            With DirectCast(.PermissionsOptions.Clone, PdfPermissionsOptions)
                Results.PasswordSecurityOptions.PermissionsOptions.ChangingPermissions = .ChangingPermissions
                Results.PasswordSecurityOptions.PermissionsOptions.EnableCopying = .EnableCopying
                Results.PasswordSecurityOptions.PermissionsOptions.EnableScreenReaders = .EnableScreenReaders
                Results.PasswordSecurityOptions.PermissionsOptions.PrintingPermissions = .PrintingPermissions
            End With

            Results.PasswordSecurityOptions.PermissionsPassword = .PermissionsPassword
        End With

        With DirectCast(SignatureOptions.Clone, PdfSignatureOptions)
            Results.SignatureOptions.Certificate = .Certificate
            Results.SignatureOptions.ContactInfo = .ContactInfo
            Results.SignatureOptions.Location = .Location
            Results.SignatureOptions.Reason = .Reason
        End With

        Clone = Results
    End Function

    Public Overrides Function ToString() As String
        Return ""
    End Function
End Class


Public Class ASPDF
    Private m_Enabled As Boolean
    Private m_Options As New PDFOptions
    Public FName As String

    Public Sub New()
        MyBase.new()
    End Sub

    Public Function Clone() As ASPDF
        Dim Results As ASPDF

        ' The copy shares m_Options with the original until the next line gives it its own
        ' PDFOptions.
        Results = MemberwiseClone()

        Results.Options = Results.Options.Clone
        Clone = Results
    End Function

    ''' <summary>
    ''' Decrypts both passwords with AES.AES_Decrypt, using the machine name as the key text, and
    ''' writes them back over the stored values. An empty result leaves the matching stored value
    ''' unchanged, so the empty check never wipes out a stored password. Because Clone copies the
    ''' password strings into the copy's own security options, decrypting a clone leaves the
    ''' original unchanged.
    ''' </summary>
    Public Sub DecryptPasswords()
        Dim PP As String
        Dim OP As String

        PP = AES.AES_Decrypt(m_Options.PasswordSecurityOptions.PermissionsPassword, Environment.MachineName)
        OP = AES.AES_Decrypt(m_Options.PasswordSecurityOptions.OpenPassword, Environment.MachineName)

        m_Options.PasswordSecurityOptions.PermissionsPassword = If(PP = "", m_Options.PasswordSecurityOptions.PermissionsPassword, PP)
        m_Options.PasswordSecurityOptions.OpenPassword = If(OP = "", m_Options.PasswordSecurityOptions.OpenPassword, OP)
    End Sub

    Public Overrides Function ToString() As String
        Return ""
    End Function

    Property Enabled As Boolean
        Set(value As Boolean)
            Me.m_Enabled = value
        End Set
        Get
            Enabled = Me.m_Enabled
        End Get
    End Property

    <System.ComponentModel.TypeConverter(GetType(System.ComponentModel.ExpandableObjectConverter))>
    <System.ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Always)>
    Property Options As PDFOptions
        Set(value As PDFOptions)
            Me.m_Options = value
        End Set
        Get
            Options = Me.m_Options
        End Get
    End Property

End Class
