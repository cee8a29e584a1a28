Imports System.Drawing.Design

''' <summary>
''' One named filter whose selectable values come from Statement. Name has no initializer and is
''' Nothing until set.
''' </summary>
Public Class VDMVariableFilter
    Private m_Name As String
    ''' <summary>
    ''' Starts as an empty string, so an unset filter has an empty query rather than Nothing.
    ''' </summary>
    Private m_Statement As String = ""

    Public Property Name() As String
        Get
            Return m_Name
        End Get
        Set(ByVal Value As String)
            m_Name = Value
        End Set
    End Property
    '''******************************************************************
    ''' <summary>
    ''' Property containing the statement that will provide VDM with values for this filter.
    ''' </summary>
    ''' <value>The Statment</value>
    ''' <remarks>
    ''' 
    ''' Has a custom editor that allows for the automatic transfer of parameters from the user-defined sections to 
    ''' any statment that IN SQL is enabled on.
    ''' 
    ''' Date        Action
    ''' 10/06/2012  Added ability to pass through user selected parameters so that filters are 
    '''             variable sensitive.
    ''' </remarks>
    '''******************************************************************
    <System.ComponentModel.DescriptionAttribute("The query that provides the values to be selected when using the IN/Combobox and Dynamic is enabled."), _
     System.ComponentModel.DisplayNameAttribute("Statement"), _
     System.ComponentModel.EditorAttribute(GetType(DynamicQueryPropertyEditor), GetType(UITypeEditor))> _
    Public Property Statement() As String
        Get
            Return m_Statement
        End Get
        Set(ByVal Value As String)
            m_Statement = Value
        End Set
    End Property
End Class
