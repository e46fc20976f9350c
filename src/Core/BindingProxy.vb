' Holds any object in a Freezable so that a binding on Data can be declared in resources, where
' the visual tree's data context is otherwise out of reach.
Imports System.ComponentModel
Imports System.Runtime.ConstrainedExecution
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media.Animation
Imports Microsoft.WindowsAPICodePack.Dialogs

Namespace Core

    Public Class BindingProxy
        Inherits Freezable

        Public Shared ReadOnly DataProperty As DependencyProperty = System.Windows.DependencyProperty.Register("Data", GetType(Object), GetType(BindingProxy))

        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' Freezable needs this to create new instances when it clones.
        ''' </summary>
        Protected Overrides Function CreateInstanceCore() As Freezable
            Return New BindingProxy()
        End Function

        Public Property Data As Object
            Get
                Return GetValue(DataProperty)
            End Get
            Set(ByVal value As Object)
                SetValue(DataProperty, value)
            End Set
        End Property
    End Class

End Namespace
