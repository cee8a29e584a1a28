' Converts six report property types to and from comma-separated text through
' System.ComponentModel. Every converter writes its fields in a fixed order and reads them back by
' position, so ConvertTo and ConvertFrom must change together. Location and size use two parts and
' padding four; border width, style and colour use five, default first and then Left, Right, Top,
' Bottom, and shrink to the default alone when no side is set. Parse failures surface as
' ArgumentException, and non-string input goes to the base ExpandableObjectConverter. Option
' Compare Text makes string equality in this file case-insensitive.
Option Compare Text

Imports System.ComponentModel

Module ReportPropertyConverters

    ''' <summary>
    ''' Turns an ObjectLocation into "Left,Top" text and back; as an ExpandableObjectConverter it
    ''' also lets a property grid open the value into its own properties.
    ''' </summary>
    Public Class ObjectLocationConverter
        Inherits ExpandableObjectConverter
        ''' <summary>
        ''' Answers True only when the destination is ObjectLocation itself; every other
        ''' destination, String included, gets the base answer, and the base TypeConverter accepts
        ''' String.
        ''' </summary>
        Public Overloads Overrides Function CanConvertTo(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal destinationType As System.Type) As Boolean
            If destinationType Is GetType(ReportProperties.ObjectLocation) Then
                Return True
            End If
            Return MyBase.CanConvertTo(context, destinationType)
        End Function

        ''' <summary>
        ''' Handles only an ObjectLocation going to String; &amp; turns both parts into text, so
        ''' Left 10 and Top 20 give "10,20". Any other pairing falls through to the base.
        ''' </summary>
        Public Overloads Overrides Function ConvertTo(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal culture As System.Globalization.CultureInfo, ByVal value As Object, ByVal destinationType As System.Type) As Object
            If (destinationType Is GetType(String)) AndAlso (TypeOf value Is ReportProperties.ObjectLocation) Then
                Dim TL As ReportProperties.ObjectLocation = CType(value, ReportProperties.ObjectLocation)
                Return TL.Left & "," & TL.Top
            End If
            Return MyBase.ConvertTo(context, culture, value, destinationType)
        End Function

        ''' <summary>
        ''' Reads parts by position: "10,20" sets Left from "10" and Top from "20". A third part, as
        ''' in "10,20,30", is ignored, while a lone "10" fails on TLS(1) and comes back as
        ''' ArgumentException. A value that is not a String, Nothing included, goes to the base
        ''' converter.
        ''' </summary>
        Public Overloads Overrides Function ConvertFrom(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal culture As System.Globalization.CultureInfo, ByVal value As Object) As Object
            If TypeOf value Is String Then
                Try
                    ' VB's Split gives a one-element array for text without a comma, and a single
                    ' empty element for "", so short input fails at the index rather than here.
                    Dim TLS As String() = Split(CType(value, String), ",")
                    Dim TL As New ReportProperties.ObjectLocation
                    TL.Left = TLS(0)
                    TL.Top = TLS(1)
                    Return TL
                Catch ex As Exception
                    Throw New System.ArgumentException("Can not convert '" & CType(value, String) & "' to type ObjectLocation")
                End Try
            Else
                Return MyBase.ConvertFrom(context, culture, value)
            End If
        End Function

        ''' <summary>
        ''' String is the only source type added here; other sources get the base answer.
        ''' </summary>
        Public Overloads Overrides Function CanConvertFrom(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal sourceType As Type) As Boolean
            If sourceType Is GetType(String) Then
                Return True
            Else
                Return MyBase.CanConvertFrom(context, sourceType)
            End If
        End Function
    End Class
    ''' <summary>
    ''' Same two-part pattern as ObjectLocation, with Width before Height: a 100 by 50 size goes out
    ''' as "100,50" and reads back unchanged.
    ''' </summary>
    Public Class ObjectSizeConverter
        Inherits ExpandableObjectConverter
        Public Overloads Overrides Function CanConvertTo(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal destinationType As System.Type) As Boolean
            If destinationType Is GetType(ReportProperties.ObjectSize) Then
                Return True
            End If
            Return MyBase.CanConvertTo(context, destinationType)
        End Function

        ''' <summary>
        ''' Width is written first because ConvertFrom reads part 0 as Width; changing the order on
        ''' one side only would swap the dimensions on reload.
        ''' </summary>
        Public Overloads Overrides Function ConvertTo(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal culture As System.Globalization.CultureInfo, ByVal value As Object, ByVal destinationType As System.Type) As Object
            If (destinationType Is GetType(String)) AndAlso (TypeOf value Is ReportProperties.ObjectSize) Then
                Dim TL As ReportProperties.ObjectSize = CType(value, ReportProperties.ObjectSize)
                Return TL.Width & "," & TL.Height
            End If
            Return MyBase.ConvertTo(context, culture, value, destinationType)
        End Function

        ''' <summary>
        ''' Needs at least two parts: "100" fails on the missing height and becomes
        ''' ArgumentException, and "100,50,7" drops the 7.
        ''' </summary>
        Public Overloads Overrides Function ConvertFrom(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal culture As System.Globalization.CultureInfo, ByVal value As Object) As Object
            If TypeOf value Is String Then
                Try
                    Dim TLS As String() = Split(CType(value, String), ",")
                    Dim TL As New ReportProperties.ObjectSize
                    TL.Width = TLS(0)
                    TL.Height = TLS(1)
                    Return TL
                Catch ex As Exception
                    Throw New System.ArgumentException("Can not convert '" & CType(value, String) & "' to type ChartBorderWidth")
                End Try
            Else
                Return MyBase.ConvertFrom(context, culture, value)
            End If
        End Function

        Public Overloads Overrides Function CanConvertFrom(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal sourceType As Type) As Boolean
            If sourceType Is GetType(String) Then
                Return True
            Else
                Return MyBase.CanConvertFrom(context, sourceType)
            End If
        End Function
    End Class
    ''' <summary>
    ''' Padding as four parts in the order Left, Right, Top, Bottom, not Top first: "1,2,3,4" means
    ''' Left 1, Right 2, Top 3, Bottom 4.
    ''' </summary>
    Public Class PaddingSizesConverter
        Inherits ExpandableObjectConverter
        Public Overloads Overrides Function CanConvertTo(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal destinationType As System.Type) As Boolean
            If destinationType Is GetType(ReportProperties.PaddingSizes) Then
                Return True
            End If
            Return MyBase.CanConvertTo(context, destinationType)
        End Function

        Public Overloads Overrides Function ConvertTo(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal culture As System.Globalization.CultureInfo, ByVal value As Object, ByVal destinationType As System.Type) As Object
            ' All four sides are always written, even when some are zero or empty, so the reader
            ' can rely on fixed positions.
            If (destinationType Is GetType(String)) AndAlso (TypeOf value Is ReportProperties.PaddingSizes) Then
                Dim TL As ReportProperties.PaddingSizes = CType(value, ReportProperties.PaddingSizes)
                Return TL.Left & "," & TL.Right & "," & TL.Top & "," & TL.Bottom
            End If
            Return MyBase.ConvertTo(context, culture, value, destinationType)
        End Function

        ''' <summary>
        ''' Fewer than four parts fails at the first missing index; "1,2,3" sets three sides and
        ''' then throws, and that partly filled object is discarded, never returned.
        ''' </summary>
        Public Overloads Overrides Function ConvertFrom(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal culture As System.Globalization.CultureInfo, ByVal value As Object) As Object
            If TypeOf value Is String Then
                Try
                    Dim TLS As String() = Split(CType(value, String), ",")
                    Dim TL As New ReportProperties.PaddingSizes
                    TL.Left = TLS(0)
                    TL.Right = TLS(1)
                    TL.Top = TLS(2)
                    TL.Bottom = TLS(3)
                    Return TL
                Catch ex As Exception
                    Throw New System.ArgumentException("Can not convert '" & CType(value, String) & "' to type ChartBorderWidth")
                End Try
            Else
                Return MyBase.ConvertFrom(context, culture, value)
            End If
        End Function

        Public Overloads Overrides Function CanConvertFrom(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal sourceType As Type) As Boolean
            If sourceType Is GetType(String) Then
                Return True
            Else
                Return MyBase.CanConvertFrom(context, sourceType)
            End If
        End Function
    End Class
    ''' <summary>
    ''' Border width as a default plus optional per-side overrides, where a side holding "" counts
    ''' as unset and falls back to the default.
    ''' </summary>
    Public Class BorderWidthConverter
        Inherits ExpandableObjectConverter
        Public Overloads Overrides Function CanConvertTo(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal destinationType As System.Type) As Boolean
            If destinationType Is GetType(ReportProperties.BorderWidth) Then
                Return True
            End If
            Return MyBase.CanConvertTo(context, destinationType)
        End Function

        Public Overloads Overrides Function ConvertTo(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal culture As System.Globalization.CultureInfo, ByVal value As Object, ByVal destinationType As System.Type) As Object
            ' With no overrides only the default is written, so DefaultWidth "2" gives "2";
            ' setting Left to "3" gives "2,3,,,", keeping the empty slots so every side stays at
            ' its position.
            If (destinationType Is GetType(String)) AndAlso (TypeOf value Is ReportProperties.BorderWidth) Then
                Dim TL As ReportProperties.BorderWidth = CType(value, ReportProperties.BorderWidth)
                ' And, unlike AndAlso, evaluates all four comparisons, and the short form is
                ' chosen only if every side is empty.
                If TL.Left = "" And TL.Right = "" And TL.Top = "" And TL.Bottom = "" Then
                    Return TL.DefaultWidth
                Else
                    Return TL.DefaultWidth & "," & TL.Left & "," & TL.Right & "," & TL.Top & "," & TL.Bottom
                End If
            End If
            Return MyBase.ConvertTo(context, culture, value, destinationType)
        End Function

        Public Overloads Overrides Function ConvertFrom(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal culture As System.Globalization.CultureInfo, ByVal value As Object) As Object
            If TypeOf value Is String Then
                Try
                    ' Parsing needs five parts, or one part holding only the default, such as
                    ' "2", which leaves every side empty. Two to four parts raise ArgumentException.
                    Dim TLs As String() = Split(CType(value, String), ",")
                    ' This mirrors ConvertTo's short form, so "2" written and read back gives the
                    ' same all-empty sides; "" lands here too, since Split yields one empty part
                    ' for it. A sixth or later part is ignored.
                    If TLs.Length = 1 Then TLs = New String() {TLs(0), "", "", "", ""}
                    Dim TL As New ReportProperties.BorderWidth
                    ' Part 0 is always the default, and the sides follow in the order ConvertTo
                    ' writes them.
                    TL.DefaultWidth = TLs(0)
                    TL.Left = TLs(1)
                    TL.Right = TLs(2)
                    TL.Top = TLs(3)
                    TL.Bottom = TLs(4)
                    Return TL
                Catch ex As Exception
                    Throw New System.ArgumentException("Can not convert '" & CType(value, String) & "' to type ChartBorderWidth")
                End Try
            Else
                Return MyBase.ConvertFrom(context, culture, value)
            End If
        End Function

        Public Overloads Overrides Function CanConvertFrom(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal sourceType As Type) As Boolean
            If sourceType Is GetType(String) Then
                Return True
            Else
                Return MyBase.CanConvertFrom(context, sourceType)
            End If
        End Function
    End Class
    ''' <summary>
    ''' Same five-part scheme as BorderWidthConverter, applied to BorderStyles with DefaultStyle
    ''' first and empty sides meaning unset.
    ''' </summary>
    Public Class BorderStyleConverter
        Inherits ExpandableObjectConverter
        Public Overloads Overrides Function CanConvertTo(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal destinationType As System.Type) As Boolean
            If destinationType Is GetType(ReportProperties.BorderStyles) Then
                Return True
            End If
            Return MyBase.CanConvertTo(context, destinationType)
        End Function

        Public Overloads Overrides Function ConvertTo(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal culture As System.Globalization.CultureInfo, ByVal value As Object, ByVal destinationType As System.Type) As Object
            ' DefaultStyle "Solid" with only Top set to "Dashed" gives "Solid,,,Dashed,", and with
            ' no side set just "Solid".
            If (destinationType Is GetType(String)) AndAlso (TypeOf value Is ReportProperties.BorderStyles) Then
                Dim TL As ReportProperties.BorderStyles = CType(value, ReportProperties.BorderStyles)
                If TL.Left = "" And TL.Right = "" And TL.Top = "" And TL.Bottom = "" Then
                    Return TL.DefaultStyle
                Else
                    Return TL.DefaultStyle & "," & TL.Left & "," & TL.Right & "," & TL.Top & "," & TL.Bottom
                End If
            End If
            Return MyBase.ConvertTo(context, culture, value, destinationType)
        End Function

        Public Overloads Overrides Function ConvertFrom(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal culture As System.Globalization.CultureInfo, ByVal value As Object) As Object
            If TypeOf value Is String Then
                Try
                    ' Needs five parts, or one part holding only the default style, which leaves
                    ' every side empty. Two to four parts raise ArgumentException.
                    Dim TLs As String() = Split(CType(value, String), ",")
                    ' Padding with "" restores the empty sides left out by the short form, so
                    ' "Solid" alone reads back as default-only; extra parts past five are ignored.
                    If TLs.Length = 1 Then TLs = New String() {TLs(0), "", "", "", ""}
                    Dim TL As New ReportProperties.BorderStyles
                    TL.DefaultStyle = TLs(0)
                    TL.Left = TLs(1)
                    TL.Right = TLs(2)
                    TL.Top = TLs(3)
                    TL.Bottom = TLs(4)
                    Return TL
                Catch ex As Exception
                    Throw New System.ArgumentException("Can not convert '" & CType(value, String) & "' to type ChartBorderStyle")
                End Try
            Else
                Return MyBase.ConvertFrom(context, culture, value)
            End If
        End Function

        Public Overloads Overrides Function CanConvertFrom(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal sourceType As Type) As Boolean
            If sourceType Is GetType(String) Then
                Return True
            Else
                Return MyBase.CanConvertFrom(context, sourceType)
            End If
        End Function
    End Class
    ''' <summary>
    ''' Stores border colours by Color.Name, with the text "0" marking an unset side; Color.Empty's
    ''' Name is "0", so a side never given a colour counts as unset.
    ''' </summary>
    Public Class BorderColorConverter
        Inherits ExpandableObjectConverter
        Public Overloads Overrides Function CanConvertTo(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal destinationType As System.Type) As Boolean
            If destinationType Is GetType(ReportProperties.BorderColor) Then
                Return True
            End If
            Return MyBase.CanConvertTo(context, destinationType)
        End Function

        Public Overloads Overrides Function ConvertTo(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal culture As System.Globalization.CultureInfo, ByVal value As Object, ByVal destinationType As System.Type) As Object
            ' DefaultColor Red with every side at Color.Empty gives just "Red"; setting Left to
            ' Blue gives "Red,Blue,0,0,0".
            If (destinationType Is GetType(String)) AndAlso (TypeOf value Is ReportProperties.BorderColor) Then
                Dim TL As ReportProperties.BorderColor = CType(value, ReportProperties.BorderColor)
                If TL.Left.Name = "0" And TL.Right.Name = "0" And TL.Top.Name = "0" And TL.Bottom.Name = "0" Then
                    Return TL.DefaultColor.Name
                Else
                    Return TL.DefaultColor.Name & "," & TL.Left.Name & "," & TL.Right.Name & "," & TL.Top.Name & "," & TL.Bottom.Name
                End If
            End If
            Return MyBase.ConvertTo(context, culture, value, destinationType)
        End Function

        Public Overloads Overrides Function ConvertFrom(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal culture As System.Globalization.CultureInfo, ByVal value As Object) As Object
            If TypeOf value Is String Then
                Try
                    ' Needs five parts, or one part holding only the default colour, which leaves
                    ' every side unset. Two to four parts raise ArgumentException.
                    Dim TLs As String() = Split(CType(value, String), ",")
                    ' The padding is "0", not "", because Color.FromName("0") gives a colour whose
                    ' Name is "0", which ConvertTo's test reads as unset again, so the short form
                    ' round-trips.
                    If TLs.Length = 1 Then TLs = New String() {TLs(0), "0", "0", "0", "0"}
                    Dim TL As New ReportProperties.BorderColor
                    ' Color.FromName does not throw on an unknown name; it returns a colour
                    ' carrying that name with an ARGB value of zero, so a misspelt name parses
                    ' without error.
                    TL.DefaultColor = Color.FromName(TLs(0))
                    TL.Left = Color.FromName(TLs(1))
                    TL.Right = Color.FromName(TLs(2))
                    TL.Top = Color.FromName(TLs(3))
                    TL.Bottom = Color.FromName(TLs(4))
                    Return TL
                Catch ex As Exception
                    Throw New System.ArgumentException("Can not convert '" & CType(value, String) & "' to type ChartBorderColor")
                End Try
            Else
                Return MyBase.ConvertFrom(context, culture, value)
            End If
        End Function

        Public Overloads Overrides Function CanConvertFrom(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal sourceType As Type) As Boolean
            If sourceType Is GetType(String) Then
                Return True
            Else
                Return MyBase.CanConvertFrom(context, sourceType)
            End If
        End Function
    End Class

End Module
