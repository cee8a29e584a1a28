Imports PELLANIA.RDL2010
Imports System.Xml
Imports System.Xml.Serialization
Imports System.IO

Namespace PELLANIA.RDL2010
''' <summary>
''' This is the partial class for the report definition object. It manages the serialization and deserialization 
''' functions of the class.
''' </summary>
''' <remarks>This is a partial class for the Report object</remarks>
Partial Public Class Report
#Region "Serializer"
    ''' <summary>
    ''' Returns XmlTextWriter for serialization of the report
    ''' </summary>
    ''' <returns></returns>
    Private Shared Function GetWriter(writer As TextWriter) As XmlTextWriter
        Dim xmlWriter As XmlTextWriter = New XmlTextWriter(writer)
        xmlWriter.Formatting = Formatting.Indented
        xmlWriter.Indentation = 2
        Return xmlWriter
    End Function

    ''' <summary>
    ''' Serializes a Report object into an xml string
    ''' </summary>
    ''' <param name="rep">Report to serialize</param>
    ''' <returns>Report Definition formatted as an Xml String</returns>
    Public Shared Function Serialize(rep As Report) As String
        Dim ser As XmlSerializer = New XmlSerializer(GetType(Report))
        Dim sw As New StringWriter()
        Dim xw As XmlTextWriter = GetWriter(sw)
        ser.Serialize(xw, rep)
        xw.Flush()

        Return sw.ToString()
    End Function


    Private Shared Function GetReader(xml As String) As XmlTextReader
        ' The XML is read from the string in memory, so no file is opened here.
        Dim strrd As New IO.StringReader(xml)
        Dim xmlrd As New XmlTextReader(strrd)
        Return xmlrd
    End Function

    ''' <summary>
    ''' Deserializes an Xml string into a Report objet
    ''' </summary>
    ''' <param name="xml">Report encoded as an Xml String</param>
    ''' <returns>A Report object</returns>
    Public Shared Function DeSerialize(xml As String) As Report
        Dim ser As XmlSerializer = New XmlSerializer(GetType(Report))
        Dim xr As XmlTextReader = GetReader(xml)

        ' Throws InvalidOperationException if the text is not well-formed XML or its root element
        ' does not map to Report.
        Return DirectCast(ser.Deserialize(xr), Report)
    End Function

#End Region

#Region "Public Methods"

    ''' <summary>
    ''' Writes the report definition as an xml file
    ''' </summary>
    ''' <param name="filePath"></param>
    Public Sub Save(filePath As String)
        Dim xSetting As XmlWriterSettings = New XmlWriterSettings()
        xSetting.OmitXmlDeclaration = True
        ' NewLineOnAttributes only takes effect because Indent is on; each attribute then goes on
        ' its own line.
        xSetting.Indent = True
        xSetting.NewLineOnAttributes = True

        Dim serializer As XmlSerializer = New XmlSerializer(GetType(Report))
        ' Creates or overwrites the file. Disposing the writer flushes and closes it even when
        ' serialization throws, and that can leave a partly written file.
        Using xmlWriter As XmlWriter = XmlWriter.Create(filePath, xSetting)
            serializer.Serialize(xmlWriter, Me)
        End Using

    End Sub

    ''' <summary>
    ''' Load report definition from an xml file
    ''' </summary>
    ''' <param name="filePath"></param>
    ''' <returns>An defined Report object</returns>
    Public Shared Function Load(filePath As String) As Report
        ' Checked before opening so that a bad path gives an ArgumentException rather than an I/O
        ' exception. The file can still disappear before the open below.
        If String.IsNullOrEmpty(filePath) OrElse Not IO.File.Exists(filePath) Then
            Throw New ArgumentException("filePath is invalid")
        End If

        Dim ser As XmlSerializer
        Dim rep As Report
        Using xmlReader As XmlReader = XmlReader.Create(filePath)
            ser = New XmlSerializer(GetType(Report))
            ' Malformed content raises the same InvalidOperationException as DeSerialize, and the
            ' Using block still closes the file.
            rep = DirectCast(ser.Deserialize(xmlReader), Report)
        End Using

        Return rep
    End Function

#End Region


End Class

End Namespace
