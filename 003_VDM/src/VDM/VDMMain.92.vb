' Turns user-entered condition values into query literals, and splits lists of search values into
' chunks for batched queries. FormatConditionValue first decides whether a value is a field
' reference. If it is not, it finds a data type index from a local expression or a view model item
' and passes the value to QuoteValueForDataType or FormatCommaEntity. LoadBatchQueries and the two
' BuildSearchStrings methods work through shared state: Instance.vdceBatch,
' Instance.vdSearchStringArray and the connection's VDMSearchString, which they leave empty when
' they finish. Option Compare Text makes the string = comparisons and string Select Case tests in
' this file case-insensitive.
Option Compare Text

Imports System.IO

Namespace VDM
Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

#Region " Methods "

    ''' <summary>
    ''' Filled by LoadBatchQueries, which only adds to it, so it must be assigned an ArrayList
    ''' before that call.
    ''' </summary>
    Private batchQueries As ArrayList

    ''' <summary>
    ''' Returns the value unchanged, as a bare or qualified field name, or as a literal formatted by
    ''' the data type of dataName and the kind of condition.
    ''' </summary>
    Private Function FormatConditionValue(ByVal value As String, ByVal conditionType As String, ByVal source As String, ByVal dataName As String, ByVal keepFieldReference As Boolean) As String

        ' Values marked "fld:" skip every lookup below.
        If value.StartsWith("fld:") Then
            Return value
        End If

        Dim valueExpression As VDMExpression = Nothing
        ' For a Local source the expression comes from the view when expressions are embedded,
        ' otherwise from the file DefaultFormulasDirectory & database & "/" & dataName & ".txt".
        ' Only this branch sets valueExpression, which is used again only when the source is
        ' Local.
        If source = "Local" Then
            If Instance.ActiveProject.View.EmbedExpressions Then
                valueExpression = Instance.ReturnExpressionFromCaptionDevExpress(Instance.ActiveProject.View, dataName)
            Else
                valueExpression = Instance.ReturnExpressionDevExpress(Instance.vdmScripts.DefaultFormulasDirectory &
                                                                     Instance.vdmDal.ReturnDatabase(Instance.ReturnViewModelFromCaption(Instance.ActiveProject.View, dataName)) & "/" & dataName & ".txt", dataName)
            End If

        Else
            ' If dataName is not an item of the named source view model, the value is returned
            ' unchanged.
            If Instance.ViewModelItemFromName(ViewModelFromCaption(Instance.ActiveProject.View, source), dataName) Is Nothing Then
                Return value
            End If
        End If

        Dim ByView As String = ""
        Dim ByDataname As String = ""

        ' "View.Field" gives ByView "View" and ByDataname "Field". "X.View.Field" uses the last
        ' two parts. Any other part count leaves both empty.
        Dim d As String() = Split(value, ".")
        Dim partCount As Integer = d.Count

        Select Case partCount
            Case 2
                ByView = d(0)
                ByDataname = d(1)
            Case 3
                ByView = d(1)
                ByDataname = d(2)

        End Select

        ' A value that names an existing view model item is treated as a field reference, so it is
        ' not quoted.
        If Not Instance.ViewModelItemFromName(ViewModelFromCaption(Instance.ActiveProject.View, ByView), ByDataname) Is Nothing Then
            If Not keepFieldReference Then
                Return ByDataname
            Else
                Return value
            End If
        End If

        Dim dataTypeIndex As Integer = 0

        ' The type index comes from the local expression's data type through ProbeValueType, or
        ' from the source item's DataTypeIndex.
        If source = "Local" Then
            dataTypeIndex = [Shared].ProbeValueType(valueExpression.DataType)
        Else
            dataTypeIndex = CInt(Instance.ViewModelItemFromName(ViewModelFromCaption(Instance.ActiveProject.View, source), dataName).DataTypeIndex)
        End If

        ' Types 1 to 6 are quoted by data type, 9 to 14 become comma entities, and 15 and 16 give
        ' an empty string. Types 7, 8, 17 and 18 and unmatched types fall through and return the
        ' value unchanged.
        Select Case conditionType

            Case ConditionType1

                Return QuoteValueForDataType(value, dataTypeIndex)

            Case ConditionType2

                Return QuoteValueForDataType(value, dataTypeIndex)

            Case ConditionType3

                Return QuoteValueForDataType(value, dataTypeIndex)

            Case ConditionType4

                Return QuoteValueForDataType(value, dataTypeIndex)

            Case ConditionType5

                Return QuoteValueForDataType(value, dataTypeIndex)

            Case ConditionType6

                Return QuoteValueForDataType(value, dataTypeIndex)

            Case ConditionType7


            Case ConditionType8


            Case ConditionType9

                Return FormatCommaEntity(value, "INTCOMMA_ENTITY")


            Case ConditionType10

                Return FormatCommaEntity(value, "PCTCOMMA_ENTITY")


            Case ConditionType11


                Return FormatCommaEntity(value, "INTPCTCOMMA_ENTITY")

            Case ConditionType12

                Return FormatCommaEntity(value, "INTCOMMA_ENTITY")

            Case ConditionType13

                Return FormatCommaEntity(value, "PCTCOMMA_ENTITY")

            Case ConditionType14

                Return FormatCommaEntity(value, "INTPCTCOMMA_ENTITY")


            Case ConditionType15
                Return ""

            Case ConditionType16
                Return ""

            Case ConditionType17


            Case ConditionType18


            Case Else

        End Select

        Return value
    End Function


    ''' <summary>
    ''' Every known entity type removes full-width commas and single quotes. INTCOMMA wraps the
    ''' result in single quotes, while PCTCOMMA and INTPCTCOMMA both wrap it in PCTCOMMA(...). For
    ''' example, "12，5" as PCTCOMMA_ENTITY becomes "PCTCOMMA(125)". Unknown types return the input
    ''' with nothing removed.
    ''' </summary>
    Private Function FormatCommaEntity(ByVal entityValue As String, ByVal entityType As String) As String
        With Me
            Select Case entityType
                Case "INTCOMMA_ENTITY"
                    entityValue = entityValue.Replace("，", "")
                    Return "'" & entityValue.Replace("'", "") & "'"
                Case "PCTCOMMA_ENTITY"
                    entityValue = entityValue.Replace("，", "")
                    Return "PCTCOMMA(" & entityValue.Replace("'", "") & ")"
                Case "INTPCTCOMMA_ENTITY"
                    entityValue = entityValue.Replace("，", "")
                    Return "PCTCOMMA(" & entityValue.Replace("'", "") & ")"
                Case Else
                    Return entityValue
            End Select
        End With
    End Function

    ''' <summary>
    ''' Index 1 is quoted text, 2 a date, 6 quoted with the database's quote character, and 3 has
    ''' its quotes stripped with no wrapping. Any other index returns the value unchanged.
    ''' </summary>
    Private Function QuoteValueForDataType(ByVal fieldValue As String, ByVal dataTypeIndex As Integer) As String

        Select Case dataTypeIndex
            Case 1
                Return "'" & fieldValue.Replace("'", "") & "'"
            Case 2
                Dim ValueDate As DateTime
                ' Access literals use double quotes, and other databases use single quotes.
                If Instance.vdmDal.IsAccess Then
                    ' With NLSDates, a value that parses as a date is rewritten in the invariant
                    ' M/d/yyyy form without its time part. Text that does not parse is returned as
                    ' given, quotes included.
                    If Instance.vdmScripts.NLSDates Then
                        Dim Value As String = Replace(fieldValue, """", "")
                        If Value Is Nothing Then
                            Return ""
                        End If
                        If Not IsDate(Value) Then
                            Return fieldValue
                        End If
                        ' The implicit String-to-Date conversion parses with the current culture,
                        ' as IsDate did above.
                        ValueDate = Value
                        Return """" & ValueDate.Date.ToString("M/d/yyyy", Globalization.CultureInfo.InvariantCulture) & """"
                    Else
                        Return """" & fieldValue.Replace("""", "") & """"
                    End If
                Else
                    If Instance.vdmScripts.NLSDates Then
                        Dim date1 = Replace(fieldValue, "'", "")
                        If date1 Is Nothing Then
                            Return ""
                        End If
                        If Not IsDate(date1) Then
                            Return fieldValue
                        End If
                        ValueDate = date1
                        Return "'" & ValueDate.Date.ToString("M/d/yyyy", Globalization.CultureInfo.InvariantCulture) & "'"
                    Else
                        Return "'" & fieldValue.Replace("'", "") & "'"
                    End If
                End If

            ' Access gets double quotes, and both quote kinds are removed from the value first.
            Case 6
                If Instance.vdmDal.IsAccess Then
                    Return """" & fieldValue.Replace("'", "").Replace("""", "") & """"
                Else
                    Return "'" & fieldValue.Replace("'", "") & "'"
                End If

            Case 3

                Return fieldValue.Replace("'", "")

            Case Else

        End Select

        Return fieldValue
    End Function

    ''' <summary>
    ''' Each non-empty line of the file replaces the placeholder in the selected connection's Query,
    ''' with single quotes doubled. This gives one query per line in batchQueries.
    ''' </summary>
    Private Sub LoadBatchQueries(ByVal filePath As String)


        Dim connection As ConnectionSchema = Instance.vdmDal.ReturnConnection(Instance.vdmDal.SelectedConnection)

        Instance.vdceBatch = File.ReadAllLines(filePath)

        For i = 0 To Instance.vdceBatch.Count - 1
            If Not Instance.vdceBatch(i) = "" Then
                batchQueries.Add(Replace(connection.Query, "@executeandchain_value1ForInList@", Instance.vdceBatch(i).Replace("'", "''")))
            End If
        Next

    End Sub


    ''' <summary>
    ''' Joins the file lines with a Chr(167) separator into chunks of MaxListSize items, doubling
    ''' single quotes, and closes each chunk with ")". With MaxListSize 2 and lines a, b and c,
    ''' vdSearchStringArray becomes "a&lt;sep&gt;b)" and "c)". The result is delivered only through
    ''' that list.
    ''' </summary>
    Private Function BuildSearchStringsFromFile(ByVal filePath As String, ByVal connection As ConnectionSchema) As String

        Instance.vdceBatch = File.ReadAllLines(filePath)

        ' Cleared so the chunks replace any from an earlier call.
        Instance.vdSearchStringArray.Clear()

        Dim itemCount As Integer

        For i = 0 To Instance.vdceBatch.Count - 1

            connection.VDMSearchString = connection.VDMSearchString & Instance.vdceBatch(i).Replace("'", "''") & Chr(167)



            itemCount = itemCount + 1


            ' If MaxListSize is zero or negative, the count never matches, so all lines end up in
            ' the single final chunk.
            If itemCount = Instance.vdmScripts.MaxListSize Then
                If connection.VDMSearchString.EndsWith(Chr(167)) Then
                    connection.VDMSearchString = connection.VDMSearchString.Substring(0, connection.VDMSearchString.Length - 1) & ")"
                End If
                Instance.vdSearchStringArray.Add(connection.VDMSearchString)
                itemCount = 0
                connection.VDMSearchString = ""
            End If
        Next

        ' The remainder is added only when non-empty, so an empty file adds nothing. The same
        ' holds when the line count is an exact multiple of MaxListSize.
        If connection.VDMSearchString.EndsWith(Chr(167)) Then
            connection.VDMSearchString = connection.VDMSearchString.Substring(0, connection.VDMSearchString.Length - 1) & ")"
        End If

        If Not connection.VDMSearchString = "" Then


            Instance.vdSearchStringArray.Add(connection.VDMSearchString)

        End If

        connection.VDMSearchString = ""

        Return ""

    End Function

    ''' <summary>
    ''' Removes single quotes and ")" and then splits on Chr(167), so text built in this chunk
    ''' format can be split and re-chunked. Unlike the file version, quotes are removed here rather
    ''' than doubled.
    ''' </summary>
    Private Function BuildSearchStringsFromText(ByVal searchText As String, ByVal connection As ConnectionSchema) As String

        searchText = searchText.Replace("'", "")
        searchText = searchText.Replace(")", "")

        Dim searchString = Split(searchText, Chr(167))

        Instance.vdSearchStringArray.Clear()

        Dim itemCount As Integer

        For i = 0 To searchString.Count - 1

            connection.VDMSearchString = connection.VDMSearchString & "" & searchString(i) & Chr(167)



            itemCount = itemCount + 1


            If itemCount = Instance.vdmScripts.MaxListSize Then
                If connection.VDMSearchString.EndsWith(Chr(167)) Then
                    connection.VDMSearchString = connection.VDMSearchString.Substring(0, connection.VDMSearchString.Length - 1) & ")"
                End If
                Instance.vdSearchStringArray.Add(connection.VDMSearchString)
                itemCount = 0
                connection.VDMSearchString = ""
            End If
        Next

        If connection.VDMSearchString.EndsWith(Chr(167)) Then
            connection.VDMSearchString = connection.VDMSearchString.Substring(0, connection.VDMSearchString.Length - 1) & ")"
        End If


        ' The remainder is added without an emptiness check, so a count that is an exact multiple
        ' of MaxListSize also adds an empty final entry.
        Instance.vdSearchStringArray.Add(connection.VDMSearchString)

        connection.VDMSearchString = ""

        Return ""

    End Function

    ''' <summary>
    ''' Returns count + 1 brackets, for example ")))" for 2, and a single ")" for zero or a negative
    ''' count.
    ''' </summary>
    Private Function ClosingBrackets(ByVal count As Integer) As String


        Dim s As String = ")"

        For i = 0 To count - 1
            s = s & ")"
        Next

        Return s

    End Function

#End Region

End Class
End Namespace
