' Wraps event arguments together with a caller-supplied context object so a binding can pass both
' on as one value; the converter builds the wrapper from an incoming EventArgs and the converter
' parameter.
Namespace Core
Public Class ContextualEventArgs
	Inherits EventArgs

	Public Property Context() As Object
	Public Property OriginalEventArgs() As EventArgs

	Public Sub New(ByVal original As EventArgs, ByVal context As Object)
		OriginalEventArgs = original
		Me.Context = context
	End Sub
End Class

Public Class ContextualEventArgsConverter
	Implements System.Windows.Data.IValueConverter

	Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
		Dim eventArgs As EventArgs = TryCast(value, EventArgs)
		' Values that are not EventArgs yield Binding.DoNothing, which leaves the binding target
		' unchanged.
		If eventArgs IsNot Nothing Then
			Return New ContextualEventArgs(eventArgs, parameter)
		End If
		Return System.Windows.Data.Binding.DoNothing
	End Function

	Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
		Throw New NotImplementedException()
	End Function
End Class
End Namespace
