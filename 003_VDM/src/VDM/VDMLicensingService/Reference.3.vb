' Event data of the licensing service calls whose handlers Reference.2.vb declares; each gives the call's first result.
Namespace VDM.VDMLicensingService

    ''' <summary>
    ''' The reply classes below differ only in the type their Result property casts the first reply
    ''' value to. This base class keeps the raw values and performs the shared error check.
    ''' </summary>
    Public MustInherit Class LicensingCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        ''' <summary>
        ''' These are the values the completed call returned, in order. Only element 0 is ever read.
        ''' </summary>
        Private ReadOnly results As Object()

        ''' <summary>
        ''' Because the constructor is Friend, only code in this assembly creates these objects. The
        ''' error, the cancel flag and the caller's state go to AsyncCompletedEventArgs, which
        ''' exposes them as Error, Cancelled and UserState.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        ''' <summary>
        ''' Every Result getter goes through here, so reading Result after a failed or cancelled
        ''' call throws instead of returning a value.
        ''' </summary>
        Protected Function FirstResult() As Object
            ' This throws a TargetInvocationException wrapping Error when the call failed, or an
            ' InvalidOperationException when it was cancelled. It runs before the index so that a
            ' failed call, whose results may be absent, never reaches results(0).
            Me.RaiseExceptionIfNecessary()
            ' An empty or missing array would throw here, so results must hold at least one
            ' element for a successful call.
            Return Me.results(0)
        End Function
    End Class

    Public Class CheckForRegistrationCompletedEventArgs
        Inherits LicensingCompletedEventArgs
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(results, exception, cancelled, userState)
        End Sub
        ''' <summary>
        ''' Casting to Object performs no conversion, so the caller receives the reply value exactly
        ''' as it was deserialized.
        ''' </summary>
        Public ReadOnly Property Result() As Object
            Get
                Return CType(FirstResult(), Object)
            End Get
        End Property
    End Class

    Public Class CheckTemplateVersionCompletedEventArgs
        Inherits LicensingCompletedEventArgs
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(results, exception, cancelled, userState)
        End Sub
        Public ReadOnly Property Result() As Object
            Get
                Return CType(FirstResult(), Object)
            End Get
        End Property
    End Class

    Public Class CheckUpdateAvailableCompletedEventArgs
        Inherits LicensingCompletedEventArgs
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(results, exception, cancelled, userState)
        End Sub
        Public ReadOnly Property Result() As Object
            Get
                Return CType(FirstResult(), Object)
            End Get
        End Property
    End Class

    Public Class ConvertLicenseCompletedEventArgs
        Inherits LicensingCompletedEventArgs
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(results, exception, cancelled, userState)
        End Sub
        Public ReadOnly Property Result() As Object
            Get
                Return CType(FirstResult(), Object)
            End Get
        End Property
    End Class

    Public Class GetLicenseCountCompletedEventArgs
        Inherits LicensingCompletedEventArgs
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(results, exception, cancelled, userState)
        End Sub
        ''' <summary>
        ''' If element 0 is not a DataTable, this cast throws InvalidCastException. A Nothing value
        ''' passes through as Nothing.
        ''' </summary>
        Public ReadOnly Property Result() As System.Data.DataTable
            Get
                Return CType(FirstResult(), System.Data.DataTable)
            End Get
        End Property
    End Class

    Public Class GetRegisteredInfoCompletedEventArgs
        Inherits LicensingCompletedEventArgs
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(results, exception, cancelled, userState)
        End Sub
        ''' <summary>
        ''' A string value is returned as is. A value of another convertible type is converted to
        ''' its text form, and Nothing stays Nothing.
        ''' </summary>
        Public ReadOnly Property Result() As String
            Get
                Return CType(FirstResult(), String)
            End Get
        End Property
    End Class

    Public Class ReActivateLicenseCompletedEventArgs
        Inherits LicensingCompletedEventArgs
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(results, exception, cancelled, userState)
        End Sub
        Public ReadOnly Property Result() As String
            Get
                Return CType(FirstResult(), String)
            End Get
        End Property
    End Class

    Public Class RegisterVDMCompletedEventArgs
        Inherits LicensingCompletedEventArgs
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(results, exception, cancelled, userState)
        End Sub
        Public ReadOnly Property Result() As String
            Get
                Return CType(FirstResult(), String)
            End Get
        End Property
    End Class

    Public Class ReleaseLicenseCompletedEventArgs
        Inherits LicensingCompletedEventArgs
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(results, exception, cancelled, userState)
        End Sub
        ''' <summary>
        ''' A Nothing value converts to False here, so an empty reply reads the same as an explicit
        ''' False.
        ''' </summary>
        Public ReadOnly Property Result() As Boolean
            Get
                Return CType(FirstResult(), Boolean)
            End Get
        End Property
    End Class

    Public Class ReleaseLicenseUninstallCompletedEventArgs
        Inherits LicensingCompletedEventArgs
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(results, exception, cancelled, userState)
        End Sub
        ''' <summary>
        ''' Like the other Object results, this one is left uncast, and callers must test its
        ''' runtime type themselves.
        ''' </summary>
        Public ReadOnly Property Result() As Object
            Get
                Return CType(FirstResult(), Object)
            End Get
        End Property
    End Class

    Public Class UpdateUserInfoCompletedEventArgs
        Inherits LicensingCompletedEventArgs
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(results, exception, cancelled, userState)
        End Sub
        Public ReadOnly Property Result() As String
            Get
                Return CType(FirstResult(), String)
            End Get
        End Property
    End Class

    Public Class UpgradeFromExpressCompletedEventArgs
        Inherits LicensingCompletedEventArgs
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(results, exception, cancelled, userState)
        End Sub
        ''' <summary>
        ''' This is the same string cast as the other String results. A cancelled call throws from
        ''' FirstResult before the value is read.
        ''' </summary>
        Public ReadOnly Property Result() As String
            Get
                Return CType(FirstResult(), String)
            End Get
        End Property
    End Class

End Namespace
