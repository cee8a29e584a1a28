' Declares the callback delegates for event-based asynchronous calls to VDMLicensingService; each
' completion is reported through a handler of the matching delegate type. Every delegate takes the
' raising object as sender and an event-args value. Most use an args type named after their
' operation. Three (InsertTemplateUsage, InsertVDMUsage and UpdateUsage) use the plain
' System.ComponentModel.AsyncCompletedEventArgs, which carries no operation-specific result. For
' those three, a handler can only learn the outcome from the Error and Cancelled properties.
Namespace VDM.VDMLicensingService

    ''' <summary>
    ''' Each delegate follows this shape: sender As Object, then an args type named after its
    ''' operation. The args type is the only part that differs between them, and it is what a
    ''' handler must accept to receive that operation's outcome.
    ''' </summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9037.0")>
    Public Delegate Sub CheckCommunityFeedCompletedEventHandler(ByVal sender As Object, ByVal e As CheckCommunityFeedCompletedEventArgs)

    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9037.0")>
    Public Delegate Sub CheckForRegistrationCompletedEventHandler(ByVal sender As Object, ByVal e As CheckForRegistrationCompletedEventArgs)

    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9037.0")>
    Public Delegate Sub CheckForUpdateCompletedEventHandler(ByVal sender As Object, ByVal e As CheckForUpdateCompletedEventArgs)

    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9037.0")>
    Public Delegate Sub CheckTemplateVersionCompletedEventHandler(ByVal sender As Object, ByVal e As CheckTemplateVersionCompletedEventArgs)

    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9037.0")>
    Public Delegate Sub CheckUpdateAvailableCompletedEventHandler(ByVal sender As Object, ByVal e As CheckUpdateAvailableCompletedEventArgs)

    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9037.0")>
    Public Delegate Sub CheckVersionCompletedEventHandler(ByVal sender As Object, ByVal e As CheckVersionCompletedEventArgs)

    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9037.0")>
    Public Delegate Sub CommunityFeedCompletedEventHandler(ByVal sender As Object, ByVal e As CommunityFeedCompletedEventArgs)

    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9037.0")>
    Public Delegate Sub ConvertLicenseCompletedEventHandler(ByVal sender As Object, ByVal e As ConvertLicenseCompletedEventArgs)

    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9037.0")>
    Public Delegate Sub CreateLicenseCompletedEventHandler(ByVal sender As Object, ByVal e As CreateLicenseCompletedEventArgs)

    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9037.0")>
    Public Delegate Sub CreateTrialLicenseCompletedEventHandler(ByVal sender As Object, ByVal e As CreateTrialLicenseCompletedEventArgs)

    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9037.0")>
    Public Delegate Sub EchoIPCompletedEventHandler(ByVal sender As Object, ByVal e As EchoIPCompletedEventArgs)

    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9037.0")>
    Public Delegate Sub GetDistributorCompletedEventHandler(ByVal sender As Object, ByVal e As GetDistributorCompletedEventArgs)

    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9037.0")>
    Public Delegate Sub GetLicenseCountCompletedEventHandler(ByVal sender As Object, ByVal e As GetLicenseCountCompletedEventArgs)

    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9037.0")>
    Public Delegate Sub GetRegisteredInfoCompletedEventHandler(ByVal sender As Object, ByVal e As GetRegisteredInfoCompletedEventArgs)

    ''' <summary>
    ''' Plain AsyncCompletedEventArgs carries only Error, Cancelled and UserState, with no result
    ''' value. A handler can tell whether the call worked only by checking that Error is Nothing and
    ''' Cancelled is False.
    ''' </summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9037.0")>
    Public Delegate Sub InsertTemplateUsageCompletedEventHandler(ByVal sender As Object, ByVal e As System.ComponentModel.AsyncCompletedEventArgs)

    ''' <summary>
    ''' Same as InsertTemplateUsageCompletedEventHandler: completion status only, no result to read.
    ''' </summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9037.0")>
    Public Delegate Sub InsertVDMUsageCompletedEventHandler(ByVal sender As Object, ByVal e As System.ComponentModel.AsyncCompletedEventArgs)

    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9037.0")>
    Public Delegate Sub MessageFeedCompletedEventHandler(ByVal sender As Object, ByVal e As MessageFeedCompletedEventArgs)

    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9037.0")>
    Public Delegate Sub NewsFeedCompletedEventHandler(ByVal sender As Object, ByVal e As NewsFeedCompletedEventArgs)

    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9037.0")>
    Public Delegate Sub ReActivateLicenseCompletedEventHandler(ByVal sender As Object, ByVal e As ReActivateLicenseCompletedEventArgs)

    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9037.0")>
    Public Delegate Sub RegisterVDMCompletedEventHandler(ByVal sender As Object, ByVal e As RegisterVDMCompletedEventArgs)

    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9037.0")>
    Public Delegate Sub ReleaseLicenseCompletedEventHandler(ByVal sender As Object, ByVal e As ReleaseLicenseCompletedEventArgs)

    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9037.0")>
    Public Delegate Sub ReleaseLicenseUninstallCompletedEventHandler(ByVal sender As Object, ByVal e As ReleaseLicenseUninstallCompletedEventArgs)

    ''' <summary>
    ''' The third delegate built on plain AsyncCompletedEventArgs. Like the two usage-insert
    ''' delegates, its handler sees only error, cancellation and user state.
    ''' </summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9037.0")>
    Public Delegate Sub UpdateUsageCompletedEventHandler(ByVal sender As Object, ByVal e As System.ComponentModel.AsyncCompletedEventArgs)

    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9037.0")>
    Public Delegate Sub UpdateUserInfoCompletedEventHandler(ByVal sender As Object, ByVal e As UpdateUserInfoCompletedEventArgs)

    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9037.0")>
    Public Delegate Sub UpgradeFromExpressCompletedEventHandler(ByVal sender As Object, ByVal e As UpgradeFromExpressCompletedEventArgs)

End Namespace
