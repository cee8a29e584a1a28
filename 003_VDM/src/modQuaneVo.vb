Public Class VDMDefinedField
    Public Property QueryValue As String
    Public Property Value As String
End Class

''' <summary>
''' CrystalReport completed parameters
''' </summary>
<System.Serializable()>
Public Class OpenCompletedParameter
    ''' <summary>
    ''' Newtonsoft writes property names as they stand, so renaming these lower-case properties
    ''' changes the JSON.
    ''' </summary>
    Public Property viewID As String
    Public Property completedID As String
End Class

''' <summary>
'''   Open result (Returned from _OpenCompleted)
''' </summary>
<System.Serializable()>
Public Class OpenCompletedResult
    ''' <summary>
    '''   Any message after running view
    ''' </summary>
    Public Property Message As String
    ''' <summary>
    '''   View that has been run
    ''' </summary>
    Public Property View As String
    ''' <summary>
    '''   output file (e.g. Excel if run Over excel or JSON if run and returned to the Web)
    ''' </summary>
    Public Property Output As String
    ''' <summary>
    '''   When output is an xml file (XML Select, View Contents output to XML) this value returns the xml the output relates to.
    ''' </summary>
    Public Property OutputXml As String
    ''' <summary>
    '''   Run time parameter collection as XML
    ''' </summary>
    Public Property Parameters As String
End Class

Public Class UDFParameter

    ''' <summary>
    ''' These names are also the JSON property names, so keep their casing when changing them.
    ''' </summary>
    Public Property definedFieldName As String
    Public Property definedFieldValue As String
    Public Property definedFieldDesc As String
    Public Property user As String
    Public Property value As String
    Public Property queryIdentifier As String
    Public Property enabled As Boolean

End Class

''' <summary>
'''   Return System Parameters used when running views on QuaneVo
''' </summary>
<System.Serializable()>
Public Class WROpenParameter
    ''' <summary>
    '''   Username used when logging on to QuaneVo
    ''' </summary>
    Public Property UserName As String
    ''' <summary>
    '''   Password used when logging on to QuaneVo
    ''' </summary>
    Public Property Password As String
End Class

<System.Serializable()>
Public Class WRParameter
    ''' <summary>
    '''   Report Format
    ''' </summary>
    ''' <returns>
    '''   Possible values:
    '''   2 = pdf
    '''   SQL = sql
    '''   JSON = json
    ''' </returns>
    Public Property Query As String
    ''' <summary>
    '''   Name of the dynamic table to be imported into the datasource
    ''' </summary>
    ''' <value>
    '''   Type of imported data
    '''   <list type="bullet">
    '''     <item>JSON: Import a JSON object from a rest API using a sql view to extract the properties of the JSON</item>
    '''     <item>RestGet: Call a rest API</item>
    '''     <item>CSharp: Call a C# Function on the fly</item>
    '''     <item>VB6: Call a VB6 function on the fly</item>
    '''   </list>
    ''' </value>
    ''' <remarks>
    '''   As the respective COM Component returns a data table, it is possible to import the results into VDM. Setting this property
    '''   to any of the possible values will:
    '''    <list type="bullet">
    '''     <item>Create a datasource with the provided name in the current connection</item>
    '''     <item>Creates a table in VDM for the number of columns. Each column will be a Text column with a length of 256 character and a name of Column_ followed by a number, e.g. Column_1</item>
    '''   </list>
    ''' </remarks>
    Public Property TableType As String
    ''' <summary>
    '''   Name of the dynamic table
    ''' </summary>
    ''' <returns>Name of the dynamic table</returns>
    Public Property TableName As String
    ''' <summary>
    '''   Used for RestGet to define a dynamic table
    ''' </summary>
    Public Property TableSchema As String
    ''' <summary>
    '''   Name of the connection where the data source is to be created
    ''' </summary>
    Public Property ConnectionName As String

End Class

''' <summary>
''' The Serializable attribute covers runtime serialization only; JSON naming still follows the
''' property names.
''' </summary>
<System.Serializable()>
Public Class WRPublishParameter
    ''' <summary>
    '''   Name of the View
    ''' </summary>
    Public Property ViewName As String
    ''' <summary>
    '''   XML containing the view definition
    ''' </summary>
    Public Property ViewInfo As String
End Class

''' <summary>
''' This class is not marked Serializable, unlike the request and result classes above.
''' </summary>
Public Class WRCompletedParameters

    Public Property Name As String

    Public Property Value As String

    Public Property QueryValue As String

    Public Property Type As String

    Public Property CrystalReportName As String

    ''' <summary>
    ''' Booleans default to False when the JSON leaves them out.
    ''' </summary>
    Public Property Dynamic As Boolean
    Public Property DefaultValue As String
    ''' <summary>
    ''' This starts as Nothing and has no initializer, so check it or assign a list before adding.
    ''' </summary>
    Public Property ValueList As List(Of ParameterValue)
    Public Property DynamicQuery As String
    Public Property DataType As String
    Public Property ObjectIdentifier As String
    Public Property Description As String
    ''' <summary>
    ''' Integers default to 0 when the JSON leaves them out.
    ''' </summary>
    Public Property PromptPage As Integer
    Public Property Order As Integer
    Public Property VariableFilter As Boolean
    Public Property Enabled As Boolean
    Public Property EnabledByParameter As Boolean
    Public Property ByParameter As String
    Public Property ParameterValue As String
    Public Property PreviousVariableItem As String
    Public Property AllowSuppressSQL As Boolean
    Public Property SuppressValue As String
    Public Property SQLStatement As String
    Public Property Required As Boolean
    Public Property DialogType As String
    Public Property AllowValueEdit As Boolean
    ''' <summary>
    ''' Like ValueList, this is Nothing until assigned.
    ''' </summary>
    Public Property INTempList As List(Of String)

End Class
