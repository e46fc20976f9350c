' Holds a property name paired with an integer order as a plain mutable object; the constructor
' passes both arguments through the public setters, so neither value is checked or normalised.
Namespace MVVM.Model
    Public Class ReportColumnMapping
        Private _PropertyName As String
        Private _Order As Integer

        Public Property PropertyName() As String
            Get
                Return Me._PropertyName
            End Get
            Set(value As String)
                Me._PropertyName = value
            End Set
        End Property
        Public Property Order() As Integer
            Get
                Return Me._Order
            End Get
            Set(value As Integer)
                Me._Order = value
            End Set
        End Property

        Public Sub New(ByVal propertyName As String, ByVal order As Integer)
            Me.PropertyName = propertyName
            Me.Order = order
        End Sub
    End Class
End Namespace
