' Wraps another PropertyDescriptor and forwards its component type, property type, value and
' serialization check to it, while IsReadOnly, CanResetValue and SetValue refuse every change, so
' a grid shows the value but cannot edit or reset it.
Imports System.ComponentModel

''' <summary>Shows a property as it is but read-only, as the parameter grid does for Name.</summary>
Friend NotInheritable Class MyPropertyDescriptor
    Inherits PropertyDescriptor

    Private ReadOnly inner As PropertyDescriptor

    Public Sub New(inner As PropertyDescriptor)
        ' The base copy constructor takes the name and attributes from inner, so Name in
        ' SetValue's message is the wrapped property's name.
        MyBase.New(inner)
        Me.inner = inner
    End Sub

    Public Overrides ReadOnly Property IsReadOnly As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property ComponentType As Type
        Get
            Return inner.ComponentType
        End Get
    End Property

    Public Overrides ReadOnly Property PropertyType As Type
        Get
            Return inner.PropertyType
        End Get
    End Property

    Public Overrides Function CanResetValue(component As Object) As Boolean
        Return False
    End Function

    Public Overrides Function GetValue(component As Object) As Object
        Return inner.GetValue(component)
    End Function

    Public Overrides Sub ResetValue(component As Object)
    End Sub

    Public Overrides Sub SetValue(component As Object, value As Object)
        Throw New NotSupportedException($"{Name} is read-only.")
    End Sub

    Public Overrides Function ShouldSerializeValue(component As Object) As Boolean
        Return inner.ShouldSerializeValue(component)
    End Function
End Class
