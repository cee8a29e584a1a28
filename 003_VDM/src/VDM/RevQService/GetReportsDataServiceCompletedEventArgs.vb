' Carries the outcome of an asynchronous GetReportsDataService call to its completion handler. The
' constructor stores the raw result array with the error, cancellation flag and user state, and
' Result returns the first element as a WebServiceResponse only after checking that the call
' neither failed nor was cancelled.
Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace VDM.RevQService
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9037.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class GetReportsDataServiceCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Only element 0 is ever read.
        ''' </summary>
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As WebServiceResponse
            Get
                ' Throws if the call was cancelled or ended with an error, so a result is never
                ' read from a failed call.
                Me.RaiseExceptionIfNecessary
                ' A Nothing element yields Nothing; any other non-WebServiceResponse element
                ' throws InvalidCastException.
                Return CType(Me.results(0),WebServiceResponse)
            End Get
        End Property
    End Class
End Namespace
