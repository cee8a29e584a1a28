' Holds the PDF export settings: an on/off flag, a public output name and a PDFOptions object
' built on the library's PdfExportOptions. DecryptPasswords rewrites the two stored passwords in
' place using VDM.Crypto.Decrypt, with the machine name as its second argument. ASPDF.Clone gives
' the copy its own PDFOptions, built setting by setting in PDFOptions.Clone. With Option Compare
' Text, string comparisons in this file ignore case.
Option Compare Text
Imports System.Drawing.Printing
Imports System.ComponentModel
Imports DevExpress.XtraPrinting
Imports DevExpress.XtraPrinting.Export.Pdf
Namespace VDM
Public Class ASPDF
    Private _EnabledProp As Boolean
    Private _Options As PDFOptions

    Public FName As String

    Public Sub New()
        _Options = New VDM.PDFOptions
    End Sub

    ''' <summary>
    ''' Replacing Options after the shallow copy means password decryption on the copy does not
    ''' change the source's options. A Nothing Options throws.
    ''' </summary>
    Public Function Clone() As ASPDF
        Clone = Me.MemberwiseClone
        Clone.Options = Clone.Options.Clone()
    End Function


    ''' <summary>
    ''' Works on this holder's own Options in place, so it changes what Clone and any later export
    ''' read. Calling it again runs Decrypt on the values the previous call stored.
    ''' </summary>
    Public Sub DecryptPasswords()
        ' The key argument is the current machine name, so the result depends on the machine the
        ' code runs on.
        Dim MyDecodedOwner As String = VDM.Crypto.Decrypt(Me._Options.PasswordSecurityOptions.PermissionsPassword, System.Environment.MachineName)

        Dim MyDecodedUser As String = VDM.Crypto.Decrypt(Me._Options.PasswordSecurityOptions.OpenPassword, System.Environment.MachineName)

        ' An empty result keeps the stored value. In Visual Basic, Nothing = "" is True, so a
        ' Nothing result also keeps it. Example: if Decrypt returns "" for the permissions
        ' password, that password stays as it was, while the open password may still change.
        Me._Options.PasswordSecurityOptions.PermissionsPassword = If(MyDecodedOwner = "", Me._Options.PasswordSecurityOptions.PermissionsPassword, MyDecodedOwner)
        Me._Options.PasswordSecurityOptions.OpenPassword = If(MyDecodedUser = "", Me._Options.PasswordSecurityOptions.OpenPassword, MyDecodedUser)


    End Sub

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
    Public Property Options() As PDFOptions
        Get
            Return Me._Options
        End Get

        Set(ByVal Value As PDFOptions)
            Me._Options = Value
        End Set
    End Property
End Class

Public Class PDFOptions
    Inherits PdfExportOptions
    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Copies onto a fresh instance rather than reusing the source's nested objects. The nested
    ''' document, password, permission and signature settings are read from clones and written into
    ''' R's own nested objects. Settings that are not listed keep R's defaults.
    ''' </summary>
    Public Overloads Function Clone() As PDFOptions
        Dim R As PDFOptions = New PDFOptions
        With Me
            R.AdditionalMetadata = .AdditionalMetadata
            R.ConvertImagesToJpeg = .ConvertImagesToJpeg
            R.ExportEditingFieldsToAcroForms = .ExportEditingFieldsToAcroForms
            R.ImageQuality = .ImageQuality
            R.NeverEmbeddedFonts = .NeverEmbeddedFonts
            R.PageRange = .PageRange
            R.PdfACompatibility = .PdfACompatibility
            R.RasterizationResolution = .RasterizationResolution
            R.ShowPrintDialogOnOpen = .ShowPrintDialogOnOpen

            ' The With target is a clone of the source's DocumentOptions. Only its values are
            ' read, and they are written into the DocumentOptions that R already holds.
            With .DocumentOptions.Clone
                R.DocumentOptions.Application = .Application
                R.DocumentOptions.Author = .Author
                R.DocumentOptions.Keywords = .Keywords
                R.DocumentOptions.Producer = .Producer
                R.DocumentOptions.Subject = .Subject
                R.DocumentOptions.Title = .Title
            End With
            With .PasswordSecurityOptions.Clone
                R.PasswordSecurityOptions.EncryptionLevel = .EncryptionLevel
                R.PasswordSecurityOptions.OpenPassword = .OpenPassword
                With .PermissionsOptions.Clone
                    R.PasswordSecurityOptions.PermissionsOptions.ChangingPermissions = .ChangingPermissions
                    R.PasswordSecurityOptions.PermissionsOptions.EnableCopying = .EnableCopying
                    R.PasswordSecurityOptions.PermissionsOptions.EnableScreenReaders = .EnableScreenReaders
                    R.PasswordSecurityOptions.PermissionsOptions.PrintingPermissions = .PrintingPermissions
                End With
                R.PasswordSecurityOptions.PermissionsPassword = .PermissionsPassword
            End With
            With .SignatureOptions.Clone
                ' The certificate object itself is assigned, not copied, so the source and the
                ' copy refer to the same certificate.
                R.SignatureOptions.Certificate = .Certificate
                R.SignatureOptions.ContactInfo = .ContactInfo
                R.SignatureOptions.Location = .Location
                R.SignatureOptions.Reason = .Reason
            End With
        End With

        Return R
    End Function

    Public Overrides Function ToString() As String
        Return ""
    End Function

End Class
End Namespace
