' Declares the callback delegates for completed asynchronous calls to ObreZoService, plus
' StatusCode, which XmlSerializer reads and writes in the service's XML namespace. Each delegate
' takes the raising object as sender and an args type named after its operation, so only that args
' type differs between them.
Namespace VDM.ObreZoService

    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9037.0")>
    Public Delegate Sub GetReportsDataServiceCompletedEventHandler(ByVal sender As Object, ByVal e As GetReportsDataServiceCompletedEventArgs)

    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9037.0")>
    Public Delegate Sub ImportAdjustmentCSVCompletedEventHandler(ByVal sender As Object, ByVal e As ImportAdjustmentCSVCompletedEventArgs)

    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9037.0")>
    Public Delegate Sub ImportDebtorCSVCompletedEventHandler(ByVal sender As Object, ByVal e As ImportDebtorCSVCompletedEventArgs)

    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9037.0")>
    Public Delegate Sub ImportPaymentCSVCompletedEventHandler(ByVal sender As Object, ByVal e As ImportPaymentCSVCompletedEventArgs)

    ''' <summary>
    ''' XmlSerializer writes the member name (Success, Fail or Warning), not the number. Success is
    ''' 0, so a StatusCode field that was never assigned reads as Success, and its value alone
    ''' cannot tell an unset status from a real success.
    ''' </summary>
    <Global.System.SerializableAttribute(),
     Global.System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.obrezo.com/"),
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9037.0")>
    Public Enum StatusCode
        Success = 0
        Fail = 1
        Warning = 2
    End Enum

    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9037.0")>
    Public Delegate Sub TestCredentialsCompletedEventHandler(ByVal sender As Object, ByVal e As TestCredentialsCompletedEventArgs)

End Namespace
